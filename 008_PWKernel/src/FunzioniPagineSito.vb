' Reads and writes the database rows behind site mail templates, shared content blocks, template
' attachments and home-page header images, and builds HTML fragments that summarise an order for a
' mail. All work goes through ODBC on the company database, plus the archive database wherever a
' file is stored or removed. Most operations come in up to three overloads: one opens its own
' connection (and a transaction for writes) from the login's connection strings, one takes an open
' connection, and one also takes a transaction and runs the SQL. Apart from the constructor, every
' method catches its own exceptions, logs them through the helper and returns Nothing, False or an
' empty string, so callers must check results, usually a key above zero. Templates and blocks keep
' a temporary and a current version per code and language: edits go to the temporary row, and a
' release copies it onto the current row.
#Region "Imports"
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
#End Region

Public Class FunzioniPagineSito

    ''' <summary>
    ''' Login data shared by every method: connection strings, company code (Azienda), user,
    ''' program, language and web alias all come from here.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper used throughout for logging, parameter lookup, string validation, decryption and path
    ''' building; it is built once per instance from the same login.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The login arrives untyped and is cast to StrutturaLogin, so an object of another type makes
    ''' the cast throw here. The same login is handed to the helper, and each later method reads
    ''' company, user and connection strings from it.
    ''' </summary>
    Public Sub New(ByVal LoginValue As Object)
        Login = CType(LoginValue, StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Modulistica Mail"

#Region "Impostazioni Modello Mail"

    ''' <summary>
    ''' Marks which version of a template or block row is meant, stored as a number in the ATT_TEMP
    ''' column: 0 for the current version, 1 for the temporary one. Nessuno is an alias with the
    ''' same value 0, so a query made with it returns current rows.
    ''' </summary>
    Public Enum Att_Temp As Integer
        Attuale = 0
        Temporaneo = 1
        Nessuno = Attuale
    End Enum

    ''' <summary>
    ''' In-memory copy of one pw_modmail_conf row, filled column by column in
    ''' RiempiStrutturaModelloMail. A default instance has chiave 0, and every caller in this class
    ''' reads chiave 0 as "no such row".
    ''' </summary>
    Public Structure ModelloMail

        Public chiave As Integer
        Public codice As String
        Public descrizione As String
        Public Att_Temp As Att_Temp
        Public OggettoMail As String
        Public CorpoMail As String
        Public Css As String
        Public Lingua As String
        Public mailSender As String
        Public mailCC As String
        Public mailCCN As String
        Public confermaLettura As Boolean
        Public nMaxDailyMail As Integer
        Public oraMinInvMail As Decimal
        Public autoSend As Boolean
        Public modDefault As Boolean
        Public FeedBack As Boolean
        Public InvioNonCom As Boolean

    End Structure

    ''' <summary>
    ''' Maps the row under the enumerator to a ModelloMail, so the caller must already have called
    ''' MoveNext. Each column is converted implicitly, so a NULL (DBNull) in any mapped column makes
    ''' its conversion throw, and the whole row comes back as the default structure with chiave 0,
    ''' exactly as if it were missing.
    ''' </summary>
    Private Function RiempiStrutturaModelloMail(ByVal RigheDati As IEnumerator) As ModelloMail

        Try

            Return New ModelloMail With {.chiave = RigheDati.Current("CHIAVE"),
                                            .codice = RigheDati.Current("CODICE"),
                                            .descrizione = CType(RigheDati.Current("DESCRIZIONE"), String),
                                            .Lingua = RigheDati.Current("LINGUA"),
                                            .Att_Temp = RigheDati.Current("ATT_TEMP"),
                                            .OggettoMail = RigheDati.Current("OGGETTOMAIL"),
                                            .CorpoMail = RigheDati.Current("CORPOMAIL"),
                                            .Css = RigheDati.Current("CSS"),
                                            .mailSender = RigheDati.Current("MAILSENDER"),
                                            .mailCC = RigheDati.Current("MAILCC"),
                                            .mailCCN = RigheDati.Current("MAILCCN"),
                                            .confermaLettura = RigheDati.Current("CONFERMALETTURA"),
                                            .nMaxDailyMail = RigheDati.Current("NMAXDAILYMAIL"),
                                            .oraMinInvMail = RigheDati.Current("ORAMININVMAIL"),
                                            .autoSend = RigheDati.Current("AUTOSEND"),
                                            .modDefault = RigheDati.Current("MODDEFAULT"),
                                            .FeedBack = RigheDati.Current("FEEDBACK"),
                                            .InvioNonCom = RigheDati.Current("INVIONONCOM")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Return Nothing from a function typed as a Structure yields the structure's default
            ' value, not a null reference, which is why callers test chiave rather than Is
            ' Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Key lookup with a private connection to the company database that is closed on every path; a
    ''' failure gives the default structure.
    ''' </summary>
    Public Function RecuperaModelloMail(kModello As Integer) As ModelloMail

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            ' Assigning to the function name sets the result without leaving the method, so the
            ' Close on the next line still runs in the normal path.
            RecuperaModelloMail = RecuperaModelloMail(_DBAzienda, Nothing, kModello)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the paths where an exception skipped the explicit Close.
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection but no transaction; the connection is not
    ''' reassigned despite ByRef.
    ''' </summary>
    Public Function RecuperaModelloMail(ByRef DBdata As OdbcConnection, kModello As Integer) As ModelloMail

        Try

            Return RecuperaModelloMail(DBdata, Nothing, kModello)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core lookup by primary key. Only rows of the current company or with no company, and with an
    ''' empty or NULL STATO, are visible, so the key of another company's row yields chiave 0.
    ''' </summary>
    Public Function RecuperaModelloMail(ByRef DBdata As OdbcConnection,
                                        ByRef DBdataTran As OdbcTransaction, kModello As Integer) As ModelloMail

        Try

            Dim _ModelloMail As New ModelloMail
            ' The key is an Integer, so concatenating it adds only digits; the company goes
            ' through the single ? placeholder.
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVE=" & kModello
            Dim _SQLCommand As OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with a pending local transaction to carry
            ' that transaction, so the command is enlisted whenever the caller passed one.
            If DBdataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)
            ' ODBC placeholders are positional: names like @DITTA are ignored and values bind in
            ' the order added, so this order must follow the ? marks. Appending an empty string
            ' turns a Nothing company into ''.
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim _SQLReader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            ' Fill uses the connection that is already open and leaves it open, reading the whole
            ' result into memory before the loop.
            _SQLReader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            ' If several rows matched, the last one read wins; with no rows the default structure
            ' (chiave 0) is returned.
            While _RigheDati.MoveNext

                _ModelloMail = RiempiStrutturaModelloMail(_RigheDati)

            End While

            Return _ModelloMail

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lookup by code, language and version with a private connection closed on every path.
    ''' </summary>
    Public Function RecuperaModelloMail(ByVal codeModello As String, Lingua As String, AttualeTemp As Att_Temp) As ModelloMail

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            ' Goes straight to the overload that takes a transaction, passing Nothing for it.
            RecuperaModelloMail = RecuperaModelloMail(_DBAzienda, Nothing, codeModello, Lingua, AttualeTemp)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaModelloMail(ByRef DBdata As OdbcConnection,
                                        ByVal codeModello As String, Lingua As String, AttualeTemp As Att_Temp) As ModelloMail

        Try

            Return RecuperaModelloMail(DBdata, Nothing, codeModello, Lingua, AttualeTemp)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core lookup by code and version. With a language the row for that language is searched; with
    ''' an empty or Nothing language (VB compares Nothing equal to "") the most recently stamped row
    ''' of the code in any language is taken, ordered by PWDATA descending.
    ''' </summary>
    Public Function RecuperaModelloMail(ByRef DBdata As OdbcConnection,
                                        ByRef DBdataTran As OdbcTransaction,
                                        ByVal codeModello As String, Lingua As String, AttualeTemp As Att_Temp) As ModelloMail

        Try
            Dim _ModelloMail As New ModelloMail
            ' The version flag is concatenated as its number (0 or 1); company and code are bound
            ' to ? marks.
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND ATT_TEMP=" & AttualeTemp & " AND CODICE=?"

            ' Only one of the two tails is appended: the language branch has no ORDER BY, so if
            ' several rows share that code, language and version, the order the database returns
            ' them in decides which one is taken.
            If Lingua <> "" Then
                _SQLString = _SQLString & " AND LINGUA=?"
            Else
                _SQLString = _SQLString & " ORDER BY PWDATA DESC"
            End If

            Dim _SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Company, then code, then (only when the language filter was appended) language,
            ' matching the ? marks left to right; with an empty language no third parameter is
            ' added, so the count still matches.
            _SQLCommand.Parameters.AddWithValue("@CODICE", codeModello & "")
            If Lingua <> "" Then _SQLCommand.Parameters.AddWithValue("@LINGUA", Lingua & "")
            Dim _SQLReader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLReader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            While _RigheDati.MoveNext

                _ModelloMail = RiempiStrutturaModelloMail(_RigheDati)
                ' Only the first row is used, which with an empty language is the newest because
                ' of the ORDER BY.
                Exit While

            End While

            Return _ModelloMail

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds, with a private connection, the lookup of all current templates indexed by code and
    ''' then by language.
    ''' </summary>
    Public Function recuperaHashModelliMail() As Hashtable

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            ' Result is set through the function name so that the Close below still runs.
            recuperaHashModelliMail = recuperaHashModelliMail(_DBAzienda, Nothing)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function recuperaHashModelliMail(ByRef DBdata As OdbcConnection) As Hashtable

        Try

            Return recuperaHashModelliMail(DBdata, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other lookups there is no company or STATO filter, so current rows of every
    ''' company are read. The result maps CODICE to an inner Hashtable that maps LINGUA to
    ''' ModelloMail.
    ''' </summary>
    Public Function recuperaHashModelliMail(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction) As Hashtable

        Try

            Dim listaModelli As New Hashtable
            Dim _ModelloMail As New ModelloMail
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf WHERE ATT_TEMP=0" 'solo attuali, il default lo recupero dalla tabella parametri
            Dim _SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)
            Dim _SQLReader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLReader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            While _RigheDati.MoveNext
                ' Example: rows (A, IT) and (A, EN) give one outer key A whose inner table holds
                ' IT and EN. A second row with the same code and language makes Hashtable.Add
                ' throw, and the whole method returns Nothing.
                If listaModelli.ContainsKey(_RigheDati.Current("CODICE")) Then

                    ' The outer value is typed Object, so Add is late-bound onto the inner
                    ' Hashtable created for the first row of that code.
                    listaModelli(_RigheDati.Current("CODICE")).Add(_RigheDati.Current("LINGUA"), RiempiStrutturaModelloMail(_RigheDati))

                Else
                    Dim modelloLingue As New Hashtable
                    ' First row of a code: its inner table is created with this row's language
                    ' before being stored under the code.
                    modelloLingue.Add(_RigheDati.Current("LINGUA"), RiempiStrutturaModelloMail(_RigheDati))
                    listaModelli.Add(_RigheDati.Current("CODICE"), modelloLingue)

                End If
            End While

            Return listaModelli

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns, with a private connection, every visible version of one template code.
    ''' </summary>
    Public Function RecuperaListaModelliMailDaCodiceModello(Codice As String) As ArrayList

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaListaModelliMailDaCodiceModello = RecuperaListaModelliMailDaCodiceModello(_DBAzienda, Nothing, Codice)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaListaModelliMailDaCodiceModello(ByRef DBdata As OdbcConnection,
                                                            Codice As String) As ArrayList

        Try

            Return RecuperaListaModelliMailDaCodiceModello(DBdata, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Collects every row of the code for the current or no company with empty STATO, in all
    ''' languages and both versions, newest PWDATA first. An unknown code gives an empty list, a
    ''' failure gives Nothing.
    ''' </summary>
    Public Function RecuperaListaModelliMailDaCodiceModello(ByRef DBdata As OdbcConnection,
                                                            ByRef DadataTran As OdbcTransaction,
                                                            Codice As String) As ArrayList

        Try

            Dim listaModelliCodice As New ArrayList
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL) AND CODICE=? ORDER BY PWDATA DESC"
            Dim _SQLCommand As OdbcCommand = Nothing

            If DadataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DadataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@CODICE", Codice & "")
            Dim _SQLReader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLReader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            While _RigheDati.MoveNext
                ' Rows that fail to map still enter the list, as default structures with chiave 0.
                listaModelliCodice.Add(RiempiStrutturaModelloMail(_RigheDati))
            End While

            Return listaModelliCodice

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Runs the temporary-version save in one transaction on a fresh connection: either every row
    ''' written by the inner overload is committed, or a failing step rolls all of them back.
    ''' </summary>
    Public Function SalvaModelloMailTemp(codeModello As String,
                                         lingua As String,
                                         oggettoMail As String,
                                         corpoMail As String,
                                         CSS As String,
                                         mailSender As String,
                                         mailCC As String,
                                         mailCCN As String,
                                         confermaLettura As Boolean,
                                         autoSend As Boolean,
                                         nMaxDailyMail As Integer,
                                         oraMinInvMail As Decimal,
                                         modelloDefault As Boolean,
                                         InvioNonComulabile As Boolean) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            ' The transaction spans the edited row and all the other versions touched in the
            ' second phase of the inner overload.
            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not SalvaModelloMailTemp(_DBAzienda, _TranDBAzienda,
                                        codeModello, lingua,
                                        oggettoMail, corpoMail, CSS, mailSender, mailCC, mailCCN, confermaLettura, autoSend, nMaxDailyMail, oraMinInvMail, modelloDefault, InvioNonComulabile) Then

                ' The inner overload signals failure with False rather than an exception, so one
                ' is raised here to reach the rollback.
                Throw New Exception("er_SalvaModello_" & codeModello)

            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            ' The transaction is Nothing only when opening the connection or beginning the
            ' transaction failed, and then there is nothing to roll back.
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' salva le modifiche del modello e crea la versione temporanea per tutte le lingue disponibili a parametro
    ''' </summary>
    Public Function SalvaModelloMailTemp(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         codeModello As String,
                                         lingua As String,
                                         oggettoMail As String,
                                         corpoMail As String,
                                         CSS As String,
                                         mailSender As String,
                                         mailCC As String,
                                         mailCCN As String,
                                         confermaLettura As Boolean,
                                         autoSend As Boolean,
                                         nMaxDailyMail As Integer,
                                         oraMinInvMail As Decimal,
                                         modelloDefault As Boolean,
                                         InvioNonComulabile As Boolean) As Boolean

        ' Two phases on the caller's connection and transaction. First the temporary row for the
        ' given language is updated, or inserted if missing, with all edited values. Then every
        ' stored version of the same code, current rows included, is rewritten so that
        ' confermaLettura, autoSend, nMaxDailyMail, oraMinInvMail, modelloDefault and
        ' InvioNonComulabile match the edit, while each version keeps its own subject, body and
        ' CSS.
        Try

            'aggiorno le modifiche alla lingua attuale
            Dim modello As ModelloMail = RecuperaModelloMail(DBdata, DBdataTran, codeModello, lingua, Att_Temp.Temporaneo)

            ' chiave above zero means the temporary row exists; its stored description is passed
            ' back unchanged, since this save does not edit descriptions.
            If modello.chiave > 0 Then

                If Not modifyModelloMail_dati(DBdata,
                                              DBdataTran,
                                              modello.chiave,
                                              modello.descrizione,
                                              oggettoMail,
                                              corpoMail,
                                              CSS,
                                              mailSender,
                                              mailCC,
                                              mailCCN,
                                              confermaLettura,
                                              autoSend,
                                              nMaxDailyMail,
                                              oraMinInvMail,
                                              modelloDefault,
                                              InvioNonComulabile) Then

                    Throw New Exception("er_modifyModelloMail_dati_" & modello.chiave)

                End If

            Else

                ' A new temporary row starts with an empty description; ModificaDescModelloMail
                ' can set it later for the whole code.
                If Not InsertModelloMail_dati(DBdata, DBdataTran, codeModello, "", lingua, Att_Temp.Temporaneo, oggettoMail, corpoMail, CSS, mailSender, mailCC, mailCCN, confermaLettura, autoSend, nMaxDailyMail, oraMinInvMail, modelloDefault, InvioNonComulabile) Then
                    Throw New Exception("er_InsertModelloMail_dati_" & codeModello)
                End If

            End If

            'recupero le altre versioni, eventualmente inserisco quella che manca
            Dim modelliRecuperatiLingua As ArrayList = RecuperaListaModelliMailDaCodiceModello(DBdata,
                                                                                              DBdataTran,
                                                                                              codeModello)

            ' Languages configured in the parameters; each entry's key is the language code,
            ' uppercased before it becomes LINGUA. The versions list above is read after the first
            ' phase, so it already holds the row just written.
            Dim listalingue As IEnumerator = Utility.GetParameters("PWNET", "LINGUE", True).GetEnumerator

            ' If the versions query failed the list is Nothing and Count throws, which lands in
            ' the catch and returns False.
            If modelliRecuperatiLingua.Count > 0 Then

                For Each item As ModelloMail In modelliRecuperatiLingua

                    ' The language enumerator is walked once for each stored version; Reset after
                    ' the loop rewinds it for the next version.
                    While listalingue.MoveNext

                        If item.chiave > 0 Then

                            ' Addresses are carried over only where this version still had the
                            ' same sender as the edited row had before the edit. Example: the
                            ' edited row had sender x and is saved with y; a version with x gets
                            ' y, a version with z keeps z. When no temporary row existed, modello
                            ' is the default structure, and VB compares Nothing equal to "", so
                            ' versions with an empty sender receive the new one.
                            Dim mailsend As String = item.mailSender
                            If item.mailSender = modello.mailSender Then mailsend = mailSender

                            Dim mailCCCopy As String = item.mailCC
                            ' CC and CCN follow the same comparison independently, so a version
                            ' can take the new CC while keeping its own CCN.
                            If item.mailCC = modello.mailCC Then mailCCCopy = mailCC

                            Dim mailCCNCopy As String = item.mailCCN
                            If item.mailCCN = modello.mailCCN Then mailCCNCopy = mailCCN

                            ' The version keeps its own description, subject, body and CSS; only
                            ' the addresses computed above and the shared flags and limits are
                            ' replaced. The update must hit exactly one row or the whole save
                            ' fails.
                            If Not modifyModelloMail_dati(DBdata,
                                                       DBdataTran,
                                                       item.chiave,
                                                       item.descrizione,
                                                       item.OggettoMail,
                                                       item.CorpoMail,
                                                       item.Css,
                                                       mailsend,
                                                       mailCCCopy,
                                                       mailCCNCopy,
                                                       confermaLettura,
                                                       autoSend,
                                                       nMaxDailyMail,
                                                       oraMinInvMail,
                                                       modelloDefault,
                                                       InvioNonComulabile) Then

                                Throw New Exception("er_modifyModelloMail_dati_" & item.chiave)

                            End If

                        Else

                            ' Branch for a version with no key: a temporary row is inserted for
                            ' the language currently enumerated, using the edited content and the
                            ' edited row's description, or "" when it had none.
                            If Not InsertModelloMail_dati(DBdata,
                                               DBdataTran,
                                               codeModello,
                                               If(modello.descrizione, ""),
                                               listalingue.Current.key.toupper,
                                                Att_Temp.Temporaneo, oggettoMail, corpoMail, CSS,
                                               mailSender, mailCC, mailCCN, confermaLettura, autoSend, nMaxDailyMail, oraMinInvMail, modelloDefault, InvioNonComulabile) Then
                                Throw New Exception("er_InsertModelloMail_dati_" & codeModello)
                            End If

                        End If

                    End While

                    ' IEnumerator is forward-only; without Reset the next version would see
                    ' MoveNext return False at once and would not be processed at all.
                    listalingue.Reset()

                Next

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'inserisce la riga vuota per un nuovo modello mail
    Public Function AddModelloMail(codeModello As String, descrizione As String) As Boolean

        ' Creates the rows of a new template code inside one transaction on a fresh connection, so
        ' a failure on any language leaves no rows behind.
        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not AddModelloMail(_DBAzienda, _TranDBAzienda, codeModello, descrizione) Then
                Throw New Exception("er_AddModuloMail_" & codeModello)
            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    'inserisce la riga vuota per un nuovo modello mail
    Public Function AddModelloMail(ByRef DBdata As OdbcConnection,
                                   codeModello As String,
                                   descrizione As String) As Boolean

        Try

            ' With no transaction each per-language insert runs in autocommit mode, so a failure
            ' midway leaves the languages already inserted in place.
            Return AddModelloMail(DBdata, Nothing, codeModello, descrizione)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'inserisce la riga vuota per un nuovo modello mail
    Public Function AddModelloMail(ByRef DBdata As OdbcConnection,
                                   ByRef DBdataTran As OdbcTransaction,
                                   codeModello As String,
                                   descrizione As String) As Boolean

        ' Inserts one empty temporary row per configured language, carrying only code and
        ' description: texts empty, flags False, numbers zero. Languages are stored uppercased
        ' from the parameter keys, matching the keys used when saving.
        Try

            ' The language list is the same parameter read in SalvaModelloMailTemp, so both
            ' methods produce rows for the same languages.
            Dim listalinguePWNET As IEnumerator = Utility.GetParameters("PWNET", "LINGUE", True).GetEnumerator

            While listalinguePWNET.MoveNext

                If Not InsertModelloMail_dati(DBdata,
                                            DBdataTran,
                                            codeModello,
                                            descrizione,
                                            listalinguePWNET.Current.key.toupper,
                                             Att_Temp.Temporaneo, "", "", "", "", "", "", False, False, 0, 0, False, False) Then

                    Throw New Exception("er_InsertModelloMail_dati_" & codeModello)

                End If

            End While

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    'modifica del record sia per la versione temporanea sia per quella attuale
    Public Function modifyModelloMail_dati(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           kModello As Integer,
                                           descrizione As String,
                                           oggettoMail As String,
                                           corpoMail As String,
                                           CSS As String,
                                           mailSender As String,
                                           mailCC As String,
                                           mailCCN As String,
                                           confermaLettura As Boolean,
                                           autoSend As Boolean,
                                           nMaxDailyMail As Integer,
                                           oraMinInvMail As Decimal,
                                           modelloDefault As Boolean,
                                           InvioNonComulabile As Boolean) As Boolean

        ' Rewrites every editable column of one template row found by CHIAVE, whichever version it
        ' is, and stamps PWDATA, user and program. The command always takes the caller's
        ' transaction, and success requires exactly one updated row, so an unknown key returns
        ' False.
        Try

            Dim _SQLstring As String = "UPDATE pw_modmail_conf"
            _SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
            _SQLstring += " PWUTENTE=?,"
            _SQLstring += " PWPROGRAMMA=?,"
            ' Free-text fields are embedded as quoted literals after Utility.ValidateString; If(x,
            ' "") turns Nothing into an empty string first.
            _SQLstring += " DESCRIZIONE='" & Utility.ValidateString(If(descrizione, "").ToString, MatchType.Message) & "',"
            _SQLstring += " OGGETTOMAIL='" & Utility.ValidateString(If(oggettoMail, "").ToString, MatchType.Message) & "',"
            _SQLstring += " CORPOMAIL='" & Utility.ValidateString(If(corpoMail, "").ToString, MatchType.Message) & "',"
            ' CSS, like user and program, is bound as a ? parameter instead of being embedded.
            _SQLstring += " CSS=?,"
            _SQLstring += " MAILSENDER='" & Utility.ValidateString(If(mailSender, "").ToString, MatchType.Message) & "',"
            _SQLstring += " MAILCC='" & Utility.ValidateString(If(mailCC, "").ToString, MatchType.Message) & "',"
            _SQLstring += " MAILCCN='" & Utility.ValidateString(If(mailCCN, "").ToString, MatchType.Message) & "',"
            ' Booleans are written as integers through Convert_BooleanToInt, the same form the row
            ' mapper reads back.
            _SQLstring += " CONFERMALETTURA=" & Utility.Convert_BooleanToInt(confermaLettura) & ","
            _SQLstring += " AUTOSEND=" & Utility.Convert_BooleanToInt(autoSend) & ","
            ' The daily limit is an Integer, so only digits are concatenated.
            _SQLstring += " NMAXDAILYMAIL=" & nMaxDailyMail & ","
            ' The hour is rounded to two decimals and a comma turned into a dot, because
            ' Decimal.ToString follows the current culture. Example: 8.456 under a comma-decimal
            ' culture prints "8,46" and is written as 8.46.
            _SQLstring += " ORAMININVMAIL=" & Math.Round(oraMinInvMail, 2).ToString.Replace(",", ".") & ","
            _SQLstring += " MODDEFAULT=" & Utility.Convert_BooleanToInt(modelloDefault) & ","
            _SQLstring += " INVIONONCOM=" & Utility.Convert_BooleanToInt(InvioNonComulabile)
            ' The key alone selects the row; no company or STATO condition applies on update.
            _SQLstring += " WHERE CHIAVE=" & kModello

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            ' Bound in the order of the ? marks: PWUTENTE, PWPROGRAMMA, then CSS.
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@CSS", CSS & "")
            ' ExecuteNonQuery returns the affected row count; anything other than 1 is treated as
            ' failure.
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_pw_modmail_conf")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'inserimento del record sia della versione temporanea sia per quella attuale
    Public Function InsertModelloMail_dati(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           codeModello As String,
                                           descrizione As String,
                                           lingua As String,
                                           AttTemp As Att_Temp,
                                           oggettoMail As String,
                                           corpoMail As String,
                                           CSS As String,
                                           mailSender As String,
                                           mailCC As String,
                                           mailCCN As String,
                                           confermaLettura As Boolean,
                                           autoSend As Boolean,
                                           nMaxDailyMail As Integer,
                                           oraMinInvMail As Decimal,
                                          modelloDefault As Boolean,
                                          InvioNonComulabile As Boolean) As Boolean

        ' Inserts one template row for the current company with the given version flag. INUSE 0,
        ' empty USERINUSE, PRGINUSE and STATO, and FEEDBACK 0 are fixed, so the new row passes the
        ' empty-STATO filter of the lookups.
        Try

            Dim _SQLstring As String = "INSERT INTO pw_modmail_conf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,LINGUA,ATT_TEMP,OGGETTOMAIL,CORPOMAIL,CSS,MAILSENDER,MAILCC,MAILCCN,CONFERMALETTURA,AUTOSEND,NMAXDAILYMAIL,ORAMININVMAIL,MODDEFAULT,FEEDBACK,INVIONONCOM)"
            ' The first three ? marks are user, program and company; the literal '' after them
            ' fills STATO.
            _SQLstring += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            _SQLstring += "?,"
            _SQLstring += "'" & Utility.ValidateString(If(descrizione, "").ToString, MatchType.Message) & "',"
            _SQLstring += "?,"
            ' The enum concatenates as its number: Temporaneo gives 1, Attuale 0.
            _SQLstring += AttTemp & ","
            _SQLstring += "'" & Utility.ValidateString(If(oggettoMail, "").ToString, MatchType.Message) & "',"
            _SQLstring += "'" & Utility.ValidateString(If(corpoMail, "").ToString, MatchType.Message) & "',"
            _SQLstring += "?,"
            _SQLstring += "'" & Utility.ValidateString(If(mailSender, "").ToString, MatchType.Message) & "',"
            _SQLstring += "'" & Utility.ValidateString(If(mailCC, "").ToString, MatchType.Message) & "',"
            _SQLstring += "'" & Utility.ValidateString(If(mailCCN, "").ToString, MatchType.Message) & "',"
            _SQLstring += Utility.Convert_BooleanToInt(confermaLettura) & ","
            _SQLstring += Utility.Convert_BooleanToInt(autoSend) & ","
            _SQLstring += nMaxDailyMail & ","
            ' Same two-decimal, dot-separated form as in the update.
            _SQLstring += Math.Round(oraMinInvMail, 2).ToString.Replace(",", ".") & ","
            ' The literal 0 after MODDEFAULT fills FEEDBACK, following the column order of the
            ' INSERT list.
            _SQLstring += Utility.Convert_BooleanToInt(modelloDefault) & ",0,"
            _SQLstring += Utility.Convert_BooleanToInt(InvioNonComulabile) & ")"

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            ' Six parameters, added in placeholder order: user, program, company, code, language,
            ' CSS.
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@CODICE", codeModello & "")
            _SQLCommand.Parameters.AddWithValue("@LINGUA", lingua & "")
            _SQLCommand.Parameters.AddWithValue("@CSS", CSS & "")
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_pw_modmail_conf")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Publishes the temporary version of one code and language as the current one, committing or
    ''' rolling back as a single transaction.
    ''' </summary>
    Public Function RilasciaModelloMail(codeModello As String, Lingua As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not RilasciaModelloMail(_DBAzienda,
                                       _TranDBAzienda,
                                       codeModello,
                                       Lingua) Then

                Throw New Exception("er_RilasciaModelloMail_" & codeModello)

            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Requires the temporary row for the code and language to exist. If a current row exists it is
    ''' overwritten with every field of the temporary one, description included; otherwise a current
    ''' row is inserted as a copy. The temporary row is left unchanged, so editing can go on from
    ''' it.
    ''' </summary>
    Private Function RilasciaModelloMail(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         codeModello As String,
                                         Lingua As String) As Boolean

        'inserisco la versione attuale riproponendo quella temporanea

        Try

            Dim modelloTemp As ModelloMail = RecuperaModelloMail(DBdata, DBdataTran, codeModello, Lingua, Att_Temp.Temporaneo)
            ' A missing temporary version is an error, not a no-op: the exception makes the outer
            ' method roll back and return False.
            If modelloTemp.chiave <= 0 Then Throw New Exception("er_modelloTemp_" & codeModello & "_" & Lingua)

            ' The current version is looked up with the same code and language; the language must
            ' be non-empty, otherwise both lookups fall back to the newest row of any language.
            Dim modelloAtt As ModelloMail = RecuperaModelloMail(DBdata, DBdataTran, codeModello, Lingua, Att_Temp.Attuale)
            If modelloAtt.chiave > 0 Then

                If Not modifyModelloMail_dati(DBdata,
                                              DBdataTran,
                                              modelloAtt.chiave,
                                              modelloTemp.descrizione,
                                              modelloTemp.OggettoMail,
                                              modelloTemp.CorpoMail,
                                              modelloTemp.Css,
                                              modelloTemp.mailSender,
                                              modelloTemp.mailCC,
                                              modelloTemp.mailCCN,
                                              modelloTemp.confermaLettura,
                                              modelloTemp.autoSend,
                                              modelloTemp.nMaxDailyMail,
                                              modelloTemp.oraMinInvMail,
                                              modelloTemp.modDefault,
                                              modelloTemp.InvioNonCom) Then

                    Throw New Exception("er_modifyModelloMail_dati_" & modelloAtt.chiave)

                End If

            Else

                ' The insert takes code and language from the temporary row itself, which came
                ' from the filtered lookup above.
                If Not InsertModelloMail_dati(DBdata,
                                           DBdataTran,
                                           modelloTemp.codice,
                                           modelloTemp.descrizione,
                                           modelloTemp.Lingua,
                                            Att_Temp.Attuale,
                                            modelloTemp.OggettoMail,
                                            modelloTemp.CorpoMail,
                                            modelloTemp.Css,
                                            modelloTemp.mailSender,
                                            modelloTemp.mailCC,
                                            modelloTemp.mailCCN,
                                            modelloTemp.confermaLettura,
                                            modelloTemp.autoSend,
                                            modelloTemp.nMaxDailyMail,
                                            modelloTemp.oraMinInvMail,
                                            modelloTemp.modDefault,
                                            modelloTemp.InvioNonCom) Then

                    Throw New Exception("er_InsertModelloMail_dati_" & codeModello)

                End If

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes the description of a template code inside its own transaction on a fresh connection.
    ''' </summary>
    Public Function ModificaDescModelloMail(ByVal CodiceModello As String, ByVal Descrizione As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim tran As OdbcTransaction = Nothing

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            tran = _DBAzienda.BeginTransaction

            If Not ModificaDescModelloMail(_DBAzienda, tran, CodiceModello, Descrizione) Then Throw New Exception("Er_Edit")

            tran.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets the same description on every row with that code, across languages, versions and
    ''' companies, since the WHERE holds only CODICE. Both inputs are trimmed. At least one updated
    ''' row is required, so an unknown code returns False.
    ''' </summary>
    Public Function ModificaDescModelloMail(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceModello As String, ByVal Descrizione As String) As Boolean

        Try

            Dim _SQLString As String = ""

            _SQLString = "UPDATE pw_modmail_conf SET"
            _SQLString = _SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            _SQLString = _SQLString & " PWUTENTE=?,"
            _SQLString = _SQLString & " PWPROGRAMMA=?,"
            _SQLString = _SQLString & " DESCRIZIONE='" & Utility.ValidateString((If(Descrizione, "")).Trim, MatchType.Message) & "'"
            ' The code is compared after Trim, so leading or trailing spaces in the argument do
            ' not stop a match.
            _SQLString = _SQLString & " WHERE CODICE='" & Utility.ValidateString((If(CodiceModello, "")).Trim, MatchType.Message) & "'"

            Dim _UpdateCommand As OdbcCommand = New OdbcCommand
            If DBDataTran Is Nothing Then _UpdateCommand = New OdbcCommand(_SQLString, DBData) Else _UpdateCommand = New OdbcCommand(_SQLString, DBData, DBDataTran)
            _UpdateCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _UpdateCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' More than one updated row is expected here, one per language and version, hence the
            ' test for zero rather than for exactly one.
            If _UpdateCommand.ExecuteNonQuery <= 0 Then Throw New Exception("ER_UpdateDettaglioModello")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#Region "Modulistica Blocco Comune"

#Region "Impostazioni Modello Blocco"

    ''' <summary>
    ''' One row of pw_modpart_conf, a reusable content block per code, language and version. Corpo
    ''' is kept as Object and holds whatever the CORPO column returns.
    ''' </summary>
    Public Structure ModelloBlocco

        Public chiave As Integer
        Public codice As String
        Public descrizione As String
        Public Lingua As String
        Public Css As String
        Public Corpo As Object
        Public Att_Temp As Att_Temp

    End Structure

    ''' <summary>
    ''' Same mapping rule as for templates: the enumerator must be on a row, and a NULL in CHIAVE,
    ''' CODICE, DESCRIZIONE, LINGUA, CSS or ATT_TEMP gives the default structure with chiave 0.
    ''' CORPO goes into an Object, so a NULL body arrives as DBNull instead of failing the row.
    ''' </summary>
    Private Function RiempiStrutturaModelloBlocco(ByVal RigheDati As IEnumerator) As ModelloBlocco

        Try

            Return New ModelloBlocco With {.chiave = RigheDati.Current("CHIAVE"),
                                           .codice = RigheDati.Current("CODICE"),
                                           .descrizione = CType(RigheDati.Current("DESCRIZIONE"), String),
                                           .Lingua = RigheDati.Current("LINGUA"),
                                           .Css = RigheDati.Current("CSS"),
                                           .Corpo = RigheDati.Current("CORPO"),
                                           .Att_Temp = RigheDati.Current("ATT_TEMP")}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Public entry with a different name from the core overloads; it opens a private connection
    ''' and calls RecuperaModelloBlocco.
    ''' </summary>
    Public Function RecuperaModelloModelloBlocco(ByVal ChiaveModello As Integer) As ModelloBlocco

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaModelloModelloBlocco = RecuperaModelloBlocco(_DBAzienda, Nothing, ChiaveModello)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaModelloBlocco(ByRef DBData As OdbcConnection, ByVal ChiaveModello As Integer) As ModelloBlocco

        Try

            Return RecuperaModelloBlocco(DBData, Nothing, ChiaveModello)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Block by key, visible only for the current or no company and empty STATO; with several
    ''' matches the last row read wins, with none chiave is 0.
    ''' </summary>
    Public Function RecuperaModelloBlocco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveModello As Integer) As ModelloBlocco

        Try
            Dim _ModelloBlocco As New ModelloBlocco
            Dim _SQLString As String = "SELECT * FROM pw_modpart_conf WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL) AND CHIAVE=" & ChiaveModello
            Dim _SQLCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                _SQLCommand = New OdbcCommand(_SQLString, DBData)
            Else
                _SQLCommand = New OdbcCommand(_SQLString, DBData, DBDataTran)
            End If
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim _SQLreader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLreader.Fill(_Dati)

            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            While _RigheDati.MoveNext
                _ModelloBlocco = RiempiStrutturaModelloBlocco(_RigheDati)
            End While

            Return _ModelloBlocco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lookup by code, language and version with a private connection closed on every path.
    ''' </summary>
    Public Function RecuperaModelloModelloBlocco(ByVal codeModello As String, Lingua As String, AttualeTemp As Att_Temp) As ModelloBlocco

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaModelloModelloBlocco = RecuperaModelloBlocco(_DBAzienda, Nothing, codeModello, Lingua, AttualeTemp)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaModelloBlocco(ByRef Dadata As OdbcConnection, ByVal codeModello As String, Lingua As String, AttualeTemp As Att_Temp) As ModelloBlocco

        Try

            Return RecuperaModelloBlocco(Dadata, Nothing, codeModello, Lingua, AttualeTemp)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the template lookup, the language is always a filter: an empty language matches only
    ''' rows stored with LINGUA '', with no fallback to another language.
    ''' </summary>
    Public Function RecuperaModelloBlocco(ByRef Dadata As OdbcConnection,
                                          ByRef DadataTran As OdbcTransaction,
                                          ByVal codeModello As String,
                                          Lingua As String, AttualeTemp As Att_Temp) As ModelloBlocco

        Try
            Dim _ModelloBlocco As New ModelloBlocco
            ' The version flag is concatenated as its number; company, language and code are bound
            ' in that left-to-right order.
            Dim _SQLString As String = "SELECT * FROM pw_modpart_conf WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL) AND LINGUA=? AND CODICE=? AND ATT_TEMP=" & AttualeTemp
            Dim _SQLCommand As OdbcCommand = Nothing

            If DadataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, Dadata) Else _SQLCommand = New OdbcCommand(_SQLString, Dadata, DadataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@LINGUA", Lingua & "")
            _SQLCommand.Parameters.AddWithValue("@CODICE", codeModello & "")
            Dim _SQLreader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLreader.Fill(_Dati)

            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            ' If more than one row matches, the last one read is returned.
            While _RigheDati.MoveNext
                _ModelloBlocco = RiempiStrutturaModelloBlocco(_RigheDati)
            End While

            Return _ModelloBlocco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the blocks of one language with a private connection closed on every path.
    ''' </summary>
    Public Function RecuperaListaModelloBlocco(ByVal Lingua As String) As ArrayList

        Dim _DBAzienda As New OdbcConnection

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaListaModelloBlocco = RecuperaListaModelloBlocco(_DBAzienda, Nothing, Lingua)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaListaModelloBlocco(ByRef Dadata As OdbcConnection, ByVal Lingua As String) As ArrayList

        Try

            Return RecuperaListaModelloBlocco(Dadata, Nothing, Lingua)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Every visible block of one language, current and temporary alike, so a caller wanting one
    ''' version must check Att_Temp on each item.
    ''' </summary>
    Public Function RecuperaListaModelloBlocco(ByRef Dadata As OdbcConnection,
                                               ByRef DadataTran As OdbcTransaction,
                                               ByVal Lingua As String) As ArrayList

        Try

            Dim _ModelloBlocco As New ArrayList
            Dim _SQLString As String = "SELECT * FROM pw_modpart_conf WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL) AND LINGUA=?"
            Dim _SQLCommand As OdbcCommand = Nothing
            If DadataTran Is Nothing Then

                _SQLCommand = New OdbcCommand(_SQLString, Dadata)

            Else

                _SQLCommand = New OdbcCommand(_SQLString, Dadata, DadataTran)

            End If
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@LINGUA", Lingua & "")

            Dim _SQLreader As New OdbcDataAdapter(_SQLCommand)
            Dim _Dati As New DataTable
            _SQLreader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator

            While _RigheDati.MoveNext
                _ModelloBlocco.Add(RiempiStrutturaModelloBlocco(_RigheDati))
            End While

            Return _ModelloBlocco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Upserts one block version inside a transaction on a fresh connection.
    ''' </summary>
    Public Function SalvaModelloBlocco(ByVal codeModello As String, Lingua As String, descrizione As String, corpo As Object, CSS As String, Att_temp As Att_Temp) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not SalvaModelloBlocco(_DBAzienda, _TranDBAzienda, codeModello, Lingua, descrizione, corpo, CSS, Att_temp) Then
                Throw New Exception("er_SalvaModelloBlocco_" & codeModello & "_" & Lingua)
            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes the block for the given code, language and version: with no row (chiave 0) one is
    ''' inserted with the given description, otherwise the existing row gets the new description,
    ''' body and CSS. Unlike the template save, the caller picks the version and no other language
    ''' is touched.
    ''' </summary>
    Public Function SalvaModelloBlocco(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeModello As String, Lingua As String, descrizione As String, corpo As Object, CSS As String, Att_Temp As Att_Temp) As Boolean

        Try

            'aggiorno le modifiche alla lingua attuale
            Dim modello As ModelloBlocco = RecuperaModelloBlocco(DBdata, DBdataTran, codeModello, Lingua, Att_Temp)

            If modello.chiave <= 0 Then
                If Not InsertModelloBlocco_dati(DBdata, DBdataTran, codeModello, descrizione, Lingua, corpo, CSS, Att_Temp) Then
                    Throw New Exception("er_InsertModelloBlocco_dati_" & codeModello & "_" & Lingua)
                End If
            Else
                If Not modifyModelloBlocco_dati(DBdata, DBdataTran, modello.chiave, descrizione, corpo, CSS) Then
                    Throw New Exception("er_InsertModelloBlocco_dati_" & codeModello & "_" & Lingua)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'inserisce la riga vuota per un nuovo modello blocco per tutte le lingue caricate
    Public Function AddModelloBlocco(ByVal codeModello As String, descrizione As String) As Boolean

        ' Creates the rows of a new block code for all configured languages inside one
        ' transaction, so a failure on any language leaves none.
        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            ' The inner overload is declared without a return type, so it returns Object; Not is
            ' applied late-bound to the Boolean inside it.
            If Not AddModelloBlocco(_DBAzienda, _TranDBAzienda, codeModello, descrizione) Then
                Throw New Exception("er_AddModelloBloccol_" & codeModello)

            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one temporary block row per configured language, uppercasing the parameter key into
    ''' LINGUA, with empty body and CSS. With no declared return type, True and False come back
    ''' boxed as Object.
    ''' </summary>
    Public Function AddModelloBlocco(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeModello As String, descrizione As String)

        Try

            Dim listalinguePWNET As IEnumerator = Utility.GetParameters("PWNET", "LINGUE", True).GetEnumerator
            While listalinguePWNET.MoveNext
                If Not InsertModelloBlocco_dati(DBdata,
                                               DBdataTran,
                                               codeModello,
                                               descrizione,
                                               listalinguePWNET.Current.key.toupper, "", "", Att_Temp.Temporaneo) Then

                    Throw New Exception("er_InsertModelloBlocco_dati_" & codeModello)

                End If
            End While

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'modifica del record sia per la versione temporanea sia per quella attuale
    Private Function modifyModelloBlocco_dati(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              kModello As Integer,
                                              descrizione As String,
                                              corpo As Object,
                                              CSS As String) As Boolean

        ' Updates description, body and CSS of one block row by key and stamps PWDATA, user and
        ' program; exactly one row must change.
        Try

            Dim _SQLstring As String = "UPDATE pw_modpart_conf"
            _SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
            _SQLstring += " PWUTENTE=?,"
            _SQLstring += " PWPROGRAMMA=?,"
            _SQLstring += " DESCRIZIONE='" & Utility.ValidateString(If(descrizione, "").ToString, MatchType.Message) & "',"
            ' Corpo is an Object; concatenating an empty string converts it to text and turns
            ' Nothing into "" before validation.
            _SQLstring += " CORPO='" & Utility.ValidateString((corpo & ""), MatchType.Message) & "',"
            _SQLstring += " CSS=?"
            _SQLstring += " WHERE CHIAVE=" & kModello

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            ' Bound in ? order: user, program, then CSS.
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@CSS", CSS & "")
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_pw_modpart_conf")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'inserimento del record sia della versione temporanea sia per quella attuale
    Private Function InsertModelloBlocco_dati(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           codeModello As String,
                                           descrizione As String,
                                           lingua As String,
                                           corpo As String,
                                           CSS As String,
                                           Att_temp As Att_Temp) As Boolean

        ' Inserts one block row for the current company with empty STATO; language and version
        ' come from the caller.
        Try

            Dim _SQLstring As String = "INSERT INTO pw_modpart_conf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,LINGUA,CSS,CORPO,ATT_TEMP)"
            _SQLstring += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            _SQLstring += "?,"
            _SQLstring += "'" & Utility.ValidateString(If(descrizione, "").ToString, MatchType.Message) & "',"
            ' Placeholders run user, program, company, code, language, CSS; CSS precedes CORPO in
            ' the column list, which is why the last ? sits before the body literal.
            _SQLstring += "?,"
            _SQLstring += "?,"
            _SQLstring += "'" & Utility.ValidateString((corpo & ""), MatchType.Message) & "',"
            ' Version flag concatenated as its number, closing the VALUES list.
            _SQLstring += Att_temp & ")"

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@CODICE", codeModello & "")
            _SQLCommand.Parameters.AddWithValue("@LINGUA", lingua & "")
            _SQLCommand.Parameters.AddWithValue("@CSS", CSS & "")
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_inserrt_pw_modpart_conf")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Publishes the temporary block of a code and language inside one transaction on a fresh
    ''' connection.
    ''' </summary>
    Public Function RilasciaModelloBlocco(codeModello As String, Lingua As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not RilasciaModelloBlocco(_DBAzienda, _TranDBAzienda, codeModello, Lingua) Then
                Throw New Exception("er_RilasciaModelloBlocco_" & codeModello)
            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Copies the temporary block of a code and language into its current version; a missing
    ''' temporary row is an error that makes the outer method roll back.
    ''' </summary>
    Private Function RilasciaModelloBlocco(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           codeModello As String, Lingua As String) As Boolean

        Try

            'inserisco la versione attuale riproponendo quella temporanea
            Dim modelloTemp As ModelloBlocco = RecuperaModelloBlocco(DBdata, DBdataTran, codeModello, Lingua, Att_Temp.Temporaneo)
            If modelloTemp.chiave <= 0 Then Throw New Exception("er_modelloTemp_" & codeModello & "_" & Lingua)
            ' The current version is written through SalvaModelloBlocco with Att_Temp.Attuale,
            ' which inserts the current row the first time and updates it on later releases.
            If Not SalvaModelloBlocco(codeModello, Lingua, modelloTemp.descrizione, modelloTemp.Corpo, modelloTemp.Css, Att_Temp.Attuale) Then Throw New Exception("er_SalvaModelloBlocco_" & codeModello & "_" & Lingua)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes the description of a block code inside its own transaction on a fresh connection.
    ''' </summary>
    Public Function ModificaDescModelloBlocco(ByVal CodiceModello As String, ByVal Descrizione As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim tran As OdbcTransaction = Nothing

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            tran = _DBAzienda.BeginTransaction

            If Not ModificaDescModelloBlocco(_DBAzienda, tran, CodiceModello, Descrizione) Then Throw New Exception("Er_Edit")

            tran.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets the description on every block row with that code, in all languages and versions, and
    ''' also sets STATO to '' and DITTA to the current company on those rows, which makes them
    ''' visible to this company's lookups. At least one row must change.
    ''' </summary>
    Public Function ModificaDescModelloBlocco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceModello As String, ByVal Descrizione As String) As Boolean

        Try

            Dim _SQLString As String = ""

            _SQLString = "UPDATE pw_modpart_conf SET"
            _SQLString = _SQLString & " PWDATA=CURRENT_TIMESTAMP,"
            _SQLString = _SQLString & " PWUTENTE=?,"
            _SQLString = _SQLString & " PWPROGRAMMA=?,"
            _SQLString = _SQLString & " STATO='',"
            _SQLString = _SQLString & " DITTA=?,"
            _SQLString = _SQLString & " DESCRIZIONE='" & Utility.ValidateString((If(Descrizione, "")).Trim, MatchType.Message) & "'"
            _SQLString = _SQLString & " WHERE CODICE='" & Utility.ValidateString((If(CodiceModello, "")).Trim, MatchType.Message) & "'"

            Dim _UpdateCommand As OdbcCommand = New OdbcCommand
            If DBDataTran Is Nothing Then
                _UpdateCommand = New OdbcCommand(_SQLString, DBData)
            Else
                _UpdateCommand = New OdbcCommand(_SQLString, DBData, DBDataTran)
            End If
            _UpdateCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _UpdateCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Bound in ? order: user, program, then company for the DITTA assignment.
            _UpdateCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            If _UpdateCommand.ExecuteNonQuery <= 0 Then Throw New Exception("ER_UpdateDettaglioModello")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#End Region

