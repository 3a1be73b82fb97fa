' Reads a proforma invoice header from dt_fatpro_head into a TestataFatturaProforma, switches a
' header between edit and view mode through its record lock, and releases header locks or
' counters. The overloads that take no connection open their own connection, and a transaction
' where needed, pass it to the overload that takes DBdata and DBdataTran, and close it in Finally.
' Failures are logged through Utility and come back as Nothing or False instead of being thrown.
' The constructor must run first, because every method reads Login and Utility.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureProforma

    Public Sub New(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = Login
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ' Fills each field from the dt_fatpro_head column of the same name; absent or null columns keep the default.
    Private Function RiempiStrutturaTestataFatturaProforma(ByVal Riga As DataRow) As TestataFatturaProforma
        ' Declared as ValueType so the structure is boxed. SetValue on an unboxed structure would
        ' change only a copy, while every SetValue here writes into the same boxed instance.
        Dim Testata As ValueType = New TestataFatturaProforma
        For Each Campo As Reflection.FieldInfo In GetType(TestataFatturaProforma).GetFields()
            ' IntestatarioOriginale is the INTESTATARIO column, as the header insert writes it.
            Dim Colonna As String = If(Campo.Name = "IntestatarioOriginale", "INTESTATARIO", Campo.Name)
            If Not Riga.Table.Columns.Contains(Colonna) OrElse IsDBNull(Riga(Colonna)) Then Continue For
            Dim Valore As Object = Riga(Colonna)
            If Campo.FieldType Is GetType(FunzioniDocumentale.StatoInvioDocumento) Then
                ' INVIATO holds the sending status's code ('N', 'T', 'I', ...), as the insert and the archive write it.
                Valore = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, Valore & "")
            ElseIf Campo.FieldType.IsEnum Then
                ' Enum columns hold integers, so a stored 2 becomes the member whose value is 2 in
                ' the field's enum type.
                Valore = [Enum].ToObject(Campo.FieldType, CInt(Valore))
            ElseIf Campo.FieldType Is GetType(Boolean) AndAlso TypeOf Valore Is String Then
                ' An empty string is read as False, and "True" or "False" are parsed by CBool.
                Valore = CBool(If(Valore = "", "False", Valore))
            Else
                ' InvariantCulture makes a string such as "1.5" convert to 1.5 whatever the server
                ' culture is.
                Valore = Convert.ChangeType(Valore, Campo.FieldType, Globalization.CultureInfo.InvariantCulture)
            End If
            Campo.SetValue(Testata, Valore)
        Next
        ' Unboxes the filled instance back into the structure.
        Return DirectCast(Testata, TestataFatturaProforma)
    End Function

    Public Function RecuperaTestataFatturaProforma(ByVal Chiave As Integer) As TestataFatturaProforma
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Return RecuperaTestataFatturaProforma(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataFatturaProforma
        Return RecuperaTestataFatturaProforma(DBdata, Nothing, Chiave)
    End Function

    ' An empty header when the key matches nothing; Nothing on error.
    Public Function RecuperaTestataFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataFatturaProforma
        Try
            ' ODBC parameters are positional, so the AddWithValue order must match the order of
            ' the ? marks. A header whose DITTA is null or empty is returned for any company.
            Dim Cmd As New OdbcCommand("SELECT * FROM dt_fatpro_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            Dim Tabella As New DataTable
            Using Adapter As New OdbcDataAdapter(Cmd)
                Adapter.Fill(Tabella)
            End Using
            ' The empty header has Chiave 0, which ControllaBlocchiProforma_Elemento treats as not
            ' found.
            If Tabella.Rows.Count = 0 Then Return New TestataFatturaProforma
            Return RiempiStrutturaTestataFatturaProforma(Tabella.Rows(0))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' Edit or view mode of a proforma header, taking or releasing its lock as for the other documents.
    Public Function ImpostaModalitaFattureProforma(ByVal Chiave As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Risultato As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaFattureProforma(DBdata, DBdataTran, Chiave, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            Return Risultato
        Catch ex As Exception
            ' The transaction is Nothing when Open failed, so there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ImpostaModalitaFattureProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim Risultato As TelnoVan.TelnoVan.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
        ' A key of zero or less returns Visualizzazione without reading or taking any lock.
        If Chiave <= 0 Then Return Risultato
        Dim Campi As New Specialized.StringCollection
        Campi.Add("CHIAVE=" & Chiave)
        RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Campi, "dt_fatpro_head", True)
        ' If() turns Nothing into "", and ToLower lets "Modifica" match "modifica".
        Dim Richiesta As String = If(ModalitaDaImpostare, "").ToLower
        If RecordLock.isLock Then
            ' The record is locked by another session, so only viewing is allowed.
            If RecordLock.UserCode <> Login.SessionID Then Return Risultato
            ' Own lock: a "visualizza" request returns view only if the DBRecordLock call
            ' succeeds. Any other request, or a failed call, keeps Modifica. For example, a
            ' request of "" on the session's own lock gives Modifica.
            If Richiesta = "visualizza" AndAlso Utility.DBRecordLock(DBdata, DBdataTran, "dt_fatpro_head", Campi, False, "SessionID", "GestioneFattureProforma", True) Then Return Risultato
            Return TelnoVan.TelnoVan.ModalitaScheda.Modifica
        End If
        ' Unlocked: Modifica is returned only when "modifica" is requested and taking the lock
        ' succeeds. Otherwise the result stays Visualizzazione.
        If Richiesta = "modifica" AndAlso Utility.DBRecordLock(DBdata, DBdataTran, "dt_fatpro_head", Campi, True, "SessionID", "GestioneFattureProforma", True) Then Risultato = TelnoVan.TelnoVan.ModalitaScheda.Modifica
        Return Risultato
    End Function

    ' Releases the header locks of the session (or of the whole login) on dt_fatpro_head.
    Public Function SbloccaRecordFattureProforma(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Return ProformaInTransazione(Function(Cn, Tr) Utility.UnLockDBRecord(Cn, Tr, "dt_fatpro_head", SbloccaInteroLogin, SessionID, True))
    End Function

    ' Releases the document counters the session (or the whole login) holds.
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' The lambda does not pass Cn or Tr to SbloccaContatore, so that call does not use the
        ' transaction opened by ProformaInTransazione.
        Return ProformaInTransazione(Function(Cn, Tr) New FunzioniPegasoWeb(Login).SbloccaContatore(SbloccaInteroLogin, SessionID, ""))
    End Function

    Private Function ProformaInTransazione(ByVal Azione As Func(Of OdbcConnection, OdbcTransaction, Boolean)) As Boolean
        Dim Cn As New OdbcConnection(Login.DBAziendaString)
        Dim Tr As OdbcTransaction = Nothing
        Try
            Cn.Open()
            Tr = Cn.BeginTransaction
            ' A False result from the action is turned into an exception, so it goes through the
            ' same rollback and logging path and returns False.
            If Not Azione(Cn, Tr) Then Throw New Exception("er_ProformaInTransazione")
            Tr.Commit()
            Return True
        Catch ex As Exception
            If Tr IsNot Nothing Then Tr.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            Cn.Close()
        End Try
    End Function

End Class
