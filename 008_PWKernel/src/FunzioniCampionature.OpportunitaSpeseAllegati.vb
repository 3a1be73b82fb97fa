' Manages expense rows, edit locks and document attachments for opportunities stored in
' dt_camp_nopp and its child tables dt_camp_nopp_spi and dt_camp_nopp_all. Most operations come in
' pairs. A public overload opens a connection from Login.DBAziendaString, plus a transaction for
' writes, and calls the overload that takes an open connection; it commits only when that call
' returns True. The inner overloads never commit, so a caller can chain several of them inside one
' transaction. Failures are logged with Utility.LogRecord and reported as False, 0 or Nothing
' instead of being thrown. Attachment insertion also opens an archive connection, stores the file
' through FunzioniDocumentale, then writes the link row.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports System.IO

Imports FileManager.FileManager

Partial Public Class FunzioniCampionature

#Region "Gestione opportunità: Spese"

    ''' <summary>
    ''' Adds one expense row to dt_camp_nopp_spi inside the caller's transaction. COSTOTOTALE on the
    ''' opportunity is not refreshed here; AggiornaCostoTotaleOpportunita has to run afterwards for
    ''' the total to include the new row.
    ''' </summary>
    Public Function InserisciSpesaOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOpportunita As Integer, ByVal CodiceSpesa As String, ByVal Data As Integer, ByVal ValoreValuta As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal) As Boolean
        Try
            Dim comandoSQL As String

            comandoSQL = "INSERT INTO dt_camp_nopp_spi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEOPPORTUNITA,CODSPESA,DATA,VALOREVALUTA,VALUTA,CAMBIO,VALOREEURO)"
            comandoSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the INSERT as the highest CHIAVE in the whole table plus
            ' one, with 1 for an empty table. For example, a highest key of 41 gives 42. The key
            ' is not numbered per opportunity or per company.
            comandoSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_nopp_spi AS NEWK)," ' prelevo la chiave
            comandoSQL += ChiaveOpportunita & ","
            comandoSQL += "?,"
            comandoSQL += Data & ","
            ' Amounts are rounded to 6 decimals and any comma becomes a dot, so a culture with a
            ' comma decimal separator still produces a valid SQL literal. For example, 12,3456789
            ' is written as 12.345679.
            comandoSQL += Math.Round(ValoreValuta, 6).ToString.Replace(",", ".") & ","
            comandoSQL += "'" & Utility.ValidateString((Valuta & "").Trim, MatchType.Generic) & "',"
            comandoSQL += Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            comandoSQL += Math.Round(ValoreEuro, 6).ToString.Replace(",", ".")
            comandoSQL += ")"
            Dim newCommand As New OdbcCommand(comandoSQL, DBdata, DBdataTran)
            ' Only the expense code is bound as a parameter. ODBC matches "?" placeholders by
            ' position, so the name given here is not used for matching.
            newCommand.Parameters.AddWithValue("CODSPESA", CodiceSpesa & "")

            ' Any row count other than exactly one is turned into an exception and reported as
            ' False. Rolling back is left to the caller that owns the transaction.
            If newCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_InserisciSpesaInvestimento")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key arrives as a string and is converted with CInt. A non-numeric value throws, which
    ''' rolls back the transaction and returns False.
    ''' </summary>
    Public Function AggiornaCostoTotaleOpportunita(ByVal Chiaveopportunita As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If AggiornaCostoTotaleOpportunita(DBdata, DBdataTran, CInt(Chiaveopportunita)) = False Then Throw New Exception("Er_AggiornaCostoTotaleOpportunita_Chiaveopportunita" & Chiaveopportunita)

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recalculates COSTOTOTALE on the opportunity as the sum of VALOREEURO over its expense rows.
    ''' It also recalculates ROI from the opportunity's Pmv.
    ''' </summary>
    Public Function AggiornaCostoTotaleOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiaveopportunita As Integer) As Boolean
        Dim command As OdbcCommand

        Try
            Dim opportunita As Opportunita

            opportunita = RecuperaOpportunita(DBdata, DBdataTran, Chiaveopportunita)
            ' A retrieved opportunity whose Chiave is zero or less is treated as not found.
            If opportunita.Chiave <= 0 Then Throw New Exception("er_RecuperaOpportunita_" & Chiaveopportunita)

            Dim comandoSQL As String
            Dim CostoTotale As Decimal = 0
            comandoSQL = "SELECT SUM(VALOREEURO) AS VALORE FROM dt_camp_nopp_spi WHERE CHIAVEOPPORTUNITA=" & opportunita.Chiave
            command = New OdbcCommand(comandoSQL, DBdata, DBdataTran)
            ' SUM gives NULL when the opportunity has no expense rows. In that case CostoTotale
            ' stays 0, and COSTOTOTALE is written as 0.
            If command.ExecuteScalar() IsNot DBNull.Value Then CostoTotale = command.ExecuteScalar()

            comandoSQL = "UPDATE dt_camp_nopp  SET"
            comandoSQL += " PWDATA=CURRENT_TIMESTAMP,"
            comandoSQL += " PWUTENTE='" & Login.Utente & "',"
            comandoSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            comandoSQL += " COSTOTOTALE=" & Math.Round(CostoTotale, 6).ToString.Replace(",", ".")
            ' ROI is Pmv divided by the total cost, for example Pmv 1500 over a cost of 600 gives
            ' 2.5. When Pmv is not positive or the cost is zero, the ROI column is left untouched.
            If opportunita.Pmv > 0 AndAlso CostoTotale <> 0 Then comandoSQL += " ,ROI=" & Math.Round(opportunita.Pmv / CostoTotale, 6).ToString.Replace(",", ".")
            comandoSQL += " WHERE CHIAVE=" & opportunita.Chiave
            command = New OdbcCommand(comandoSQL, DBdata, DBdataTran)

            If command.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_AggiornaCostoTotale_Chiaveopportunita" & opportunita.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is passed ByRef. Setting it to Nothing after the rollback makes the
            ' wrapper's own Rollback check skip a second rollback on the same transaction.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
                DBdataTran = Nothing
            End If
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Deletes one expense row by its key in its own transaction. It does not recompute the
    ''' opportunity total.
    ''' </summary>
    Public Function EliminaSpesa(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaSpesa(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaSpesa_" & Chiave)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection

            Filtro.Add("CHIAVE=" & Chiave)

            ' The delete must affect exactly one row. A missing key, or a filter that matches more
            ' than one row, makes the call fail.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_nopp_spi", Filtro, True) <> 1 Then Throw New Exception("er_EliminaSpesa_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#Region "Gestione BloccoRecord/PassaggioStato opportunita"

    Public Function BloccaRecordopportunita(Chiaveopportunita As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If BloccaRecordopportunita(DBdata, DBdataTran, Chiaveopportunita) = False Then Throw New Exception("er_BloccaRecordopportunita")

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock on an opportunity row for the current session under the program name
    ''' GestioneCampionature. When the row is already locked, by this session or any other, no new
    ''' lock is taken and the call still returns True.
    ''' </summary>
    Public Function BloccaRecordopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiaveopportunita As Integer) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            Dim LockSuRecord As RecordLock

            Filtro.Add("CHIAVE=" & Chiaveopportunita)

            LockSuRecord = Utility.IsDBRecordLock(DBdata, DBdataTran, Filtro, "dt_camp_nopp", True)

            If LockSuRecord.isLock = False Then
                ' The locking call passes True in this position. The unlocking calls in
                ' SbloccaRecordopportunita and ImpostaModalitaSchedaopportunita pass False.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_nopp", Filtro, True, Login.SessionID, "GestioneCampionature", True) = False Then Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The literal "SessionID" is the default and acts as a marker meaning "use the current
    ''' session's ID". Any other value names the session whose locks are released.
    ''' </summary>
    Public Function SbloccaRecordopportunita(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If SbloccaRecordopportunita(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordopportunita")

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SbloccaRecordopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection

            ' With SbloccaInteroLogin set, the filter matches every USERINUSE value that starts
            ' with this login's ID, not just the current session. Otherwise it matches one exact
            ' session value.
            If SbloccaInteroLogin Then
                Filtro.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    Filtro.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' Single quotes in a session value passed in by the caller are doubled so they
                    ' stay inside the SQL literal.
                    Filtro.Add("USERINUSE='" & (SessionID & "").Replace("'", "''") & "'")
                End If
            End If
            ' Only locks taken under GestioneCampionature are released. Locks held by other
            ' programs on the same rows are not touched.
            Filtro.Add("PRGINUSE='GestioneCampionature'")

            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_nopp", Filtro, False, "SessionID", "GestioneCampionature", True) = False Then Throw New Exception("er_DBRecordLock")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The inner overload reports its own errors as 0 instead of throwing, so the transaction is
    ''' committed in that case too. The catch here only handles connection, transaction or commit
    ''' failures.
    ''' </summary>
    Public Function ImpostaModalitaSchedaopportunita(ByVal Chiaveopportunita As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim Modalita As ModalitaScheda

        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Modalita = ImpostaModalitaSchedaopportunita(DBdata, DBdataTran, Chiaveopportunita, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()

            DBdata.Close()

            Return Modalita

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the opportunity form opens in view or edit mode, taking or releasing the
    ''' lock as needed. RecordLock is filled with the lock state read before any change, so the
    ''' caller can see who held the lock. The requested mode is compared case-insensitively, and an
    ''' empty request keeps the current state.
    ''' </summary>
    Public Function ImpostaModalitaSchedaopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiaveopportunita As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim Filtro As New Specialized.StringCollection

            Filtro.Add("CHIAVE=" & Chiaveopportunita)

            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Filtro, "dt_camp_nopp", True)

            If RecordLock.isLock Then
                ' A lock held by another session always forces view mode, whatever mode was
                ' requested.
                If RecordLock.UserCode <> Login.SessionID Then Return ModalitaScheda.Visualizza

                ' When this session holds the lock and view is requested, the lock is released. If
                ' the release fails, the form stays in edit mode because the lock is still held.
                If ModalitaDaImpostare.ToLower = "visualizza" Then
                    ' This releases only this opportunity's lock held by this session under
                    ' GestioneCampionature.
                    If Utility.DBRecordLock(DBdata, DBdataTran, "dt_camp_nopp", New Specialized.StringCollection From {"CHIAVE=" & Chiaveopportunita, "USERINUSE='" & Login.SessionID & "'", "PRGINUSE='GestioneCampionature'"}, False, "SessionID", "GestioneCampionature", True) Then
                        Return ModalitaScheda.Visualizza
                    Else
                        Return ModalitaScheda.Modifica
                    End If
                Else
                    Return ModalitaScheda.Modifica
                End If
            Else
                ' When the row is unlocked, only an explicit edit request tries to take the lock.
                ' If locking fails, the form falls back to view mode.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordopportunita(DBdata, DBdataTran, Chiaveopportunita) Then
                        Return ModalitaScheda.Modifica
                    Else
                        Return ModalitaScheda.Visualizza
                    End If
                Else
                    Return ModalitaScheda.Visualizza
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region

#Region "Gestione opportunità: Allegati"

    ''' <summary>
    ''' Reads the row the enumerator is currently positioned on, so the caller must already have
    ''' called MoveNext. A value that cannot be converted to its field's type is logged and gives
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoOpportunita(ByVal RigheDati As IEnumerator(Of DataRow)) As AllegatoOpportunita
        Dim datoAllegatoOpportunita As AllegatoOpportunita

        Try
            datoAllegatoOpportunita = New AllegatoOpportunita()
            datoAllegatoOpportunita.Chiave = RigheDati.Current("CHIAVE")
            datoAllegatoOpportunita.Chiaveopportunita = RigheDati.Current("CHIAVEOPPORTUNITA")
            datoAllegatoOpportunita.CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO")
            datoAllegatoOpportunita.Descrizione = RigheDati.Current("DESCRIZIONE")
            datoAllegatoOpportunita.TipoDocumento = RigheDati.Current("TIPODOCUMENTO")

            Return datoAllegatoOpportunita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is a read only, so the connection is opened without a transaction and Nothing is passed
    ''' down as the transaction.
    ''' </summary>
    Public Function RecuperaAllegatoopportunita(ByVal Chiave As Integer) As AllegatoOpportunita
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim allegatoopportunita As AllegatoOpportunita

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            allegatoopportunita = RecuperaAllegatoopportunita(DBdata, DBdataTran, Chiave)

            DBdata.Close()

            Return allegatoopportunita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaAllegatoopportunita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoOpportunita
        Dim allegatoopportunita As AllegatoOpportunita

        Try
            allegatoopportunita = RecuperaAllegatoopportunita(DBdata, Nothing, Chiave)

            Return allegatoopportunita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single attachment by its own key. Unlike the list query below, it has no DITTA
    ''' filter.
    ''' </summary>
    Public Function RecuperaAllegatoopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoOpportunita
        Try
            Dim ElencoRSDBdata As IEnumerator(Of DataRow)
            Dim ComandoSQL As String
            Dim allegatoopportunita As AllegatoOpportunita

            ComandoSQL = "SELECT * FROM dt_camp_nopp_all WHERE CHIAVE=" & Chiave
            ElencoRSDBdata = Utility.GetIEnumerator(DBdata, DBdataTran, ComandoSQL, Nothing)
            If ElencoRSDBdata Is Nothing Then Throw New Exception("er_GetIEnumerator_" & ComandoSQL)

            allegatoopportunita = Nothing
            ' The loop keeps the last row read. No matching row leaves the result as Nothing.
            While ElencoRSDBdata.MoveNext
                allegatoopportunita = RiempiStrutturaAllegatoOpportunita(ElencoRSDBdata)
            End While

            Return allegatoopportunita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaAllegatiOpportunita(ByVal Chiaveopportunita As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoOpportunita)
        Dim DBdata As New OdbcConnection
        Dim elencoAllegati As List(Of AllegatoOpportunita)

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            elencoAllegati = RecuperaAllegatiOpportunita(DBdata, Chiaveopportunita, TipoDocumento)

            DBdata.Close()

            Return elencoAllegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Function RecuperaAllegatiOpportunita(ByRef DBdata As OdbcConnection, ByVal Chiaveopportunita As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoOpportunita)
        Try
            Dim elencoAllegati As List(Of AllegatoOpportunita)

            elencoAllegati = RecuperaAllegatiOpportunita(DBdata, Nothing, Chiaveopportunita, TipoDocumento)

            Return elencoAllegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists an opportunity's attachments for the current company. An optional document type
    ''' narrows the list.
    ''' </summary>
    Function RecuperaAllegatiOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiaveopportunita As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoOpportunita)
        Try
            Dim ElencoRSDBdata As IEnumerator(Of DataRow)
            Dim ComandoSQL As String
            Dim elencoAllegati As List(Of AllegatoOpportunita)

            ComandoSQL = "SELECT * FROM dt_camp_nopp_all WHERE DITTA='" & Login.Azienda & "' AND CHIAVEOPPORTUNITA=" & Chiaveopportunita
            ' The type filter is added only when TipoDocumento is not blank. Quotes in it are
            ' doubled.
            If (TipoDocumento & "").Trim <> "" Then ComandoSQL += " AND TIPODOCUMENTO='" & TipoDocumento.Replace("'", "''") & "'"
            ElencoRSDBdata = Utility.GetIEnumerator(DBdata, DBdataTran, ComandoSQL, Nothing)
            If ElencoRSDBdata Is Nothing Then Throw New Exception("er_GetIEnumerator_" & ComandoSQL)

            elencoAllegati = New List(Of AllegatoOpportunita)
            While ElencoRSDBdata.MoveNext
                ' A row that fails conversion is added as Nothing, so the list can contain Nothing
                ' entries.
                elencoAllegati.Add(RiempiStrutturaAllegatoOpportunita(ElencoRSDBdata))
            End While

            Return elencoAllegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciAllegatoopportunita(ByVal Chiaveopportunita As Integer, ByVal DescrizioneAllegato As String,
                                         ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String,
                                         ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            ' Company data and archive have separate connections and transactions. Both stay open
            ' until the inner call finishes, and the archive is committed first.
            DBArchivioTran = DBArchivio.BeginTransaction()

            If InserisciAllegatoopportunita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiaveopportunita, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) = False Then Throw New Exception("er_InserisciAllegatoopportunita")

            DBArchivioTran.Commit()
            DBdataTran.Commit()

            DBdata.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            ' After a commit or rollback, a transaction's Connection is Nothing. This check skips
            ' rolling back a transaction that has already completed.
            If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing AndAlso DBArchivioTran.Connection IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' First confirms the opportunity exists. It then stores the uploaded file in the document
    ''' archive and finally records the returned document code in dt_camp_nopp_all, all within the
    ''' two transactions supplied by the caller.
    ''' </summary>
    Public Function InserisciAllegatoopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                         ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                         ByVal Chiaveopportunita As Integer, ByVal DescrizioneAllegato As String,
                                         ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String,
                                         ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim OpportunitaLegata As Opportunita
            Dim GestioneDocumentale As FunzioniDocumentale

            OpportunitaLegata = Me.RecuperaOpportunita(DBdata, DBdataTran, Chiaveopportunita)

            If OpportunitaLegata.Chiave <= 0 Then Throw New Exception("er_RecuperaOpportunita_" & Chiaveopportunita)

            GestioneDocumentale = New FunzioniDocumentale(Login)
            ' Salvataggio dell'allegato in archivio documentale

            Dim nomefile As String
            Dim NomeFileTemp As String
            Dim FileEstensione As String
            Dim CodiceDocumentoRitorno As Long
            Dim Descrizione As String


            nomefile = OriginalUploadedFile & ""
            ' This takes the text from the last dot to the end, dot included, so
            ' "C:\doc\offerta.pdf" gives ".pdf". A name with no dot after the last backslash
            ' gets an empty extension.
            FileEstensione = If(nomefile.LastIndexOf(".") > nomefile.LastIndexOf("\"), nomefile.Substring(nomefile.LastIndexOf("."), nomefile.Length - nomefile.LastIndexOf(".")), "")
            ' Keeps only the part after the last backslash. For example, "C:\doc\offerta.pdf"
            ' gives "offerta.pdf". A name with no backslash has LastIndexOf equal to -1, so the
            ' whole string is kept.
            nomefile = nomefile.ToString.Substring(nomefile.LastIndexOf("\") + 1)
            ' The temporary file reference is decrypted before it is handed to SalvaFile.
            NomeFileTemp = Utility.DecryptData(FileTemporaneo)

            ' The default text is used only for the archive entry. The link row below receives
            ' DescrizioneAllegato exactly as it was passed in, even when it is blank.
            Descrizione = "Allegato opportunita"
            If (DescrizioneAllegato & "").Trim <> "" Then
                Descrizione = DescrizioneAllegato
            End If
            ' The extension is passed with its dot removed, so ".pdf" becomes "pdf". DataDocumento
            ' must be convertible to an integer; otherwise CInt throws and the call returns False.
            CodiceDocumentoRitorno = GestioneDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, nomefile, NomeFileTemp, 0, Descrizione, TipoDocumento & "", NumeroDocumento, "", CStr(Chiaveopportunita), Login.Utente, 0, FileEstensione.Replace(".", ""), CInt(DataDocumento), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)

            ' A document code of 0 from SalvaFile is treated as a failed save.
            If CodiceDocumentoRitorno = 0 Then Throw New Exception("er_SalvaFile")

            ' The Long document code is narrowed with CInt. A code above Integer.MaxValue
            ' overflows and makes the call return False.
            If InserisciAllegatoopportunita(DBdata, DBdataTran, Chiaveopportunita, CInt(CodiceDocumentoRitorno), DescrizioneAllegato, TipoDocumento) = False Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the row that links an archived document to an opportunity, with its description and
    ''' document type, inside the caller's transaction.
    ''' </summary>
    Public Function InserisciAllegatoopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiaveopportunita As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Boolean
        Try
            Dim comandoSQL As String

            comandoSQL = "INSERT INTO dt_camp_nopp_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVEOPPORTUNITA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            comandoSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' The key is generated the same way as for expenses: the table-wide MAX(CHIAVE) plus
            ' one, or 1 when the table is empty.
            comandoSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_nopp_all AS NEKW )," ' prelevo la chiave
            comandoSQL += Chiaveopportunita & ","
            comandoSQL += CodiceDocumento & ","
            ' Description and document type are passed through Utility.ValidateString before being
            ' placed inside quoted literals. The opportunity key and document code are integers
            ' and are concatenated directly.
            comandoSQL += "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.Generic) & "',"
            comandoSQL += "'" & Utility.ValidateString(TipoDocumento, MatchType.Generic) & "')"
            Dim newCommand As New OdbcCommand(comandoSQL, DBdata, DBdataTran)
            If newCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
