' Maintains the daily production load rows of table dt_ordprz_prog_gg: it inserts them, deletes
' them by row, programme, fase or ordine, adds time and quantity to a row, and rebuilds all rows
' of a production programme. Most operations come in pairs: the overload without a connection
' opens one on Login.DBAziendaString, starts a transaction, calls the overload taking connection
' and transaction, and commits or rolls back. The inner overloads log any exception and return
' False or 0 instead of throwing, so every caller checks the result and raises its own exception
' to abort. RicalcolaCaricoProduzioneProgramma chains them: it deletes old rows, writes 'OR' rows
' from recorded production, spreads the remaining quantity over calendar working days as 'OP'
' rows, then asks for the fase's 'OL' rows to be recalculated.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniOrdiniProduzione
    ''' <summary>
    ''' Inserisce una nuova riga di carico lavoro
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="TipoRiga"></param>
    ''' <param name="Data">Data della riga</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di produzione</param>
    ''' <param name="ChiaveFase">Chiave della fase dell'ordine di produzione</param>
    ''' <param name="ChiaveProgramma">Chiave della riga del programma di produzione</param>
    ''' <param name="CodiceProdotto">Codice prodotto dell'ordine</param>
    ''' <param name="UM">Unità di misura</param>
    ''' <param name="Quantita">Quantità prevista nella riga programmata</param>
    ''' <param name="TempoTotale">Tempo previsto nella riga programmata</param>
    ''' <returns>Chiave riga creata oppure 0 se c'è stato qualche errore</returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function InserisciCaricoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoRiga As TipoRigaCaricoProduzione, ByVal Data As Integer, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveProgramma As Integer, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal TempoTotale As Decimal, ByVal Impianto As String, ByVal LineaProduzione As String, ByVal Reparto As String) As Integer
        ' Runs entirely on the caller's connection and transaction, so both the key lookup and the
        ' insert belong to that transaction.
        Try
            Dim ChiaveRiga As Integer = 1
            Dim SQLCommand = "SELECT MAX(CHIAVE) FROM dt_ordprz_prog_gg"
            Dim DBCommand As New OdbcCommand(SQLCommand, DBdata, DBdataTran)
            ' The new key is the table maximum plus one. On an empty table MAX returns a null,
            ' which the & "" concatenation turns into "", so the key stays 1. Example: a maximum
            ' of 41 gives key 42.
            Dim Result As String = DBCommand.ExecuteScalar & ""
            If Result <> "" Then
                ChiaveRiga = Integer.Parse(Result) + 1
            End If

            ' New rows start with INUSE 0, empty USERINUSE, PRGINUSE and STATO, and PWDATA set by
            ' the database clock.
            SQLCommand = "INSERT INTO dt_ordprz_prog_gg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLCommand += "TIPORIGA,DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CODICEPRODOTTO,UM,QUANTITA,TEMPOTOTALE,IMPIANTO,LINEAPRODUZIONE,REPARTO)"
            SQLCommand += " VALUES(0,'','',"
            ' The two ? markers are ODBC positional parameters. They are bound in the order they
            ' are added at the end of the method, user first and then program, and the @ names
            ' given there play no part in the binding.
            SQLCommand += "CURRENT_TIMESTAMP,?,?,"
            SQLCommand += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "','',"
            SQLCommand += ChiaveRiga & ","

            ' Maps the row type to the two-letter code stored in TIPORIGA. The delete methods
            ' below filter on these codes ('OL' alone, or 'OL' with 'OP'), so they must stay in
            ' step with this mapping. A value outside these four appends nothing, leaving the
            ' VALUES list one item short, so the statement fails and the method returns 0.
            Select Case TipoRiga
                Case TipoRigaCaricoProduzione.OridineProduzioneRilevato
                    SQLCommand += "'OR',"
                Case TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
                    SQLCommand += "'OP',"
                Case TipoRigaCaricoProduzione.OridineProduzionePrevisione
                    SQLCommand += "'OL',"
                Case TipoRigaCaricoProduzione.PropostaProduzione
                    SQLCommand += "'PP',"
            End Select

            ' Numeric values are written unquoted. Data is the integer date that callers build in
            ' yyyyMMdd form.
            SQLCommand += Data & ","
            SQLCommand += ChiaveOrdine & ","
            SQLCommand += ChiaveFase & ","
            SQLCommand += ChiaveProgramma & ","
            SQLCommand += "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "',"
            SQLCommand += "'" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "',"
            ' Quantity is rounded to 6 decimals and time to 8. Replace turns a comma decimal
            ' separator produced by the current culture into the dot that SQL expects, so 12,5
            ' becomes 12.5.
            SQLCommand += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLCommand += Math.Round(TempoTotale, 8).ToString.Replace(",", ".") & ","
            SQLCommand += "'" & Utility.ValidateString(Impianto, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "',"
            SQLCommand += "'" & Utility.ValidateString(LineaProduzione, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "',"
            SQLCommand += "'" & Utility.ValidateString(Reparto, TelnoVan.TelnoVan.MatchType.LettereNumeriSpazio) & "')"

            DBCommand = New OdbcCommand(SQLCommand, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one affected row counts as success. Any other count raises an exception,
            ' which the catch below turns into a return value of 0.
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_InserisciRigaLiberaOrdineAcquisto_Dati")
            End If

            ' Returns the generated key. Callers treat any value <= 0 as failure.
            Return ChiaveRiga
        Catch ex As Exception
            ' Failures are logged against Login.Utente and never rethrown. Aborting the shared
            ' transaction is the caller's job.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzione(ByVal ChiaveRiga As Integer) As Boolean
        ' Owns its own connection and transaction, so the deletion is committed on its own. It
        ' must not be used when the work should share a caller's transaction; use the overload
        ' that takes the connection instead.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False. Converting that into an
            ' exception is what routes control to the rollback in the catch block.
            If Not EliminaCaricoProduzione(DBData, DBDataTran, ChiaveRiga) Then
                Throw New Exception("er_EliminaCaricoProduzione")
            End If

            ' Commits and closes on success. The Finally block closes the connection only if it is
            ' still open after a failure.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim WhereCondition As New StringCollection
            ' The single condition selects the row by its key.
            WhereCondition.Add("CHIAVE=" & ChiaveRiga)

            ' Only a result of exactly 1 from Utility.DeleteRecord counts as success, so a key
            ' that matches no row makes this method return False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog_gg", WhereCondition, True) = 1 Then
            Else
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe del carico lavoro del programma produzione indicato
    ''' </summary>
    ''' <param name="ChiaveProgramma"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzioneDaProgramma(ByVal ChiaveProgramma As Integer) As Boolean
        ' Follows the same open, transact, delegate, commit or rollback pattern as the single-row
        ' wrapper, applied to every row of one programme.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaCaricoProduzioneDaProgramma(DBData, DBDataTran, ChiaveProgramma) Then
                Throw New Exception("er_EliminaCaricoProduzioneDaProgramma")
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe del carico lavoro del programma produzione indicato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveProgramma"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Created 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzioneDaProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As Boolean
        Try
            Dim WhereCondition As New StringCollection
            ' Matches rows of any TIPORIGA that belong to the programme.
            WhereCondition.Add("CHIAVEPROGRAMMA=" & ChiaveProgramma)

            ' Any result >= 0 is accepted, so a programme with no load rows still succeeds. Only a
            ' negative result is treated as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog_gg", WhereCondition, True) >= 0 Then
            Else
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto per la fase dell'ordine di produzione
    ''' </summary>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoFase(ByVal ChiaveFase As Integer) As Boolean
        ' Standalone transactional wrapper around the per-fase deletion of forecast rows.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaCaricoProduzionePrevistoFase(DBData, DBDataTran, ChiaveFase) Then
                Throw New Exception("er_EliminaCaricoProduzionePrevistoFase")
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto per la fase dell'ordine di produzione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As Boolean
        Try
            Dim WhereCondition As New StringCollection
            ' Restricts the deletion to 'OL' rows of the fase. 'OR' and 'OP' rows of the same fase
            ' are kept.
            WhereCondition.Add("TIPORIGA='OL'")
            WhereCondition.Add("CHIAVEFASE=" & ChiaveFase)

            ' Zero deleted rows is accepted as success.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog_gg", WhereCondition, True) >= 0 Then
            Else
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto e programmato per la fase specificata
    ''' </summary>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoProgrFaseProd(ByVal ChiaveFase As Integer) As Boolean
        ' Standalone transactional wrapper around the deletion of a fase's 'OL' and 'OP' rows.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaCaricoProduzionePrevistoProgrFaseProd(DBData, DBDataTran, ChiaveFase) Then
                Throw New Exception("er_EliminaCaricoProduzionePrevistoProgrFaseProd")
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto e programmato per la fase specificata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFase"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoProgrFaseProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As Boolean
        Try
            Dim WhereCondition As New StringCollection
            ' The alternative is wrapped in parentheses so it stays grouped as one condition next
            ' to the CHIAVEFASE condition. Rows of type 'OR' for the fase survive.
            WhereCondition.Add("(TIPORIGA='OL' OR TIPORIGA='OP')")
            WhereCondition.Add("CHIAVEFASE=" & ChiaveFase)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog_gg", WhereCondition, True) >= 0 Then
            Else
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto e programmato per l'ordine di produzione specificata
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoProgrOrdineProd(ByVal ChiaveOrdine As Integer) As Boolean
        ' Standalone transactional wrapper around the deletion of an ordine's 'OL' and 'OP' rows.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaCaricoProduzionePrevistoProgrOrdineProd(DBData, DBDataTran, ChiaveOrdine) Then
                Throw New Exception("er_EliminaCaricoProduzionePrevistoProgrOrdineProd")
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di carico lavoro previsto e programmato per l'ordine di produzione specificata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function EliminaCaricoProduzionePrevistoProgrOrdineProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim WhereCondition As New StringCollection
            ' Same type filter as the per-fase version, but applied across every fase of the
            ' ordine through CHIAVEORDINE.
            WhereCondition.Add("(TIPORIGA='OL' OR TIPORIGA='OP')")
            WhereCondition.Add("CHIAVEORDINE=" & ChiaveOrdine)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prog_gg", WhereCondition, True) >= 0 Then
            Else
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica la qunatita e il tempo della riga del carico produzione
    ''' </summary>
    ''' <param name="ChiaveCarico">Chiave riga del carico produzione</param>
    ''' <param name="TempoDaSommare">Tempo da aggiungere al tempo della riga</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function ModificaTempoCaricoProduzione(ByVal ChiaveCarico As Integer, ByVal TempoDaSommare As Decimal, ByVal QuantitaDaSommare As Decimal) As Boolean
        ' Standalone transactional wrapper around the increment of a row's time and quantity.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaTempoCaricoProduzione(DBData, DBDataTran, ChiaveCarico, TempoDaSommare, QuantitaDaSommare) Then
                Throw New Exception("er_ModificaTempoCaricoProduzione")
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica la qunatita e il tempo della riga del carico produzione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveCarico">Chiave riga del carico produzione</param>
    ''' <param name="TempoDaSommare">Tempo da aggiungere al tempo della riga</param>
    ''' <param name="QuantitaDaSommare"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function ModificaTempoCaricoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCarico As Integer, ByVal TempoDaSommare As Decimal, ByVal QuantitaDaSommare As Decimal) As Boolean
        Try
            ' Adds to the stored values instead of replacing them, and restamps PWDATA, PWUTENTE
            ' and PWPROGRAMMA. Example: a row holding 6.5 hours and 300 units, given 1.25 and 25,
            ' ends with 7.75 hours and 325 units. Negative arguments subtract.
            Dim SQLCommand As String = "UPDATE dt_ordprz_prog_gg"
            SQLCommand += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The two ? markers bind positionally to the user and program parameters, in the order
            ' they are added below.
            SQLCommand += " PWUTENTE=?,"
            SQLCommand += " PWPROGRAMMA=?,"
            SQLCommand += " TEMPOTOTALE=TEMPOTOTALE+" & Math.Round(TempoDaSommare, 8).ToString.Replace(",", ".") & ","
            SQLCommand += " QUANTITA=QUANTITA+" & Math.Round(QuantitaDaSommare, 6).ToString.Replace(",", ".")
            SQLCommand += " WHERE CHIAVE=" & ChiaveCarico
            Dim OdbcComm As New OdbcCommand(SQLCommand, DBdata, DBdataTran)
            OdbcComm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            OdbcComm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must be updated, so a key that matches no row makes the method
            ' return False.
            If OdbcComm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_ordiniproduzione_programma_gg")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il carico lavoro del programma indicato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveProgramma">Chiave del programma di produzione</param>
    ''' <param name="NuovoImpianto">Se indicato sostituisce appiò l'impianto programmato nel programma origine.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function RicalcolaCaricoProduzioneProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, Optional ByVal NuovoImpianto As String = "") As Boolean
        Try
            ' A loaded programme with Chiave <= 0 is treated as not found.
            Dim ProgrammaOrigine As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgrammaOrigine.Chiave <= 0 Then
                Throw New Exception("er_ProgrammaOrigine_" & ChiaveProgramma)
            End If

            If Not RicalcolaCaricoProduzioneProgramma(DBdata, DBdataTran, ProgrammaOrigine, NuovoImpianto) Then
                Throw New Exception("er_RicalcolaCaricoProduzioneProgramma")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il carico lavoro del programma indicato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ProgrammaOrigine">Programma da usare per generare il renb il renb</param>
    ''' <param name="NuovoImpianto">Se indicato sostituisce appiò l'impianto programmato nel programma origine.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function RicalcolaCaricoProduzioneProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ProgrammaOrigine As ProgrammaProduzione, Optional ByVal NuovoImpianto As String = "") As Boolean
        Try
            ' The replacement Impianto is trimmed. When it is empty, the programme's own Impianto
            ' is used. NewImpianto is used only for the calendar lookup and for the 'OP' rows;
            ' 'OR' rows keep the programme's Impianto.
            Dim NewImpianto As String = (NuovoImpianto & "").Trim
            If (NewImpianto & "").Trim = "" Then NewImpianto = (ProgrammaOrigine.Impianto & "").Trim

            ' Old rows are removed only when the programme itself has an Impianto. All rows of the
            ' programme go first, then the fase's 'OL' rows, which are rebuilt at the end of this
            ' method.
            If (ProgrammaOrigine.Impianto & "").Trim <> "" Then
                'Elimino il carico previsto del programma
                If Not EliminaCaricoProduzioneDaProgramma(DBdata, DBdataTran, ProgrammaOrigine.Chiave) Then
                    Throw New Exception("er_EliminaCaricoProduzioneDaProgramma")
                End If

                'Elimino il carico previsto dell'ordine di produzione
                If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase) Then
                    Throw New Exception("er_EliminaCaricoProduzionePrevistoOrdine")
                End If
            End If

            ' When neither the argument nor the programme supplies an Impianto, no rows are
            ' generated and the method still returns True.
            If (NewImpianto & "").Trim <> "" Then
                Dim FaseOrdineProduzione As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase)
                If FaseOrdineProduzione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaFasediProduzione")
                End If

                ' Running totals over all recorded days: total quantity and hours, the latest
                ' start date as a yyyyMMdd integer, and the hours of the last grouped row read.
                Dim QtaRilevata As Decimal = 0
                Dim TempoRilevato As Decimal = 0
                Dim DataUltimaQuantita As Integer = 0
                Dim TempoUltimaQuantita As Decimal = 0
                ' Takes only recordings that have an end time. They are grouped by start date and
                ' end date, with hours computed as TOTALEORE minus TOTOREPAUSAOR. A recording that
                ' crosses midnight forms its own group, separate from same-day ones. The ordering
                ' makes the last row the one with the latest start.
                Dim SQLCommand As String = "SELECT " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & " AS DATAINIZIO," & Utility.SQL_DateTimeToDate("DATAORAFINE") & " AS DATAFINE,SUM(QUANTITA) AS QUANTITA,SUM(TOTALEORE-TOTOREPAUSAOR) AS TOTORE FROM dt_ordprz_ril"
                SQLCommand &= " WHERE CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave
                SQLCommand &= " AND DATAORAFINE IS NOT NULL"
                SQLCommand &= " GROUP BY " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & "," & Utility.SQL_DateTimeToDate("DATAORAFINE")
                SQLCommand &= " ORDER BY " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & "," & Utility.SQL_DateTimeToDate("DATAORAFINE")
                Dim CMD As New OdbcCommand(SQLCommand, DBdata, DBdataTran)
                Dim DBTable As New OdbcDataAdapter(CMD)
                Dim ProductionTable As New DataTable
                DBTable.Fill(ProductionTable)
                For Each ProductionRow As DataRow In ProductionTable.Rows
                    Dim QtaRilevataOggi As Decimal = ProductionRow.Item("QUANTITA")
                    QtaRilevata += QtaRilevataOggi

                    Dim TempoRilevatoOggi As Decimal = ProductionRow.Item("TOTORE")
                    TempoRilevato += TempoRilevatoOggi
                    ' Overwritten on every row, so after the loop it holds the hours of the last
                    ' group in the sort order. That value is later subtracted from the calendar
                    ' hours of the last recorded day.
                    TempoUltimaQuantita = TempoRilevatoOggi
                    ' The date returned by the database is parsed and reformatted as yyyyMMdd into
                    ' an integer. Integer comparison then follows calendar order, matching the
                    ' DATA values used elsewhere.
                    Dim DataRilevataOggi As Integer = Integer.Parse(DateTime.Parse(ProductionRow.Item("DATAINIZIO")).ToString("yyyyMMdd"))
                    If DataRilevataOggi > DataUltimaQuantita Then DataUltimaQuantita = DataRilevataOggi

                    ' Writes one 'OR' row per group, holding that group's quantity and net hours
                    ' on the start date.
                    Dim NewChiaveCaricoRilevato As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OridineProduzioneRilevato, DataRilevataOggi, ProgrammaOrigine.ChiaveOrdine, ProgrammaOrigine.ChiaveFase, ProgrammaOrigine.Chiave, ProgrammaOrigine.CodiceProdotto, ProgrammaOrigine.UM, QtaRilevataOggi, TempoRilevatoOggi, ProgrammaOrigine.Impianto, ProgrammaOrigine.LineaProduzione, ProgrammaOrigine.Reparto)
                    If NewChiaveCaricoRilevato <= 0 Then
                        Throw New Exception("er_InserisciCaricoProduzione")
                    End If
                Next

                ' Forward scheduling happens only when the fase is not FinitoConfermato and its
                ' ordered quantity exceeds what has already been produced.
                If FaseOrdineProduzione.StatoFase <> StatoOrdineProduzione.FinitoConfermato AndAlso FaseOrdineProduzione.Quantita > FaseOrdineProduzione.QuantitaProdotta Then
                    ' Quantity still to schedule for this programme. Example: a programme of 1000
                    ' with 400 recorded leaves 600.
                    Dim QtaDaProgrammare As Decimal = ProgrammaOrigine.Quantita - QtaRilevata
                    ' A confirmed-finished programme, or one whose quantity is already covered by
                    ' recordings, gets no 'OP' rows. The forecast step below can still run.
                    If ProgrammaOrigine.StatoProgramma <> StatoOrdineProduzione.FinitoConfermato AndAlso QtaDaProgrammare > 0 Then
                        Dim NewChiaveCaricoProgr As Integer = 0
                        Dim TempoUnitario As Decimal = 0
                        Dim QtaGiornalieraProgr As Decimal = 0
                        ' QtaGiornalieraProgr is an output rate in units per hour, and
                        ' TempoUnitario is the hours needed for the remaining quantity. The
                        ' observed rate is preferred. Example: 400 units in 8 hours gives 50 per
                        ' hour, so 600 units need 12 hours.
                        If QtaRilevata > 0 AndAlso TempoRilevato > 0 Then
                            QtaGiornalieraProgr = QtaRilevata / TempoRilevato
                            TempoUnitario = QtaDaProgrammare / QtaGiornalieraProgr
                        ElseIf FaseOrdineProduzione.TempoMacchinaPrev + FaseOrdineProduzione.TempoManodoperaPrev > 0 Then
                            QtaGiornalieraProgr = FaseOrdineProduzione.Quantita / (FaseOrdineProduzione.TempoMacchinaPrev + FaseOrdineProduzione.TempoManodoperaPrev - FaseOrdineProduzione.TempoSovrapposizionePrev)
                            TempoUnitario = QtaDaProgrammare / QtaGiornalieraProgr
                        End If

                        ' Reads working days ('L') with positive hours for NewImpianto, in date
                        ' order. The two lower bounds mean scheduling starts at the later of the
                        ' programme start and the last recorded day.
                        SQLCommand = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0"
                        SQLCommand &= " AND DATA>='" & ProgrammaOrigine.DataInizio.ToString("yyyyMMdd") & "'"
                        SQLCommand &= " AND DATA>='" & DataUltimaQuantita & "'"
                        SQLCommand &= " ORDER BY DATA"
                        CMD = New OdbcCommand(SQLCommand, DBdata, DBdataTran)
                        CMD.Parameters.AddWithValue("@IMPIANTO", NewImpianto & "")
                        DBTable = New OdbcDataAdapter(CMD)
                        Dim CalendartTable As New DataTable
                        DBTable.Fill(CalendartTable)
                        For Each CalendarRow As DataRow In CalendartTable.Rows
                            Dim OreLavorative As Decimal = CalendarRow.Item("ORELAVORATIVE")
                            ' On the last recorded day, the hours already spent by that recording
                            ' are taken off the day's capacity. Example: 8 calendar hours with 3
                            ' recorded leaves 5.
                            If DataUltimaQuantita = CalendarRow.Item("DATA") Then OreLavorative -= TempoUltimaQuantita
                            ' Each day is filled up to its available hours until the required time
                            ' is used up. Example: 12 hours over 8-hour days gives 8 on the first
                            ' day and 4 on the second.
                            If OreLavorative > 0 AndAlso TempoUnitario > 0 Then
                                Dim TempoProgrammatoUnitario As Decimal = 0
                                If TempoUnitario > OreLavorative Then
                                    TempoProgrammatoUnitario = OreLavorative
                                    TempoUnitario -= OreLavorative
                                Else
                                    TempoProgrammatoUnitario = TempoUnitario
                                    TempoUnitario = 0
                                End If

                                ' The day's quantity is its hours times the rate, rounded to whole
                                ' units, for instance 8 × 50 = 400. Once it reaches the quantity
                                ' left, the row takes exactly the remainder, so rounding
                                ' differences settle on the last day.
                                Dim QtaProgrammataUnitario As Decimal = Math.Round(TempoProgrammatoUnitario * QtaGiornalieraProgr, 0)
                                If QtaDaProgrammare > QtaProgrammataUnitario Then
                                    QtaDaProgrammare -= QtaProgrammataUnitario
                                Else
                                    QtaProgrammataUnitario = QtaDaProgrammare
                                    QtaDaProgrammare = 0
                                End If

                                NewChiaveCaricoProgr = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OrdineProduzioneProgrammato, CalendarRow.Item("DATA"), ProgrammaOrigine.ChiaveOrdine, ProgrammaOrigine.ChiaveFase, ProgrammaOrigine.Chiave, ProgrammaOrigine.CodiceProdotto, ProgrammaOrigine.UM, QtaProgrammataUnitario, TempoProgrammatoUnitario, NewImpianto, ProgrammaOrigine.LineaProduzione, ProgrammaOrigine.Reparto)
                                If NewChiaveCaricoProgr <= 0 Then
                                    Throw New Exception("er_InserisciCaricoProduzione")
                                End If
                            End If

                            ' Stops reading the calendar once the whole quantity has been placed.
                            If QtaDaProgrammare = 0 Then Exit For
                        Next

                        ' When the calendar runs out before the hours are used up, the leftover
                        ' hours and quantity are added to the last 'OP' row written. Example: 20
                        ' hours over two 8-hour days leaves 4 hours for that row. If no row was
                        ' written, the leftover is not recorded anywhere.
                        If TempoUnitario > 0 AndAlso NewChiaveCaricoProgr > 0 Then
                            If Not ModificaTempoCaricoProduzione(DBdata, DBdataTran, NewChiaveCaricoProgr, TempoUnitario, QtaDaProgrammare) Then
                                Throw New Exception("er_ModificaTempoCaricoProduzione")
                            End If
                        End If
                    End If

                    ' The forecast covers fase quantity not yet assigned to programmes, capped at
                    ' what is still to be produced. Example: fase 1000, programmed 700 and
                    ' produced 400 gives 300. With programmed 200 and produced 900, the 800 is
                    ' capped to 100.
                    If FaseOrdineProduzione.Quantita > FaseOrdineProduzione.QuantitaProgrammata Then
                        Dim QtaDaPrevedere As Decimal = FaseOrdineProduzione.Quantita - FaseOrdineProduzione.QuantitaProgrammata
                        If QtaDaPrevedere > FaseOrdineProduzione.Quantita - FaseOrdineProduzione.QuantitaProdotta Then QtaDaPrevedere = FaseOrdineProduzione.Quantita - FaseOrdineProduzione.QuantitaProdotta
                        ' Regenerates the fase's 'OL' rows over the fase's programmed start and
                        ' end dates, replacing those deleted at the top of this method.
                        If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, FaseOrdineProduzione, QtaDaPrevedere, FaseOrdineProduzione.DataInizioProgr, FaseOrdineProduzione.DataFineProgr) Then
                            Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il carico lavoro della fase ordine di produzione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFase">Chiave della fase ordine di produzione</param>
    ''' <param name="QuantitaApprovvigionamento">Qta da prevedere</param>
    ''' <param name="DataInizioFase">Data inizio fase</param>
    ''' <param name="DataFineFase">Data fine fase</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create 18-05-2017
    ''' </remarks>
    Public Function RicalcolaCaricoProduzionePrevistoFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer, ByVal QuantitaApprovvigionamento As Decimal, ByVal DataInizioFase As Integer, ByVal DataFineFase As Integer) As Boolean
        Try
            ' Loads the fase by key, treats Chiave <= 0 as not found, and delegates to the
            ' overload that takes the loaded fase.
            Dim FaseOrdineProduzione As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
            If FaseOrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If

            If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, FaseOrdineProduzione, QuantitaApprovvigionamento, DataInizioFase, DataFineFase) Then
                Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
