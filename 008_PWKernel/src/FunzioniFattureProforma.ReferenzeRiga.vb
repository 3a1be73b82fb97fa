' Keeps two things for proforma invoices: the payment-due rows in dt_fatpro_scad and the product
' reference attached to an invoice row in dt_fatpro_rows_ref. Most operations come in pairs. A
' public wrapper opens a connection from Login.DBAziendaString, begins a transaction, calls the
' overload that takes the connection and transaction, then commits or rolls back and closes in
' Finally. The inner overload does the SQL inside the caller's transaction.
' AggiornaScadenzeFatturaProforma chains header lookup, deletion, schedule calculation and one
' insert per instalment. Failures are logged through Utility.LogRecord and reported as False, -1
' or Nothing instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Aggiorna le scadenze della fattura proforma
    ''' </summary>
    Private Function AggiornaScadenzeFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        ' Rebuilds the whole schedule of one invoice: every failed step throws, so the single
        ' Catch logs and returns False. Nothing is rolled back here; the transaction belongs to
        ' the caller, which decides what to do with the deletion already made through DBdataTran.
        Try
            'Recupero la testata della fattura proforma
            Dim objTestataFattura As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            ' A header key of zero or less is treated as not found, and the method stops before
            ' anything is deleted.
            If objTestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            'Elimino le scadenze della fattura proforma
            Dim retBool As Boolean = EliminaScadenzeFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            If retBool = False Then Throw New Exception("er_EliminaScadenzeFatturaProforma_" & ChiaveFattura)

            ' The same instance is used both to read the payment mode and, further down, to
            ' compute the instalments.
            Dim DllPag As New PWKernel.FunzioniModalitaPagamento(Login)

            'Calcolo la modalità di pagamento
            Dim objModPagamento As FunzioniModalitaPagamento.ModalitaPagamento = DllPag.RecuperaModalitaPagamento(DBdataRead, objTestataFattura.ModalitaPagamento, False)
            If (objModPagamento.Codice & "").Trim = "" Then Throw New Exception("er_ModalitaPagamento_" & objTestataFattura.ModalitaPagamento)

            'Recupero la causale della fattura proforma
            Dim DllAnag As New PWKernel.FunzioniAnagrafiche(Login)
            ' The sale causal is needed below to decide the sign of every instalment, so a blank
            ' code aborts the rebuild.
            Dim ObjcausaleVendita As FunzioniAnagrafiche.CausaleVendita = DllAnag.RecuperaCausaleVendita(DBdataRead, objTestataFattura.Causale)
            If (ObjcausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & objTestataFattura.Causale)

            'Recupero i parametri finanziari dell'intestatario originale
            Dim DllEnt As New PWKernel.FunzioniElementi(Login)
            ' Financial parameters come from the original holder of the invoice, not from any
            ' other party on the header, and are passed unchanged to the schedule calculation.
            Dim ParFins As FunzioniElementi.ParametriFinanziari = DllEnt.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataRead, objTestataFattura.IntestatarioOriginale)
            If (ParFins.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaParaFin_" & objTestataFattura.IntestatarioOriginale)

            'Calcolo le scadenze della fattura proforma
            Dim OrdineScadenza As Integer = 1
            ' The payment start date defaults to the invoice date; any non-zero DataDecorrenzaPag
            ' overrides it, and zero keeps the invoice date.
            Dim DataDecorrenzaPagamento As Integer = objTestataFattura.DataFattura
            If objTestataFattura.DataDecorrenzaPag <> 0 Then DataDecorrenzaPagamento = objTestataFattura.DataDecorrenzaPag
            ' The tax argument excludes split-payment tax. For example, TotaleImposte 220 with
            ' TotaleImpSplit 220 passes 0, and TotaleImposte 220 with TotaleImpSplit 0 passes 220.
            Dim objListaScadenze As ArrayList = DllPag.CalcoloScadenze(DBdataRead, _
                                                                       DataDecorrenzaPagamento, _
                                                                       objModPagamento, _
                                                                       objTestataFattura.Totale, _
                                                                       (objTestataFattura.TotaleImposte - objTestataFattura.TotaleImpSplit), _
                                                                       ParFins, _
                                                                       0, _
                                                                       0)
            ' A Nothing or empty list inserts no rows, yet the method still returns True, leaving
            ' the invoice with no scadenze after the deletion above.
            If Not (objListaScadenze Is Nothing) AndAlso objListaScadenze.Count > 0 Then
                For Each objScadenza As FunzioniModalitaPagamento.Scadenza In objListaScadenze
                    Dim retChiaveScad As Integer = 0
                    ' Credit notes store the amount negated with sign "-"; every other causal
                    ' stores it positive with "+". For example, ValoreRata 100 and ValoreIva 22
                    ' give -122 and "-" for a credit note, and 122 and "+" otherwise.
                    If ObjcausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        retChiaveScad = InserisciScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveFattura, objScadenza.TipologiaPagamento, -(objScadenza.ValoreRata + objScadenza.ValoreIva), objScadenza.DataScadenza, objScadenza.Descrizione, OrdineScadenza, "", "-")
                    Else
                        retChiaveScad = InserisciScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveFattura, objScadenza.TipologiaPagamento, objScadenza.ValoreRata + objScadenza.ValoreIva, objScadenza.DataScadenza, objScadenza.Descrizione, OrdineScadenza, "", "+")
                    End If
                    ' The inner insert returns -1 on any failure, so any non-positive key means
                    ' the row was not written.
                    If retChiaveScad <= 0 Then
                        Throw New Exception("er_InserisciScadenzaFatturaProforma")
                    End If
                    ' Instalments are numbered 1, 2, 3… in the order the list returns them, and
                    ' that number is stored in ORDINE.
                    OrdineScadenza = OrdineScadenza + 1
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina le scadenze di una fattura proforma
    ''' </summary>
    Private Function EliminaScadenzeFatturaProforma(ByVal ChiaveFattura As Integer) As Boolean
        ' Standalone version of the bulk delete: it owns its own connection and transaction, so
        ' the deletion is committed only if the inner call succeeds.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retBool As Boolean = EliminaScadenzeFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            ' The inner overload reports failure by returning False instead of throwing, so it is
            ' turned into an exception here to reach the rollback in Catch.
            If retBool = False Then
                Throw New Exception("er_EliminaScadenzeFatturaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the exception path; after a successful run it is already
            ' closed and this check does nothing.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina le scadenze di una fattura proforma
    ''' </summary>
    Private Function EliminaScadenzeFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        ' Deletes every due row of the invoice by CHIAVEFATTURA. Only a negative count is an
        ' error, so an invoice with no rows deletes zero and still succeeds, unlike the single-row
        ' delete, which needs exactly one.
        Try
            Dim StrCondizione As New Specialized.StringCollection
            StrCondizione.Add("CHIAVEFATTURA=" & ChiaveFattura)
            Dim Cancella As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_scad", StrCondizione, True)
            If Cancella < 0 Then
                Throw New Exception("er_delete_dt_fattureproforma_scad_chiavefat_" & ChiaveFattura)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Inserisce la scadenza della fattura
    ''' </summary>
    Public Function InserisciScadenzaFatturaProforma(ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Importo As Decimal, _
                                                   ByVal DataScadenza As Integer, ByVal TipoRata As String, _
                                                   ByVal ordine As Integer, ByVal Nota As String, ByVal Segno As String) As Integer
        ' Returns the new CHIAVE on success and -1 on any failure, after rolling back its own
        ' transaction.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retChiave As Integer = InserisciScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveFattura, TipoPagamento, Importo, DataScadenza, TipoRata, ordine, Nota, Segno)
            ' The inner overload returns -1 on failure, so any non-positive key is converted to an
            ' exception to trigger the rollback.
            If retChiave <= 0 Then
                Throw New Exception("er_InserisciScadenzaFatturaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return retChiave

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Private Function InserisciScadenzaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, _
                                                     ByVal Importo As Decimal, _
                                                     ByVal DataScadenza As Integer, ByVal TipoRata As String, _
                                                     ByVal ordine As Integer, ByVal Nota As String, ByVal Segno As String) As Integer
        ' Computes the next key itself and inserts the row inside the caller's transaction; it
        ' returns the new CHIAVE or -1.
        Try
            ' The key is MAX(CHIAVE) + 1 over the whole table. MAX returns NULL on an empty table,
            ' so the first row gets 1; with a current maximum of 41 the new row gets 42.
            Dim NewChiave As Integer = 1
            Dim objSQL As String = "SELECT MAX(CHIAVE) FROM dt_fatpro_scad"
            Dim objCommand As New OdbcCommand(objSQL, DBdata, DBdataTran)
            Dim retvalue As Object = objCommand.ExecuteScalar
            If Not (retvalue Is Nothing) AndAlso retvalue IsNot System.DBNull.Value Then
                ' The scalar is converted through its string form before parsing, so whatever
                ' numeric type the driver returns is accepted.
                NewChiave = Integer.Parse(CStr(retvalue)) + 1
            End If

            objSQL = "INSERT INTO dt_fatpro_scad(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            objSQL = objSQL & "CHIAVE,CHIAVEFATTURA,TIPOPAGAMENTO,IMPORTO,DATASCADENZA,TIPORATA,ORDINE,NOTA,SEGNO)"
            ' The three ? markers are ODBC positional parameters and are bound in the order they
            ' are added below (user, program, company), not by name, so that order must match this
            ' column list.
            objSQL = objSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            objSQL = objSQL & NewChiave & ","
            objSQL = objSQL & ChiaveFattura & ","
            ' Appending "" turns Nothing into an empty string before validation. Each text value
            ' is then passed through ValidateString with NoSpeciale before being put between
            ' quotes.
            objSQL = objSQL & "'" & Utility.ValidateString(TipoPagamento & "", MatchType.NoSpeciale) & "',"
            ' The amount is rounded to 6 decimals, and any comma is replaced with a dot so the
            ' literal stays valid SQL under a culture that formats 122.5 as "122,5".
            objSQL = objSQL & Math.Round(Importo, 6).ToString.Replace(",", ".") & ","
            objSQL = objSQL & DataScadenza & ","
            objSQL = objSQL & "'" & Utility.ValidateString(TipoRata & "", MatchType.NoSpeciale) & "',"
            objSQL = objSQL & ordine & ","
            objSQL = objSQL & "'" & Utility.ValidateString(Nota & "", MatchType.NoSpeciale) & "',"
            objSQL = objSQL & "'" & Utility.ValidateString(Segno & "", MatchType.NoSpeciale) & "')"

            objCommand = New OdbcCommand(objSQL, DBdata, DBdataTran)
            objCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim retQuery As Integer = objCommand.ExecuteNonQuery
            ' Exactly one affected row is required; any other count is treated as a failed insert.
            If retQuery <> 1 Then
                Throw New Exception("er_insert_dt_fattureproforma_scad")
            End If

            ' The key returned is the one computed above; it is not read back from the database.
            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Elimina la scadenza della fattura proforma indicata in input
    ''' </summary>
    Public Function EliminaScadenzaFatturaProforma(ByVal ChiaveScadenza As Integer) As Boolean
        ' Standalone delete of one due row by its own key, in a private transaction that is
        ' committed only if exactly one row went away.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retBool As Boolean = EliminaScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveScadenza)
            If retBool = False Then
                Throw New Exception("er_EliminaScadenzaFattura")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Elimina la scadenza della fattura proforma indicata in input
    ''' </summary>
    Private Function EliminaScadenzaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer) As Boolean
        Try
            Dim StrCondizione As New Specialized.StringCollection
            StrCondizione.Add("CHIAVE=" & ChiaveScadenza)
            Dim Cancella As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_scad", StrCondizione, True)
            ' Exactly one row must be deleted, so a key that does not exist fails and the wrapper
            ' rolls back.
            If Cancella <> 1 Then
                Throw New Exception("er_delete_dt_fattureproforma_scad_chiave_" & ChiaveScadenza)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a ReferenzaRiga, so the caller must
    ''' already have called MoveNext successfully. Current is indexed late-bound by column name, and
    ''' any column error is logged and turns into Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As System.Collections.IEnumerator) As ReferenzaRiga
        Try
            Dim StrRet As New ReferenzaRiga
            With StrRet
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
                .ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
                .CodiceReferenza = RigheDati.Current("CODEREFPROD")
                .DescrizioneReferenza = RigheDati.Current("DESCREFPROD")
                .Etichette = RigheDati.Current("ETICHETTE")
                .DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")
            End With

            Return StrRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction by passing Nothing to the full
    ''' overload.
    ''' </summary>
    Public Function RecuperaReferenzaRigaProforma(ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing as the transaction makes the full overload build a plain command on DBdata.
            Dim Ret As ReferenzaRiga = RecuperaReferenzaRigaProforma(DBdata, Nothing, ChiaveRigaFattura)

            DBdata.Close()
            Return Ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads on the caller's already open connection, without a transaction; the connection is left
    ''' open.
    ''' </summary>
    Public Function RecuperaReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga
        Try
            Dim Ret As ReferenzaRiga = RecuperaReferenzaRigaProforma(DBdata, Nothing, ChiaveRigaFattura)
            Return Ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty ReferenzaRiga when no row matches, and Nothing only when the query or the
    ''' mapping fails.
    ''' </summary>
    Public Function RecuperaReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As ReferenzaRiga
        Try
            Dim Ret As New ReferenzaRiga

            Dim objSQL As String = "SELECT * FROM dt_fatpro_rows_ref"
            ' The company filter matches rows of the logged-in company and also rows whose DITTA
            ' is blank or NULL.
            objSQL = objSQL & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            objSQL = objSQL & " AND CHIAVERIGAFATTURA=" & ChiaveRigaFattura
            Dim objCommand As New OdbcCommand(objSQL, DBdata)
            ' When the connection has a pending transaction, ADO.NET requires the command to be
            ' enlisted in it, so the command is rebuilt with DBdataTran.
            If Not DBdataTran Is Nothing Then
                objCommand = New OdbcCommand(objSQL, DBdata, DBdataTran)
            End If
            ' The single ? in the WHERE clause is bound positionally to the current company.
            objCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim objDataadapter As New OdbcDataAdapter(objCommand)
            Dim dt As New DataTable
            objDataadapter.Fill(dt)

            Dim objdati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            ' If several rows match the invoice row, each overwrites the previous one, so the last
            ' row returned wins.
            While objdati.MoveNext = True
                Ret = RiempiStrutturaReferenzaRiga(objdati)
            End While

            Return Ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert of a row reference in its own transaction, committed only when the inner
    ''' insert reports success.
    ''' </summary>
    Public Function InserisciReferenzaRigaProforma(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, _
                                                   ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retBool As Boolean = InserisciReferenzaRigaProforma(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, Codice, Descrizione, Etichette, DescrizioneAggiuntiva)
            If retBool = False Then
                Throw New Exception("er_InserisciReferenzaRigaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function InserisciReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, _
                                                   ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        ' Unlike the due-row insert, CHIAVE is not in the column list here, so this method
        ' computes no key and returns only success or failure.
        Try
            Dim objSQL As String = "INSERT INTO dt_fatpro_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEFATTURA,CHIAVERIGAFATTURA,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            objSQL = objSQL & " VALUES(0,'','',"
            objSQL = objSQL & "CURRENT_TIMESTAMP,?,?,"
            ' The three ? markers are bound positionally as user, program and company, matching
            ' the order of AddWithValue below.
            objSQL = objSQL & "?,'',"
            objSQL = objSQL & ChiaveFattura & ","
            objSQL = objSQL & ChiaveRigaFattura & ","
            objSQL = objSQL & "'" & Utility.ValidateString(Codice, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & "'" & Utility.ValidateString(Descrizione, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & "'" & Utility.ValidateString(Etichette, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & "'" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.NoSpeciale) & "'"
            objSQL = objSQL & ")"

            Dim objCommand As New OdbcCommand(objSQL, DBdata, DBdataTran)
            objCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim retQuery As Integer = objCommand.ExecuteNonQuery
            ' Exactly one inserted row counts as success; any other count throws and returns
            ' False.
            If retQuery <> 1 Then
                Throw New Exception("er_InserisciReferenzeRigaProforma_" & ChiaveRigaFattura)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update of a row reference in its own transaction, committed only when exactly one
    ''' row changes.
    ''' </summary>
    Public Function ModificaReferenzaRigaProforma(ByVal ChiaveReferenza As Integer, _
                                                  ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retBool As Boolean = ModificaReferenzaRigaProforma(DBdata, DBdataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva)
            If retBool = False Then
                Throw New Exception("er_ModificaReferenzaRigaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the four reference fields and the audit columns of the reference with key
    ''' ChiaveReferenza; DITTA, CHIAVEFATTURA and CHIAVERIGAFATTURA are left unchanged.
    ''' </summary>
    Public Function ModificaReferenzaRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer, _
                                                  ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim objSQL As String = "UPDATE dt_fatpro_rows_ref SET"
            objSQL = objSQL & " PWDATA=CURRENT_TIMESTAMP,"
            ' Only two positional markers exist here, bound as user then program; no company
            ' parameter is added because DITTA is neither set nor filtered.
            objSQL = objSQL & " PWUTENTE=?,"
            objSQL = objSQL & " PWPROGRAMMA=?,"
            objSQL = objSQL & " CODEREFPROD='" & Utility.ValidateString(Codice, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & " DESCREFPROD='" & Utility.ValidateString(Descrizione, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & " ETICHETTE= '" & Utility.ValidateString(Etichette, MatchType.NoSpeciale) & "',"
            objSQL = objSQL & " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.NoSpeciale) & "'"
            objSQL = objSQL & " WHERE CHIAVE=" & ChiaveReferenza

            Dim objCommand As New OdbcCommand(objSQL, DBdata, DBdataTran)
            objCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim retQuery As Integer = objCommand.ExecuteNonQuery
            ' A key that matches no row gives a count of 0 and fails, so updating a missing
            ' reference is reported as an error.
            If retQuery <> 1 Then
                Throw New Exception("er_ModificaReferenzeRigaProforma_" & ChiaveReferenza)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point: opens a connection and transaction, delegates the calculation and
    ''' commits only when it reports success.
    ''' </summary>
    Public Function CalcolaReferenzeRigaProforma(ByVal CodiceProdotto As String, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'apertura transazione
            DBdataTran = DBdata.BeginTransaction

            'richiamo la chiamata estesa
            Dim retBool As Boolean = CalcolaReferenzeRigaProforma(DBdata, DBdataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, CodiceElemento, DataValidita)
            If retBool = False Then
                Throw New Exception("er_CalcolaReferenzeRigaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection but starts and ends its own transaction, and does not
    ''' close the connection. If the connection already has a pending transaction, BeginTransaction
    ''' throws; that is caught, logged and returned as False.
    ''' </summary>
    Public Function CalcolaReferenzeRigaProforma(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction

            Dim retBool As Boolean = CalcolaReferenzeRigaProforma(DBdata, DBdataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, CodiceElemento, DataValidita)
            If retBool = False Then
                Throw New Exception("er_CalcolaReferenzeRigaProforma")
            End If

            'Committo la transazione
            DBdataTran.Commit()

            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the element record for CodiceElemento without addresses and with every optional flag
    ''' False. A blank code aborts; otherwise the work goes to the overload that takes the loaded
    ''' record, in the same transaction.
    ''' </summary>
    Public Function CalcolaReferenzeRigaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Try
            Dim DllEnt As New FunzioniElementi(Login)
            Dim objEnti As FunzioniElementi.AnagraficaElementi = DllEnt.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (objEnti.Codice & "").Trim = "" Then Throw New Exception("er_objEnti_" & CodiceElemento)

            ' A False from the record-based overload is turned into an exception, so the failure
            ' is logged here and reported as False to the caller.
            If CalcolaReferenzeRigaProforma(DBdata, DBdataTran, CodiceProdotto, ChiaveFattura, ChiaveRigaFattura, objEnti, DataValidita) = False Then Throw New Exception("er_calcRef_" & ChiaveRigaFattura)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
