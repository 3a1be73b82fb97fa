''' <summary>
''' Stores and reads conversation headers (table dt_conver_head) and their reply rows (table
''' dt_conver_dett) over ODBC. It maps each row into the TestataConversazione or
''' DettaglioConversazione structure and converts the reference enums to and from short text codes.
''' Most operations have three overloads: one opens its own connection from Login.DBAziendaString,
''' one takes an open connection and passes a Nothing transaction, and one takes both and does the
''' work. Inserting a header also inserts a first reply carrying the question in the same
''' transaction. Inserting a reply increments the header's counter and, when the header has an
''' assignee, emails the other party, so a mail failure undoes the insert.
''' </summary>
Public Class FunzioniMessaggi
#Region "Variabili e Costruttori"
    ''' <summary>
    ''' Set once by the constructor and read by every method: connection strings, company code
    ''' (Azienda), current user, application tab name and SMTP settings.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login and shared by all methods for error logging, string validation,
    ''' code-to-description lookups and mail sending.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' The argument is typed Object and converted with CType, so a value that is not a
    ''' StrutturaLogin throws here before either field is set.
    ''' </summary>
    Sub New(ByVal LoginValue As Object)
        Login = CType(LoginValue, TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
#End Region

    ''' <summary>
    ''' Stored as text in the ORIGINE column: Nessuno as an empty string and ProspettoSpedizioni as
    ''' lowercase 'prospettospedizioni', the same text the reader compares against.
    ''' </summary>
    Public Enum TipoOrigine
        Nessuno = 0
        ProspettoSpedizioni = 1
    End Enum

    ''' <summary>
    ''' Stored as text codes: Prodotto 'PR', Elemento 'EL', OrdineVendita 'OVT', RigaOrdineVendita
    ''' 'OVR', Nessuno ''. The same mapping is repeated in both row readers, the reference filter
    ''' and both inserts, so a new member needs a case in all five places.
    ''' </summary>
    Public Enum TipoRiferimento
        Nessuno = 0
        Prodotto = 1
        Elemento = 2
        OrdineVendita = 3
        RigaOrdineVendita = 4
    End Enum
    ''' <summary>
    ''' Stored as text codes PRN, ELN, OVN, RON, ROP, ROE for members 1 to 6, while
    ''' DataEvasioneProdotto (7) is stored as 'PRD'. The codes do not follow the numeric order, so
    ''' always map through the Select Case blocks, never by number.
    ''' </summary>
    Public Enum TipoRiferimentoInterno
        Nessuno = 0
        NotaProdotto = 1
        NotaElemento = 2
        NotaOrdineVendita = 3
        NotaRigaOrdineVendita = 4
        DataProduzionePrevista = 5
        DataEvasionePrevista = 6
        DataEvasioneProdotto = 7
    End Enum
    
#Region "Testate Conversazione"
    ''' <summary>
    ''' Mirrors one dt_conver_head row. Being a Structure, a failed or empty lookup comes back with
    ''' default values (Chiave 0, strings Nothing, enums Nessuno, Booleans False), and callers
    ''' detect "not found" that way.
    ''' </summary>
    Public Structure TestataConversazione
        Dim Chiave As Integer
        Dim Domanda As String
        Dim DataCreazione As Date
        Dim UltimoAggiornamento As Date
        Dim CreataDa As String
        Dim AssegnataA As String
        Dim Privata As Boolean
        ''' <summary>
        ''' Inserts start this at -1 and each inserted reply adds 1, so a new conversation with only
        ''' its opening question reads 0.
        ''' </summary>
        Dim RisposteRicevute As Integer
        Dim RiceviNotifica As Boolean
        Dim TipoRiferimento As TipoRiferimento
        Dim Riferimento As String
        Dim TipoRiferimentoInterno As TipoRiferimentoInterno
        Dim RiferimentoInterno As String
        Dim Conclusa As Boolean
        Dim Origine As TipoOrigine
    End Structure
    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must have called MoveNext
    ''' first. Any conversion error is logged and the function returns Nothing, which for a
    ''' Structure is an all-default value rather than a null reference.
    ''' </summary>
    Private Function RiempiStrutturaTestataConversazione(ByVal RigheDati As IEnumerator) As TestataConversazione
        Try
            Dim Struttura As New TestataConversazione
            With Struttura
                .Chiave = RigheDati.Current("CHIAVE")
                .Domanda = RigheDati.Current("DOMANDA")
                .DataCreazione = RigheDati.Current("DATACREAZIONE")
                .UltimoAggiornamento = RigheDati.Current("ULTIMOAGGIORNAMENTO")
                .CreataDa = RigheDati.Current("CREATADA")
                .AssegnataA = RigheDati.Current("ASSEGNATAA")
                ' Boolean columns hold text. A blank value gives False; otherwise Boolean.Parse
                ' accepts "true" or "false" in any letter case, and any other text throws, making
                ' the whole row fall back to defaults.
                If (RigheDati.Current("PRIVATA") & "").trim() <> "" Then
                    .Privata = Boolean.Parse(RigheDati.Current("PRIVATA") & "")
                Else
                    .Privata = False
                End If

                .RisposteRicevute = RigheDati.Current("RISPOSTERICEVUTE")

                If (RigheDati.Current("CONCLUSA") & "").trim() <> "" Then
                    .Conclusa = Boolean.Parse(RigheDati.Current("CONCLUSA") & "")
                Else
                    .Conclusa = False
                End If
                If (RigheDati.Current("RICEVINOTIFICA") & "").trim() <> "" Then
                    .RiceviNotifica = Boolean.Parse(RigheDati.Current("RICEVINOTIFICA") & "")
                Else
                    .RiceviNotifica = False
                End If
                ' Unrecognised codes map to Nessuno instead of raising an error, so an unknown
                ' code and an empty one read back the same.
                Select Case RigheDati.Current("TIPORIFERIMENTO")
                    Case "PR" : .TipoRiferimento = TipoRiferimento.Prodotto
                    Case "EL" : .TipoRiferimento = TipoRiferimento.Elemento
                    Case "OVT" : .TipoRiferimento = FunzioniMessaggi.TipoRiferimento.OrdineVendita
                    Case "OVR" : .TipoRiferimento = FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita
                    Case "" : .TipoRiferimento = TipoRiferimento.Nessuno
                    Case Else : .TipoRiferimento = TipoRiferimento.Nessuno
                End Select
                .Riferimento = RigheDati.Current("RIFERIMENTO")
                ' 'PRD' maps to DataEvasioneProdotto, the member with the highest number, even
                ' though it is listed second here.
                Select Case RigheDati.Current("TIPORIFERIMENTOINTERNO")
                    Case "PRN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaProdotto
                    Case "PRD" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataEvasioneProdotto
                    Case "ELN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaElemento
                    Case "OVN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaOrdineVendita
                    Case "RON" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaRigaOrdineVendita
                    Case "ROP" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataProduzionePrevista
                    Case "ROE" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataEvasionePrevista
                    Case "" : .TipoRiferimentoInterno = TipoRiferimentoInterno.Nessuno
                    Case Else : .TipoRiferimentoInterno = TipoRiferimentoInterno.Nessuno
                End Select
                .RiferimentoInterno = RigheDati.Current("RIFERIMENTOINTERNO")

                ' Compares against the exact lowercase text written by
                ' InserisciTestataConversazione; any other text, including different letter case,
                ' reads as Nessuno.
                Select Case RigheDati.Current("ORIGINE")
                    Case "" : .Origine = TipoOrigine.Nessuno
                    Case "prospettospedizioni" : .Origine = TipoOrigine.ProspettoSpedizioni
                    Case Else : .Origine = TipoOrigine.Nessuno
                End Select
            End With
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection with no transaction and closes it before returning. On error it
    ''' logs under the current user and returns a default structure.
    ''' </summary>
    Public Function RecuperaTestataConversazione(ByVal Chiave As Integer) As TestataConversazione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaTestataConversazione(DBdata, Tran, Chiave)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection only when an exception
            ' skipped the Close inside the Try.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection without a transaction; the caller keeps
    ''' ownership and must close it.
    ''' </summary>
    Public Function RecuperaTestataConversazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As TestataConversazione
        Try
            Dim tmp As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaTestataConversazione(DBdata, tmp, Chiave)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The key is concatenated as an integer and the query is also restricted to the login's
    ''' company, so a key from another company gives a default structure with Chiave 0.
    ''' </summary>
    Public Function RecuperaTestataConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As TestataConversazione
        Try
            Dim Struttura As New TestataConversazione
            Dim Sql As String = "SELECT * FROM dt_conver_head WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata)
            ' The command is enlisted only when a transaction is given. ODBC rejects commands on a
            ' connection with a pending local transaction unless they carry it, which is why the
            ' insert path passes its transaction in.
            If DBdataTran IsNot Nothing Then MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyEnumerator As System.Collections.IEnumerator = MyDT.Rows.GetEnumerator()
            ' Each row overwrites the previous one, so if several rows match, the last one read is
            ' returned; with none, the default structure from above is returned.
            While MyEnumerator.MoveNext()
                Struttura = RiempiStrutturaTestataConversazione(MyEnumerator)
            End While
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection wrapper for the reference lookup; same lifetime and error handling as
    ''' RecuperaTestataConversazione.
    ''' </summary>
    Public Function RecuperaTestataConversazioneDaRiferimenti(ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String) As TestataConversazione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaTestataConversazioneDaRiferimenti(DBdata, Tran, TipoRiferimento, Riferimento, TipoRiferimentoInterno, RiferimentoInterno)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Open-connection variant that passes a Nothing transaction to the full overload.
    ''' </summary>
    Public Function RecuperaTestataConversazioneDaRiferimenti(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String) As TestataConversazione
        Try
            Dim tmp As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaTestataConversazioneDaRiferimenti(DBdata, tmp, TipoRiferimento, Riferimento, TipoRiferimentoInterno, RiferimentoInterno)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the filter one condition at a time. Nessuno for a type and an empty string for a
    ''' reference add no condition and so match anything. Example: Prodotto, "A1", Nessuno, "" gives
    ''' WHERE DITTA='…' AND TIPORIFERIMENTO='PR' AND RIFERIMENTO=?.
    ''' </summary>
    Public Function RecuperaTestataConversazioneDaRiferimenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String) As TestataConversazione
        Try
            Dim Struttura As New TestataConversazione
            Dim Sql As String = "SELECT * FROM dt_conver_head WHERE DITTA='" & Login.Azienda & "' "
            Select Case TipoRiferimento
                Case FunzioniMessaggi.TipoRiferimento.Prodotto : Sql &= " AND TIPORIFERIMENTO='PR'"
                Case FunzioniMessaggi.TipoRiferimento.Elemento : Sql &= " AND TIPORIFERIMENTO='EL'"
                Case FunzioniMessaggi.TipoRiferimento.OrdineVendita : Sql &= " AND TIPORIFERIMENTO='OVT'"
                Case FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita : Sql &= " AND TIPORIFERIMENTO='OVR'"
            End Select
            ' The reference values go through ODBC "?" placeholders, while the type codes come
            ' from the fixed Select Case text.
            If Riferimento <> "" Then Sql &= " AND RIFERIMENTO=?"
            Select Case TipoRiferimentoInterno
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaProdotto : Sql &= " AND TIPORIFERIMENTOINTERNO='PRN'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasioneProdotto : Sql &= " AND TIPORIFERIMENTOINTERNO='PRD'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaElemento : Sql &= " AND TIPORIFERIMENTOINTERNO='ELN'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaOrdineVendita : Sql &= " AND TIPORIFERIMENTOINTERNO='OVN'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaRigaOrdineVendita : Sql &= " AND TIPORIFERIMENTOINTERNO='RON'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataProduzionePrevista : Sql &= " AND TIPORIFERIMENTOINTERNO='ROP'"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasionePrevista : Sql &= " AND TIPORIFERIMENTOINTERNO='ROE'"
            End Select
            If RiferimentoInterno <> "" Then Sql &= " AND RIFERIMENTOINTERNO=?"

            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position, not by name, so parameters must be added in
            ' the order their placeholders appear: RIFERIMENTO before RIFERIMENTOINTERNO, each
            ' only when its placeholder was added.
            If Riferimento <> "" Then MyCommand.Parameters.AddWithValue("RIFERIMENTO", Riferimento)
            If RiferimentoInterno <> "" Then MyCommand.Parameters.AddWithValue("RIFERIMENTOINTERNO", RiferimentoInterno)
            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyEnumerator As System.Collections.IEnumerator = MyDT.Rows.GetEnumerator()
            ' With no ORDER BY, which header wins when several match is left to the database's row
            ' order; only the last row read is kept.
            While MyEnumerator.MoveNext()
                Struttura = RiempiStrutturaTestataConversazione(MyEnumerator)
            End While
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns the connection and transaction. It commits only when the nested insert returns a
    ''' positive key; otherwise it rolls back and returns -1. Errors are logged under the fixed name
    ''' "PWNET" rather than the user.
    ''' </summary>
    Public Function InserisciTestataConversazione(ByVal Domanda As String, ByVal AssegnataA As String, ByVal Privata As Boolean, ByVal RiceviNotifica As Boolean, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String, ByVal Origine As TipoOrigine) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciTestataConversazione(DBdata, DBdataTran, Domanda, AssegnataA, Privata, RiceviNotifica, TipoRiferimento, Riferimento, TipoRiferimentoInterno, RiferimentoInterno, Origine)
            ' The nested overload swallows its own errors and returns -1, so this check turns that
            ' result into an exception to reach the rollback. Without it, a header whose first
            ' reply failed would be committed.
            If Chiave <= 0 Then Throw New Exception("er_InserisciTestataConversazione")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Needs an open connection and a started transaction, since every command here is created with
    ''' DBdataTran. Returns the new key, or -1 after logging. The header and its first reply are
    ''' written together, and this method does not commit.
    ''' </summary>
    Public Function InserisciTestataConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Domanda As String, ByVal AssegnataA As String, ByVal Privata As Boolean, ByVal RiceviNotifica As Boolean, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String, ByVal Origine As TipoOrigine) As Integer
        Try
            Dim Chiave As Integer = 1
            ' Next key is MAX(CHIAVE)+1 across the whole table, not per company. Example: a
            ' maximum of 41 gives 42; an empty text result leaves the initial 1. The select runs
            ' inside the caller's transaction.
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_conver_head FOR UPDATE"
            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim MaxChiave As String = MyCommand.ExecuteScalar() & ""
            If MaxChiave <> "" Then Chiave = Integer.Parse(MaxChiave) + 1

            ' The column list and the VALUES list are matched by position. The three "?"
            ' placeholders are ASSEGNATAA, RIFERIMENTO and RIFERIMENTOINTERNO, in that order, and
            ' are bound in that same order below.
            Sql = "INSERT INTO dt_conver_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DOMANDA,DATACREAZIONE,ULTIMOAGGIORNAMENTO,"
            Sql &= "CREATADA,ASSEGNATAA,PRIVATA,RISPOSTERICEVUTE,RICEVINOTIFICA,TIPORIFERIMENTO,RIFERIMENTO,TIPORIFERIMENTOINTERNO,RIFERIMENTOINTERNO,CONCLUSA,ORIGINE)"
            ' INUSE 0 and empty USERINUSE/PRGINUSE; STATO is written as an empty string a few
            ' values later.
            Sql &= " VALUES(0,'','',"
            ' PWDATA takes the database's CURRENT_TIMESTAMP, while DATACREAZIONE and
            ' ULTIMOAGGIORNAMENTO below take the application's local clock.
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.AlfaNumericoNoSpace) & "','',"
            Sql &= CStr(Chiave) & ","
            ' The question text is passed through ValidateString with JustStrongPunctuationString
            ' before being placed between quotes.
            Sql &= "'" & Utility.ValidateString(Domanda, TelnoVan.TelnoVan.MatchType.JustStrongPunctuationString) & "',"
            ' Formatted with the invariant culture, so the text layout does not depend on the
            ' machine's regional settings; creation and last update start equal.
            Sql &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql &= "'" & Login.Utente & "',"
            Sql &= "?,"
            ' Written as lowercase "true"/"false" text, which the Boolean.Parse in
            ' RiempiStrutturaTestataConversazione reads back.
            Sql &= "'" & Privata.ToString.ToLower & "',"
            ' Starts at -1 because the opening question is itself inserted as a reply, which adds
            ' 1 and brings the count to 0.
            Sql &= "-1,"
            Sql &= "'" & RiceviNotifica.ToString.ToLower & "',"
            ' Each enum member has a case so exactly one value and comma are appended. A value
            ' outside the enum would append nothing and leave the VALUES list one column short.
            Select Case TipoRiferimento
                Case FunzioniMessaggi.TipoRiferimento.Prodotto : Sql &= "'PR',"
                Case FunzioniMessaggi.TipoRiferimento.Elemento : Sql &= "'EL',"
                Case FunzioniMessaggi.TipoRiferimento.OrdineVendita : Sql &= "'OVT',"
                Case FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita : Sql &= "'OVR',"
                Case FunzioniMessaggi.TipoRiferimento.Nessuno : Sql &= "'',"
            End Select

            Sql &= "?,"
            Select Case TipoRiferimentoInterno
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaProdotto : Sql &= "'PRN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasioneProdotto : Sql &= "'PRD',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaElemento : Sql &= "'ELN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaOrdineVendita : Sql &= "'OVN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaRigaOrdineVendita : Sql &= "'RON',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataProduzionePrevista : Sql &= "'ROP',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasionePrevista : Sql &= "'ROE',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.Nessuno : Sql &= "'',"
            End Select
            Sql &= "?,"
            ' Every new conversation starts open; ConcludiConversazione is the code shown that
            ' sets this to 'true'.
            Sql &= "'false',"
            Select Case Origine
                Case FunzioniMessaggi.TipoOrigine.Nessuno : Sql &= "''"
                Case FunzioniMessaggi.TipoOrigine.ProspettoSpedizioni : Sql &= "'prospettospedizioni'"
            End Select
            Sql &= ")"
            MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns a Nothing string into an empty one, so each parameter gets a
            ' string value.
            MyCommand.Parameters.AddWithValue("ASSEGNATAA", AssegnataA & "")
            MyCommand.Parameters.AddWithValue("RIFERIMENTO", Riferimento & "")
            MyCommand.Parameters.AddWithValue("RIFERIMENTOINTERNO", RiferimentoInterno & "")
            Dim CountExec As Integer = MyCommand.ExecuteNonQuery()
            ' Exactly one inserted row is required; anything else is treated as failure.
            If CountExec <> 1 Then Throw New Exception("er_InserisciTestataConversazione_Dati")

            ' The first reply repeats the question and the header's references. It runs after the
            ' header insert in the same transaction, so it can already see the new header,
            ' increment its counter and possibly send mail.
            If InserisciDettaglioConversazione(DBdata, DBdataTran, Chiave, Domanda, TipoRiferimento, Riferimento, TipoRiferimentoInterno, RiferimentoInterno) <= 0 Then Throw New Exception("er_InserisciDettaglioConversazione")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only a transactional overload exists, so the caller owns the commit or rollback. Zero
    ''' affected rows throws, and the result is logged and returned as False.
    ''' </summary>
    Public Function ConcludiConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveConversazione As Integer) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_conver_head SET CONCLUSA='true' WHERE CHIAVE=" & ChiaveConversazione
            Dim MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim CountExec As Integer = MyCommand.ExecuteNonQuery()
            If CountExec <= 0 Then Throw New Exception("er_ConcludiConversazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
#End Region
#Region "Dettaglio Conversazione"
    ''' <summary>
    ''' Mirrors one dt_conver_dett row. Data and Utente are read from the audit columns PWDATA and
    ''' PWUTENTE rather than from dedicated columns.
    ''' </summary>
    Public Structure DettaglioConversazione
        Dim Chiave As Integer
        Dim ChiaveConversazione As Integer
        Dim Risposta As String
        Dim Data As Date
        Dim Utente As String
        Dim TipoRiferimento As TipoRiferimento
        Dim Riferimento As String
        Dim TipoRiferimentoInterno As TipoRiferimentoInterno
        Dim RiferimentoInterno As String
    End Structure
    ''' <summary>
    ''' Same reading rules as the header mapper, including the PRD code and Nessuno for unknown
    ''' codes. Errors return a default structure after logging.
    ''' </summary>
    Private Function RiempiStrutturaDettaglioConversazione(ByVal RigheDati As IEnumerator) As DettaglioConversazione
        Try
            Dim Struttura As New DettaglioConversazione
            With Struttura
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveConversazione = RigheDati.Current("CHIAVECONVERSAZIONE")
                .Risposta = RigheDati.Current("RISPOSTA")
                .Data = RigheDati.Current("PWDATA")
                .Utente = RigheDati.Current("PWUTENTE")
                Select Case RigheDati.Current("TIPORIFERIMENTO")
                    Case "PR" : .TipoRiferimento = TipoRiferimento.Prodotto
                    Case "EL" : .TipoRiferimento = TipoRiferimento.Elemento
                    Case "OVT" : .TipoRiferimento = FunzioniMessaggi.TipoRiferimento.OrdineVendita
                    Case "OVR" : .TipoRiferimento = FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita
                    Case "" : .TipoRiferimento = TipoRiferimento.Nessuno
                    Case Else : .TipoRiferimento = TipoRiferimento.Nessuno
                End Select
                .Riferimento = RigheDati.Current("RIFERIMENTO")
                Select Case RigheDati.Current("TIPORIFERIMENTOINTERNO")
                    Case "PRN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaProdotto
                    Case "PRD" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataEvasioneProdotto
                    Case "ELN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaElemento
                    Case "OVN" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaOrdineVendita
                    Case "RON" : .TipoRiferimentoInterno = TipoRiferimentoInterno.NotaRigaOrdineVendita
                    Case "ROP" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataProduzionePrevista
                    Case "ROE" : .TipoRiferimentoInterno = TipoRiferimentoInterno.DataEvasionePrevista
                    Case "" : .TipoRiferimentoInterno = TipoRiferimentoInterno.Nessuno
                    Case Else : .TipoRiferimentoInterno = TipoRiferimentoInterno.Nessuno
                End Select
                .RiferimentoInterno = RigheDati.Current("RIFERIMENTOINTERNO")
            End With
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper, closed in Finally if an exception skipped the Close.
    ''' </summary>
    Public Function RecuperaDettaglioConversazione(ByVal Chiave As Integer) As DettaglioConversazione
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaDettaglioConversazione(DBdata, Tran, Chiave)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Open-connection variant with no transaction; the caller keeps the connection.
    ''' </summary>
    Public Function RecuperaDettaglioConversazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As DettaglioConversazione
        Try
            Dim tmp As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaDettaglioConversazione(DBdata, tmp, Chiave)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up a single reply by its own CHIAVE, not by conversation; use
    ''' RecuperaElencoDettagliConversazione for all replies of a conversation.
    ''' </summary>
    Public Function RecuperaDettaglioConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As DettaglioConversazione
        Try
            Dim Struttura As New DettaglioConversazione
            Dim Sql As String = "SELECT * FROM dt_conver_dett WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyEnumerator As System.Collections.IEnumerator = MyDT.Rows.GetEnumerator()
            While MyEnumerator.MoveNext()
                Struttura = RiempiStrutturaDettaglioConversazione(MyEnumerator)
            End While
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper returning the list, or Nothing on error.
    ''' </summary>
    Public Function RecuperaElencoDettagliConversazione(ByVal Chiave As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaElencoDettagliConversazione(DBdata, Tran, Chiave)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Open-connection variant with no transaction.
    ''' </summary>
    Public Function RecuperaElencoDettagliConversazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ArrayList
        Try
            Dim tmp As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaElencoDettagliConversazione(DBdata, tmp, Chiave)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an ArrayList of boxed DettaglioConversazione values in the order the database
    ''' returns them (no ORDER BY). It is empty when the conversation has no replies and Nothing on
    ''' error, so callers must tell the two apart.
    ''' </summary>
    Public Function RecuperaElencoDettagliConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveConversazione As Integer) As ArrayList
        Try
            Dim Elenco As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_conver_dett WHERE DITTA='" & Login.Azienda & "' AND CHIAVECONVERSAZIONE=" & ChiaveConversazione
            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyEnumerator As System.Collections.IEnumerator = MyDT.Rows.GetEnumerator()
            While MyEnumerator.MoveNext()
                Elenco.Add(RiempiStrutturaDettaglioConversazione(MyEnumerator))
            End While

            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns the transaction for a single reply. A non-positive key, including a failed notification
    ''' mail, rolls back both the reply and the counter increment.
    ''' </summary>
    Public Function InserisciDettaglioConversazione(ByVal ChiaveConversazione As Integer, ByVal Risposta As String, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciDettaglioConversazione(DBdata, DBdataTran, ChiaveConversazione, Risposta, TipoRiferimento, Riferimento, TipoRiferimentoInterno, RiferimentoInterno)
            If Chiave <= 0 Then Throw New Exception("er_InserisciDettaglioConversazione")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Needs an open connection and transaction from the caller. A second connection, DBdata1, is
    ''' opened from Login.DBString, outside the transaction, and used only to read user email
    ''' addresses from an_utenti. It is closed in Finally.
    ''' </summary>
    Public Function InserisciDettaglioConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveConversazione As Integer, ByVal Risposta As String, ByVal TipoRiferimento As TipoRiferimento, ByVal Riferimento As String, ByVal TipoRiferimentoInterno As TipoRiferimentoInterno, ByVal RiferimentoInterno As String) As Integer
        Dim DBdata1 As New Odbc.OdbcConnection
        Try
            DBdata1.ConnectionString = Login.DBString
            DBdata1.Open()
            Dim Chiave As Integer = 1
            ' Same MAX+1 scheme as the header: the key is global to the table and the select runs
            ' inside the caller's transaction.
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_conver_dett FOR UPDATE"
            Dim MyCommand As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim MaxChiave As String = MyCommand.ExecuteScalar() & ""
            If MaxChiave <> "" Then Chiave = Integer.Parse(MaxChiave) + 1

            ' As with the header insert, the column and value lists are matched by position; the
            ' two "?" are RIFERIMENTO and RIFERIMENTOINTERNO, bound in that order below.
            Sql = "INSERT INTO dt_conver_dett (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECONVERSAZIONE,RISPOSTA,TIPORIFERIMENTO,RIFERIMENTO,TIPORIFERIMENTOINTERNO,RIFERIMENTOINTERNO)"
            Sql &= " VALUES(0,'','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.AlfaNumericoNoSpace) & "','',"
            Sql &= CStr(Chiave) & ","
            ' The conversation key is not checked here; the counter update below requires exactly
            ' one matching header, so a missing header makes the insert fail.
            Sql &= ChiaveConversazione & ","
            ' The reply text is passed through ValidateString with JustStrongPunctuationString
            ' before quoting, as the question is in the header insert.
            Sql &= "'" & Utility.ValidateString(Risposta, TelnoVan.TelnoVan.MatchType.JustStrongPunctuationString) & "',"
            Select Case TipoRiferimento
                Case FunzioniMessaggi.TipoRiferimento.Prodotto : Sql &= "'PR',"
                Case FunzioniMessaggi.TipoRiferimento.Elemento : Sql &= "'EL',"
                Case FunzioniMessaggi.TipoRiferimento.OrdineVendita : Sql &= "'OVT',"
                Case FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita : Sql &= "'OVR',"
                Case FunzioniMessaggi.TipoRiferimento.Nessuno : Sql &= "'',"
            End Select

            Sql &= "?,"
            Select Case TipoRiferimentoInterno
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaProdotto : Sql &= "'PRN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasioneProdotto : Sql &= "'PRD',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaElemento : Sql &= "'ELN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaOrdineVendita : Sql &= "'OVN',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.NotaRigaOrdineVendita : Sql &= "'RON',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataProduzionePrevista : Sql &= "'ROP',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.DataEvasionePrevista : Sql &= "'ROE',"
                Case FunzioniMessaggi.TipoRiferimentoInterno.Nessuno : Sql &= "'',"
            End Select
            Sql &= "?)"
            MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("RIFERIMENTO", Riferimento & "")
            MyCommand.Parameters.AddWithValue("RIFERIMENTOINTERNO", RiferimentoInterno & "")
            Dim CountExec As Integer = MyCommand.ExecuteNonQuery()
            If CountExec <> 1 Then Throw New Exception("er_InserisciDettaglioConversazione")

            ' Keeps RisposteRicevute in step with the reply rows; it is incremented in the same
            ' transaction so both are kept or discarded together.
            Sql = "UPDATE dt_conver_head SET RISPOSTERICEVUTE = RISPOSTERICEVUTE + 1 WHERE CHIAVE=" & ChiaveConversazione
            MyCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            CountExec = MyCommand.ExecuteNonQuery()
            If CountExec <> 1 Then Throw New Exception("er_AggiornaConversazione")
            ' Re-reads the header through the same transaction so the command is enlisted. If the
            ' read fails, the default structure has AssegnataA Nothing, which VB compares equal to
            ' "", so no mail is sent.
            Dim Testata As TestataConversazione = RecuperaTestataConversazione(DBdata, DBdataTran, ChiaveConversazione)
            ' Notification happens only for assigned conversations; unassigned ones just store the
            ' reply.
            If Testata.AssegnataA <> "" Then
                Dim Subject As String = "Nuovo aggiornamento per la conversazione"
                ' The body is HTML. The reply text and plain reference codes are HTML-encoded;
                ' descriptions come from GetCodeValue lookups on an_prod or an_enti by CODICE.
                Dim Messaggio = "Hai ricevuto questo messaggio<BR>"
                Messaggio &= System.Net.WebUtility.HtmlEncode(Risposta) & "<BR>"
                Messaggio &= "Relativamente alla conversazione con riferimento"
                Select Case TipoRiferimento
                    Case FunzioniMessaggi.TipoRiferimento.Prodotto
                        Messaggio &= "Prodotto : " & System.Net.WebUtility.HtmlEncode(Riferimento) & " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", Riferimento, "CODICE", "DESCRIZIONE", True, Nothing, "")
                    Case FunzioniMessaggi.TipoRiferimento.Elemento
                        Messaggio &= "Cliente : " & System.Net.WebUtility.HtmlEncode(Riferimento) & " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Riferimento, "CODICE", "RAGIONE", True, Nothing, "")
                    Case FunzioniMessaggi.TipoRiferimento.OrdineVendita
                        ' Order references are resolved through FunzioniOrdiniVendita with the
                        ' same Login. DataOrdine must be yyyyMMdd text for ParseExact, or the
                        ' exception makes this return -1 and the caller rolls back.
                        Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                        Dim Ordine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(Riferimento)
                        Messaggio &= "Numero Ordine : " & Ordine.NumeroOrdine & " del " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Case FunzioniMessaggi.TipoRiferimento.RigaOrdineVendita
                        Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                        ' A sales-order-line reference yields both the order number and date and
                        ' the product code with its description.
                        Dim RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(Riferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        Messaggio &= "Ordine : " & RigaOrdine.NumeroOrdine & " del " & Date.ParseExact(RigaOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "<BR>"

                        Messaggio &= "Prodotto : " & RigaOrdine.Prodotto & " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", RigaOrdine.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "")
                End Select
                ' The sender is the current user's email from an_utenti, read over the separate
                ' DBdata1 connection.
                Dim EmailMittente As String = Utility.GetCodeValue(DBdata1, "an_utenti", Login.Utente, "CODICE", "EMAIL", False, Nothing, "", -1)
                Dim EmailDestinatario As String = ""
                ' Sends to the other side of the conversation. Example: created by U1 and assigned
                ' to U2; a reply by U2 mails U1, and a reply by U1 or anyone else mails U2.
                If Login.Utente = Testata.AssegnataA Then
                    EmailDestinatario = Utility.GetCodeValue(DBdata1, "an_utenti", Testata.CreataDa, "CODICE", "EMAIL", False, Nothing, "", -1)
                Else
                    EmailDestinatario = Utility.GetCodeValue(DBdata1, "an_utenti", Testata.AssegnataA, "CODICE", "EMAIL", False, Nothing, "", -1)
                End If

                ' A failed send throws, so this returns -1 and the owning transaction rolls back:
                ' the reply, and for a new conversation the header too, is not saved when the mail
                ' cannot be sent.
                If Utility.SendMail(EmailMittente, EmailDestinatario, "", "", Login.SMTP, Login.SMTPUser, Login.SMTPPassword, Login.SMTPPort, Login.SMTPSSL, Messaggio, True, Subject, Nothing, False, False) = False Then Throw New Exception("er_sendmail")
            End If
            ' Closes the lookup connection on success; the Finally repeats this when an exception
            ' skipped it.
            DBdata1.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBdata1.State <> 0 Then DBdata1.Close()
        End Try
    End Function
#End Region

End Class
