' Updates rows and headers in the dt_ordter tables, and runs check routines that gather blocking
' conditions into a Hashtable keyed by TipoBloccoMov. Each operation has a public entry point that
' opens its own ODBC connection from Login.DBAziendaString, plus a worker overload that takes an
' open connection and an optional transaction, so a caller can combine several steps in one
' transaction. Errors are caught, logged with Utility.LogRecord, and returned as False or as a
' Hashtable with an Errore entry; they are not rethrown. The check workers call
' ControllaBlocchi_Elemento, ControllaBlocchi_ProdottoRigheOrdine and ControllaBlocchi_Valori in
' turn, and stop once the MovimentoOrdCliente or Errore bucket has entries.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Opens a connection, begins a transaction and delegates to the worker overload. It commits
    ''' only when the worker returns True, so the caller sees a single True/False for the whole
    ''' unit.
    ''' </summary>
    Public Function AggiornaRigaOrdineContoLavoroChiaviProgramma(ChiaveRiga As Integer, ChiaveProgrammaContoLavoro As Integer, ChiaveRigaProgrammaContoLavoro As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim Result = Me.AggiornaRigaOrdineContoLavoroChiaviProgramma(DBData, DBDataTran, ChiaveRiga, ChiaveProgrammaContoLavoro, ChiaveRigaProgrammaContoLavoro)
            ' The worker logs its own error and returns False instead of throwing. Raising an
            ' exception here sends control to the catch, which rolls back, so nothing partial is
            ' committed.
            If Result = False Then Throw New Exception("Er_AggiornaRigaOrdineContoLavoroChiaviProgramma")

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Me.Login.Utente)
            Return False

        Finally
            ' Closes the connection on every failure path. After the normal Close above, the state
            ' is already Closed and this is skipped.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes CHIAVEORDPRGORI and CHIAVERIGAPRGORI on the dt_ordter_rows row whose CHIAVE matches.
    ''' For example, ChiaveRiga 42 with keys 7 and 3 gives "UPDATE dt_ordter_rows SET
    ''' CHIAVEORDPRGORI=7, CHIAVERIGAPRGORI=3 WHERE CHIAVE=42". It does not commit or roll back; the
    ''' transaction belongs to the caller.
    ''' </summary>
    Public Function AggiornaRigaOrdineContoLavoroChiaviProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRiga As Integer, ChiaveProgrammaContoLavoro As Integer, ChiaveRigaProgrammaContoLavoro As Integer) As Boolean
        Try
            Dim Sql As String

            Sql = "UPDATE dt_ordter_rows SET"
            Sql = Sql & " CHIAVEORDPRGORI=" & ChiaveProgrammaContoLavoro & ","
            Sql = Sql & " CHIAVERIGAPRGORI=" & ChiaveRigaProgrammaContoLavoro
            Sql = Sql & " WHERE CHIAVE=" & ChiaveRiga

            ' The command created here is replaced in both branches below. With no transaction,
            ' the update runs outside any transaction.
            Dim QUpdate As New Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                QUpdate = New OdbcCommand(Sql, DBdata)
            Else
                QUpdate = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            ' Success needs exactly one affected row. Zero rows (an unknown key) or several rows
            ' raise an exception with the default message, which is logged before False is
            ' returned.
            If (QUpdate.ExecuteNonQuery <> 1) Then

                Throw New Exception
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, transaction, delegate and commit pattern as the row update above, applied to the
    ''' header preparation update.
    ''' </summary>
    Public Function ModificaPreparazioneOrdineContoLavoro(ChiaveOrdine As Integer, Utente As String, Data As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not Me.ModificaPreparazioneOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine, Utente, Data) Then
                Throw New Exception("er_ModificaPreparazioneOrdineContoLavoro")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates one dt_ordter_head record. It stamps PWDATA with the database server time, PWUTENTE
    ''' with the logged-in user and PWPROGRAMMA with Login.ApplicazioneDelTab, sets STAMPATO back to
    ''' 0, and writes PREPARATOUSER and PREPARATODATA. DBdataTran is always passed to the command,
    ''' even when it is Nothing.
    ''' </summary>
    Public Function ModificaPreparazioneOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, Utente As String, Data As Integer) As Boolean
        Try
            Dim QUpdate As OdbcCommand

            Dim Sql As String
            Sql = "UPDATE dt_ordter_head SET"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds "?" markers by position and ignores parameter names. The two AddWithValue
            ' calls below must stay in the same order as these markers.
            Sql = Sql & " PWUTENTE=?,"
            Sql = Sql & " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            Sql = Sql & " STAMPATO=" & 0 & ","
            Sql = Sql & " PREPARATOUSER=?,"
            ' Data is written into the SQL as the raw integer; no date conversion happens here.
            Sql = Sql & " PREPARATODATA=" & Data
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine

            QUpdate = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' A Nothing user becomes an empty string, so neither parameter is ever bound to
            ' Nothing.
            QUpdate.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            QUpdate.Parameters.AddWithValue("@PREPARATOUSER", If(Utente, ""))
            ' The exception message carries ChiaveOrdine, so the log shows which header did not
            ' match exactly one row.
            If (QUpdate.ExecuteNonQuery = 1) = False Then
                Throw New Exception("er_ModificaPreparazioneOrdineContoLavoro_" & ChiaveOrdine)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without starting a transaction, leaving DBDataTran as Nothing, then
    ''' delegates. If Open fails, the Hashtable returned is the empty one created here, without the
    ''' four buckets or an Errore entry.
    ''' </summary>
    Public Function ControllaBlocchi(Azione As String, Elemento As String, DataOrdine As Integer, Prodotto As String, ChiaveRiga As String, ListaChiaviRighe As String, ListaChiaviRigheOrdVen As String, ChiaveTestataOrdine As Integer, ReqTipoRiga As String) As Hashtable


        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DictionaryBlocchi As New Hashtable
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            DictionaryBlocchi = ControllaBlocchi(DBData, DBDataTran, Azione, Elemento, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ListaChiaviRigheOrdVen, ChiaveTestataOrdine, ReqTipoRiga)

            DBData.Close()
            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return DictionaryBlocchi
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction; Nothing is passed as the
    ''' transaction.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, Azione As String, Elemento As String, DataOrdine As Integer, Prodotto As String, ChiaveRiga As String, ListaChiaviRighe As String, ListaChiaviRigheOrdVen As String, ChiaveTestataOrdine As Integer, ReqTipoRiga As String) As Hashtable

        Dim DictionaryBlocchi As New Hashtable
        Try
            DictionaryBlocchi = ControllaBlocchi(DBData, Nothing, Azione, Elemento, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ListaChiaviRigheOrdVen, ChiaveTestataOrdine, ReqTipoRiga)


            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return DictionaryBlocchi
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on Azione to a fixed chain of checks. An Azione that matches no Case returns the
    ''' four buckets empty, which means nothing is blocked.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Azione As String, Elemento As String, DataOrdine As Integer, Prodotto As String, ChiaveRiga As String, ListaChiaviRighe As String, ListaChiaviRigheOrdVen As String, ChiaveTestataOrdine As Integer, ReqTipoRiga As String) As Hashtable

        Dim TipoRigaCA As TipoRigaCicloAttivo
        Dim DictionaryBlocchi As New Hashtable

        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            ' The four buckets are created before any check runs. The helpers can then add to
            ' them, and the Count tests below always find their keys.
            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoProgrammazione, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoEstrazione, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoOrdCliente, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.Errore, New Hashtable)
            Select Case Azione
                Case "nuoverigheordineintransito"
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, Elemento, 0, 0)

                Case "trasformarigheordineintransito"
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, Elemento, 0, 0)

                    ' Each next check runs only while MovimentoOrdCliente and Errore are both
                    ' empty. Entries in MovimentoProgrammazione or MovimentoEstrazione do not stop
                    ' the chain.
                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0)

                        If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then

                            ' Checks values at transit level, passing ListaChiaviRighe in the list
                            ' slot and 0 for the header key.
                            ControllaBlocchi_Valori(DBData, DBDataTran, DictionaryBlocchi, PosizioneRiga.Transito, Elemento, DataOrdine, 0, ListaChiaviRighe, 0, "")

                        End If
                    End If


                Case "aggiungirigheintransitoaordine"
                    'per 1 riga
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, Elemento, 0, 0)
                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0)

                        If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                            ' Unlike the transform action, this checks values against the
                            ' destination header ChiaveTestataOrdine, and the row list moves to
                            ' the last argument.
                            ControllaBlocchi_Valori(DBData, DBDataTran, DictionaryBlocchi, PosizioneRiga.Testata, Elemento, DataOrdine, ChiaveTestataOrdine, "", 0, ListaChiaviRighe)

                        End If
                    End If


                Case "inseriscirigaordineintransito"

                    ' A blank or Nothing ReqTipoRiga leaves TipoRigaCA at the enum's default
                    ' value. A string that is not a number fails the CType conversion and ends in
                    ' the catch below. Only product rows are checked.
                    If If(ReqTipoRiga, "").Trim <> "" Then TipoRigaCA = (CType(ReqTipoRiga, TipoRigaCicloAttivo))

                    If TipoRigaCA = TipoRigaCicloAttivo.Prodotti Then
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Transito, Prodotto, 0, "", 0)
                    End If

                Case "inseriscirigaordine"
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)

                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto

                        If ReqTipoRiga <> "" Then TipoRigaCA = (CType(ReqTipoRiga, TipoRigaCicloAttivo))

                        If TipoRigaCA = TipoRigaCicloAttivo.Prodotti Then
                            ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, Prodotto, 0, "", 0)
                        End If
                    End If

                Case "copiaordine"
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, Elemento, 0, 0)
                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto

                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine)
                        If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                            ControllaBlocchi_Valori(DBData, DBDataTran, DictionaryBlocchi, PosizioneRiga.Testata, Elemento, DataOrdine, ChiaveTestataOrdine, "", 0, "")

                        End If
                    End If

                Case "generaddttrasporto"
                    'Elemento vuoto Torno tutto
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, Elemento, 0, 0)
                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto

                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine)

                    End If
                Case "confermainordine"
                    ' The target is given by the ChiaveRiga string here, with an empty Elemento
                    ' and a header key of 0.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, "", ChiaveRiga, 0)

                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        'Prodotto vuoto torno tutto

                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, DictionaryBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdTer, PosizioneRiga.Testata, "", ChiaveRiga, "", 0)
                    End If
            End Select


            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Any failure replaces the whole result with a Hashtable whose only key is Errore.
            ' That key holds an ArrayList with one ResultBlk carrying "er_controllablocchi".
            ' Callers that test Errore's Count therefore see 1, and the other three buckets are
            ' missing.
            DictionaryBlocchi = New Hashtable
            Dim Result As New TelnoVan.TelnoVan.ResultBlk
            Result.Messaggi = "er_controllablocchi"
            Dim ArrayBlki As New ArrayList
            ArrayBlki.Add(Result)
            DictionaryBlocchi.Add(TipoBloccoMov.Errore, ArrayBlki)
            Return DictionaryBlocchi
        End Try
    End Function

    ''' <summary>
    ''' Same connection-only wrapper as the first ControllaBlocchi overload, for the row-edit
    ''' checks.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(Azione As String, ChiaveTestataOrdine As Integer, VaTotVA As Decimal) As Hashtable

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DictionaryBlocchi As New Hashtable
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            DictionaryBlocchi = ControllaBlocchiModificheRighe(DBData, DBDataTran, Azione, ChiaveTestataOrdine, VaTotVA)

            DBData.Close()
            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return DictionaryBlocchi
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, as the matching ControllaBlocchi overload does.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByRef DBData As OdbcConnection, Azione As String, ChiaveTestataOrdine As Integer, VaTotVA As Decimal) As Hashtable

        Dim DictionaryBlocchi As New Hashtable
        Try
            DictionaryBlocchi = ControllaBlocchiModificheRighe(DBData, Nothing, Azione, ChiaveTestataOrdine, VaTotVA)


            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return DictionaryBlocchi
        End Try
    End Function

    ''' <summary>
    ''' Only insert, edit and delete row actions run a check. That check is a single header-level
    ''' value check on ChiaveTestataOrdine; any other Azione returns the empty buckets.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Azione As String, ChiaveTestataOrdine As Integer, VaTotVA As Decimal) As Hashtable

        Dim DictionaryBlocchi As New Hashtable

        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoProgrammazione, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoEstrazione, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.MovimentoOrdCliente, New Hashtable)
            DictionaryBlocchi.Add(TipoBloccoMov.Errore, New Hashtable)
            Select Case Azione
                Case "inseriscirigaordine", "modificarigaordine", "eliminarigaordine"

                    If DictionaryBlocchi.Item(TipoBloccoMov.MovimentoOrdCliente).Count = 0 AndAlso DictionaryBlocchi.Item(TipoBloccoMov.Errore).Count = 0 Then
                        ' VaTotVA goes in the argument slot where the other
                        ' ControllaBlocchi_Valori calls pass 0.
                        ControllaBlocchi_Valori(DBData, DBDataTran, DictionaryBlocchi, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, "", VaTotVA, "")

                    End If

            End Select

            Return DictionaryBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Same fallback as in ControllaBlocchi: only an Errore key holding one ResultBlk with
            ' "er_controllablocchi".
            DictionaryBlocchi = New Hashtable
            Dim Result As New TelnoVan.TelnoVan.ResultBlk
            Result.Messaggi = "er_controllablocchi"
            Dim ArrayBlki As New ArrayList
            ArrayBlki.Add(Result)
            DictionaryBlocchi.Add(TipoBloccoMov.Errore, ArrayBlki)
            Return DictionaryBlocchi
        End Try
    End Function

End Class
