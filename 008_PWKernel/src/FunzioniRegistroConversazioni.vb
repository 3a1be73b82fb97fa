' Reads and writes conversation-register records over ODBC: a header row in dt_regconver_head and
' its text rows in dt_regconver_dett, linked by the header's CHIAVE. Each operation comes in
' layers. A public overload opens its own connection from Login.DBAziendaString, plus a
' transaction for writes, then delegates to an overload that takes the caller's connection and
' transaction and runs the SQL. The inner overloads log through Utility and signal failure by
' returning -1, False or an empty result rather than throwing, so the outer one turns that back
' into an exception to force a rollback. Inserting a conversation can also create a new prospect
' element with address and contact, writes one question and one answer detail row, and only then
' advances the element counter, all in one transaction. Login and Utility are set once in the
' constructor and shared by every method.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Public Class FunzioniRegistroConversazioni

    ''' <summary>
    ''' Supplies the company code (Azienda), user, program name and connection string used by the
    ''' queries; Utility provides logging, string validation and number counters.
    ''' </summary>
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' LoginValue is typed Object and converted on assignment to StrutturaLogin, so an object of
    ''' another type throws here; Utility is built from the same login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub


    ''' <summary>
    ''' Stored in STATOCONVERSAZIONE as 'A' for Aperta and 'C' for Chiusa; the reader and both write
    ''' paths use this same mapping.
    ''' </summary>
    Public Enum StatoConversazione
        Aperta
        Chiusa
    End Enum

    ''' <summary>
    ''' One header row of dt_regconver_head; Data and Utente come from the PWDATA and PWUTENTE audit
    ''' columns, and Elemento holds the linked element code, possibly a generated "CP" code.
    ''' </summary>
    Public Structure TestataRegistroConversazione
        Dim Chiave As Integer
        Dim Data As Date
        Dim Utente As String
        Dim RagioneSociale As String
        Dim Nominativo As String
        Dim Luogo As String
        Dim Telefono As String
        Dim Mail As String
        Dim Elemento As String
        Dim Oggetto As String
        Dim StatoConversazione As StatoConversazione
    End Structure

    ''' <summary>
    ''' Copies the row at the enumerator's current position, so the caller must have called MoveNext
    ''' first. A NULL in a column assigned to a String or Date field throws a cast error, which is
    ''' logged and yields Nothing, that is a default structure with Chiave 0.
    ''' </summary>
    Private Function RiempiStrutturaTestataRegistroConversazione(ByVal RigheDati As IEnumerator) As TestataRegistroConversazione
        Dim Dato As TestataRegistroConversazione

        Try
            Dato = New TestataRegistroConversazione

            Dato.Chiave = RigheDati.Current("CHIAVE")
            Dato.RagioneSociale = RigheDati.Current("RAGIONESOCIALE")
            Dato.Nominativo = RigheDati.Current("NOMINATIVO")
            Dato.Luogo = RigheDati.Current("LUOGO")
            Dato.Telefono = RigheDati.Current("TELEFONO")
            Dato.Mail = RigheDati.Current("MAIL")
            Dato.Data = RigheDati.Current("PWDATA")
            Dato.Utente = RigheDati.Current("PWUTENTE")
            Dato.Elemento = RigheDati.Current("ELEMENTO")
            Dato.Oggetto = RigheDati.Current("OGGETTO")
            ' A value other than "A" or "C" matches no case and leaves the default, Aperta,
            ' because it is the enum's first member.
            Select Case RigheDati.Current("STATOCONVERSAZIONE")
                Case "A"
                    Dato.StatoConversazione = StatoConversazione.Aperta
                Case "C"
                    Dato.StatoConversazione = StatoConversazione.Chiusa
            End Select
            Return Dato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a private connection for a single lookup; failure and not-found both come back as a
    ''' default structure, so callers test Chiave = 0 rather than Nothing.
    ''' </summary>
    Public Function RecuperaTestataRegistroConversazione(ByVal Chiave As Integer) As TestataRegistroConversazione
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Dato As TestataRegistroConversazione = RecuperaTestataRegistroConversazione(DBData, Nothing, Chiave)
            DBData.Close()

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on every path, so the connection is closed even when the lookup throws before
            ' the explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on a connection the caller already opened, with no transaction; the caller keeps
    ''' ownership and must close it.
    ''' </summary>
    Public Function RecuperaTestataConversazione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataRegistroConversazione

        Try
            Dim Dato As TestataRegistroConversazione = RecuperaTestataRegistroConversazione(DBdata, Nothing, Chiave)
            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When a transaction is pending on the connection, ADO.NET requires each command to be
    ''' enlisted in it, so callers inside a transaction pass it here and others pass Nothing.
    ''' </summary>
    Public Function RecuperaTestataRegistroConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataRegistroConversazione

        Try

            Dim Dato As TestataRegistroConversazione = New TestataRegistroConversazione

            ' CHIAVE is concatenated as an integer while DITTA goes through a parameter; ODBC
            ' binds parameters by the position of each ?, so the "@DITTA" name is ignored and only
            ' order matters.
            Dim Sql As String = "SELECT * FROM dt_regconver_head WHERE DITTA=? AND CHIAVE=" & Chiave

            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData)
            If Not DBDataTran Is Nothing Then Command = New OdbcCommand(Sql, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Data As DataTable = New DataTable()

            Adapter.Fill(Data)

            ' Every row overwrites Dato, so if several rows match, the last one wins; with no rows
            ' the default structure with Chiave 0 is returned.
            Dim Righe As IEnumerator = Data.Rows.GetEnumerator()
            While Righe.MoveNext()
                Dato = RiempiStrutturaTestataRegistroConversazione(Righe)
            End While

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns the whole transaction: if the inner insert returns 0 or less, the throw sends control
    ''' to the Catch, which rolls back the header, details, any new element and the counter update
    ''' together.
    ''' </summary>
    Public Function InserisciRegistroConversazione(ByVal RagioneSociale As String, ByVal Nominativo As String, ByVal Luogo As String, ByVal Mail As String, ByVal Telefono As String, ByVal Oggetto As String, ByVal StatoConversazione As StatoConversazione, ByVal Domanda As String, ByVal Risposta As String, ByVal ElementoGiaEsistente As String, ByVal CreaNuovoContatto As Boolean) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciRegistroConversazione(DBData, DBDataTran, RagioneSociale, Nominativo, Luogo, Mail, Telefono, Oggetto, StatoConversazione, Domanda, Risposta, ElementoGiaEsistente, CreaNuovoContatto)
            If Chiave <= 0 Then Throw New Exception("er_InserisciRegistroConversazione")

            DBDataTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back; on any failure it
    ''' logs and returns -1, leaving earlier writes such as a created element for the caller to roll
    ''' back.
    ''' </summary>
    Public Function InserisciRegistroConversazione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal RagioneSociale As String, ByVal Nominativo As String, ByVal Luogo As String, ByVal Mail As String, ByVal Telefono As String, ByVal Oggetto As String, ByVal StatoConversazione As StatoConversazione, ByVal Domanda As String, ByVal Risposta As String, ByVal ElementoGiaEsistente As String, ByVal CreaNuovoContatto As Boolean) As Integer
        Try
            ' The new key is the table-wide MAX(CHIAVE) plus one, not filtered by DITTA, so keys
            ' are unique across companies. On an empty table ExecuteScalar yields DBNull, & ""
            ' turns it into "" and the key stays 1. Example: MAX 41 gives key 42.
            Dim Chiave As Integer = 1

            'Lettura contatore
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_regconver_head"
            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBdata, DBDataTran)
            Dim SChiave As String = Command.ExecuteScalar() & ""
            If SChiave <> "" Then Chiave = Integer.Parse(SChiave) + 1

            Dim FunzioniElementi As FunzioniElementi = New FunzioniElementi(Login)

            ' With CreaNuovoContatto False the header is linked to ElementoGiaEsistente as passed;
            ' otherwise a newly generated code replaces it.
            Dim Elemento As String = ElementoGiaEsistente
            Dim NextNumber As Integer = 0
            If CreaNuovoContatto Then
                ' The counter value is read here but stored back only at the end, after the header
                ' and details are written, so the counter and the records it numbers commit or
                ' roll back together.
                NextNumber = Utility.GetNextNumber(DBdata, DBDataTran, "ELEMENTO_POTENCLIE", Login.Azienda, True, True, , , "Funzioni Registro Conversazioni")
                If NextNumber <= 0 Then Throw New Exception("er_Contatore")

                ' The number is zero-padded to eight digits behind "CP": 123 becomes "CP00000123".
                Elemento = "CP" & NextNumber.ToString.PadLeft(8, "0")

                ' The element's description is the company name and the person name joined by one
                ' space.
                If Not FunzioniElementi.InserisciElemento(DBdata, DBDataTran, Elemento, "POTENCLIE", "", Elemento, RagioneSociale & " " & Nominativo, "", "", "", "IT", 82, "", "EUR", "", Elemento, "", "", "", "", "", "", "", "", "", "") Then Throw New Exception("er_InserisciElemento")
                ' Because of the OrElse, an address is written when any one of Luogo, Telefono or
                ' Mail is non-empty; with only Mail filled, the address gets a blank place and
                ' phone, and with all three empty no address is made.
                If Not (Luogo = "" AndAlso Telefono = "") OrElse Mail <> "" Then
                    If FunzioniElementi.InserisciIndirizzo(DBdata, DBDataTran, Elemento, "", "", "", Luogo, "", "", "", Telefono, "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then Throw New Exception("er_InserisciIndirizzo")
                End If
                ' A contact row is added only when there is a phone or mail for it to hold; Luogo
                ' alone gives an address but no contact.
                If Telefono <> "" OrElse Mail <> "" Then
                    If FunzioniElementi.InserisciContatto(DBdata, DBDataTran, Elemento, "", "", 0, "", "", "", Telefono, "", "", Mail, "", "", "S", 0, 0, "") <= 0 Then Throw New Exception("er_InserisciContatto")
                End If
            End If

            ' This check comes after any new element is inserted, so with a missing user those
            ' inserts still depend on the caller's rollback.
            If Login.Utente = "" Then
                Throw New Exception("er_mancautente")
            End If

            'Inserimento
            Sql = "INSERT INTO dt_regconver_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,RAGIONESOCIALE,NOMINATIVO,LUOGO,MAIL,TELEFONO,ELEMENTO,OGGETTO,STATOCONVERSAZIONE)"
            Sql += " VALUES(0,'','',"
            ' The three ? placeholders bind by position, in the order PWUTENTE, PWPROGRAMMA,
            ' ELEMENTO, so the parameters added below must keep that order.
            Sql += "CURRENT_TIMESTAMP,?,?,"
            ' The company code is passed through ValidateString with MatchType.Codice and the free
            ' texts with the default match; all are embedded between quotes rather than bound.
            Sql += "'" & Utility.ValidateString(Login.Azienda, MatchType.Codice) & "','',"
            Sql += Chiave & ","
            Sql += "'" & Utility.ValidateString(RagioneSociale) & "',"
            Sql += "'" & Utility.ValidateString(Nominativo) & "',"
            Sql += "'" & Utility.ValidateString(Luogo) & "',"
            Sql += "'" & Utility.ValidateString(Mail) & "',"
            Sql += "'" & Utility.ValidateString(Telefono) & "',?,'" & Utility.ValidateString(Oggetto) & "','"
            ' Maps the enum back to 'A' or 'C', matching the reader.
            Select Case StatoConversazione
                Case StatoConversazione.Aperta
                    Sql += "A"
                Case StatoConversazione.Chiusa
                    Sql += "C"
            End Select
            Sql += "')"

            Command = New OdbcCommand(Sql, DBdata, DBDataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Command.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            Dim Inseriti As Integer = Command.ExecuteNonQuery
            ' Exactly one inserted row is required; any other count aborts.
            If Inseriti <> 1 Then Throw New Exception("er_InserisciTestataConversazione_Dati")

            ' Every new conversation gets exactly two detail rows, question then answer, even when
            ' the texts are empty; each takes the next MAX(CHIAVE)+1 in the detail table, for
            ' example 10 and then 11.
            If InserisciDettaglioRegistroConversazione(DBdata, DBDataTran, Chiave, TipoTesto.Domanda, Domanda) <= 0 Then Throw New Exception("er_InserisciDettaglioRegistroConversazione")
            If InserisciDettaglioRegistroConversazione(DBdata, DBDataTran, Chiave, TipoTesto.Risposta, Risposta) <= 0 Then Throw New Exception("er_InserisciDettaglioRegistroConversazione")

            If CreaNuovoContatto Then
                ' Stores the number taken earlier; doing it last means a failure anywhere before
                ' leaves the counter unchanged after rollback.
                If Not Utility.SetNextNumber(DBdata, DBDataTran, "ELEMENTO_POTENCLIE", NextNumber, Login.Azienda) Then Throw New Exception("er_SetNextNumber")
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same transaction wrapper as the insert: a False from the inner update becomes an exception,
    ''' so the header and detail changes are rolled back together.
    ''' </summary>
    Public Function ModificaRegistroConversazione(ByVal ChiaveRegistrazione As Integer, ByVal RagioneSociale As String, ByVal Nominativo As String, ByVal Luogo As String, ByVal Mail As String, ByVal Telefono As String, ByVal Oggetto As String, ByVal StatoConversazione As StatoConversazione, ByVal Domanda As String, ByVal Risposta As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRegistroConversazione(DBData, DBDataTran, ChiaveRegistrazione, RagioneSociale, Nominativo, Luogo, Mail, Telefono, Oggetto, StatoConversazione, Domanda, Risposta) Then Throw New Exception("er_ModificaRegistroConversazione")

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the header's editable fields and stamps PWDATA and PWUTENTE; ELEMENTO is left
    ''' unchanged, so the linked element is not switched here.
    ''' </summary>
    Public Function ModificaRegistroConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegistrazione As Integer, ByVal RagioneSociale As String, ByVal Nominativo As String, ByVal Luogo As String, ByVal Mail As String, ByVal Telefono As String, ByVal Oggetto As String, ByVal StatoConversazione As StatoConversazione, ByVal Domanda As String, ByVal Risposta As String) As Boolean

        Try
            ' Checked before any write, so a missing user changes nothing.
            If (Login.Utente = "") Then Throw New Exception("er_mancautente")

            Dim Sql As String = "UPDATE dt_regconver_head SET "
            Sql += "PWUTENTE = ?,"
            Sql += "PWDATA = CURRENT_TIMESTAMP,"
            Sql += "RAGIONESOCIALE = '" & Utility.ValidateString(RagioneSociale) & "',"
            Sql += "NOMINATIVO = '" & Utility.ValidateString(Nominativo) & "',"
            Sql += "LUOGO = '" & Utility.ValidateString(Luogo) & "',"
            Sql += "MAIL = '" & Utility.ValidateString(Mail) & "',"
            Sql += "TELEFONO = '" & Utility.ValidateString(Telefono) & "',"
            Sql += "OGGETTO = '" & Utility.ValidateString(Oggetto) & "',"
            Select Case StatoConversazione
                Case StatoConversazione.Aperta
                    Sql += "STATOCONVERSAZIONE = 'A'"
                Case StatoConversazione.Chiusa
                    Sql += "STATOCONVERSAZIONE = 'C'"
            End Select
            ' The row is matched on CHIAVE alone, without DITTA, unlike the reads, which also
            ' filter by company.
            Sql += " WHERE CHIAVE=" & ChiaveRegistrazione

            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            '' scrive il record nella tabella dati
            Dim Aggiornati As Integer = Command.ExecuteNonQuery
            ' Zero updated rows means the key does not exist, which aborts before any detail is
            ' touched.
            If Aggiornati <> 1 Then Throw New Exception("er_InserisciTestataConversazione_Dati")

            ' If this lookup fails it returns Nothing, and the For Each over Nothing throws, which
            ' the Catch logs and reports as False.
            Dim ElencoRigheDetttaglio As ArrayList = RecuperaElencoDettagliConversazione(DBData, DBDataTran, ChiaveRegistrazione)

            For Each UnDato As DettaglioRegistroConversazione In ElencoRigheDetttaglio
                ' Detail rows of type Domanda get the new question text and every other row gets
                ' the answer text; several rows of one type all receive the same text.
                Select Case UnDato.TipoTesto
                    Case TipoTesto.Domanda
                        If Not ModificaDettaglioRegistroConversazione(DBData, DBDataTran, UnDato.Chiave, Domanda) Then Throw New Exception("er_ModificaDettaglioRegistroConversazione")
                    Case Else
                        If Not ModificaDettaglioRegistroConversazione(DBData, DBDataTran, UnDato.Chiave, Risposta) Then Throw New Exception("er_ModificaDettaglioRegistroConversazione")
                End Select
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One row of dt_regconver_dett; ChiaveRegistroConversazione is the header's CHIAVE and Chiave
    ''' is the detail's own key.
    ''' </summary>
    Public Structure DettaglioRegistroConversazione
        Dim Chiave As Integer
        Dim ChiaveRegistroConversazione As Integer
        Dim Testo As String
        Dim TipoTesto As TipoTesto
        Dim Data As DateTime
        Dim Utente As String
    End Structure

    ''' <summary>
    ''' Stored in TIPOTESTO as '0' for Domanda and '1' for Risposta.
    ''' </summary>
    Public Enum TipoTesto
        Domanda
        Risposta
    End Enum

    ''' <summary>
    ''' Same contract as the header filler: the enumerator must already be positioned, and a NULL
    ''' column makes it log and return a default structure.
    ''' </summary>
    Private Function RiempiStrutturaDettaglioRegistroConversazione(ByVal RigheDati As IEnumerator) As DettaglioRegistroConversazione
        Dim Dato As DettaglioRegistroConversazione

        Try
            Dato = New DettaglioRegistroConversazione

            Dato.Chiave = RigheDati.Current("CHIAVE")
            Dato.ChiaveRegistroConversazione = RigheDati.Current("CHIAVEREGISTROCONVERSAZIONE")
            Dato.Testo = RigheDati.Current("TESTO")

            Dato.Data = RigheDati.Current("PWDATA")
            Dato.Utente = RigheDati.Current("PWUTENTE")
            ' A value other than "0" or "1" leaves TipoTesto at Domanda, the enum's default.
            Select Case RigheDati.Current("TIPOTESTO")
                Case "0"
                    Dato.TipoTesto = TipoTesto.Domanda
                Case "1"
                    Dato.TipoTesto = TipoTesto.Risposta
            End Select

            Return Dato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches one detail row by its own key on a private connection; a missing row comes back as a
    ''' default structure with Chiave 0.
    ''' </summary>
    Public Function RecuperaDettaglioRegistroConversazione(ByVal Chiave As Integer) As DettaglioRegistroConversazione
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Dato As DettaglioRegistroConversazione = RecuperaDettaglioRegistroConversazione(DBData, Nothing, Chiave)
            DBData.Close()

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction; the caller still owns the connection
    ''' and closes it.
    ''' </summary>
    Public Function RecuperaDettaglioRegistroConversazione(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As DettaglioRegistroConversazione

        Try
            Dim Dato As DettaglioRegistroConversazione = RecuperaDettaglioRegistroConversazione(DBData, Nothing, Chiave)
            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same single-row pattern as the header lookup: filtered by DITTA and the detail key, with the
    ''' last matching row winning.
    ''' </summary>
    Public Function RecuperaDettaglioRegistroConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As DettaglioRegistroConversazione

        Try

            Dim Dato As DettaglioRegistroConversazione = New DettaglioRegistroConversazione

            Dim Sql As String = "SELECT * FROM dt_regconver_dett WHERE DITTA=? AND CHIAVE=" & Chiave

            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData)
            If Not DBDataTran Is Nothing Then Command = New OdbcCommand(Sql, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Data As DataTable = New DataTable()

            Adapter.Fill(Data)

            Dim Righe As IEnumerator = Data.Rows.GetEnumerator()
            While Righe.MoveNext()
                Dato = RiempiStrutturaDettaglioRegistroConversazione(Righe)
            End While

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists all detail rows of one conversation on a private connection; Nothing means failure,
    ''' and an empty list means there are no rows.
    ''' </summary>
    Public Function RecuperaElencoDettagliConversazione(ByVal Chiave As Integer) As ArrayList
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Dato As ArrayList = RecuperaElencoDettagliConversazione(DBData, Nothing, Chiave)
            DBData.Close()

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaElencoDettagliConversazione(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As ArrayList

        Try
            Dim Dato As ArrayList = RecuperaElencoDettagliConversazione(DBData, Nothing, Chiave)
            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The query has no ORDER BY, so the list follows whatever order the database returns; callers
    ''' that need the question before the answer must look at TipoTesto.
    ''' </summary>
    Public Function RecuperaElencoDettagliConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegistroConversazione As Integer) As ArrayList

        Try
            Dim ElencoDettagli As ArrayList = New ArrayList

            Dim Sql As String = "SELECT * FROM dt_regconver_dett WHERE DITTA=? AND CHIAVEREGISTROCONVERSAZIONE=" & ChiaveRegistroConversazione

            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData)
            If Not DBDataTran Is Nothing Then Command = New OdbcCommand(Sql, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Data As DataTable = New DataTable()

            Adapter.Fill(Data)

            Dim Righe As IEnumerator = Data.Rows.GetEnumerator()
            While Righe.MoveNext()
                ' A row that fails to fill is added as a default structure rather than skipped, so
                ' the list length always equals the row count.
                ElencoDettagli.Add(RiempiStrutturaDettaglioRegistroConversazione(Righe))
            End While

            Return ElencoDettagli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one detail row in its own transaction, which is rolled back when the inner insert
    ''' returns 0 or less.
    ''' </summary>
    Public Function InserisciDettaglioRegistroConversazione(ByVal ChiaveRegistroConversazione As Integer, ByVal TipoTesto As TipoTesto, ByVal Testo As String) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciDettaglioRegistroConversazione(DBData, DBDataTran, ChiaveRegistroConversazione, TipoTesto, Testo)
            If Chiave <= 0 Then Throw New Exception("er_InserisciDettaglioRegistroConversazione")

            DBDataTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs in the caller's transaction; the key is computed like the header's, as MAX(CHIAVE) over
    ''' the whole detail table plus one, or 1 when the table is empty.
    ''' </summary>
    Public Function InserisciDettaglioRegistroConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRegistroConversazione As Integer, ByVal TipoTesto As TipoTesto, ByVal Testo As String) As Integer
        Try
            Dim Chiave As Integer = 1

            'Lettura contatore
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_regconver_dett"
            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            Dim SChiave As String = Command.ExecuteScalar() & ""
            If SChiave <> "" Then Chiave = Integer.Parse(SChiave) + 1

            'Inserimento
            Sql = "INSERT INTO dt_regconver_dett (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEREGISTROCONVERSAZIONE,TIPOTESTO,TESTO)"
            Sql += " VALUES(0,'','',"
            ' Two positional placeholders, filled in order by the PWUTENTE and then the
            ' PWPROGRAMMA parameter below.
            Sql += "CURRENT_TIMESTAMP,?,?,"
            Sql += "'" & Utility.ValidateString(Login.Azienda, MatchType.Codice) & "','',"
            Sql += Chiave & ","
            Sql += ChiaveRegistroConversazione & ","
            ' Writes '0' or '1', the codes the reader maps back to the enum.
            Select Case TipoTesto
                Case PWKernel.FunzioniRegistroConversazioni.TipoTesto.Domanda
                    Sql += "'0',"
                Case PWKernel.FunzioniRegistroConversazioni.TipoTesto.Risposta
                    Sql += "'1',"
            End Select
            Sql += "'" & Utility.ValidateString(Testo) & "')"

            Command = New OdbcCommand(Sql, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim Inseriti As Integer = Command.ExecuteNonQuery
            ' Exactly one inserted row is expected; otherwise -1 is returned.
            If Inseriti <> 1 Then Throw New Exception("er_InserisciDettaglioConversazione")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone text change for one detail row, in its own transaction.
    ''' </summary>
    Public Function ModificaDettaglioRegistroConversazione(ByVal ChiaveDettaglio As Integer, ByVal Testo As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not ModificaDettaglioRegistroConversazione(DBData, DBDataTran, ChiaveDettaglio, Testo) Then Throw New Exception("er_ModificaDettaglioRegistroConversazione")

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Changes only TESTO, matched on the detail's CHIAVE alone; PWDATA and PWUTENTE keep their old
    ''' values, and an unknown key updates zero rows and returns False.
    ''' </summary>
    Public Function ModificaDettaglioRegistroConversazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal Testo As String) As Boolean

        Try

            Dim Sql As String = "UPDATE dt_regconver_dett SET "
            Sql += " TESTO='" & Utility.ValidateString(Testo) & "' WHERE CHIAVE=" & ChiaveDettaglio

            Dim Command As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            Dim Aggiornati As Integer = Command.ExecuteNonQuery
            If Aggiornati <> 1 Then Throw New Exception("er_InserisciDettaglioConversazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

End Class
