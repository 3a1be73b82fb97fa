' Reads field metadata from an_tabelle_field and system mail templates from vl_modmailsys over
' ODBC, turning rows into CampoTabella values, lists of field names or a ModelloMailSistema, and
' declares several plain data holders used elsewhere in the class. Each lookup comes in a chain of
' overloads: one opens its own connection from Login.DBString, one reuses a caller's open
' connection without a transaction, and the last builds the command on that connection and an
' optional transaction. Failures are logged with Utility.LogRecord and turned into Nothing or
' stResult.Failed instead of being rethrown. Field lookups only see rows whose STATO is null or
' empty.
Imports System.Web
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Drawing.Imaging
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Maps the row under the enumerator's Current position onto a CampoTabella, so the caller must
    ''' already have called MoveNext. Any conversion error, such as a DBNull in a column read with
    ''' CStr or CBool, is logged and yields Nothing for that row.
    ''' </summary>
    Private Function RiempiStrutturaCampoTabella(ByVal RigheDati As IEnumerator) As CampoTabella
        Dim Campo As CampoTabella = Nothing
        Try
            Campo.Tabella = CStr(RigheDati.Current("NOMETABELLA"))
            Campo.Campo = CStr(RigheDati.Current("CAMPO"))
            Campo.Tipo = CType(RigheDati.Current("TIPO"), TipoCampo)
            Campo.DBRif = CStr(RigheDati.Current("DBRIF"))
            Campo.TabRif = CStr(RigheDati.Current("TABRIF"))
            Campo.CodRif = CStr(RigheDati.Current("CODRIF"))
            Campo.DescRif = CStr(RigheDati.Current("DESCRIF"))
            Campo.UsaDitta = CBool(RigheDati.Current("USADITTA"))
            Campo.Link = CBool(RigheDati.Current("LINK"))
            Campo.LinkUrl = CStr(RigheDati.Current("LINKURL"))
            Campo.Multiplo = CBool(RigheDati.Current("MULTIPLO"))
            Campo.CharSep = CStr(RigheDati.Current("CHARSEP"))
            Campo.AppDict = CStr(RigheDati.Current("APPDICT"))
            Campo.Enum = CStr(RigheDati.Current("ENUM"))
            Campo.ListaAggregate = New ArrayList()
            ' AGGREGATE holds comma-separated integer codes, e.g. "1,3,1" becomes a list of the
            ' two codes 1 and 3, because the repeated 1 is skipped. An empty value splits into one
            ' empty item whose CInt throws, so the whole field then comes back as Nothing.
            Dim ElencoAggregate As String = CStr(RigheDati.Current("AGGREGATE"))
            For Each Funzione As String In ElencoAggregate.Split(","c)
                Dim Funz As FunzioniWidget.FunzioniAggregate = CType(CInt(Funzione), FunzioniWidget.FunzioniAggregate)
                If Not Campo.ListaAggregate.Contains(Funz) Then Campo.ListaAggregate.Add(Funz)
            Next
            Campo.EnableX = CBool(RigheDati.Current("ENABLEX"))
            Campo.EnableY = CBool(RigheDati.Current("ENABLEY"))
            Campo.EnableVal = CBool(RigheDati.Current("ENABLEVAL"))
            Campo.EnableFilt = CBool(RigheDati.Current("ENABLEFILT"))
            Return Campo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own just for this call; the Finally block closes it even when the
    ''' inner lookup fails.
    ''' </summary>
    Public Function RecuperaListaCampiTabella(ByVal Tabella As String) As ArrayList
        Dim DBSys As New Odbc.OdbcConnection()
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Lista As ArrayList = RecuperaListaCampiTabella(DBSys, Tabella)
            DBSys.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Function RecuperaListaCampiTabella(ByRef DBSys As Odbc.OdbcConnection, ByVal Tabella As String) As ArrayList
        Try
            Return RecuperaListaCampiTabella(DBSys, Nothing, Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A null table name is treated as an empty string and the name is trimmed before it is escaped
    ''' into the SQL text. Each row becomes one list item, so a row that fails to map adds a Nothing
    ''' entry rather than being dropped.
    ''' </summary>
    Public Function RecuperaListaCampiTabella(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByVal Tabella As String) As ArrayList
        Try
            Dim StrSql As String = "SELECT * FROM an_tabelle_field WHERE (STATO IS NULL OR STATO = '') AND NOMETABELLA = '" & Utility.ValidateString(If(Tabella, "").Trim(), MatchType.SqlString) & "'"
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' Passing the transaction is needed when the connection has one open, so the command
            ' can run inside it.
            If DBSysTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StrSql, DBSys)
            Else
                Comando = New Odbc.OdbcCommand(StrSql, DBSys, DBSysTran)
            End If
            Dim Adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Dati As New DataTable()
            Adapter.Fill(Dati)
            Dim RigheDati As IEnumerator = Dati.Rows.GetEnumerator()
            Dim Lista As New ArrayList()
            While RigheDati.MoveNext()
                Lista.Add(RiempiStrutturaCampoTabella(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the list lookup, but returns a single field description.
    ''' </summary>
    Public Function RecuperaStrutturaCampoTabella(ByVal Tabella As String, ByVal Campo As String) As CampoTabella
        Dim DBSys As New Odbc.OdbcConnection()
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Struttura As CampoTabella = RecuperaStrutturaCampoTabella(DBSys, Tabella, Campo)
            DBSys.Close()
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Function RecuperaStrutturaCampoTabella(ByRef DBSys As Odbc.OdbcConnection, ByVal Tabella As String, ByVal Campo As String) As CampoTabella
        Try
            Return RecuperaStrutturaCampoTabella(DBSys, Nothing, Tabella, Campo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both the table and the field name are trimmed, with null read as empty, and escaped into the
    ''' WHERE clause.
    ''' </summary>
    Public Function RecuperaStrutturaCampoTabella(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByVal Tabella As String, ByVal Campo As String) As CampoTabella
        Try
            Dim StrSql As String = "SELECT * FROM an_tabelle_field WHERE (STATO IS NULL OR STATO = '')"
            StrSql = StrSql & " AND NOMETABELLA = '" & Utility.ValidateString(If(Tabella, "").Trim(), MatchType.SqlString) & "'"
            StrSql = StrSql & " AND CAMPO = '" & Utility.ValidateString(If(Campo, "").Trim(), MatchType.SqlString) & "'"
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StrSql, DBSys)
            Else
                Comando = New Odbc.OdbcCommand(StrSql, DBSys, DBSysTran)
            End If
            Dim Adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Dati As New DataTable()
            Adapter.Fill(Dati)
            Dim RigheDati As IEnumerator = Dati.Rows.GetEnumerator()
            Dim Struttura As CampoTabella = Nothing
            ' If several rows match, each one is mapped in turn and the last one wins; with no
            ' rows the result stays Nothing.
            While RigheDati.MoveNext()
                Struttura = RiempiStrutturaCampoTabella(RigheDati)
            End While
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCampiAbilitati(ByVal TabellaCampo As String, ByVal Enabled As EnabledFor) As ArrayList
        Dim DBSys As New Odbc.OdbcConnection()
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Lista As ArrayList = RecuperaListaCampiAbilitati(DBSys, TabellaCampo, Enabled)
            DBSys.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    Public Function RecuperaListaCampiAbilitati(ByRef DBSys As Odbc.OdbcConnection, ByVal TabellaCampo As String, ByVal Enabled As EnabledFor) As ArrayList
        Try
            Return RecuperaListaCampiAbilitati(DBSys, Nothing, TabellaCampo, Enabled)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other lookups, the table name goes in through a "?" placeholder. ODBC binds such
    ''' placeholders by position, so the name given to the parameter does not matter.
    ''' </summary>
    Public Function RecuperaListaCampiAbilitati(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByVal TabellaCampo As String, ByVal Enabled As EnabledFor) As ArrayList
        Try
            Dim StrSql As String = "SELECT CAMPO FROM an_tabelle_field WHERE (STATO IS NULL OR STATO = '')"
            StrSql &= " AND NOMETABELLA = ?"
            ' Each EnabledFor value adds the matching flag test; a value not listed here adds no
            ' test, so every active field of the table is returned.
            Select Case Enabled
                Case EnabledFor.AsseX
                    StrSql &= " AND ENABLEX = 1"
                Case EnabledFor.AsseY
                    StrSql &= " AND ENABLEY = 1"
                Case EnabledFor.Valore
                    StrSql &= " AND ENABLEVAL = 1"
                Case EnabledFor.Filtri
                    StrSql &= " AND ENABLEFILT = 1"
            End Select
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(StrSql, DBSys)
            Else
                Comando = New Odbc.OdbcCommand(StrSql, DBSys, DBSysTran)
            End If
            Comando.Parameters.AddWithValue("@NOMETABELLA", If(TabellaCampo, "").Trim())
            Dim Adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Dati As New DataTable()
            Adapter.Fill(Dati)
            Dim RigheDati As IEnumerator = Dati.Rows.GetEnumerator()
            Dim Lista As New ArrayList()
            While RigheDati.MoveNext()
                ' Only the raw CAMPO values are collected, as objects, in the order the database
                ' returns them.
                Lista.Add(RigheDati.Current("CAMPO"))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has no error handling of its own: a DBNull or an out-of-range value, such as a port outside
    ''' 0 to 65535 for CUShort, throws to the caller, whose Catch turns it into stResult.Failed.
    ''' </summary>
    Public Function RiempiStrutturaModelloMailSistema(ByVal Riga As DataRow) As ModelloMailSistema
        Return New ModelloMailSistema With {
            .Codice = CStr(Riga("CODICE")),
            .Descrizione = CStr(Riga("DESCRIZIONE")),
            .CC = CStr(Riga("CC")),
            .CCN = CStr(Riga("CCN")),
            .ConfermaLettura = CBool(Riga("CONFERMALETTURA")),
            .SMTP = New SMTPInfo With {
                .Server = CStr(Riga("SMTP")),
                .User = CStr(Riga("SMTPUSER")),
                .Password = CStr(Riga("SMTPPASSWORD")),
                .Port = CUShort(Riga("SMTPPORT")),
                .SSL = CBool(Riga("SMTPSSL")),
                .Sender = CStr(Riga("SENDER"))
            },
            .Oggetto = CStr(Riga("OGGETTO")),
            .Corpo = CStr(Riga("CORPO")),
            .Lingua = CStr(Riga("LINGUA"))
        }
    End Function

    ''' <summary>
    ''' The Using block disposes the connection on every path, and the lookup runs without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaModelloMailSistema(ByVal Codice As String, ByVal Lingua As String, ByVal LinguaFallback As String, ByRef Modello As ModelloMailSistema) As stResult
        Try
            Dim Risultato As stResult
            Using DBSys As New Odbc.OdbcConnection(Login.DBString)
                DBSys.Open()
                Risultato = RecuperaModelloMailSistema(DBSys, Nothing, Codice, Lingua, LinguaFallback, Modello)
            End Using
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Failed
        End Try
    End Function

    Public Function RecuperaModelloMailSistema(ByVal DBSys As Odbc.OdbcConnection, ByVal DBSysTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Lingua As String, ByVal LinguaFallback As String, ByRef Modello As ModelloMailSistema) As stResult
        Try
            ' The CASE expression gives the requested language 1 and the fallback 0, so with
            ' Lingua "IT" and LinguaFallback "EN" an IT row sorts ahead of an EN row and the
            ' fallback is used only when no IT row exists.
            Dim StrSql As String = "SELECT * FROM vl_modmailsys WHERE CODICE = '" & Utility.ValidateString(Codice, MatchType.SqlString) & "'  AND LINGUA IN ('" & Utility.ValidateString(Lingua, MatchType.SqlString) & "','" & Utility.ValidateString(LinguaFallback, MatchType.SqlString) & "') ORDER BY CASE WHEN LINGUA = '" & Utility.ValidateString(Lingua, MatchType.SqlString) & "' THEN 1 ELSE 0 END DESC"
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, DBSysTran, StrSql, Nothing)
            ' Only the first row is read. On NotFound or Failed the ByRef Modello is left as the
            ' caller passed it.
            If Not Righe.MoveNext() Then
                Return stResult.NotFound
            End If
            Modello = RiempiStrutturaModelloMailSistema(Righe.Current)
            Return stResult.Found
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Failed
        End Try
    End Function

    ''' <summary>
    ''' Collects the result of a password reset request: an internal error detail and a message,
    ''' both empty on success.
    ''' </summary>
    Public Class EistoCreaRichiestaResetPassword

        Public ErroreInterno As String

        Public MessaggioErrore As String

        Public ReadOnly Property Successo() As Boolean
            Get
                ' Success requires both texts to report IsEmpty; setting either one marks the
                ' request as failed.
                Return ErroreInterno.IsEmpty() AndAlso MessaggioErrore.IsEmpty()
            End Get
        End Property

        Public ReadOnly Property DescErrore() As String
            Get
                ' The user-facing MessaggioErrore takes priority, and ErroreInterno is returned
                ' only when no message was set.
                If Successo Then
                    Return Nothing
                ElseIf MessaggioErrore.IsEmpty() Then
                    Return ErroreInterno
                Else
                    Return MessaggioErrore
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Value type holding a user's account record: identity, login options, password policy and
    ''' last-access details.
    ''' </summary>
    Public Structure StrutturaUtente
        Public Codice As String
        Public Stato As String
        Public UserName As String
        Public Password As String
        Public Nome As String
        Public Cognome As String
        Public EMail As String
        Public Lingua As String
        Public Stampante As String
        Public UtenteZetaFax As String
        Public GruppoAziende As String
        Public AmministratoreSito As Boolean
        Public AbilitaEsterno As Boolean
        Public GiorniValiditaPassword As ScadenzaPwd
        Public DataPassword As Integer
        Public NumMaxSchede As Integer
        Public Tipo As TipologiaUtente
        Public Responsabile As String
        Public PassComplex As Complessita
        Public WinUser As String
        Public AutoWin As Boolean
        Public Colore As String
        Public TipoLoginAbilitati As TipologiaLogin
        Public AppUltimoAccesso As String
        ''' <summary>
        ''' Stays Nothing when no previous access is recorded.
        ''' </summary>
        Public DataUltimoAccesso As Nullable(Of Date)
        Public TipoUltimoAccesso As TipologiaLogin
        Public TentativiLogin As Integer
        Public CultureInfo As String
        Public ReadOnly Property DescrizioneUtente() As String
            Get
                ' Trimming removes the separating space when one part is empty, so a user with
                ' only Nome set gets just Nome back.
                Return (Nome & " " & Cognome).Trim()
            End Get
        End Property
    End Structure

    ''' <summary>
    '''     Classe che copre le informazioni di accesso relative all'azienda
    ''' </summary>
    Public Class AccessoAziendaDesc

        ''' <summary>
        ''' Code and description of a company the user can access, with a flag for the default one.
        ''' </summary>
        Public Codice As String
        Public Descrizione As String
        Public Predefinito As Boolean
        ''' <summary>
        ''' The company's groups; the list is not created here, so it stays Nothing until it is
        ''' assigned.
        ''' </summary>
        Public Gruppi As List(Of AccessoGruppoDesc)

    End Class

    ''' <summary>
    '''     Classe che copre le informazioni di accesso relative al gruppo
    ''' </summary>
    Public Class AccessoGruppoDesc

        ''' <summary>
        ''' Code and description of a group within a company, with a flag for the default group.
        ''' </summary>
        Public Codice As String
        Public Descrizione As String
        Public Predefinito As Boolean

    End Class

    ''' <summary>
    '''     Classe che definisce lo stato di una data riga prodotto con l'esplosione delle chiavi commessa e/o ddt.
    ''' </summary>
    Partial Public Class CalcoloDisponibilita

        ''' <summary>
        '''     Classe che definisce lo stato approvvigionamento di un impegno dato
        ''' </summary>
        Partial Public Class Approvvigionamento

            Public Tipo As String      ' A -> Arrivo, C -> Conto Lavoro, P -> Produzione

            ''' <summary>
            ''' ChiaveTestata and ChiaveRiga identify the order header and row that supply the
            ''' commitment.
            ''' </summary>
            Public ChiaveTestata As Integer
            Public ChiaveRiga As Integer
            ''' <summary>
            ''' Competenza is the committed quantity covered by this order row.
            ''' </summary>
            Public Competenza As Decimal
            Public QtaConsegnata As Decimal

            ''' <summary>
            '''     Restituisce il tipo di ordine
            ''' </summary>
            Public ReadOnly Property TipoOrdine As TipoOrdine
                Get
                    ' Any code other than the three listed, including Nothing, falls through to
                    ' TipoOrdine.Nessuno.
                    Select Case Tipo
                        Case "A"
                            Return TipoOrdine.OrdineFornitore

                        Case "C"
                            Return TipoOrdine.OrdineContoLavoro

                        Case "P"
                            Return TipoOrdine.ProposteRiordino

                    End Select

                    Return TipoOrdine.Nessuno
                End Get
            End Property

            ''' <summary>
            '''     Costruttore della classe approvvigionamento di un impegno
            ''' </summary>
            ''' <param name="Tipo">Tipo di approvvigionamento</param>
            ''' <param name="ChiaveTestata">Testata ordine</param>
            ''' <param name="ChiaveRiga">Riga ordine</param>
            ''' <param name="Competenza">Quantita' impegnata</param>
            Public Sub New(ByVal Login As StrutturaLogin,
                           ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                           ByVal Tipo As String, ByVal ChiaveTestata As Integer, ByVal ChiaveRiga As Integer, ByVal Competenza As Decimal,
                           ByVal ChiaveImpegno As Integer, ByVal ChiaveRigaImpegno As Integer)

                '
                ' Inizializzazioni
                Me.Tipo = Tipo
                Me.ChiaveTestata = ChiaveTestata
                Me.ChiaveRiga = ChiaveRiga
                Me.Competenza = Competenza
                ' Fields are set and the delivered quantity starts at zero before
                ' CalcolaQtaConsegnata runs with the caller's connection, transaction and
                ' commitment keys. ChiaveImpegno and ChiaveRigaImpegno are only passed on to it
                ' and are not kept in any field.
                Me.QtaConsegnata = 0
                '
                ' Calcolo della quantita' consegnata in base al tipo di documento
                CalcolaQtaConsegnata(Login, DBData, DBDataTran, ChiaveImpegno, ChiaveRigaImpegno)

            End Sub

        End Class

    End Class

End Class
