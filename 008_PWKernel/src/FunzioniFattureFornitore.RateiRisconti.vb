' Reads, inserts, replaces and deletes the accrual and deferral rows of supplier invoices in table
' dt_fatfor_ratris, filtered on the company held in Login. Most operations come in two or three
' overloads. One opens its own connection from Login.DBAziendaString, and for writes its own
' transaction, which it commits or rolls back; the others take an open connection and an optional
' transaction so a caller can group several steps in one unit of work. Each row read is mapped to
' a RateoRiscontoFatFor by RiempiStrutturaRateoRiscontoFatFor. Failures are logged with
' Utility.LogRecord and turned into sentinel returns (Nothing, -1, False, stResult.Errore) instead
' of being rethrown.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "RATEI E RISCONTI"

    ''' <summary>
    ''' Recupera la struttura completa del rateo risconto da DT_FATFOR_RATRIS
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RateoRiscontoFatFor
        ' Returns one row by key. When no row matches, the caller gets the empty structure built
        ' on the next line.
        Try
            Dim Risultato As RateoRiscontoFatFor = New RateoRiscontoFatFor

            ' The DITTA filter matches rows of the logged-in company and also rows with no company
            ' set, so shared rows are returned too.
            Dim SQLQuery As String = "SELECT * FROM dt_fatfor_ratris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim DBcommand As OdbcCommand = Nothing
            ' Without a transaction the command runs outside one. With a transaction, it must
            ' belong to DBdata.
            If DBdataTran Is Nothing Then
                DBcommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBcommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position to the ? markers, so only their order matters, not
            ' the name. Appending "" turns a Nothing company into an empty string.
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBAdapter As New OdbcDataAdapter(DBcommand)
            Dim TabellaRisultati As New DataTable
            DBAdapter.Fill(TabellaRisultati)
            ' Each row overwrites Risultato, so if more than one row matched, the last one read is
            ' returned.
            For Each R As DataRow In TabellaRisultati.Rows
                Risultato = RiempiStrutturaRateoRiscontoFatFor(R)
            Next

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error an empty structure is returned, as in the not-found case, so the result
            ' alone does not tell the two apart.
            Return New RateoRiscontoFatFor
        End Try
    End Function

    ''' <summary>
    ''' Recupera i dati dei ratei e risconti associati ad una fattura
    ''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByVal KFatt As Integer) As ArrayList
        ' Opens and owns its connection. The Finally block closes it on both the success and the
        ' error path.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaListaRateiRiscontiDaKFatt(DBData, KFatt)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction.
    ''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByRef DBdata As OdbcConnection, ByVal KFatt As Integer) As ArrayList
        Try
            Return RecuperaListaRateiRiscontiDaKFatt(DBdata, Nothing, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer) As ArrayList
        Try
            Dim Risultato As New ArrayList

            ' Same company filter as above, keyed on the invoice instead of the row key.
            Dim SQLQuery As String = "SELECT * FROM dt_fatfor_ratris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND KFATTURA=" & KFatt
            Dim DBcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBcommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBAdapter As New OdbcDataAdapter(DBcommand)
            Dim TabellaRisultati As New DataTable
            DBAdapter.Fill(TabellaRisultati)
            For Each R As DataRow In TabellaRisultati.Rows
                ' One element per row, in whatever order the database returns them, since there is
                ' no ORDER BY.
                Risultato.Add(RiempiStrutturaRateoRiscontoFatFor(R))
            Next

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals an error, while an empty list means the invoice has no rows.
            ' EliminaRateoRiscontroDaKFatt relies on this difference.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica esistenza ratei risconti agganciati ad una fattura
    ''' </summary>
    ''' <returns>0 se non ci è alcun rateo/risconto. 1 se ci sono ratei/riscontri. 2 altro errore</returns>
    Public Function VerificaPresenzaRatRisDaKfatt(ByVal KFatt As Integer) As stResult
        ' A failure to open the connection yields stResult.Errore.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return VerificaPresenzaRatRisDaKfatt(DBData, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function VerificaPresenzaRatRisDaKfatt(ByRef DBdata As OdbcConnection, ByVal KFatt As Integer) As stResult
        Try
            Return VerificaPresenzaRatRisDaKfatt(DBdata, Nothing, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Falso
        End Try
    End Function
    Public Function VerificaPresenzaRatRisDaKfatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer) As stResult
        Try
            ' Counts the invoice's rows. The company condition on DITTA comes from
            ' Utility.SQL_DittaStato.
            Dim SQLQuery As String = "SELECT COUNT(*) FROM dt_fatfor_ratris WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND KFATTURA=" & KFatt
            ' OdbcCommand accepts a Nothing transaction, so this works for the non-transactional
            ' overload too.
            Dim DBCommand As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Zero rows gives Falso and a positive count gives Vero. For example, an invoice with
            ' 3 rows yields Vero.
            If DBCommand.ExecuteScalar = 0 Then Return stResult.Falso
            If DBCommand.ExecuteScalar > 0 Then Return stResult.Vero
            Return stResult.Errore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo rateo o risconto
    ''' </summary>
    ''' <returns>Numero di rateo/risconto creato in caso di riuscita. -1 in caso di errore.</returns>
    Public Function InserisciRateoRiscontoFattFor(ByVal KFatt As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Integer
        ' Runs the insert in a transaction of its own. Any result that is not positive is rolled
        ' back and reported as -1.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Risultato As Integer = InserisciRateoRiscontoFattFor(DBData, DBDataTran, KFatt, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVa, Descrizione, UsaAnalitica)
            ' The inner overload returns -1 on error, or 0 when the new key cannot be read back.
            ' Both count as failure here.
            If Not Risultato > 0 Then Throw New Exception("er_InserisciRateoRiscontoFattFor_" & KFatt)

            DBDataTran.Commit()
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Expects an open connection and a transaction. It commits nothing itself, so undoing a failed
    ''' insert is left to the caller's transaction.
    ''' </summary>
    Public Function InserisciRateoRiscontoFattFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Integer
        Try
            'Controlli preliminari
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' INUSE is set to 0 and PRGINUSE and STATO to empty strings. USERINUSE receives the
            ' session ID, which is later used to find the new key.
            Dim SQLQuery As String = "INSERT INTO dt_fatfor_ratris (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KFATTURA,TIPO,CONTO,DATAINICOMP,DATAFINECOMP,VALUTA,CAMBIO,IMPORTO,IMPORTOVA,DESCRIZIONE,ANALITICA)"
            SQLQuery &= " VALUES(0,?,'',"
            SQLQuery &= "CURRENT_TIMESTAMP,?,?,"
            ' The company is written as a literal after passing through Utility.ValidateString
            ' with MatchType.NoPunctuation, like the other text values below.
            SQLQuery &= "'" & Utility.ValidateString(Login.Azienda, MatchType.NoPunctuation) & "','',"
            ' The new key is computed inside the statement as the highest existing CHIAVE plus
            ' one, or 1 when the table is empty. For example, a maximum of 41 gives 42.
            SQLQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_ratris AS NEWK),"
            SQLQuery &= "" & KFatt & ","
            ' The enum is concatenated as its underlying numeric value.
            SQLQuery &= "" & Tipo & ","
            SQLQuery &= "'" & Utility.ValidateString(Conto, MatchType.NoPunctuation) & "',"
            SQLQuery &= "" & DataIniComp & ","
            SQLQuery &= "" & DataFineComp & ","
            SQLQuery &= "'" & Utility.ValidateString(Valuta, MatchType.NoPunctuation) & "',"
            ' The exchange rate is rounded to 6 decimals and the amounts to 2. Commas are replaced
            ' with dots so the literal reads as a decimal in SQL under a culture such as Italian:
            ' 1234.5678 rounds to 1234.57, which prints as "1234,57" and becomes "1234.57".
            SQLQuery &= "" & Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLQuery &= "" & Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLQuery &= "" & Round(ImportoVa, 2).ToString.Replace(",", ".") & ","
            SQLQuery &= "'" & Utility.ValidateString(Descrizione, MatchType.NoPunctuation) & "',"
            ' The flag is stored as an integer via Utility.Convert_BooleanToInt.
            SQLQuery &= Utility.Convert_BooleanToInt(UsaAnalitica) & ")"

            Dim DBCommand As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' These three values fill the three ? markers in order: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA. Reordering them would swap the columns they land in.
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one affected row is required.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRateoRiscontoFattFor_" & KFatt)

            'Recupero la chiave inserita
            Dim Chiave As Integer = 0
            ' Reads back the key as the highest CHIAVE tagged with this session's USERINUSE.
            ' Running inside the same transaction makes the just-inserted row visible.
            SQLQuery = "SELECT MAX(CHIAVE) FROM dt_fatfor_ratris WHERE USERINUSE=?"
            DBCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' Appending "" turns a Nothing or DBNull result into an empty string, which leaves
            ' Chiave at 0 and makes the wrapper treat the insert as failed.
            Dim LastID As String = DBCommand.ExecuteScalar & ""
            If Not LastID = "" Then Chiave = Integer.Parse(LastID)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica un rateo o risconto 
    ''' </summary>
    Public Function ModificaRateoRiscontoFattFor(ByVal KFattura As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Boolean
        ' Runs the whole replacement in one transaction, so the deletion and the insert are
        ' committed together or rolled back together.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaRateoRiscontoFattFor(DBData, DBDataTran, KFattura, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVa, Descrizione, UsaAnalitica) Then Throw New Exception("er_ModificaRateoRiscontoFattFor_" & KFattura)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Replaces all rows of the invoice with a single new one: first every existing row is deleted,
    ''' then one is inserted.
    ''' </summary>
    Public Function ModificaRateoRiscontoFattFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Boolean
        Try
            'Elimino tutti i ratei e risconti agganciati alla fattura
            Dim Lista As ArrayList = RecuperaListaRateiRiscontiDaKFatt(DBdata, DBdataTran, KFattura)
            ' Deletion must succeed before inserting; otherwise the new row would be added beside
            ' the old ones.
            If Not EliminaRateoRiscontroDaKFatt(DBdata, DBdataTran, KFattura) Then Throw New Exception("er_EliminaRateoRiscontroDaKFatt_" & KFattura)

            'Inserisco i ratei risconti
            Dim ret As Integer = InserisciRateoRiscontoFattFor(DBdata, DBdataTran, KFattura, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVa, Descrizione, UsaAnalitica)
            ' On any failure False is returned. With a caller-supplied transaction, rolling back
            ' is the caller's task.
            If Not ret > 0 Then Throw New Exception("er_InserisciRateoRiscontoFattFor_" & KFattura)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un rateo o risconto dal database
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByVal Chiave As Integer) As Boolean
        ' Transaction wrapper around the keyed deletion below.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaRateoRiscontro(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRateoRiscontro_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by key through Utility.DeleteRecord. Only a negative result counts as
    ''' failure; zero or more is accepted.
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Filtri As New Specialized.StringCollection
            ' For key 42 the filter is "CHIAVE=42".
            Filtri.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_ratris", Filtri) < 0 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina tutti i ratei e risconti associati ad una fattura
    ''' </summary>
    Public Function EliminaRateoRiscontroDaKFatt(ByVal KFatt As Integer) As Boolean
        ' Transaction wrapper around the per-invoice deletion below.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaRateoRiscontroDaKFatt(DBData, DBDataTran, KFatt) Then Throw New Exception("er_EliminaRateoRiscontroKFatt_" & KFatt)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaRateoRiscontroDaKFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer) As Boolean
        Try
            ' Reads the invoice's rows in the same transaction, then deletes them one by one by
            ' key through EliminaRateoRiscontro.
            Dim Lista As ArrayList = RecuperaListaRateiRiscontiDaKFatt(DBdata, DBdataTran, KFatt)
            ' A Nothing list means the read failed, so the method stops. An empty list skips the
            ' loop and returns True.
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaRateiRiscontiDaKFatt_" & KFatt)
            If Not Lista Is Nothing AndAlso Lista.Count > 0 Then
                For Each R As RateoRiscontoFatFor In Lista
                    ' The first failed deletion ends the loop. Rows already deleted stay deleted
                    ' until the caller rolls back its transaction.
                    If Not EliminaRateoRiscontro(DBdata, DBdataTran, R.Chiave) Then Throw New Exception("er_EliminaRateoRiscontro_" & R.Chiave)
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the invoice header by key on the write connection and transaction, then hands it and
    ''' the order key to the overload that takes a header. DBdataRead is passed through unchanged.
    ''' </summary>
    Public Function CalcolaRatRisDaOrdine(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal KOrdine As Integer) As Boolean
        Try
            Dim Testata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBData, DBDataTran, ChiaveFattura)
            ' A header whose key is not positive is treated as not found, and the method returns
            ' False.
            If Not Testata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)

            Return CalcolaRatRisDaOrdine(DBdataRead, DBData, DBDataTran, Testata, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