#Region "Documentale Modulistica Schedulatore"

    ''' <summary>
    ''' One row of pw_modmail_conf_all, linking a template key (kModello) to a document stored
    ''' through FunzioniDocumentale (CodiceDocumento).
    ''' </summary>
    Public Structure AllegatoModMail

        Public Chiave As Integer
        Public kModello As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String

    End Structure

    ''' <summary>
    ''' Reads the reader's current row, so Read must have returned True; a NULL column makes the
    ''' implicit conversion throw and yields the default structure with Chiave 0.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoModMail(ByRef DBRead As OdbcDataReader) As AllegatoModMail

        Try

            Return New AllegatoModMail With {.Chiave = DBRead("CHIAVE"),
                                            .kModello = DBRead("KMODELLO"),
                                            .CodiceDocumento = DBRead("CODICEDOCUMENTO"),
                                            .Descrizione = DBRead("DESCRIZIONE"),
                                            .TipoDocumento = DBRead("TIPODOCUMENTO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Attachment by key with a private connection; failures at this level are logged under a fixed
    ''' identifier instead of Login.Utente.
    ''' </summary>
    Public Function RecuperaAllegatoModMail(Chiave As Integer) As AllegatoModMail

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaAllegatoModMail = RecuperaAllegatoModMail(_DBAzienda, Nothing, Chiave)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaAllegatoModMail(ByRef DBdata As OdbcConnection, Chiave As Integer) As AllegatoModMail

        Try

            Return RecuperaAllegatoModMail(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' No company filter here: the key alone selects the row.
    ''' </summary>
    Public Function RecuperaAllegatoModMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AllegatoModMail

        Try

            Dim _AllegatoModMail As New AllegatoModMail
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf_all WHERE CHIAVE=" & Chiave

            Dim _SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)

            Dim _SQLReader As OdbcDataReader = _SQLCommand.ExecuteReader
            While _SQLReader.Read
                _AllegatoModMail = RiempiStrutturaAllegatoModMail(_SQLReader)
            End While
            ' The reader is closed before returning because an ODBC connection serves one open
            ' reader at a time, and ModifyAllegatoModMail_dati and DeleteAllegatoModMail run
            ' further commands on the same connection right after this call.
            _SQLReader.Close()

            Return _AllegatoModMail

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists a template's attachments with a private connection; TipoDocumento is optional.
    ''' </summary>
    Public Function RecuperaAllegatiModMail(kModello As Integer, Optional TipoDocumento As String = Nothing) As ArrayList

        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            ' Goes through the overload without a transaction.
            RecuperaAllegatiModMail = RecuperaAllegatiModMail(_DBAzienda, kModello, TipoDocumento)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    Public Function RecuperaAllegatiModMail(ByRef DBdata As OdbcConnection, kModello As Integer, Optional TipoDocumento As String = Nothing) As ArrayList

        Try

            Return RecuperaAllegatiModMail(DBdata, Nothing, kModello, TipoDocumento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Attachments of one template for the current or no company. A Nothing or empty TipoDocumento
    ''' drops both the type filter and its parameter, so the parameter count always matches the ?
    ''' marks.
    ''' </summary>
    Public Function RecuperaAllegatiModMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kModello As Integer, Optional TipoDocumento As String = Nothing) As ArrayList

        Try

            Dim _ListaAllegatiModMail As New ArrayList
            Dim _SQLString As String = "SELECT * FROM pw_modmail_conf_all WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND KMODELLO=" & kModello
            If If(TipoDocumento, "") <> "" Then _SQLString &= " AND TIPODOCUMENTO=?"

            Dim _SQLCommand As OdbcCommand
            If DBdataTran Is Nothing Then _SQLCommand = New OdbcCommand(_SQLString, DBdata) Else _SQLCommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If If(TipoDocumento, "") <> "" Then _SQLCommand.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)

            Dim _SQLReader As OdbcDataReader = _SQLCommand.ExecuteReader
            While _SQLReader.Read
                _ListaAllegatiModMail.Add(RiempiStrutturaAllegatoModMail(_SQLReader))
            End While
            ' Closed after the loop so the connection can run other commands.
            _SQLReader.Close()

            Return _ListaAllegatiModMail

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores an uploaded file and links it to a template, using two connections with a transaction
    ''' each: company data and archive. DataDocumento arrives as text and is converted with CInt, so
    ''' a non-numeric value throws before any write and both transactions roll back.
    ''' </summary>
    Public Function InsertAllegatoModMail(kModello As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()

            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not InsertAllegatoModMail(_DBAzienda,
                                         _TranDBAzienda,
                                         _DBArchivio,
                                         _TranDBArchivio,
                                         kModello,
                                         DescrizioneAllegato,
                                         NumeroDocumento,
                                         CInt(DataDocumento),
                                         TipoDocumento,
                                         OriginalUploadedFile,
                                         FileTemporaneo) Then Throw New Exception("er_InserisciAllegato_" & kModello)

            _TranDBAzienda.Commit()
            ' Cleared right after its commit so that, if the archive commit throws, the catch does
            ' not call Rollback on an already committed transaction, which would throw again
            ' inside the catch.
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True

        Catch ex As Exception
            ' Each transaction is rolled back only if it was begun and not yet cleared.
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Three steps in order: store the file through SalvaFile on both databases, set its search
    ''' filters, then insert the link row. Each step's failure throws, so the outer overload rolls
    ''' back both databases. SalvaFile receives the literal "MDEM" and the template key as text.
    ''' </summary>
    Public Function InsertAllegatoModMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, kModello As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As Integer, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Boolean

        Try
            Dim _FunzioniDocumentale As New FunzioniDocumentale(Login)


            Dim temp As String = If(OriginalUploadedFile, "")
            ' The extension starts at the last dot and the name starts after the last
            ' backslash. Example: "C:\docs\offerta.v2.pdf" gives ".pdf" and "offerta.v2.pdf".
            ' A name without a dot after the last backslash gets an empty extension.
            Dim ext As String = If(temp.LastIndexOf(".") > temp.LastIndexOf("\"), temp.Substring(temp.LastIndexOf("."), temp.Length - temp.LastIndexOf(".")), "")
            ' With no backslash LastIndexOf returns -1, so Substring(0) keeps the whole string as
            ' the name.
            Dim nomeFile As String = temp.ToString.Substring(temp.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted; its decrypted value is what SalvaFile receives as
            ' the file.
            Dim _file As String = Utility.DecryptData(FileTemporaneo)


            Dim codiceDoc As Long = _FunzioniDocumentale.SalvaFile(DBdata,
                                                                   DBdataTran,
                                                                   DBArchivio,
                                                                   DBArchivioTran,
                                                                   nomeFile,
                                                                   _file, 0,
                                                                   DescrizioneAllegato, If(TipoDocumento, ""),
                                                                   NumeroDocumento,
                                                                   "MDEM",
                                                                   CStr(kModello), Login.Utente,
                                                                   0, ext.Replace(".", ""), DataDocumento,
                                                                   FunzioniDocumentale.TipoPercorso.PWArchivio, 0,
                                                                   "", 0)

            ' SalvaFile signals failure with 0 rather than an exception.
            If codiceDoc = 0 Then Throw New Exception("er_SalvaFile")

            ' Search filters are set with empty or zero values for every field; a False result
            ' aborts the insert.
            Dim Filtri As Boolean = _FunzioniDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CInt(codiceDoc), "", "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0, Nothing)
            If Not Filtri Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' The Long document code goes to an Integer parameter, so it is narrowed implicitly; a
            ' code above Integer.MaxValue would throw here and fail the whole insert.
            If Not InsertAllegatoModMail_dati(DBdata, DBdataTran, kModello, codiceDoc, DescrizioneAllegato, TipoDocumento) Then
                Throw New Exception("er_InsertAllegatoModMail_dati_" & kModello)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts the link row for the current company: template key and document code are
    ''' concatenated as numbers, description and type embedded after ValidateString, and user,
    ''' program and company bound in that order.
    ''' </summary>
    Private Function InsertAllegatoModMail_dati(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                kModello As Integer,
                                                CodiceDocumento As Integer,
                                                DescrizioneAllegato As String,
                                                TipoDocumento As String) As Boolean

        Try

            Dim _SQLstring As String = "INSERT INTO pw_modmail_conf_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,KMODELLO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            _SQLstring &= " VALUES(0,'','',"
            _SQLstring &= "CURRENT_TIMESTAMP,?,?,"
            _SQLstring &= "?,'',"
            _SQLstring &= kModello & ","
            _SQLstring &= CodiceDocumento & ","
            _SQLstring &= "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.Message) & "',"
            _SQLstring &= "'" & Utility.ValidateString(TipoDocumento, MatchType.Message) & "')"

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Edits an attachment's link row and its archive attributes in one transaction on the company
    ''' connection only; DataDocumento is converted with CInt before the call.
    ''' </summary>
    Public Function ModifyAllegatoModMail(ChiaveAllegato As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not ModifyAllegatoModMail(_DBAzienda, _TranDBAzienda, ChiaveAllegato, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True

        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    Public Function ModifyAllegatoModMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAllegato As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As Integer, TipoDocumento As String) As Boolean

        Try

            ' Arguments go by position as description, type, number, date, which is the parameter
            ' order of ModifyAllegatoModMail_dati and differs from this method's own order.
            If Not ModifyAllegatoModMail_dati(DBdata, DBdataTran,
                                              ChiaveAllegato,
                                              DescrizioneAllegato,
                                              TipoDocumento,
                                              NumeroDocumento,
                                              DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The link row is read first, both to prove it exists and to obtain its CodiceDocumento.
    ''' Description and type are then updated on the link row, and afterwards type, number, date and
    ''' description on the archive document; number and date are kept only on the document.
    ''' </summary>
    Private Function ModifyAllegatoModMail_dati(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ChiaveAllegato As Integer,
                                                Descrizione As String,
                                                Tipo As String,
                                                Numero As String,
                                                Data As Integer) As Boolean

        Try

            Dim allegatoPratica As AllegatoModMail = RecuperaAllegatoModMail(DBdata, DBdataTran, ChiaveAllegato)
            If allegatoPratica.Chiave <= 0 Then Throw New Exception("er_AllegatoModMail_" & ChiaveAllegato)

            Dim _SQLstring As String = "UPDATE pw_modmail_conf_all SET"
            _SQLstring &= " PWDATA=CURRENT_TIMESTAMP,"
            _SQLstring &= " PWUTENTE=?,"
            _SQLstring &= " PWPROGRAMMA=?,"
            ' Description and type are bound as parameters here, unlike the template updates that
            ' embed text.
            _SQLstring &= " DESCRIZIONE=?,"
            _SQLstring &= " TIPODOCUMENTO=?"
            _SQLstring &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim _SQLCommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLCommand.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            _SQLCommand.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            ' Exactly one link row must change; the archive update below runs only after that.
            If _SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificarigaallegato")

            Dim _FunzioniDocumentale As New FunzioniDocumentale(Login)

            ' Runs on the company connection and transaction, so it is rolled back together with
            ' the link row update.
            If Not _FunzioniDocumentale.ModificaAttributiFile(DBdata,
                                                              DBdataTran,
                                                              allegatoPratica.CodiceDocumento,
                                                              Tipo,
                                                              Numero,
                                                              Data,
                                                              Descrizione, "", 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & allegatoPratica.CodiceDocumento)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes an attachment from both databases, each under its own transaction; a non-numeric
    ''' Chiave throws in CInt inside the inner overload and rolls both back.
    ''' </summary>
    Public Function DeleteAllegatoModMail(Chiave As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()

            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not DeleteAllegatoModMail(_DBAzienda, _TranDBAzienda, _DBArchivio, _TranDBArchivio, Chiave) Then
                Throw New Exception("er_EliminaAllegato")
            End If

            _TranDBAzienda.Commit()
            ' Cleared after its commit for the same reason as in InsertAllegatoModMail.
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True
        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()
        End Try

    End Function

    Public Function DeleteAllegatoModMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As String) As Boolean

        Try

            ' The link row is read before it is deleted, because its CodiceDocumento is needed
            ' afterwards to remove the file.
            Dim _Allegato As AllegatoModMail = RecuperaAllegatoModMail(DBdata, DBdataTran, CInt(Chiave))
            If _Allegato.Chiave <= 0 Then Throw New Exception("er_AllegatoModMail_" & Chiave)

            Dim _parameters As New Specialized.StringCollection
            ' DeleteRecord takes its WHERE conditions as strings; Chiave is concatenated as given,
            ' having already passed the CInt above.
            _parameters.Add("CHIAVE=" & Chiave)

            ' Exactly one deleted row is required; any other count throws.
            If Utility.DeleteRecord(DBdata, DBdataTran, "pw_modmail_conf_all", _parameters, True) <> 1 Then Throw New Exception("er_delete_pw_modmail_conf_all_" & Chiave)

            Dim _FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The archive file is removed last; if that fails, the exception makes the outer
            ' method roll back the link deletion as well.
            If Not _FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, _Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile_" & _Allegato.CodiceDocumento)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Modules per il Sito DalleVan"

    ''' <summary>
    ''' Code and value pair passed in by callers of the order fragment builders; the only code read
    ''' in this class is NUMEROORDINE.
    ''' </summary>
    Public Structure ValoreDinamico

        Public Codice As String
        Public Valore As String

    End Structure

    ''' <summary>
    ''' Builds the HTML table summarising an order for a site mail. The order number comes from the
    ''' NUMEROORDINE entry of listaValDinamici (the last such entry wins); without one an empty
    ''' string is returned and no connection is opened. The function has no declared return type, so
    ''' the HTML comes back as Object, and any failure returns "".
    ''' </summary>
    Public Function Dallevan_RecuperaBloccoOrdine(listaValDinamici As ArrayList, ByRef Language As Dictionary(Of String, String))

        Dim _DBAzienda As New OdbcConnection
        Try

            ' Corpo is typed Object, so each & below is late-bound and produces a String.
            Dim Corpo As Object = ""
            Dim NumeroOrdine As String = ""

            For Each value As ValoreDinamico In listaValDinamici
                If value.Codice = "NUMEROORDINE" Then NumeroOrdine = value.Valore
            Next

            If NumeroOrdine <> "" Then

                _DBAzienda.ConnectionString = Login.DBAziendaString
                _DBAzienda.Open()

                Dim _FunzioniOrdini As New FunzioniOrdiniVendita(Login)
                Dim _FunzioniElementi As New FunzioniElementi(Login)
                Dim _FunzioniListini As New FunzioniListini(Login)
                Dim _FunzioniProdotti As New FunzioniProdotti(Login)
                Dim _FunzioniDoc As New FunzioniDocumentale(Login)
                ' Decimal.Parse follows the current culture and throws on an empty or non-numeric
                ' rate, which ends the whole block as an empty string.
                Dim aliqIva As Decimal = Decimal.Parse(Utility.GetCodeValue(_DBAzienda, "an_assogiva", Login.IVAAzienda, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                ' The order key is found from the order number and must convert to an Integer for
                ' the calls below.
                Dim ChiaveOrdine As String = Utility.GetCodeValue(_DBAzienda, "dt_ordven_head", NumeroOrdine, "NUMEROORDINE", "CHIAVE", True, Nothing, "", -1)
                Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita = _FunzioniOrdini.RecuperaTestataOrdineVendita(_DBAzienda, CInt(ChiaveOrdine))
                Dim Intestatario As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(_DBAzienda, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

                Dim PrezzoIvato As Boolean = True

                ' Prices are shown VAT-included only for a CLIENTE of category PRIVATO whose
                ' Nazione equals 82; every other holder sees net prices. The totals at the bottom
                ' are computed the same way in both cases.
                If Intestatario.Tipo = "CLIENTE" AndAlso Intestatario.CategoriaAppartenenza = "PRIVATO" Then
                    If Intestatario.Nazione = 82 Then
                        PrezzoIvato = True
                    Else
                        PrezzoIvato = False
                    End If
                Else
                    PrezzoIvato = False
                End If

                ' Table header uses fixed labels; the shop_table and cart classes are left for the
                ' template's CSS to style.
                Corpo = Corpo & "<table class='shop_table' cellspacing='0' border='0' style='border-collapse:collapse;'>"

                Corpo = Corpo & "<tr>"
                Corpo = Corpo & "<th class='product-thumbnail'>&nbsp;</th><th class='product-name'>Product</th><th class='product-price'>Prezzo</th><th class='product-quantity'>Quantità</th><th class='product-subtotal'>Totale</th>"
                Corpo = Corpo & "</tr>"

                ' Rows are fetched once and walked twice: first for goods and promotions, then for
                ' shipping and collection charges.
                Dim listaRighe As ArrayList = _FunzioniOrdini.RecuperaRigheOrdineVendita(_DBAzienda,
                                                                                               CInt(ChiaveOrdine), "",
                                                                                               False,
                                                                                               FunzioniCommenti.ModalitaRestituzioneNota.Html,
                                                                                               "", "", "", "", 0, 0)

                Dim _FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim totaleTotale As Decimal = 0
                Dim totaleImponibile As Decimal = 0

                Dim totaleIva As Decimal = 0
                Dim codeCoupon As Integer = 0
                Dim _Valuta As String = ""

                Dim _FunzioniCampagne As New FunzioniCampagnePromozionali(Login)
                Dim _promozioneVerificata As New ArrayList

                ' First pass: shipping (spediz_addebito) and collection (spese_incasso) rows are
                ' skipped here and summed in the second pass.
                For Each riga As FunzioniOrdiniVendita.RigaOrdine In listaRighe
                    If riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.spediz_addebito AndAlso riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.spese_incasso Then

                        ' A row without a promotion is shown on its own. Its coupon overwrites
                        ' codeCoupon, so the coupon printed at the bottom is the one on the last
                        ' such row.
                        If riga.Promozione = 0 Then
                            codeCoupon = riga.Coupon
                            ' The VAT rate for ordinary rows comes from the row's own VAT code.
                            Dim assFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = _FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(_DBAzienda, riga.CodiceIva)

                            Dim nomeProdotto As String = riga.Prodotto
                            Dim prodotto As FunzioniProdotti.Prodotto = _FunzioniProdotti.PrelevaProdotto(_DBAzienda, riga.Prodotto, True, True)

                            Dim Allegati As ArrayList = _FunzioniProdotti.RecuperaAllegati(_DBAzienda, riga.Prodotto, "IMMAGINE", "FRONTE")

                            ' For TipoRiga 1 the product code is replaced by the product's short
                            ' description in the login language, matched case-insensitively; other
                            ' rows show the product code.
                            If riga.TipoRiga = 1 Then 'riga servizio inserita manualmente.
                                For Each desc As FunzioniLingue.StrutturaLingua In prodotto.DescrizioniBreviInLingua
                                    If desc.Lingua.ToLower = Login.Lingua.ToLower Then
                                        nomeProdotto = desc.Valore
                                    End If
                                Next
                            End If

                            ' Names are cut to 30 characters.
                            If nomeProdotto.Length > 30 Then nomeProdotto = nomeProdotto.Substring(0, 30)

                            Dim pathImgP As String = ""

                            ' The image is the default (Predefinito) front image; if several are
                            ' flagged the last one wins. An absolute path is used as is, otherwise
                            ' the web alias and a slash are prefixed.
                            For Each img As FunzioniProdotti.AllegatoProdotto In Allegati
                                If img.Predefinito = True Then
                                    Dim path As FunzioniDocumentale.DocumentProperty = _FunzioniDoc.ProprietaDocumento(img.CodiceDocumento)
                                    If path.TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto Then
                                        pathImgP = If(path.File, "")
                                    Else
                                        pathImgP = If(Login.AliasWeb & "/" & path.File, "")
                                    End If
                                End If
                            Next

                            Dim PrezzoListino As Decimal = riga.Prezzo
                            ' When list and discounted prices differ, the list price is shown
                            ' struck through next to the discounted one.
                            Dim PrezzoScontato As Decimal = _FunzioniOrdini.CalcolaPrezzoScontatoRigaOrdine(riga)

                            Corpo = Corpo & "<tr class='cart_table_item'>"

                            Corpo = Corpo & "<td class='product-thumbnai'><img src='" & pathImgP & "' height='90' /></td>"
                            Corpo = Corpo & "<td class='product-name'>" & nomeProdotto & "</td>"
                            If PrezzoIvato = True Then
                                If PrezzoScontato <> PrezzoListino Then
                                    ' Gross price = net + net / 100 * Aliquota. Example: net 10.00
                                    ' with Aliquota 22 gives 10.00 + 2.20 = 12.20.
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><del><span class='amount'>€  " & (PrezzoListino + PrezzoListino / 100 * assFiscale.Aliquota).ToString("N2") & "</span></del><ins><span class='amount'>€  " & (PrezzoScontato + PrezzoScontato / 100 * assFiscale.Aliquota).ToString("N2") & "</span></ins><span>(Iva inclusa)</span></span></td>"
                                Else
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><span class='amount'>€  " & (PrezzoListino + PrezzoListino / 100 * assFiscale.Aliquota).ToString("N2") & "</span><span>(Iva inclusa)</span></span></td>"
                                End If
                            Else
                                If PrezzoScontato <> PrezzoListino Then
                                    ' Net display follows the same struck-through rule without
                                    ' adding VAT.
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><del><span class='amount'>€  " & PrezzoListino.ToString("N2") & "</span></del><ins><span class='amount'>€  " & PrezzoScontato.ToString("N2") & "</span></ins><span>(Iva esclusa)</span></span></td>"
                                Else
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><span class='amount'>€  " & PrezzoListino.ToString("N2") & "</span><span>(Iva esclusa)</span></span></td>"

                                End If
                            End If
                            ' Quantity is printed with no decimals.
                            Corpo = Corpo & "<td class='product-quantity'>" & riga.Quantita.ToString("N0") & "</td>"
                            If PrezzoIvato = True Then
                                ' The row total is rounded to two decimals after multiplying by
                                ' quantity; Math.Round on Decimal uses banker's rounding, so 2.345
                                ' becomes 2.34.
                                Corpo = Corpo & "<td class='product-subtotal'><span class='amount'>€ " & Math.Round((PrezzoScontato + PrezzoScontato / 100 * assFiscale.Aliquota) * riga.Quantita, 2).ToString("N2") & "(Iva inclusa)</span></td>"
                            Else
                                Corpo = Corpo & "<td class='product-subtotal'><span class='amount'>€ " & Math.Round(PrezzoScontato * riga.Quantita, 2).ToString("N2") & "(Iva esclusa)</span></td>"
                            End If
                            Corpo = Corpo & "</tr>"

                            ' Each total is accumulated from per-row rounded values. Example:
                            ' discounted price 10.00, quantity 3, Aliquota 22: net +30.00, VAT
                            ' +6.60, gross +36.60.
                            totaleImponibile = totaleImponibile + Math.Round(PrezzoScontato * riga.Quantita, 2)
                            totaleIva = totaleIva + Math.Round(((PrezzoScontato / 100 * assFiscale.Aliquota) * riga.Quantita), 2)
                            totaleTotale = totaleTotale + Math.Round(((PrezzoScontato + PrezzoScontato / 100 * assFiscale.Aliquota) * riga.Quantita), 2)

                        Else

                            ' A promotion row must resolve to a campaign detail, otherwise the
                            ' whole block fails and returns "".
                            Dim CampagnaPromo As FunzioniCampagnePromozionali.DettaglioCampagna = _FunzioniCampagne.RecuperaDettaglioCampagna(_DBAzienda, riga.Promozione)
                            If CampagnaPromo.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioCampagna_" & riga.Promozione)

                            ' Only the first row of each campaign is shown and totalled; later
                            ' rows of the same campaign are skipped, so the campaign appears as a
                            ' single line priced from that first row.
                            If _promozioneVerificata.Contains(CampagnaPromo.ChiaveCampagna) = False Then
                                _promozioneVerificata.Add(CampagnaPromo.ChiaveCampagna)
                                ' Promotion VAT comes from the holder's sales VAT treatment, not
                                ' from the row's own VAT code as for ordinary rows.
                                Dim assFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = _FunzioniListini.RecuperaAssoggettamentoIva(_DBAzienda, Intestatario.Codice, "", "", 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)

                                Dim PrezzoSc As Decimal = _FunzioniOrdini.CalcolaPrezzoScontatoRigaOrdine(riga)
                                Dim quantita As Decimal = riga.Quantita

                                ' Net value of the campaign line: discounted price times quantity,
                                ' rounded only when printed or summed.
                                Dim ImponibileScontatoRiga = PrezzoSc *
                                                             quantita

                                Dim listaAllegati As ArrayList = _FunzioniCampagne.RecuperaAllegatiCampagna(_DBAzienda,
                                                                                              CampagnaPromo.ChiaveCampagna,
                                                                                              True,
                                                                                              "IMMAGINE",
                                                                                              "FRONTE")

                                Dim pathImgP As String = ""

                                ' Same default-image rule as for products, taken from the
                                ' campaign's attachments.
                                For Each img As FunzioniCampagnePromozionali.AllegatoCampagna In listaAllegati
                                    If img.Predefinito = True Then
                                        Dim path As FunzioniDocumentale.DocumentProperty = _FunzioniDoc.ProprietaDocumento(CLng(img.CodiceDocumento))
                                        If path.TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto Then
                                            pathImgP = If(path.File, "")
                                        Else
                                            pathImgP = If(Login.AliasWeb & "/" & path.File, "")
                                        End If
                                    End If
                                Next

                                ' The line name is the campaign description in the login language;
                                ' with no match it stays empty.
                                Dim campagnaTipo As FunzioniCampagnePromozionali.CampagnaPromozionale = _FunzioniCampagne.RecuperaCampagnaPromozionale(_DBAzienda, CampagnaPromo.ChiaveCampagna, True)
                                Dim nomeProdotto As String = ""
                                Dim nomeProdottoFuoriIndice As String = ""
                                For Each desc As FunzioniLingue.StrutturaLingua In campagnaTipo.DescrizioniInLingua
                                    If desc.Lingua.ToLower = Login.Lingua.ToLower Then
                                        nomeProdottoFuoriIndice = desc.Valore
                                        nomeProdotto = desc.Valore
                                    End If
                                Next

                                If nomeProdotto.Length > 30 Then nomeProdotto = nomeProdotto.Substring(0, 30)

                                Corpo = Corpo & "<tr class='cart_table_item'>"
                                Corpo = Corpo & "<td class='product-thumbnai'><img src='" & pathImgP & "' height='90' /></td>"
                                Corpo = Corpo & "<td class='product-name'>" & nomeProdotto & "</td>"
                                If PrezzoIvato = True Then
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><span class='amount'>€  " & (PrezzoSc + PrezzoSc / 100 * assFiscale.Aliquota).ToString("N2") & "</span><span>(Iva inclusa)</span></span></td>"
                                Else
                                    Corpo = Corpo & "<td class='product-price'><span class='amount'><span class='amount'>€  " & PrezzoSc.ToString("N2") & "</span><span>(Iva esclusa)</span></span></td>"
                                End If
                                Corpo = Corpo & "<td class='product-quantity'>" & quantita.ToString("N0") & "</td>"
                                If PrezzoIvato = True Then
                                    ' Gross line total rounded once after adding VAT to the
                                    ' unrounded net value.
                                    Corpo = Corpo & "<td class='product-subtotal'><span class='amount'>€ " & Math.Round(ImponibileScontatoRiga + ImponibileScontatoRiga / 100 * assFiscale.Aliquota, 2).ToString("N2") & "(Iva inclusa)</span></td>"
                                Else
                                    Corpo = Corpo & "<td class='product-subtotal'><span class='amount'>€ " & Math.Round(ImponibileScontatoRiga, 2).ToString("N2") & "(Iva esclusa)</span></td>"
                                End If
                                Corpo = Corpo & "</tr>"

                                totaleImponibile = totaleImponibile + Math.Round(ImponibileScontatoRiga, 2)
                                ' Campaign totals follow the same per-line rounding as ordinary
                                ' rows.
                                totaleIva = totaleIva + Math.Round(((ImponibileScontatoRiga / 100 * assFiscale.Aliquota)), 2)
                                totaleTotale = totaleTotale + Math.Round((ImponibileScontatoRiga + ImponibileScontatoRiga / 100 * assFiscale.Aliquota), 2)

                            End If

                        End If
                    End If

                Next

                Dim SpeseSpedizione As Decimal = 0
                ' Second pass: shipping and collection charges add their price, without quantity,
                ' to SpeseSpedizione.
                For Each riga As FunzioniOrdiniVendita.RigaOrdine In listaRighe
                    If riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.spediz_addebito OrElse riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.spese_incasso Then

                        SpeseSpedizione = SpeseSpedizione + riga.Prezzo
                        Dim assFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = _FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(_DBAzienda, riga.CodiceIva)
                        ' Charge VAT is added unrounded; the rounding happens once in the order
                        ' total below.
                        totaleIva = totaleIva + ((riga.Prezzo / 100 * assFiscale.Aliquota))

                    End If
                Next

                Dim totale As Decimal = 0
                ' The order total is rounded once over net goods, charges and accumulated VAT, and
                ' the VAT shown is then derived from it, so net + charges + VAT always equals the
                ' printed total. Example: goods 30.00, shipping 5.00, VAT 6.60 + 1.10: total
                ' 42.70, VAT 42.70 - 35.00 = 7.70.
                totale = Math.Round(totaleImponibile + SpeseSpedizione + totaleIva, 2)
                totaleIva = totale - Math.Round(totaleImponibile + SpeseSpedizione, 2)

                ' The coupon line appears only when the last non-promotion row carried a coupon;
                ' its code and percentage come from FunzioniCoupon.
                If codeCoupon <> 0 Then
                    Dim _FunzioniCoupon As New FunzioniCoupon(Login)
                    Dim _dettaglioCoupon As FunzioniCoupon.Coupon = _FunzioniCoupon.RecuperaCoupon(_DBAzienda, codeCoupon)
                    Corpo = Corpo & "<tr class='cart_subtotal'>"
                    Corpo = Corpo & "<td class='product-subtotal' colspan='5'>Stai utilizzando il Coupon " & _dettaglioCoupon.CodiceCoupon & " (Sconto del " & _dettaglioCoupon.Percentuale & " %)</td>"
                    Corpo = Corpo & "</tr>"
                End If

                Corpo = Corpo & "<tr class='cart_subtotal'>"
                ' The subtotal shows net goods only, without charges or VAT, whatever PrezzoIvato
                ' says.
                Corpo = Corpo & "<th colspan='4'><strong>Subtotale Carrello</strong></th><td class='product-subtotal'><span class='amount'>€ " & (totaleImponibile).ToString("N2") & "</span></td>"
                Corpo = Corpo & "</tr>"

                ' Zero charges print the word Gratuita instead of an amount.
                If SpeseSpedizione = 0 Then
                    Corpo = Corpo & "<tr class='cart_subtotal'>"
                    Corpo = Corpo & "<th colspan='4'><strong>Spedizione</strong></th><td class='product-subtotal'><span class='amount'>Gratuita</span></td>"
                    Corpo = Corpo & "</tr>"
                Else
                    Corpo = Corpo & "<tr class='cart_subtotal'>"
                    Corpo = Corpo & "<th colspan='4'><strong>Spedizione</strong></th><td class='product-subtotal'><span class='amount'>€ " & (SpeseSpedizione).ToString("N2") & "</span></td>"
                    Corpo = Corpo & "</tr>"
                End If

                Corpo = Corpo & "<tr class='cart_subtotal'>"
                ' VAT printed here is the derived value, not the raw sum of row VAT.
                Corpo = Corpo & "<th colspan='4'><strong>IVA</strong></th><td class='product-subtotal'><span class='amount'>€ " & (totaleIva).ToString("N2") & "</span></td>"
                Corpo = Corpo & "</tr>"

                Dim speseProvvigioni As Decimal = 0
                If speseProvvigioni <> 0 Then
                    Corpo = Corpo & "<tr class='cart_subtotal'>"
                    Corpo = Corpo & "<th colspan='4'><strong>Sconto da provvigione</strong></th><td class='product-subtotal'><span class='amount'>€ " & (speseProvvigioni).ToString("N2") & "</span></td>"
                    Corpo = Corpo & "</tr>"
                End If

                Corpo = Corpo & "<tr class='cart_subtotal'>"
                ' The printed order total is the rounded figure computed above.
                Corpo = Corpo & "<th colspan='4'><strong>Totale ordine</strong></th><td class='product-subtotal'><span class='amount'>€ " & (totale + speseProvvigioni).ToString("N2") & "</span></td>"
                Corpo = Corpo & "</tr>"

                Corpo = Corpo & "</table>"

                _DBAzienda.Close()

            End If

            Return Corpo
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the HTML table with name, tax codes and shipping address of an order's holder. Labels
    ''' come from the Language dictionary under the keys cliente, codicefiscale, partitaiva and
    ''' indirizzo; a missing key throws and the result is "", as it is without a NUMEROORDINE entry.
    ''' </summary>
    Public Function Dallevan_RecuperaIndirizzoSpedizione(listaValDinamici As ArrayList, ByRef Language As Dictionary(Of String, String))

        Dim _DBAzienda As New OdbcConnection
        Try

            Dim Corpo As String = ""
            Dim NumeroOrdine As String = ""

            For Each value As ValoreDinamico In listaValDinamici
                If value.Codice = "NUMEROORDINE" Then NumeroOrdine = value.Valore
            Next
            If NumeroOrdine <> "" Then
                _DBAzienda.ConnectionString = Login.DBAziendaString
                _DBAzienda.Open()

                Dim _FunzioniOrdini As New FunzioniOrdiniVendita(Login)
                Dim _FunzioniElementi As New FunzioniElementi(Login)
                Dim _FunzioniListini As New FunzioniListini(Login)
                Dim _FunzioniProdotti As New FunzioniProdotti(Login)
                Dim _FunzioniDoc As New FunzioniDocumentale(Login)
                Dim ChiaveOrdine As String = Utility.GetCodeValue(_DBAzienda, "dt_ordven_head", NumeroOrdine, "NUMEROORDINE", "CHIAVE", True, Nothing, "", -1)
                Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita = _FunzioniOrdini.RecuperaTestataOrdineVendita(_DBAzienda, CInt(ChiaveOrdine))
                ' The holder is loaded with its default address, which must exist: Indirizzi(0) on
                ' an empty list throws.
                Dim Intestatario As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(_DBAzienda, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                Dim indirizzoSpedizione As String = Intestatario.Indirizzi(0).Codice.ToString
                ' The order's alternative address replaces the default only when it is non-empty
                ' and different. Example: default 12 with alternative "" keeps 12; alternative 15
                ' uses 15. The chosen code must convert to an Integer.
                If Intestatario.Indirizzi(0).Codice.ToString <> Testata.IndirizzoAlternativo AndAlso Testata.IndirizzoAlternativo <> "" Then
                    indirizzoSpedizione = Testata.IndirizzoAlternativo
                End If
                Dim dettaglioIndirizzo As FunzioniElementi.AnagraficaIndirizzo = _FunzioniElementi.PrelevaAnagraficaIndirizzo(_DBAzienda, CInt(indirizzoSpedizione))

                Corpo = "<table class='shop_table' cellspacing='0' border='0' style='border-collapse:collapse;'>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("cliente") & "</strong></th><td class='product-subtotal'>" & Intestatario.RagioneSociale & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("codicefiscale") & "</strong></th><td class='product-subtotal'>" & Intestatario.CodiceFiscale & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("partitaiva") & "</strong></th><td class='product-subtotal'>" & Intestatario.PartitaIVA & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                ' Address printed as street and number, then postcode, then locality with province
                ' in brackets, on separate lines.
                Corpo = Corpo & "<th><strong>" & Language("indirizzo") & "</strong></th><td class='product-subtotal'>" & dettaglioIndirizzo.Via & "," & dettaglioIndirizzo.Civico & "<BR>" & dettaglioIndirizzo.CAP & "<BR>" & dettaglioIndirizzo.Localita & "(" & dettaglioIndirizzo.Provincia & ")</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "</table>"

                _DBAzienda.Close()
            End If

            Return Corpo
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function
    ''' <summary>
    ''' Same table as the shipping one but for the order's billing customer (ClienteFatturazione),
    ''' always with its first default address and no alternative-address step.
    ''' </summary>
    Public Function Dallevan_RecuperaIndirizzoFatturazione(listaValDinamici As ArrayList, ByRef Language As Dictionary(Of String, String))

        Dim _DBAzienda As New OdbcConnection
        Try

            Dim Corpo As String = ""
            Dim NumeroOrdine As String = ""

            For Each value As ValoreDinamico In listaValDinamici
                If value.Codice = "NUMEROORDINE" Then NumeroOrdine = value.Valore
            Next
            If NumeroOrdine <> "" Then
                _DBAzienda.ConnectionString = Login.DBAziendaString
                _DBAzienda.Open()

                Dim _FunzioniOrdini As New FunzioniOrdiniVendita(Login)
                Dim _FunzioniElementi As New FunzioniElementi(Login)
                Dim _FunzioniListini As New FunzioniListini(Login)
                Dim _FunzioniProdotti As New FunzioniProdotti(Login)
                Dim _FunzioniDoc As New FunzioniDocumentale(Login)
                Dim ChiaveOrdine As String = Utility.GetCodeValue(_DBAzienda, "dt_ordven_head", NumeroOrdine, "NUMEROORDINE", "CHIAVE", True, Nothing, "", -1)
                Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita = _FunzioniOrdini.RecuperaTestataOrdineVendita(_DBAzienda, CInt(ChiaveOrdine))

                Dim Fatturazione As FunzioniElementi.AnagraficaElementi = _FunzioniElementi.PrelevaAnagraficaElementi(_DBAzienda, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                ' The first address must exist; an empty list throws and the method returns "".
                Dim indirizzo As FunzioniElementi.AnagraficaIndirizzo = Fatturazione.Indirizzi(0)

                Corpo = "<table class='shop_table' cellspacing='0' border='0' style='border-collapse:collapse;'>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("cliente") & "</strong></th><td class='product-subtotal'>" & Fatturazione.RagioneSociale & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("codicefiscale") & "</strong></th><td class='product-subtotal'>" & Fatturazione.CodiceFiscale & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("partitaiva") & "</strong></th><td class='product-subtotal'>" & Fatturazione.PartitaIVA & "</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "<tr class='cart_subtotal'>"
                Corpo = Corpo & "<th><strong>" & Language("indirizzo") & "</strong></th><td class='product-subtotal'>" & indirizzo.Via & "," & indirizzo.Civico & "<BR>" & indirizzo.CAP & "<BR>" & indirizzo.Localita & "(" & indirizzo.Provincia & ")</td>"
                Corpo = Corpo & "</tr>"
                Corpo = Corpo & "</table>"

                _DBAzienda.Close()
            End If

            Return Corpo
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

#Region "HomePage"
    ''' <summary>
    ''' Saves an uploaded header image in the archive and registers it in site_headhp, with the
    ''' company and archive databases each under their own transaction, the company one committed
    ''' first.
    ''' </summary>
    Public Function SalvaImmagineHeader(Tipo As String, OriginalUploadedFile As String, FileTemporaneo As String, TipoProdotto As String, CodiceProdotto As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()
            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()
            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not SalvaImmagineHeader(_DBAzienda, _TranDBAzienda, _DBArchivio, _TranDBArchivio, Tipo, OriginalUploadedFile, FileTemporaneo, TipoProdotto, CodiceProdotto) Then Throw New Exception("er_inserisciallegato")


            _TranDBAzienda.Commit()
            ' Cleared after its commit so a failing archive commit does not lead to a second
            ' Rollback on it.
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True
        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()
        End Try


    End Function
    ''' <summary>
    ''' The stored name is built, not taken from the upload: the home image path from
    ''' Utility.CreatePath, "Header_", the current time as yyyyMMddHHmmss, and the original
    ''' extension. Example: an upload ending in ".jpg" becomes Header_ followed by fourteen digits
    ''' and ".jpg". The document date is today as a yyyyMMdd integer, and the archive reference is
    ''' CodiceProdotto.
    ''' </summary>
    Public Function SalvaImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Tipo As String, OriginalUploadedFile As String, FileTemporaneo As String, TipoProdotto As String, CodiceProdotto As String) As Boolean

        Try
            Dim _FunzioniDoc As New FunzioniDocumentale(Login)
            Dim CodiceDoc As Long = 0

            Dim temp As String = If(OriginalUploadedFile, "")
            ' Same extension rule as for template attachments: empty when the last dot is not
            ' after the last backslash.
            Dim ext As String = If(temp.LastIndexOf(".") > temp.LastIndexOf("\"), temp.Substring(temp.LastIndexOf("."), temp.Length - temp.LastIndexOf(".")), "")
            Dim nomeFile As String = Utility.CreatePath(TypePath.homeAbsolutePath, "IMMAGINE", "", "", 0, "") & "Header_" & Date.Now.ToString("yyyyMMddHHmmss") & ext.ToString
            Dim _file As String = Utility.DecryptData(FileTemporaneo)

            CodiceDoc = _FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, nomeFile, _file, 0,
                                               "Header", "IMMAGINE", "", "SITO",
                                               CodiceProdotto, Login.Utente,
                                               0, ext.Replace(".", ""), CInt(Date.Today.ToString("yyyyMMdd")),
                                               FunzioniDocumentale.TipoPercorso.Relativo, 0,
                                               "", 0)

            ' A zero code from SalvaFile means nothing was stored.
            If CodiceDoc = 0 Then Throw New Exception("er_inserisciallegato")

            Dim _insertCommand As String = "INSERT INTO site_headhp (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOPRODOTTO,PRODOTTO,DOCUMENTO,TIPO) VALUES "
            ' PWUTENTE and PWPROGRAMMA are written empty and PWDATA is not set; the document code
            ' is embedded as a quoted literal. Parameters bind company, product type, product and
            ' type in ? order.
            _insertCommand += " (0,'','','','',?,'',?,?,'" & CodiceDoc & "',?)"

            Dim _SQLCommand As New OdbcCommand(_insertCommand, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@TIPOPRODOTTO", TipoProdotto & "")
            _SQLCommand.Parameters.AddWithValue("@PRODOTTO", CodiceProdotto & "")
            _SQLCommand.Parameters.AddWithValue("@TIPO", Tipo & "")
            If _SQLCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_inserisciallegato")



            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Removes a header image from both databases, each under its own transaction, the company one
    ''' committed first.
    ''' </summary>
    Public Function EliminaImmagineHeader(CodiceDocumento As String) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()
            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()
            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not EliminaImmagineHeader(_DBAzienda, _TranDBAzienda, _DBArchivio, _TranDBArchivio, CodiceDocumento) Then Throw New Exception("er_inserisciallegato")


            _TranDBAzienda.Commit()
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True
        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()
        End Try


    End Function
    ''' <summary>
    ''' Removes the archive document, then every site_headhp row referencing it; at least one row
    ''' must be deleted, so an unknown document makes the outer method roll back both transactions.
    ''' CodiceDocumento is text and must convert with CInt.
    ''' </summary>
    Public Function EliminaImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, CodiceDocumento As String) As Boolean

        Try


            Dim _FunzioniDoc As New FunzioniDocumentale(Login)
            _FunzioniDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CInt(CodiceDocumento))

            Dim _insertCommand As String = "DELETE FROM  site_headhp WHERE DOCUMENTO=?"

            Dim _SQLCommand As New OdbcCommand(_insertCommand, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@DOCUMENTO", CodiceDocumento & "")
            If _SQLCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_deleteallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

#End Region

#Region "HomePage DalleVan"

    ''' <summary>
    ''' One row of calrara_site_headhp. As with the other structures, a NULL column yields a
    ''' default value with Chiave 0.
    ''' </summary>
    Public Structure DalleVan_ImmagineHeader

        Public Chiave As Integer
        Public Link As String
        Public Documento As Integer
        Public Tipo As String
        Public TipoLink As String
        Public PaginaDipendenza As String
        Public Nazione As Integer
        Public Ordinamento As Integer

    End Structure

    ''' <summary>
    ''' Row mapping for the second header table; the enumerator must already be on a row.
    ''' </summary>
    Private Function RiempiStrutturaDalleVan_ImmagineHeader(ByVal RigheDati As IEnumerator) As DalleVan_ImmagineHeader

        Try

            Return New DalleVan_ImmagineHeader With {.Chiave = RigheDati.Current("CHIAVE"),
                                            .Link = RigheDati.Current("LINK"),
                                            .Documento = RigheDati.Current("DOCUMENTO"),
                                            .Tipo = RigheDati.Current("TIPO"),
                                            .TipoLink = RigheDati.Current("TIPOLINK"),
                                            .PaginaDipendenza = RigheDati.Current("PAGINADIPENDENZA"),
                                            .Nazione = RigheDati.Current("NAZIONE"),
                                            .Ordinamento = RigheDati.Current("ORDINAMENTO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Header image by key with a private connection closed on every path.
    ''' </summary>
    Public Function RecuperaDalleVan_ImmagineHeader(Chiave As Integer) As DalleVan_ImmagineHeader
        Dim _DBAzienda As New OdbcConnection

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()

            RecuperaDalleVan_ImmagineHeader = RecuperaDalleVan_ImmagineHeader(_DBAzienda, Nothing, Chiave)

            _DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' For a caller holding an open connection; delegates with no transaction.
    ''' </summary>
    Public Function RecuperaDalleVan_ImmagineHeader(ByRef DBdata As OdbcConnection, Chiave As Integer) As DalleVan_ImmagineHeader

        Try

            Return RecuperaDalleVan_ImmagineHeader(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lookup by key alone, with no company or STATO filter; the last matching row wins and none
    ''' gives Chiave 0.
    ''' </summary>
    Public Function RecuperaDalleVan_ImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As DalleVan_ImmagineHeader

        Try

            Dim _SQLString As String = "SELECT * FROM calrara_site_headhp WHERE CHIAVE=" & Chiave

            Dim _SQLcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then _SQLcommand = New OdbcCommand(_SQLString, DBdata) Else _SQLcommand = New OdbcCommand(_SQLString, DBdata, DBdataTran)
            Dim _SQLreader As New OdbcDataAdapter(_SQLcommand)
            Dim _Dati As New DataTable
            _SQLreader.Fill(_Dati)
            Dim _RigheDati As IEnumerator = _Dati.Rows.GetEnumerator
            Dim _DalleVan_ImmagineHeader As New DalleVan_ImmagineHeader

            While _RigheDati.MoveNext
                _DalleVan_ImmagineHeader = RiempiStrutturaDalleVan_ImmagineHeader(_RigheDati)
            End While

            Return _DalleVan_ImmagineHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves a header image with link data in both databases, each under its own transaction, the
    ''' company one committed first.
    ''' </summary>
    Public Function DalleVan_SalvaImmagineHeader(Tipo As String, OriginalUploadedFile As String, FileTemporaneo As String, TipoLink As String, Link As String, PaginaDipendenza As String, Nazione As Integer, Ordinamento As Integer) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()
            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()
            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not DalleVan_SalvaImmagineHeader(_DBAzienda, _TranDBAzienda, _DBArchivio, _TranDBArchivio, Tipo, OriginalUploadedFile, FileTemporaneo, TipoLink, Link, PaginaDipendenza, Nazione, Ordinamento) Then Throw New Exception("er_inserisciallegato")

            _TranDBAzienda.Commit()
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True

        Catch ex As Exception

            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()

        End Try


    End Function

    ''' <summary>
    ''' Same storage steps as SalvaImmagineHeader, but the archive reference is Link and the row
    ''' also records link type, dependent page, nation and ordering. Nazione and Ordinamento are
    ''' concatenated as numbers; text fields bind as company, link type, link, type, dependent page.
    ''' </summary>
    Public Function DalleVan_SalvaImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Tipo As String, OriginalUploadedFile As String, FileTemporaneo As String, TipoLink As String, Link As String, PaginaDipendenza As String, Nazione As Integer, Ordinamento As Integer) As Boolean

        Try

            Dim _FunzioniDoc As New FunzioniDocumentale(Login)
            Dim CodiceDoc As Long = 0

            Dim temp As String = If(OriginalUploadedFile, "")
            Dim ext As String = If(temp.LastIndexOf(".") > temp.LastIndexOf("\"), temp.Substring(temp.LastIndexOf("."), temp.Length - temp.LastIndexOf(".")), "")
            Dim nomeFile As String = Utility.CreatePath(TypePath.homeAbsolutePath, "IMMAGINE", "", "", 0, "") & "Header_" & Date.Now.ToString("yyyyMMddHHmmss") & ext.ToString
            Dim _file As String = Utility.DecryptData(FileTemporaneo)

            CodiceDoc = _FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, nomeFile, _file, 0,
                                               "Header", "IMMAGINE", "", "SITO",
                                               Link, Login.Utente,
                                               0, ext.Replace(".", ""), CInt(Date.Today.ToString("yyyyMMdd")),
                                               FunzioniDocumentale.TipoPercorso.Relativo, 0,
                                               "", 0)

            If CodiceDoc = 0 Then Throw New Exception("er_inserisciallegato")

            Dim _insertCommand As String = "INSERT INTO calrara_site_headhp (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOLINK,LINK,DOCUMENTO,TIPO,PAGINADIPENDENZA,NAZIONE,ORDINAMENTO) VALUES "
            _insertCommand += " (0,'','','','',?,'',?,?,'" & CodiceDoc & "',?,?," & Nazione & "," & Ordinamento & ")"

            Dim _SQLCommand As New OdbcCommand(_insertCommand, DBdata, DBdataTran)
            _SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLCommand.Parameters.AddWithValue("@TIPOLINK", TipoLink & "")
            _SQLCommand.Parameters.AddWithValue("@LINK", Link & "")
            _SQLCommand.Parameters.AddWithValue("@TIPO", Tipo & "")
            _SQLCommand.Parameters.AddWithValue("@PAGINADIPENDENZA", PaginaDipendenza & "")
            If _SQLCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_inserisciallegato")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes by image key; the document code is passed separately to remove the stored file.
    ''' </summary>
    Public Function DalleVan_EliminaImmagineHeader(CodiceDocumento As String, ChiaveImmagine As Integer) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _DBArchivio As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing
        Dim _TranDBArchivio As OdbcTransaction = Nothing

        Try
            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()
            _TranDBAzienda = _DBAzienda.BeginTransaction

            _DBArchivio.ConnectionString = Login.DBArchivioString
            _DBArchivio.Open()
            _TranDBArchivio = _DBArchivio.BeginTransaction

            If Not DalleVan_EliminaImmagineHeader(_DBAzienda, _TranDBAzienda, _DBArchivio, _TranDBArchivio, CodiceDocumento, ChiaveImmagine) Then Throw New Exception("er_inserisciallegato")

            _TranDBAzienda.Commit()
            _TranDBAzienda = Nothing
            _TranDBArchivio.Commit()
            _DBAzienda.Close()
            _DBArchivio.Close()

            Return True
        Catch ex As Exception

            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            If _TranDBArchivio IsNot Nothing Then _TranDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()
            If _DBArchivio.State <> ConnectionState.Closed Then _DBArchivio.Close()

        End Try

    End Function

    ''' <summary>
    ''' The archive file is removed first, then the row whose CHIAVE is ChiaveImmagine, and at least
    ''' one deleted row is required. The two keys must refer to the same image, as the method uses
    ''' each one only for its own deletion.
    ''' </summary>
    Public Function DalleVan_EliminaImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, CodiceDocumento As String, ChiaveImmagine As Integer) As Boolean

        Try

            Dim _FunzioniDoc As New FunzioniDocumentale(Login)
            _FunzioniDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CInt(CodiceDocumento))

            Dim _insertCommand As String = "DELETE FROM  calrara_site_headhp WHERE CHIAVE=" & ChiaveImmagine

            Dim _SQLCommand As New OdbcCommand(_insertCommand, DBdata, DBdataTran)
            If _SQLCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_deleteallegato")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Edits the link data of a header image in one transaction on the company connection.
    ''' </summary>
    Public Function DalleVan_ModificaImmagineHeader(Chiave As Integer, Link As String, Tipo As String, Tipolink As String, PaginaDipendenza As String, Nazione As Integer, Ordinamento As Integer) As Boolean

        Dim _DBAzienda As New OdbcConnection
        Dim _TranDBAzienda As OdbcTransaction = Nothing

        Try

            _DBAzienda.ConnectionString = Login.DBAziendaString
            _DBAzienda.Open()
            _TranDBAzienda = _DBAzienda.BeginTransaction

            If Not DalleVan_ModificaImmagineHeader(_DBAzienda, _TranDBAzienda, Chiave, Link, Tipo, Tipolink, PaginaDipendenza, Nazione, Ordinamento) Then Throw New Exception("Er_Edit")

            _TranDBAzienda.Commit()
            _DBAzienda.Close()

            Return True
        Catch ex As Exception
            If _TranDBAzienda IsNot Nothing Then _TranDBAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If _DBAzienda.State <> ConnectionState.Closed Then _DBAzienda.Close()

        End Try

    End Function

    ''' <summary>
    ''' Rewrites every editable field of one header row by key, stamps PWDATA, user and program, and
    ''' resets STATO to '' and DITTA to the current company; exactly one row must change. The stored
    ''' document is left untouched.
    ''' </summary>
    Public Function DalleVan_ModificaImmagineHeader(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Link As String, Tipo As String, Tipolink As String, PaginaDipendenza As String, Nazione As Integer, Ordinamento As Integer) As Boolean

        Try

            Dim _SQLstring As String = "UPDATE calrara_site_headhp SET"
            _SQLstring += " PWDATA=CURRENT_TIMESTAMP,"
            _SQLstring += " PWUTENTE=?,"
            _SQLstring += " PWPROGRAMMA=?,"
            _SQLstring += " STATO='',"
            _SQLstring += " DITTA=?,"
            _SQLstring += " LINK=?,"
            _SQLstring += " TIPOLINK=?,"
            _SQLstring += " TIPO=?,"
            _SQLstring += " PAGINADIPENDENZA=?,"
            _SQLstring += " NAZIONE=" & Nazione & ","
            _SQLstring += " ORDINAMENTO=" & Ordinamento
            ' Bound in ? order: user, program, company, link, link type, type, dependent page;
            ' nation, ordering and key are concatenated as numbers.
            _SQLstring += " WHERE CHIAVE=" & Chiave

            Dim _SQLcommand As New OdbcCommand(_SQLstring, DBdata, DBdataTran)
            _SQLcommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            _SQLcommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            _SQLcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            _SQLcommand.Parameters.AddWithValue("@LINK", Link & "")
            _SQLcommand.Parameters.AddWithValue("@TIPOLINK", Tipolink & "")
            _SQLcommand.Parameters.AddWithValue("@TIPO", Tipo & "")
            _SQLcommand.Parameters.AddWithValue("@PAGINADIPENDENZA", PaginaDipendenza & "")
            If _SQLcommand.ExecuteNonQuery <> 1 Then Throw New Exception("Er_modify_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

#End Region

End Class
