' Links supplier invoices to their delivery notes (DDT) and keeps invoice references in step
' across related tables. One routine reads the DDTs referenced by an invoice's rows and groups
' their numbers by supplier address and DDT date. The update and delete routines come in pairs. A
' public overload opens its own connection and transaction, calls the overload that takes a
' connection and transaction, and commits only when that returns True; otherwise it rolls back.
' The inner overloads log their own errors and return False instead of throwing, so a caller
' passing its own transaction must check the result.
Imports System.Data.Common
Imports System.Data.Odbc
Imports PWKernel.FunzioniProgressBar
Imports PWKernel.FunzioniDocumentale


Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Returns a SortedList keyed by "I-" plus the supplier's first address code, or by "E-" plus
    ''' the supplier code when no address comes back. Each value is a SortedList from DDT date to
    ''' the DDT numbers on that date. Returns Nothing if any step throws, and an empty list when no
    ''' invoice row carries a DDT key.
    ''' </summary>
    Function RecuperaDDTAssociateAFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As SortedList
        Dim MyCmd As OdbcCommand
        Dim DV As DataView
        Dim DT As DataTable
        Dim Elemento As String
        Dim rec As FunzioniElementi.AnagraficaElementi
        Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo
        Dim TipoId As String
        Dim ListaArticoli As SortedList
        Dim ListaArticoliDate As SortedList

        Try
            Dim DVDDT As DataView
            Dim DTDDT As DataTable

            Dim Funzioni As New FunzioniDDTFornitore(Login)
            Dim Dataset As String
            ' Only rows with CHIAVEDDT above zero count as linked to a DDT. The two DISTINCTs mean
            ' a DDT spread over several invoice rows is read once. ChiaveFattura is an Integer, so
            ' it goes into the SQL text as a plain number.
            Dataset = "SELECT DISTINCT CHIAVE FROM dt_ddtfor_head WHERE CHIAVE IN(SELECT DISTINCT CHIAVEDDT FROM dt_fatfor_rows WHERE CHIAVEFATTURA=" & ChiaveFattura & " AND CHIAVEDDT>0) ORDER BY CODICEFORNITORE,CHIAVE"

            'Get table information
            If DBdataTran Is Nothing Then
                MyCmd = New OdbcCommand(Dataset, DBdata)
            Else
                MyCmd = New OdbcCommand(Dataset, DBdata, DBdataTran)
            End If

            Dim DA As OdbcDataAdapter
            DA = New OdbcDataAdapter(MyCmd)
            DT = New DataTable
            DA.Fill(DT)

            Dim Row As DataRow

            Dim ListaDDT As ArrayList
            ListaDDT = New ArrayList

            Dim TestataDDT As FunzioniDDTFornitore.TestataDDTFornitore

            For Each Row In DT.Rows
                TestataDDT = Funzioni.RecuperaTestataDDTFornitore(DBdata, DBdataTran, (Row("CHIAVE") & "").Trim)
                ' A header with Chiave of zero or less is treated as not found and dropped without
                ' error.
                If TestataDDT.Chiave > 0 Then
                    ListaDDT.Add(TestataDDT)
                End If
            Next

            Dim Funzioni2 As New FunzioniElementi(Login)
            Dim D As String

            Dim ListaAzioni As SortedList
            ListaAzioni = New SortedList
            Dim ListaDDDT As SortedList
            ListaDDDT = New SortedList

            Dim Listino As String
            Dim Condizioni As String
            Dim Sconti As String


            Dim IdMastro As String


            Dim ListaRegistri As ArrayList
            Dim RegistroIva As String


            D = ""
            TipoId = 0

            If ListaDDT.Count > 0 Then

                Dim ElementoDDT As FunzioniDDTFornitore.TestataDDTFornitore

                For Each ElementoDDT In ListaDDT

                    ' The supplier record is fetched with the default address mode; only its
                    ' address list is used below.
                    rec = Funzioni2.PrelevaAnagraficaElementi(DBdata, DBdataTran, ElementoDDT.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)

                    If Not rec.Indirizzi Is Nothing AndAlso rec.Indirizzi.Count > 0 Then
                        Indirizzo = rec.Indirizzi.Item(0)
                        Elemento = "I-" & Indirizzo.Codice
                    Else
                        Elemento = "E-" & ElementoDDT.Fornitore
                    End If

                    ' DDTs are grouped by address and then by date, in the query's order of
                    ' supplier code and key. For example, DDTs 7 and 9 from one address on the
                    ' same date end up as "7 - 9", while DDT 12 on another date gets its own
                    ' entry.
                    If ListaAzioni.ContainsKey(Elemento) Then
                        ' For an address already seen, a DDT whose date fails Utility.IsDate is
                        ' skipped. The first DDT of a new address is stored without that check.
                        If Utility.IsDate(ElementoDDT.DataDDT) Then
                            ' ListaAzioni.Item returns Object, so ContainsKey, Item and add here
                            ' are resolved at run time against the inner SortedList.
                            If ListaAzioni.Item(Elemento).ContainsKey(ElementoDDT.DataDDT) Then
                                ListaAzioni.Item(Elemento).Item(ElementoDDT.DataDDT) = ListaAzioni.Item(Elemento).Item(ElementoDDT.DataDDT) & " - " & ElementoDDT.NumeroDDT
                            Else
                                ListaAzioni.Item(Elemento).add(ElementoDDT.DataDDT, ElementoDDT.NumeroDDT)
                            End If
                        End If
                    Else
                        ' A fresh inner list is needed for each new address because ListaAzioni
                        ' stores it by reference; reusing one would merge the dates of different
                        ' addresses.
                        ListaDDDT = New SortedList
                        ListaDDDT.Add(ElementoDDT.DataDDT, ElementoDDT.NumeroDDT)
                        ListaAzioni.Add(Elemento, ListaDDDT)
                    End If

                    'es: SortedListA.Add(Codice,SortedListB)
                    'es: SortedListB.Add(Data, "ddt101 - ddt 103")

                Next

            End If


            Return ListaAzioni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    Function AggiornaRifermientiTestataFatturaSuRigheFattura(ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Dim Ritorno As Boolean

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' One transaction covers every update made by the inner overload, so they commit or
            ' roll back together.
            DBDataTran = DBData.BeginTransaction()

            Ritorno = AggiornaRifermientiTestataFatturaSuRigheFattura(DBData, DBDataTran, ChiaveFattura, NumeroFattura, DataFattura)
            If Not Ritorno Then
                ' Turning a False result into an exception sends control to the rollback path
                ' below.
                Throw New Exception("er_AggiornaRifermientiTestataFatturaSuRigheFattura")
            End If

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, leaving nothing to
            ' roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path; after a successful commit it is already
            ' closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the invoice number and date onto every row of the invoice and stamps each row with
    ''' the current user, program and timestamp. It then does the same for the cost register rows
    ''' carrying the same invoice key.
    ''' </summary>
    Function AggiornaRifermientiTestataFatturaSuRigheFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
        Try
            Dim Sql As String
            Sql = "UPDATE dt_fatfor_rows"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Sql += " NUMEROFATTURA=?,"
            Sql += " DATAFATTURA=" & DataFattura

            Sql += " WHERE CHIAVEFATTURA=" & ChiaveFattura

            ' ODBC binds the ? markers by position, not by name. The AddWithValue calls must
            ' therefore stay in the SQL's order: PWUTENTE, PWPROGRAMMA, NUMEROFATTURA.
            Dim cmm As New OdbcCommand(Sql, DBData, DBDataTran)
            cmm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Appending "" turns a Nothing invoice number into an empty string before and after
            ' Utility.ValidateString.
            cmm.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString((NumeroFattura & ""), TelnoVan.TelnoVan.MatchType.Everything) & "")

            ' The updated-row count is not checked, so an invoice with no rows still succeeds.
            Dim N As Integer = cmm.ExecuteNonQuery

            ' Aggiorniamo l'anagrafica dei costi  

            Sql = "UPDATE an_prod_cesp_cost SET NUMEROFATTURA=?," &
                " DATAFATTURA=" & DataFattura &
                " WHERE CHIAVEFATTURA=" & ChiaveFattura
            cmm = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            cmm.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString((NumeroFattura & ""), TelnoVan.TelnoVan.MatchType.Everything) & "")
            ' Zero matched cost rows still counts as success; only a negative count is treated as
            ' a failure.
            If cmm.ExecuteNonQuery < 0 Then Throw New Exception("Er_UPDATE an_prod_cesp_cost")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection and transaction handling as the row version above, applied to the
    ''' advance-payment update.
    ''' </summary>
    Function AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto(ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Dim Ritorno As Boolean

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Ritorno = AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto(DBData, DBDataTran, ChiaveFattura, NumeroFattura, DataFattura)
            If Not Ritorno Then
                Throw New Exception("er_AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto")
            End If

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Touches dt_fatfor_racc only. Unlike the row version, it does not update the cost register.
    ''' </summary>
    Function AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
        Try
            Dim Sql As String
            Sql = "UPDATE dt_fatfor_racc"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Sql += " NUMEROFATTURA=?,"
            Sql += " DATAFATTURA=" & DataFattura

            Sql += " WHERE CHIAVEFATTURA=" & ChiaveFattura

            Dim cmm As New OdbcCommand(Sql, DBData, DBDataTran)
            cmm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmm.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString((NumeroFattura & ""), TelnoVan.TelnoVan.MatchType.Everything) & "")

            Dim N As Integer = cmm.ExecuteNonQuery

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction around the inner delete, so a failure part way through
    ''' rolls back the deletions already made.
    ''' </summary>
    Function EliminaRigheFatturaFornitoreInTransito(ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Dim Ritorno As Boolean

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Ritorno = EliminaRigheFatturaFornitoreInTransito(DBData, DBDataTran, NumeroFattura, CodiceFornitore)
            If Not Ritorno Then
                Throw New Exception("er_EliminaRigheFatturaFornitoreInTransito")
            End If

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes the in-transit invoice rows of one invoice number and supplier, one row at a time,
    ''' on the given transaction. An empty list returns True.
    ''' </summary>
    Function EliminaRigheFatturaFornitoreInTransito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NumeroFattura As String, ByVal CodiceFornitore As String) As Boolean
        Try
            Dim DDT As FunzioniFattureFornitore.RigaFatturaInTransito
            Dim ListaDDT As ArrayList

            ' The rows are read by a call that receives no connection or transaction, so it does
            ' not read through DBData or DBDataTran.
            ListaDDT = RecuperaRigheFatturaFornitoreInTransito(NumeroFattura, CodiceFornitore, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "")

            For Each DDT In ListaDDT
                ' The first failed delete stops the loop with the row key in the message. The
                ' caught error makes this method return False, and the public overload then rolls
                ' back the earlier deletes.
                If Not EliminaRigaFatturaFornitoreInTransito(DBData, DBDataTran, DDT) Then Throw New Exception("er_EliminaRigaFatturaFornitoreInTransito_" & DDT.Chiave)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
