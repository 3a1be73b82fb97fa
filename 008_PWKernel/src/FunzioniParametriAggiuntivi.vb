' Reads and writes extra field values kept in side tables, using a configuration table (pw_pa_conf
' unless another is given) and its "_desc" twin for field definitions, defaults and per-language
' descriptions. Almost every public operation has three overloads. One opens its own ODBC
' connection, and for writes also its own transaction, which it commits on success and rolls back
' on failure. One uses a connection the caller has already opened. The third also takes a
' transaction and does the real work, while the other two only delegate to it. Inserts and updates
' are built as one SQL string, and AccodaSql supplies each value literal according to the field's
' type code. Errors are logged through Utility.LogRecord and returned as Nothing or False, except
' in the Shared ParseObject and ToSql.
Imports System.Data.Odbc
Imports PWKernel.FunzioniParametriAggiuntivi.keyType
Imports TelnoVan.TelnoVan

Public Class FunzioniParametriAggiuntivi

    ''' <summary>
    ''' Chooses the key column that value rows are filtered on: 0 means the integer CHIAVE column
    ''' and 1 means the text CODICE column. Every other member is an alias of one of these two
    ''' values, so a caller passing KEY1, tpTestata or Elemento gets exactly the chiave or codice
    ''' behaviour in every method here.
    ''' </summary>
    Public Enum keyType
        chiave = 0
        codice = 1
        ' names callers use for the numeric key
        KEY1 = chiave
        tpTestata = chiave
        ChiaveTabella = chiave
        peChiave = chiave
        intKey = chiave : Elemento = codice : internalKey = codice : Seconda = codice
    End Enum
    Public Enum ModalitaGestione
        RecordSingolo = 0
        RecordMultipli = 1
        RecordSingoloDentroGestioneChiamante = 2
    End Enum

    ''' <summary>
    ''' One field assignment handed to the insert and update methods inside an ArrayList. Campo is
    ''' the column, Valore the value in any form, Tipo the type code AccodaSql switches on, and
    ''' Lunghezza the size text. For types "d" and "vl", Lunghezza must contain a comma followed by
    ''' the decimal count, for example "10,2".
    ''' </summary>
    Public Structure SingoloParametro
        Dim Campo As String
        Dim Tipo As String
        Dim Valore As Object
        Dim Lunghezza As String
    End Structure
    ''' <summary>
    ''' In-memory copy of one configuration row, filled column by column by
    ''' RiempiStrutturaConfigurazioneParametroAgg. Because this is a Structure, a method of this
    ''' type that returns Nothing actually returns a default instance: its strings are Nothing and
    ''' its numbers and flags are zero or False. Callers therefore cannot test a result with Is
    ''' Nothing and should check a field such as Campo instead.
    ''' </summary>
    Public Structure ConfigurazioneParametroAgg
        Public NomeTabella As String
        Public Campo As String
        Public Tipo As String
        Public Lunghezza As String
        Public Obbligatorio As Boolean
        Public ValoreDefault As String
        Public ListaValori As String
        Public DbRiferimento As String
        Public TabellaRiferimento As String
        Public CodiceRiferimento As String
        Public DescrizioneRiferimento As String
        Public Condizioni As String
        Public Ordine As Integer
        Public UsaStat As Boolean
        Public Opzioni As String
        Public PercDimesioneCellaVideo As Integer
        Public UsaFiltro As Boolean
        Public SeparatoreSeElenco As String
        Public SolaLettura As Boolean
        ''' <summary>
        ''' Set only when the row set read from the configuration table has a LINK column; otherwise
        ''' it stays Nothing.
        ''' </summary>
        Public EventualeLink As String
        ''' <summary>
        ''' Set only when the row set has a VALOREAGG column; otherwise it stays Nothing.
        ''' </summary>
        Public ValoreAgg As String
        ''' <summary>
        ''' Lookup key made from table and field name joined by an underscore; for example
        ''' NomeTabella "ORDINI" with Campo "NOTE" gives "ORDINI_NOTE".
        ''' </summary>
        ReadOnly Property KConf As String
            Get
                Return NomeTabella & "_" & Campo
            End Get
        End Property
    End Structure


    ''' <summary>
    ''' Source of the connection strings, the current company code (Azienda), the user and the
    ''' program name that the queries filter on and write into audit columns.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login in the constructor; row enumeration, text validation, column-type
    ''' lookup and error logging all go through it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Configuration table name; description queries append "_desc" to it, so a replacement table
    ''' needs a matching description table with that suffix.
    ''' </summary>
    Private TabellaOrigine As String

    ''' <summary>
    ''' Uses the standard configuration table pw_pa_conf.
    ''' </summary>
    Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Me.New(LoginValue, "pw_pa_conf")
    End Sub

    ''' <summary>
    ''' A Nothing replacement name falls back to pw_pa_conf, but an empty string is kept as given,
    ''' because If(a, b) only tests for Nothing.
    ''' </summary>
    Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, TabellaSostitutiva As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        TabellaOrigine = If(TabellaSostitutiva, "pw_pa_conf")
    End Sub


    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new structure, so the caller must
    ''' already have called MoveNext. Each mandatory column is converted implicitly to its field's
    ''' type. A missing column, or a value that cannot be converted to the field type, raises an
    ''' error that is logged, and the default structure is returned. Callers that collect results
    ''' therefore receive that empty structure rather than an exception.
    ''' </summary>
    Private Function RiempiStrutturaConfigurazioneParametroAgg(ByVal RigheDati As IEnumerator(Of DataRow)) As ConfigurazioneParametroAgg
        Try
            Dim Conf As New ConfigurazioneParametroAgg

            Conf.NomeTabella = RigheDati.Current.Item("NOMETABELLA")
            Conf.Campo = RigheDati.Current.Item("CAMPO")
            Conf.Tipo = RigheDati.Current.Item("TIPO")
            Conf.Lunghezza = RigheDati.Current.Item("LUNGHEZZA")
            Conf.Obbligatorio = RigheDati.Current.Item("OBBLIGATORIO")
            Conf.ValoreDefault = RigheDati.Current.Item("VALOREDEFAULT")
            Conf.ListaValori = RigheDati.Current.Item("LISTAVALORI")
            Conf.DbRiferimento = RigheDati.Current.Item("DBRIF")
            Conf.TabellaRiferimento = RigheDati.Current.Item("TABRIF")
            Conf.CodiceRiferimento = RigheDati.Current.Item("CODRIF")
            Conf.DescrizioneRiferimento = RigheDati.Current.Item("DESCRIF")
            Conf.Condizioni = RigheDati.Current.Item("CONDIZIONI")
            Conf.Ordine = RigheDati.Current.Item("ORDINE")
            Conf.UsaStat = RigheDati.Current.Item("USASTAT")
            Conf.Opzioni = RigheDati.Current.Item("OPZIONI")
            Conf.PercDimesioneCellaVideo = RigheDati.Current.Item("PERCDIMENSIONICELLAVIDEO")
            Conf.UsaFiltro = RigheDati.Current.Item("USAFILTRO")
            Conf.SeparatoreSeElenco = RigheDati.Current.Item("SEPARATORESEELENCO")
            Conf.SolaLettura = RigheDati.Current.Item("SOLALETTURA")

            ' Both optional columns are checked on the row's table before reading, so a
            ' configuration table without them still loads; reading a missing column would throw
            ' and lose the whole row.
            If RigheDati.Current.Table.Columns.Contains("LINK") Then _
                Conf.EventualeLink = RigheDati.Current.Item("LINK")

            If RigheDati.Current.Table.Columns.Contains("VALOREAGG") Then _
                Conf.ValoreAgg = RigheDati.Current.Item("VALOREAGG")

            Return Conf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection overload. It opens the company database and delegates with no transaction. It
    ''' closes the connection on the normal path and again in Finally, so a failure inside the
    ''' delegate does not leave it open.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametroAgg(ByVal Tabella As String, ByVal Campo As String, ByVal UsaDitta As Boolean) As ConfigurazioneParametroAgg
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Conf = RecuperaConfigurazioneParametroAgg(DBData, Nothing, Tabella, Campo, UsaDitta)
            DBData.Close()

            Return Conf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caller-connection overload: the connection must already be open, and it is left open for the
    ''' caller to reuse.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametroAgg(ByRef dbData As OdbcConnection,
                                                       ByVal Tabella As String,
                                                       ByVal Campo As String,
                                                       ByVal UsaDitta As Boolean) As ConfigurazioneParametroAgg
        Try
            Return RecuperaConfigurazioneParametroAgg(dbData, Nothing, Tabella, Campo, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the configuration row for one table and field. With UsaDitta, the row must belong to
    ''' the current company or to no company (DITTA null or empty); unlike the list readers, rows
    ''' with a non-empty STATO are not excluded here. If several rows match, the loop keeps
    ''' overwriting the result, so the last row the enumerator yields wins. With no match, the
    ''' default structure is returned.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametroAgg(ByRef dbData As OdbcConnection,
                                                       ByRef dbDataTran As OdbcTransaction,
                                                       ByVal Tabella As String,
                                                       ByVal Campo As String,
                                                       ByVal UsaDitta As Boolean) As ConfigurazioneParametroAgg
        Try
            Dim StrSql As String
            Dim ConfigurazioneParametroAgg As New ConfigurazioneParametroAgg

            StrSql = $"SELECT * FROM {TabellaOrigine} WHERE "
            If UsaDitta Then _
                StrSql &= $" (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND "
            StrSql &= $"  NOMETABELLA = '{Tabella}' AND CAMPO='{Campo}'"

            Dim RowCur As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, StrSql)
            ' A Nothing enumerator is turned into an exception carrying the SQL text, so the log
            ' shows which query failed before the default structure is returned.
            If RowCur Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)

            ' Assigning Nothing to a Structure resets every field to its default; that empty
            ' structure is what a query with no rows hands back.
            ConfigurazioneParametroAgg = Nothing
            While RowCur.MoveNext
                ConfigurazioneParametroAgg = RiempiStrutturaConfigurazioneParametroAgg(RowCur)
            End While

            Return ConfigurazioneParametroAgg

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection overload of the list reader. Like the other list and dictionary readers, it
    ''' declares UsaDitta as a String.
    ''' </summary>
    Public Function RecuperaListaConfigurazioneParametriAggDiTabella(ByVal Tabella As String, ByVal UsaDitta As String) As ArrayList
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim ParametriConf = RecuperaListaConfigurazioneParametriAggDiTabella(db, Nothing, Tabella, UsaDitta)
            db.Close()

            Return ParametriConf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function
    '---------------------------------------------
    Public Function RecuperaListaConfigurazioneParametriAggDiTabella(ByRef dbData As OdbcConnection, ByVal Tabella As String, ByVal UsaDitta As String) As ArrayList
        Try
            Return RecuperaListaConfigurazioneParametriAggDiTabella(dbData, Nothing, Tabella, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '---------------------------------------------
    Public Function RecuperaListaConfigurazioneParametriAggDiTabella(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Tabella As String, ByVal UsaDitta As String) As ArrayList
        Try
            Dim StrSql As String
            Dim SingoloParametro As ConfigurazioneParametroAgg
            Dim Config As New ArrayList
            StrSql = $"SELECT * FROM {TabellaOrigine} WHERE "
            ' UsaDitta is a String in this overload, and the If converts it to Boolean at run
            ' time. It must therefore hold "True", "False" or a number; other text makes the
            ' conversion throw and the method return Nothing.
            If UsaDitta Then _
                StrSql &= $" (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND "
            StrSql &= $" (STATO IS NULL OR STATO='')"
            StrSql &= $" AND NOMETABELLA='{Tabella}' ORDER BY ORDINE"

            Dim RowCur As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, StrSql)
            If RowCur Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)

            While RowCur.MoveNext
                ' A row that fails conversion still yields a default structure, which is added to
                ' the list because RiempiStrutturaConfigurazioneParametroAgg returns instead of
                ' throwing.
                SingoloParametro = RiempiStrutturaConfigurazioneParametroAgg(RowCur)
                Config.Add(SingoloParametro)
            End While

            Return Config

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '---------------------------------------------
    'Consente di RECUPERARE le proprietà dei vari parametri aggiuntivi per una Determinata TABELLA
    Public Function RecuperaDicListaConfigurazioneParametriAggDiTabella(ByVal Tabella As String, ByVal UsaDitta As String) As Dictionary(Of String, ConfigurazioneParametroAgg)
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim ParametriConf = RecuperaDicListaConfigurazioneParametriAggDiTabella(db, Nothing, Tabella, UsaDitta)
            db.Close()

            Return ParametriConf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection overload; the connection stays open.
    ''' </summary>
    Public Function RecuperaDicListaConfigurazioneParametriAggDiTabella(ByRef dbData As OdbcConnection, ByVal Tabella As String, ByVal UsaDitta As String) As Dictionary(Of String, ConfigurazioneParametroAgg)

        Try
            Return RecuperaDicListaConfigurazioneParametriAggDiTabella(dbData, Nothing, Tabella, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '---------------------------------------------
    Public Function RecuperaDicListaConfigurazioneParametriAggDiTabella(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Tabella As String, ByVal UsaDitta As String) As Dictionary(Of String, ConfigurazioneParametroAgg)
        Try
            Dim StrSql As String
            Dim SingoloParametro As ConfigurazioneParametroAgg
            Dim Config As New Dictionary(Of String, ConfigurazioneParametroAgg)

            StrSql = $"SELECT * FROM {TabellaOrigine} WHERE "
            If UsaDitta Then _
                StrSql &= $" (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND "
            StrSql &= $" (STATO IS NULL OR STATO='')"
            StrSql &= $" AND NOMETABELLA='{Tabella}' ORDER BY ORDINE"

            Dim RowCur As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbData, dbDataTran, StrSql)
            If RowCur Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)

            While RowCur.MoveNext
                SingoloParametro = RiempiStrutturaConfigurazioneParametroAgg(RowCur)

                ' Dictionary.Add throws on a repeated key. If the company filter lets both a
                ' company row and a no-company row for the same CAMPO through, the whole call logs
                ' the error and returns Nothing. Keys use the default case-sensitive string
                ' comparison.
                Config.Add(RowCur.Current.Item("CAMPO"), SingoloParametro) ' add per Dictionary

            End While

            Return Config

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike most own-connection overloads, this one opens Login.DBString rather than the company
    ''' connection string, so descriptions are read from that database.
    ''' </summary>
    Public Function RecuperaDescrizioneParametroAgg(ByVal Tabella As String, ByVal Campo As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As String
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBString
            db.Open()
            Dim Conf As String = RecuperaDescrizioneParametroAgg(db, Nothing, Tabella, Campo, Lingua, UsaDitta)
            db.Close()

            Return Conf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaDescrizioneParametroAgg(ByRef dbData As OdbcConnection,
                                                    ByVal Tabella As String,
                                                    ByVal Campo As String,
                                                    ByVal Lingua As String,
                                                    ByVal UsaDitta As Boolean) As String
        Try
            Return RecuperaDescrizioneParametroAgg(dbData, Nothing, Tabella, Campo, Lingua, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaDescrizioneParametroAgg(ByRef dbData As OdbcConnection,
                                                    ByRef dbDataTran As OdbcTransaction,
                                                    ByVal Tabella As String,
                                                    ByVal Campo As String,
                                                    ByVal Lingua As String,
                                                    ByVal UsaDitta As Boolean) As String
        ' Reads one description for a field in one language from the "_desc" table. Only active
        ' rows (STATO null or empty) are considered, optionally limited to the current company or
        ' no company. ExecuteScalar takes the first column of the first row returned, and the
        ' query has no ORDER BY, so with several matching rows it is not defined which one is
        ' used.
        Try
            Dim StrSql As String
            Dim SingoloParametro As String

            ' The language code is lower-cased before it is used in the query and in the "it"
            ' fallback test. A Nothing language throws here, and the method returns Nothing.
            Lingua = Lingua.ToLower

            StrSql = "SELECT DESCRIZIONE FROM " & TabellaOrigine & "_desc WHERE "

            If UsaDitta Then _
                StrSql &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "

            StrSql += " (STATO IS NULL OR STATO='')"
            StrSql &= " AND NOMETABELLA='" & Tabella & "' AND CAMPO='" & Campo & "' AND LINGUA='" & Lingua & "'"

            Dim dbCmd As OdbcCommand
            ' The transaction is attached only when one is passed, so the read sees rows the
            ' caller's transaction has already written.
            If dbDataTran Is Nothing Then
                dbCmd = New OdbcCommand(StrSql, dbData)
            Else
                dbCmd = New OdbcCommand(StrSql, dbData, dbDataTran)
            End If
            SingoloParametro = ""
            Dim Result = dbCmd.ExecuteScalar
            ' No matching row gives Nothing and a null column gives DBNull.Value; both leave the
            ' empty string set just above.
            If Result IsNot DBNull.Value AndAlso Result IsNot Nothing Then
                SingoloParametro = Result.ToString
            End If

            'Se non trovo una descrizione nella lingua richiesta recupero la descrizione italiana
            If SingoloParametro = "" AndAlso Lingua <> "it" Then _
                SingoloParametro = RecuperaDescrizioneParametroAgg(dbData, dbDataTran, Tabella, Campo, "it", UsaDitta)

            ' At this point a language other than "it" without text has already been retried in
            ' "it". For example, "EN" becomes "en", nothing is found, and a second query runs with
            ' "it". The retry passes "it", so the recursion stops after at most two queries. An
            ' empty result means no description exists in either language.
            Return SingoloParametro

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaListaDescrizioniParametriAgg(ByVal Tabella As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As Hashtable
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim Config As Hashtable = RecuperaListaDescrizioniParametriAgg(db, Nothing, Tabella, Lingua, UsaDitta)
            db.Close()

            Return Config

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaListaDescrizioniParametriAgg(ByRef dbData As OdbcConnection, ByVal Tabella As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As Hashtable
        Try
            Return RecuperaListaDescrizioniParametriAgg(dbData, Nothing, Tabella, Lingua, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable mapping CAMPO to DESCRIZIONE for every active description row of a table
    ''' in one language. There is no Italian fallback here, so fields without a row in that language
    ''' are simply absent. A repeated CAMPO, for example a company row plus a no-company row, makes
    ''' Hashtable.Add throw, and the method returns Nothing.
    ''' </summary>
    Public Function RecuperaListaDescrizioniParametriAgg(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Tabella As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As Hashtable
        Try
            Dim StrSql As String
            Dim RowCur As IEnumerator(Of DataRow)
            Dim MyDescrizioni As New Hashtable

            Lingua = Lingua.ToLower

            StrSql = $"SELECT * FROM {TabellaOrigine}_desc WHERE "
            If UsaDitta Then _
                StrSql &= $" (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND "
            StrSql += " (STATO IS NULL OR STATO='')"
            StrSql &= $" AND NOMETABELLA='{Tabella}' AND LINGUA='{Lingua}'"

            RowCur = Utility.GetIEnumerator(dbData, dbDataTran, StrSql)
            If RowCur Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)

            While RowCur.MoveNext
                ' A null DESCRIZIONE is stored as DBNull.Value, not as Nothing or empty text, so
                ' callers converting entries to String must handle it.
                MyDescrizioni.Add(RowCur.Current.Item("CAMPO"), RowCur.Current.Item("DESCRIZIONE"))
            End While

            Return MyDescrizioni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaConfigurazioneParametroAggDaTabella(ByVal Tabella As String, ByVal Campo As String) As ConfigurazioneParametroAgg
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBString
            DBData.Open()
            Dim Configurazione As ConfigurazioneParametroAgg = RecuperaConfigurazioneParametroAggDaTabella(DBData, Nothing, Tabella, Campo)
            DBData.Close()

            Return Configurazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------
    Public Function RecuperaConfigurazioneParametroAggDaTabella(ByRef dbData As OdbcConnection,
                                                                ByVal Tabella As String,
                                                                ByVal Campo As String) As ConfigurazioneParametroAgg
        Try
            Return RecuperaConfigurazioneParametroAggDaTabella(dbData, Nothing, Tabella, Campo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as RecuperaConfigurazioneParametroAgg, but with no company or STATO filter, so
    ''' any row for the table and field can match. The last row enumerated wins, and no match gives
    ''' the default structure.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametroAggDaTabella(ByRef dbData As OdbcConnection,
                                                                ByRef dbDataTran As OdbcTransaction,
                                                                ByVal Tabella As String,
                                                                ByVal Campo As String) As ConfigurazioneParametroAgg
        Try
            Dim StrSql As String
            Dim RowCur As IEnumerator(Of DataRow)
            Dim ConfigurazioneParametroAgg As New ConfigurazioneParametroAgg

            StrSql = $"SELECT * FROM {TabellaOrigine} WHERE NOMETABELLA='{Tabella}' AND CAMPO='{Campo}'"
            RowCur = Utility.GetIEnumerator(dbData, dbDataTran, StrSql)
            If RowCur Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)

            ConfigurazioneParametroAgg = Nothing
            While RowCur.MoveNext
                ConfigurazioneParametroAgg = RiempiStrutturaConfigurazioneParametroAgg(RowCur)
            End While

            Return ConfigurazioneParametroAgg

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '----------------------------------------------------------------------
    '---RECUPERARE LISTA CAMPI E VALORI DELLA TABELLA ( ES PARAMETRI AGGIUNTIVI DELLA TABELLA PLCESTERNA) 
    Public Function RecuperaListaCampoValoreParametri(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal UsaDitta As Boolean, Optional ByVal NumeroRigaValore As Integer = 0, Optional OrderBy As String = "") As ArrayList
        ' Own-connection overload of the values reader. The default NumeroRigaValore of 0 returns
        ' every numbered row of the key.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim hsParam As ArrayList = RecuperaListaCampoValoreParametri(DBData, Nothing, Tabella, tipoChiave, Chiave, UsaDitta, NumeroRigaValore, OrderBy)
            DBData.Close()

            Return hsParam

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    '----------------------------------------------------------------------
    Public Function RecuperaListaCampoValoreParametri(ByRef dbData As OdbcConnection,
                                                      ByVal Tabella As String,
                                                      ByVal tipoChiave As keyType,
                                                      ByVal Chiave As Object,
                                                      ByVal UsaDitta As Boolean,
                                                      Optional ByVal NumeroRigaValore As Integer = 0,
                                                      Optional OrderBy As String = "") As ArrayList
        Try
            Return RecuperaListaCampoValoreParametri(dbData, Nothing, Tabella, tipoChiave, Chiave, UsaDitta, NumeroRigaValore, OrderBy)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads stored value rows for one record and returns them as an ArrayList of Hashtables, one
    ''' per NUMRIGAVALORE row. First it loads the active configuration of Tabella to learn which
    ''' fields exist. Then it loads the value rows for the key in one query, and finally it maps
    ''' each configured CAMPO to that row's column. No value rows give an empty list. A configured
    ''' field missing from the value table makes the column lookup throw, so the whole result is
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaListaCampoValoreParametri(ByRef dbData As OdbcConnection,
                                                      ByRef dbDataTran As OdbcTransaction,
                                                      ByVal Tabella As String,
                                                      ByVal tipoChiave As keyType,
                                                      ByVal Chiave As Object,
                                                      ByVal UsaDitta As Boolean,
                                                      Optional ByVal NumeroRigaValore As Integer = 0,
                                                      Optional OrderBy As String = "") As ArrayList
        Try
            Dim StrSql As String
            Dim MyParametri As New ArrayList

            'Per recuperare sia le impostazioni sia le descrizioni del Campo da inserire andiamo a scorrere ENTRAMBE le tabelle PW_PA_CONF e PW_PA_CONF_desc (struttura/tabella per la configurazione campi Parametri Aggiunti)
            StrSql = "SELECT * FROM " & TabellaOrigine & " WHERE "
            If UsaDitta Then _
                StrSql &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "

            StrSql += " (STATO IS NULL OR STATO='')"
            StrSql &= " AND NOMETABELLA='" & Tabella & "' ORDER BY ORDINE"

            Dim dbCmd As OdbcCommand
            If dbDataTran Is Nothing Then
                dbCmd = New OdbcCommand(StrSql, dbData)
            Else
                dbCmd = New OdbcCommand(StrSql, dbData, dbDataTran)
            End If
            ' The configuration rows are buffered in a DataTable, not read through a forward-only
            ' reader, so they can be walked again for each value row with Reset.
            Dim dbDat As New OdbcDataAdapter(dbCmd)
            Dim dbRet As New DataTable
            Dim RowCurConf As IEnumerator(Of DataRow)

            '----FILL-----\\
            dbDat.Fill(dbRet) '------> Il resultset non deve contenere il campo multilingua

            'Se la select è andata a buon fine si continua recuperando tutte le righe del select
            RowCurConf = CType(dbRet.Rows.GetEnumerator, System.Collections.Generic.IEnumerator(Of System.Data.DataRow))

            'Ora che ho recuperato tutte le configurazioni per i vari campi vado a recuperare gli effettivi VALORI dalla tabella associata (Es. PLCESTERNA )

            StrSql = "SELECT * FROM " & Tabella & " WHERE "
            If UsaDitta Then _
                StrSql &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "

            ' CHIAVE is parsed as an integer first, so a non-numeric key fails before the value
            ' query runs. CODICE is quoted text passed through ValidateString, and a Nothing code
            ' becomes an empty string.
            If tipoChiave = keyType.chiave Then
                StrSql &= " CHIAVE=" & CStr(Integer.Parse(Chiave))
            ElseIf tipoChiave = keyType.codice Then
                StrSql &= " CODICE='" & Utility.ValidateString(Chiave & "") & "'"
            End If
            ' A positive row number selects that row only, and OrderBy is then ignored. Zero or
            ' less returns all rows. For example, OrderBy "CAMPO1" gives " ORDER BY CAMPO1,
            ' NUMRIGAVALORE ASC", while an empty OrderBy gives just NUMRIGAVALORE ASC.
            If NumeroRigaValore >= 1 Then
                StrSql &= " AND NUMRIGAVALORE = " & NumeroRigaValore
            Else
                StrSql += " ORDER BY " + If(OrderBy.Trim <> "", OrderBy & ",", "") + " NUMRIGAVALORE ASC"
            End If

            'Anziché fare una query per ogni singolo campo dell config facciamo invece una query che recupera tuti i campi della tabella per la chiave data
            'dopodiche andiamo a costruire una hashtbke che ha come chiave il CAMPO 
            If dbDataTran Is Nothing Then
                dbCmd = New OdbcCommand(StrSql, dbData)
            Else
                dbCmd = New OdbcCommand(StrSql, dbData, dbDataTran)
            End If
            dbDat = New OdbcDataAdapter(dbCmd)
            Dim dbRetVal As New DataTable
            Dim RowCurVal As IEnumerator(Of DataRow)

            '----FILL-----\\
            dbDat.Fill(dbRetVal)

            RowCurVal = CType(dbRetVal.Rows.GetEnumerator, System.Collections.Generic.IEnumerator(Of System.Data.DataRow))

            Dim MyValori As New Hashtable
            While RowCurVal.MoveNext
                ' A fresh Hashtable for each value row. Reusing one instance would make every list
                ' entry point to the same table, and Add would throw on the second row's repeated
                ' keys.
                MyValori = New Hashtable
                ' Rewinds the configuration rows so each value row is matched against all
                ' configured fields, starting from the first one in ORDINE order.
                RowCurConf.Reset()
                While RowCurConf.MoveNext
                    'campo e valore
                    MyValori.Add(RowCurConf.Current.Item("CAMPO"), RowCurVal.Current.Item(RowCurConf.Current.Item("CAMPO")))
                    ' aggiunta valuta 
                    If RowCurConf.Current.Item("TIPO") = "vl" Then
                        ' A "vl" field's currency code is kept in a second column named after the
                        ' field plus "_VALUTA". For example, a field IMPORTO also yields the key
                        ' IMPORTO_VALUTA, and the value table must contain that column or the
                        ' lookup throws.
                        MyValori.Add(RowCurConf.Current.Item("CAMPO") & "_VALUTA", RowCurVal.Current.Item(RowCurConf.Current.Item("CAMPO") & "_VALUTA"))
                    End If
                End While
                ' Stored under a fixed key so callers can pass it back as NumeroRigaValore to
                ' update or delete this exact row. A configured field also named NUMRIGAVALORE
                ' would collide here and make Add throw.
                MyValori.Add("NUMRIGAVALORE", RowCurVal.Current.Item("NUMRIGAVALORE"))
                MyParametri.Add(MyValori)

            End While


            Return MyParametri

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    '----------------------RECUPERARE CAMPO VALORE DEL SINGOLO PARAMETRO AGGIUNTIVO---------------------
    Public Function recuperaValoreParametro(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal nomeCampo As String, Optional ByVal NumeroRigaValore As Integer = 1) As Object
        ' Opens its own connection and relies only on Finally to close it.
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim Val As Object = recuperaValoreParametro(db, Nothing, Tabella, tipoChiave, Chiave, nomeCampo, NumeroRigaValore)

            Return Val

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function
    '---------

    Public Function recuperaValoreParametro(ByRef dbData As OdbcConnection,
                                            ByVal Tabella As String,
                                            ByVal tipoChiave As keyType,
                                            ByVal Chiave As Object,
                                            ByVal nomeCampo As String,
                                            Optional ByVal NumeroRigaValore As Integer = 1) As Object

        Try
            Return recuperaValoreParametro(dbData, Nothing, Tabella, tipoChiave, Chiave, nomeCampo, NumeroRigaValore)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one column of one value row with ExecuteScalar. The company filter is always applied,
    ''' since there is no UsaDitta parameter. Only row numbers above 1 add a NUMRIGAVALORE
    ''' condition, so the default 1 matches every row of the key, and the value comes from whichever
    ''' row the database returns first. The result is Nothing when no row matches and DBNull.Value
    ''' when the column is null.
    ''' </summary>
    Public Function recuperaValoreParametro(ByRef dbData As OdbcConnection,
                                            ByRef dbDataTran As OdbcTransaction,
                                            ByVal Tabella As String,
                                            ByVal tipoChiave As keyType,
                                            ByVal Chiave As Object,
                                            ByVal nomeCampo As String,
                                            Optional ByVal NumeroRigaValore As Integer = 1) As Object

        Try
            Dim StrSql As String

            StrSql = "SELECT " & nomeCampo & " FROM " & Tabella & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If tipoChiave = keyType.chiave Then
                StrSql &= " AND CHIAVE=" & CStr(Integer.Parse(Chiave))
            ElseIf tipoChiave = keyType.codice Then
                StrSql &= " AND CODICE='" & Utility.ValidateString(Chiave & "") & "'"
            End If
            If NumeroRigaValore > 1 Then
                StrSql &= " AND NUMRIGAVALORE=" & NumeroRigaValore
            End If

            Dim dbCmd As OdbcCommand
            If dbDataTran Is Nothing Then
                dbCmd = New OdbcCommand(StrSql, dbData)
            Else
                dbCmd = New OdbcCommand(StrSql, dbData, dbDataTran)
            End If

            ' Any error, including a non-integer CHIAVE, is logged and returns Nothing, the same
            ' as a missing row.
            Return dbCmd.ExecuteScalar

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    '----------------------------------------------------------------------
    Public Function PresenzaParametriAgg(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Presenza As Boolean = PresenzaParametriAgg(DBData, Nothing, Tabella, tipoChiave, Chiave, UsaDitta)
            DBData.Close()

            Return Presenza

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    '----------------------------------------------------------------------
    Public Function PresenzaParametriAgg(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal UsaDitta As Boolean) As Boolean
        Try
            Return PresenzaParametriAgg(DBdata, Nothing, Tabella, tipoChiave, Chiave, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether at least one value row exists for the key by loading all matching rows into a
    ''' DataTable and checking the count. Errors, such as a non-integer CHIAVE or a missing table,
    ''' are logged and reported as False, so False does not distinguish an absent record from a
    ''' failed query.
    ''' </summary>
    Public Function PresenzaParametriAgg(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim StrSql As String
            Dim DBCmd As OdbcCommand
            Dim DBDat As OdbcDataAdapter
            Dim DBRet As DataTable


            StrSql = "SELECT * FROM " & Tabella & " WHERE "
            If UsaDitta Then _
                StrSql &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
            If tipoChiave = keyType.chiave Then
                StrSql &= " CHIAVE = " & CStr(Integer.Parse(Chiave))
            ElseIf tipoChiave = keyType.codice Then
                StrSql &= " CODICE ='" & Utility.ValidateString(Chiave & "") & "'"
            End If

            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StrSql, DBdata)
            Else
                DBCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBDat = New OdbcDataAdapter(DBCmd)
            DBRet = New DataTable
            DBDat.Fill(DBRet)
            ' Any non-empty result counts as present, however many numbered rows the key has.
            If DBRet.Rows.Count >= 1 Then _
                Return True
            If DBRet.Rows.Count = 0 Then _
                Return False

            Throw New Exception("er_presenzaParametriAgg_" & Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------
    Public Function InserisciParametriAgg(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean) As Boolean
        ' Runs the insert in its own transaction. A False from the worker is turned into an
        ' exception so the catch rolls back; the commit happens only after the single INSERT has
        ' affected exactly one row.
        Dim DBData As New OdbcConnection
        Dim DBtran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBtran = DBData.BeginTransaction()
            If Not InserisciParametriAgg(DBData, DBtran, Tabella, tipoChiave, chiave, ListaSingoliParametri, UsaDitta) Then _
                Throw New Exception("Er_InsertParametroAgg_" & Tabella & "_" & chiave)

            DBtran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    '----------------------------------------------------------------------
    Public Function InserisciParametriAgg(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean) As Boolean
        Try
            If Not InserisciParametriAgg(DBdata, Nothing, Tabella, tipoChiave, Chiave, ListaSingoliParametri, UsaDitta) Then _
                Throw New Exception("Er_InsertParametroAgg_" & Tabella & "_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one new numbered value row for a key. The column list and the VALUES list are built
    ''' side by side so their positions stay aligned: fixed audit and state columns first, then the
    ''' key column, then one column per SingoloParametro, and finally NUMRIGAVALORE. Every element
    ''' of ListaSingoliParametri must be a SingoloParametro, or the loop's cast fails and False is
    ''' returned. An empty list inserts a row with only the fixed columns.
    ''' </summary>
    Public Function InserisciParametriAgg(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean) As Boolean
        Try

            '--inizio le variabili di selezioni pw_gg
            Dim StrSqlInsert As String = "INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,UTENTECREAZIONE,DATACREAZIONE,"
            ' Values for INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA and STATO, in
            ' the same order as the column list: 0, two empty strings, the database's current
            ' timestamp, the current user, the program name, and an empty state.
            Dim StrSqlInsertValues As String = " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','',"
            ' DITTA is the current company only when UsaDitta is set. Otherwise the row gets an
            ' empty company, which the readers' DITTA='' condition still matches.
            StrSqlInsertValues += "'" & If(UsaDitta, Login.Azienda, "") & "',"
            ' UTENTECREAZIONE is the current user, and DATACREAZIONE is the application machine's
            ' date written as an unquoted yyyyMMdd number.
            StrSqlInsertValues += "'" & Login.Utente & "'," & DateTime.Now.ToString("yyyyMMdd") & ","

            If tipoChiave = keyType.chiave Then
                StrSqlInsert &= "CHIAVE"
                StrSqlInsertValues &= Integer.Parse(Chiave)
            ElseIf tipoChiave = keyType.codice Then
                StrSqlInsert &= "CODICE"
                StrSqlInsertValues += "'" & Utility.ValidateString(Chiave & "") & "'"
            End If

            'Stiamo Preparando l'insert del Singolo campo

            For Each SingoloParametro As SingoloParametro In ListaSingoliParametri
                ' Each field adds its column name here and, in the next steps, its literal to the
                ' VALUES list, so both lists grow in step.
                StrSqlInsert &= "," + Utility.SQL_ValidateColName(SingoloParametro.Campo)
                ' AccodaSql appends the literal to StrSqlInsertValues by reference. It always
                ' receives UsaDitta True here, so a missing value's default is taken from a
                ' current-company or no-company configuration row whatever the caller passed.
                StrSqlInsertValues &= ","

                'Aggiungo il Valore interessante
                If Not AccodaSql(DBdata, DBdataTran, StrSqlInsertValues, SingoloParametro, Tabella, True) Then _
                    Throw New Exception("er_AccodaSql_" & Tabella & "_" & Chiave)

            Next

            ' prima dobbiamo calcolare il prossomo valore di riga valore usando il max
            Dim StrSqlCount As String
            ' The new row number is one above the highest for the key, counting rows of every
            ' company because there is no DITTA condition. For example, existing rows 1 and 2 give
            ' 3, and no rows give COALESCE(...,0)+1 = 1.
            StrSqlCount = "SELECT COALESCE(MAX(NUMRIGAVALORE),0) FROM " & Tabella & " WHERE "
            If tipoChiave = keyType.chiave Then
                StrSqlCount &= "CHIAVE="
                StrSqlCount &= Integer.Parse(Chiave)
            ElseIf tipoChiave = keyType.codice Then
                StrSqlCount &= "CODICE="
                StrSqlCount += "'" & Utility.ValidateString(Chiave & "") & "'"
            End If
            ' The command is created with the transaction argument even when it is Nothing, so
            ' inside a transaction the MAX also sees rows this transaction has already inserted.
            Dim DBCmd As New OdbcCommand(StrSqlCount, DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, and adding 1 converts it to a number at run time.
            Dim NumeroRiga As Integer = DBCmd.ExecuteScalar + 1

            StrSqlInsert &= ",NUMRIGAVALORE"
            StrSqlInsertValues &= "," & NumeroRiga

            StrSqlInsert += ")"
            StrSqlInsertValues += ")"

            Dim StrSql As String = StrSqlInsert + StrSqlInsertValues

            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StrSql, DBdata)
            Else
                DBCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' Anything other than one affected row is reported as failure, and the transactional
            ' wrapper then rolls the insert back.
            If DBCmd.ExecuteNonQuery <> 1 Then _
                Throw New Exception("Er_InsertParametroAgg_" & Tabella & "_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------

    Public Function ModificaParametriAgg(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean, Optional ByVal NumeroRigaValore As Integer = 1) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBtran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Same transaction handling as the insert wrapper. NumeroRigaValore defaults to 1, the
            ' first numbered row of the key.
            DBtran = DBData.BeginTransaction()
            If Not ModificaParametriAgg(DBData, DBtran, Tabella, tipoChiave, Chiave, ListaSingoliParametri, UsaDitta, NumeroRigaValore) Then _
                Throw New Exception("Er_ModificaParametriAgg_" & Tabella & "_" & Chiave)

            DBtran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    '----------------------------------------------------------------------

    Public Function ModificaParametriAgg(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean, Optional ByVal NumeroRigaValore As Integer = 1) As Boolean

        Try
            If Not ModificaParametriAgg(DBdata, Nothing, Tabella, tipoChiave, Chiave, ListaSingoliParametri, UsaDitta, NumeroRigaValore) Then _
                Throw New Exception("Er_ModificaParametriAgg_" & Tabella & "_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the given fields of one numbered value row and refreshes PWDATA, PWUTENTE and
    ''' PWPROGRAMMA. Each field adds ", COLUMN=literal", with the literal produced by AccodaSql,
    ''' which here receives the caller's UsaDitta for default lookups. Success requires exactly one
    ''' affected row. A missing row (0 affected) gives False, and so do several matching rows, for
    ''' example the same key and number stored under both a company and an empty DITTA.
    ''' </summary>
    Public Function ModificaParametriAgg(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, ByVal ListaSingoliParametri As ArrayList, ByVal UsaDitta As Boolean, Optional ByVal NumeroRigaValore As Integer = 1) As Boolean

        Try
            '--inizio le variabili di selezioni pw_gg
            Dim StrSql As String
            Dim DbCmd As OdbcCommand
            StrSql = "UPDATE " & Tabella & " SET "

            ' PWDATA, PWUTENTE, PWPROGRAMMA

            StrSql += "PWDATA=CURRENT_TIMESTAMP, "
            StrSql += "PWUTENTE='" & Login.Utente & "', "
            StrSql += "PWPROGRAMMA='" & Login.ApplicazioneDelTab & "' "
            ' An empty list still runs the UPDATE, touching only the three audit columns written
            ' before the loop.
            For Each SingoloParametro As SingoloParametro In ListaSingoliParametri
                'Campo che sto andando ad aggiornare
                StrSql += "," + Utility.SQL_ValidateColName(SingoloParametro.Campo) + "="
                'Aggiungo il Valore interessante
                If Not AccodaSql(DBdata, DBdataTran, StrSql, SingoloParametro, Tabella, UsaDitta) Then _
                    Throw New Exception("er_AccodaSql_" & Tabella & "_" & Chiave)
            Next

            StrSql += " WHERE "
            If UsaDitta Then _
                StrSql &= "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
            If tipoChiave = keyType.chiave Then
                StrSql &= " CHIAVE = " & CStr(Integer.Parse(Chiave))
            ElseIf tipoChiave = keyType.codice Then
                StrSql &= " CODICE ='" & Utility.ValidateString(Chiave & "") & "'"
            End If
            ' Unlike the read and delete methods, the row number is always part of this filter,
            ' even for the default 1.
            StrSql &= " AND NUMRIGAVALORE = " & NumeroRigaValore

            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSql, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' The transactional wrapper rolls back when this check fails, so an update that
            ' matched several rows is undone.
            If DbCmd.ExecuteNonQuery <> 1 Then _
                Throw New Exception("Er_ModificaParametriAgg_" & Tabella & "_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    '----------
    '*************************************************
    Private Function AccodaSql(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByRef StrSql As String, ByRef Parametro As SingoloParametro, ByVal Tabella As String, ByVal UsaDitta As Boolean) As Boolean
        ' Appends to StrSql, passed by reference, the SQL literal for one field value chosen by
        ' Parametro.Tipo, and returns True; on any exception it logs and returns False. For the
        ' text types ("s", "sp", "c", "rs", "rm", "rx", "cl"), the value is quoted after
        ' ValidateString, and a Nothing value becomes ''. A missing value for the other types uses
        ' the configured default from RecuperaValoreDefault, or else a zero literal. A Tipo
        ' handled by no branch appends nothing but still returns True.
        Try
            'gestione Valore di Default
            'Aggiungo il Valore interessante,gestione per ogni campo dello STANDARD CONFIG
            'Valuto prima se l'attributo considerato è di tipo s,sp,cl componibile in query con '
            If Parametro.Tipo = "s" OrElse Parametro.Tipo = "sp" Then
                'se il Valore è di tipo stringa
                StrSql += "'" & Utility.ValidateString(Parametro.Valore & "", TelnoVan.TelnoVan.MatchType.campotesto) & "'"
            ElseIf Parametro.Tipo = "c" OrElse Parametro.Tipo = "rs" OrElse Parametro.Tipo = "rm" OrElse Parametro.Tipo = "rx" OrElse Parametro.Tipo = "cl" Then
                'se il Valore è di tipo stringa
                StrSql += "'" & Utility.ValidateString((Parametro.Valore & "").ToString, TelnoVan.TelnoVan.MatchType.campotesto) & "'"
            ElseIf Parametro.Tipo = "i" OrElse Parametro.Tipo = "b" OrElse Parametro.Tipo = "ti" OrElse Parametro.Tipo = "y" OrElse Parametro.Tipo = "l" Then

                ' For "i", "b", "ti", "y" and "l", a present value is converted to a literal;
                ' Nothing falls through to the default or to 0.
                If Parametro.Valore IsNot Nothing Then
                    'se il Valore è presente
                    If Parametro.Tipo = "b" Then
                        'se il tipo è BOOLEANO
                        Dim NewVal As String = Parametro.Valore.ToString
                        ' For "b", the column's declared type decides the literal form. A varchar
                        ' column gets quoted text, while any other type gets a number from
                        ' Convert_BooleanToInt or ValoreNumericoSql. A Nothing type name is
                        ' treated as not varchar.
                        Dim CampoTipo As String = Utility.SQL_getColumnDataType(dbData, dbDataTran, dbData.Database, Tabella, Parametro.Campo)
                        If CampoTipo Is Nothing Then CampoTipo = ""
                        'In italia ci là il tipo SI/NO per i campi bollenani in altre nazioni 1/0 o TRUE/FALSE. 
                        'Controllo il tipo del campo se è un varchar non uso gli apici.
                        If CampoTipo.Trim.IndexOf("varchar") = -1 Then
                            ' A real Boolean is converted directly; for example, True goes through
                            ' Convert_BooleanToInt.
                            If Parametro.Valore.GetType = GetType(Boolean) Then
                                'controllo se esiste già un campo Booleano, in questo caso va trasformato da Booleano --> numerico
                                NewVal = Utility.Convert_BooleanToInt(CBool(Parametro.Valore)).ToString
                            Else
                                ' qui è di tipo int o similare, lo essere o un campo Calcolato messo manualmente
                                'lo riporto a numerico
                                Dim next_s As String = Parametro.Valore.ToString
                                Dim tmp As Boolean
                                ' Text such as "true" or "False" is read as a Boolean first. Other
                                ' text, such as "1", must be a whole number accepted by
                                ' ValoreNumericoSql, or the method returns False.
                                If Boolean.TryParse(next_s, tmp) Then
                                    NewVal = Utility.Convert_BooleanToInt(Boolean.Parse(Parametro.Valore.ToString))
                                Else
                                    ' Non-Boolean text that is not a whole number makes
                                    ' ValoreNumericoSql throw a FormatException, which the catch
                                    ' below turns into False.
                                    NewVal = ValoreNumericoSql(Parametro.Valore)
                                End If
                            End If
                        Else
                            'Se varchar allora usa gli apici
                            NewVal = "'" & Utility.ValidateString(NewVal, TelnoVan.TelnoVan.MatchType.campotesto) & "'"
                        End If

                        StrSql += NewVal
                    Else
                        'se il tipo è diverso da booleano
                        StrSql &= ValoreNumericoSql(Parametro.Valore)
                    End If
                Else
                    'perche nn è present il Valore allora recuperiamo il valore di default scritto in PW_PA_CONF
                    Dim ValoreDefaultPaConf As String 'Attenzione lo prendo dall'AZIENDA non dal database di SYS!!!
                    ' The default is appended exactly as stored in VALOREDEFAULT, so it must
                    ' already be a literal suited to the column. RecuperaValoreDefault returns
                    ' Nothing on error, and the Trim below then throws, making this method return
                    ' False.
                    ValoreDefaultPaConf = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)

                    If ValoreDefaultPaConf.Trim <> "" Then
                        'se il Valore default è presente in PA_CONF allora lo aggiungo.
                        StrSql += ValoreDefaultPaConf
                    Else
                        StrSql += "0"
                    End If
                End If
            ElseIf Parametro.Tipo = "di" Then
                ' A "di" value that passes Utility.IsDate is appended unquoted, exactly as given.
                ' Anything else uses the default or 0.
                If Parametro.Valore IsNot Nothing AndAlso Utility.IsDate(CStr(Parametro.Valore)) Then
                    'se il Valore è presente
                    StrSql &= Parametro.Valore
                Else
                    'perche nn è present il Valore allora recuperiamo il valore di default scritto in PW_PA_CONF
                    Dim ValoreDefaultPaConf As String 'Attenzione lo prendo dall'AZIENDA non dal database di SYS!!!
                    ValoreDefaultPaConf = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)

                    If ValoreDefaultPaConf.Trim <> "" Then
                        'se il Valore default è presente in PA_CONF allora lo aggiungo.
                        StrSql += ValoreDefaultPaConf
                    Else
                        StrSql += "0"
                    End If
                End If
            ElseIf Parametro.Tipo = "dt" Then
                ' DateTime values go through SQL_InsDateTime. Text is first checked on its first 8
                ' characters and then must be exactly yyyyMMddHHmm. Text shorter than 8 characters
                ' makes Substring throw, and text of any other length or layout makes ParseExact
                ' throw; both cases return False.
                If Parametro.Valore IsNot Nothing Then
                    'se è presente
                    If Parametro.Valore.GetType Is GetType(DateTime) Then
                        ' questo è di tipo DateTime 
                        StrSql &= Utility.SQL_InsDateTime(CDate(Parametro.Valore))
                    Else
                        ' provo a convertire la data
                        If Utility.IsDate(Parametro.Valore.ToString.Substring(0, 8)) Then
                            Dim DataTime As String
                            Dim x As DateTime


                            ' per ora gestiamo solo questi tipi di formato, tutti gli altri devono essere esplicitamente convertiti in DateTime prima dell'inforzione.
                            x = DateTime.ParseExact(Parametro.Valore, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo())
                            ' The result always has 00 seconds; for example, text whose last four
                            ' digits are 1430 becomes 'yyyy-MM-dd 14:30:00' with its date part.
                            DataTime = x.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                            StrSql += "'" & DataTime & "'"
                        Else
                            'Recupero il Valore di default da pa_conf
                            Dim ValoreDefaultPaConf As String
                            ValoreDefaultPaConf = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)
                            If ValoreDefaultPaConf.Trim <> "" Then
                                StrSql &= ValoreDefaultPaConf
                            Else
                                ' Text that fails the date check, with no configured default, gets
                                ' the same all-zero timestamp literal as a missing value.
                                StrSql += "'0000-00-00 00:00:00'"
                            End If
                        End If

                    End If


                Else
                    'perche nn è present il Valore allora recuperiamo il valore di default scritto in PW_PA_CONF
                    Dim ValoreDefaultPaConf As String 'Attenzione lo prendo dall'AZIENDA non dal database di SYS!!!
                    ValoreDefaultPaConf = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)

                    If ValoreDefaultPaConf.Trim <> "" Then
                        'se il Valore default è presente in PA_CONF allora lo aggiungo.
                        StrSql += ValoreDefaultPaConf
                    Else
                        StrSql += "'0000-00-00 00:00:00'"
                    End If
                End If
            ElseIf Parametro.Tipo = "t" Then
                ' "t" values are handled as text, so a DateTime value arrives here in its
                ' culture-specific text form rather than being formatted.
                Dim TimeVal As String = (Parametro.Valore & "").ToString

                If TimeVal.Trim <> "" Then

                    ' Eight characters are taken to be HH:mm:ss already and are only quoted.
                    If TimeVal.Length = 8 Then
                        'se la lunghezza del valore è 8 allora il valore è già nel formato 'HH:mm:ss'
                        StrSql &= "'" & Utility.ValidateString(TimeVal, TelnoVan.TelnoVan.MatchType.campotesto) & "'"
                    Else
                        ' Shorter forms are padded and given seconds. For example, "9:30" gives
                        ' '9:30:00', ":30" becomes "00:30" and gives '00:30:00', and "14:" becomes
                        ' "14:00" and gives '14:00:00'.
                        If TimeVal.StartsWith(":") Then TimeVal = "00" + TimeVal
                        If TimeVal.EndsWith(":") Then TimeVal &= "00"
                        StrSql &= "'" & Utility.ValidateString(TimeVal, TelnoVan.TelnoVan.MatchType.campotesto) & ":00'"
                    End If

                Else
                    StrSql &= "'00:00:00'"
                End If

            ElseIf Parametro.Tipo = "d" Then
                ' For "d", the decimal count is the part of Lunghezza after the comma, so "10,2"
                ' rounds to 2 places: 3.14159 gives "3.14", with any comma in the result replaced
                ' by a dot for SQL. A Lunghezza without a comma makes the Split index fail, and
                ' the method returns False.
                If Parametro.Valore IsNot Nothing Then
                    'se il Valore è presente correggo con '.'
                    Dim DecimaliCampo As Integer = Integer.Parse(((Parametro.Lunghezza).ToString.Split(",")(1)))
                    If Parametro.Valore.GetType = GetType(Decimal) Then
                        StrSql += Math.Round(Parametro.Valore, DecimaliCampo).ToString.Replace(",", ".")
                    Else
                        ' Non-Decimal values are turned into text and their dots into commas
                        ' before Decimal.Parse. For example, "3.5" parses as 3.5 only where the
                        ' current culture uses ',' as the decimal separator.
                        StrSql += Math.Round(Decimal.Parse((Parametro.Valore.ToString).Replace(".", ",")), DecimaliCampo).ToString.Replace(",", ".")
                    End If
                Else
                    'perche non è present il Valore allora recuperiamo il valore di default scritto in PW_PA_CONF
                    Dim ValoreDefaultPaConf As String = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)
                    'Attenzione lo prendo dall'AZIENDA non dal database di SYS!!!


                    If ValoreDefaultPaConf.Trim <> "" Then
                        Dim DecimaliCampo As Integer = Integer.Parse(((Parametro.Lunghezza).ToString.Split(",")(1)))
                        ' A configured default goes through the same comma and rounding conversion
                        ' as a supplied value.
                        StrSql += Math.Round(Decimal.Parse((ValoreDefaultPaConf).ToString.Replace(".", ",")), DecimaliCampo).ToString.Replace(",", ".")
                    Else
                        StrSql += "0"
                    End If

                End If
            ElseIf Parametro.Tipo = "vl" Then
                'Campo di tipo Valuta ( 3 ) o ( 8 decimali x quantita )
                If Not Parametro.Campo.EndsWith("_VALUTA") Then
                    'prelevo i decimali dopo la ','
                    If Parametro.Valore IsNot Nothing Then
                        ' For a "vl" amount column, the decimals also come from Lunghezza. The
                        ' value must convert to a number at run time, because Math.Round is bound
                        ' late on an Object.
                        Dim DecimaliCampo As Integer = Integer.Parse(((Parametro.Lunghezza).ToString.Split(",")(1)))
                        StrSql += Math.Round(Parametro.Valore, DecimaliCampo).ToString.Replace(",", ".")
                    Else
                        Dim ValoreDefaultPaConf As String = RecuperaValoreDefault(dbData, dbDataTran, Tabella, Parametro.Campo, UsaDitta)
                        'Attenzione lo prendo dall'AZIENDA non dal database di SYS!!!
                        If ValoreDefaultPaConf.Trim <> "" Then
                            Dim DecimaliCampo As Integer = Integer.Parse(((Parametro.Lunghezza).ToString.Split(",")(1)))
                            StrSql += Math.Round(Decimal.Parse(ValoreDefaultPaConf.ToString.Replace(".", ",")), DecimaliCampo).ToString.Replace(",", ".")
                        Else
                            StrSql += "0"
                        End If

                    End If
                Else
                    ' The companion "_VALUTA" column holds a currency code, so it is written as
                    ' quoted text instead of a rounded number.
                    StrSql &= "'" & Utility.ValidateString((Parametro.Valore & "").ToString, TelnoVan.TelnoVan.MatchType.campotesto) & "'"  ' questo è il codice valuta
                End If
            ElseIf Parametro.Tipo = "vs" Then
                'Campi calcolati
                StrSql &= Parametro.Valore

            End If

            ' Reached after every branch. This includes "vs", whose value is appended unchanged as
            ' SQL text, and any unknown type, which appended nothing.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a value into numeric SQL text. A string must be a whole number in invariant format,
    ''' with an optional sign and surrounding spaces; for example, " -42 " gives "-42", while "4.2"
    ''' or "1,000" throw a FormatException for the caller's catch. A non-string value is written
    ''' using its own text form, so a Decimal keeps the current culture's separator and Nothing
    ''' gives an empty string.
    ''' </summary>
    Private Function ValoreNumericoSql(ByVal Valore As Object) As String
        Dim Testo As String = Valore & ""
        If TypeOf Valore Is String Then
            Dim Numero As Long
            If Not Long.TryParse(Testo.Trim, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, Numero) Then _
                Throw New FormatException("er_valore_numerico_" & Testo)
            Return Numero.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return Testo
    End Function
    '-----------CONVERSIONE DEI VALORI CONTENUTI NELLA PA IN STRINGA PER IL FORMATO A VIDEO -----   
    Public Function Stringify(ByVal DBData As OdbcConnection, ByVal DBSys As OdbcConnection, ByVal Conf As ConfigurazioneParametroAgg, ByVal Valore As Object, ByVal UsaDitta As Boolean, ByVal NumeroDecimaliQuantita As Integer, Optional ByVal SQL As Boolean = False) As String
        ' Converts a stored value into display text according to Conf.Tipo, or into a quoted,
        ' validated literal when SQL is True. Types without a Case here, and "rs", "rm" or "rx"
        ' with blank text, leave the result Nothing.
        Try
            Dim RisultatoConversione As String = Nothing

            ' A Nothing value returns the configured default or "" at once, without the SQL
            ' quoting applied at the end.
            If Valore Is Nothing Then
                If String.IsNullOrWhiteSpace(Conf.ValoreDefault) Then
                    Return ""
                Else
                    Return Conf.ValoreDefault
                End If
            End If

            Select Case Conf.Tipo
                Case "s", "sp"
                    RisultatoConversione = Valore & ""
                Case "c"
                    ' Adds a space after each comma, so "A,B" is shown as "A, B".
                    RisultatoConversione = (Valore & "").ToString.Replace(",", ", ")
                Case "i", "y"
                    'se il Tipo è intero recupero il Valore dalla configurazione e metto Valore per riempire lo spazio
                    If Valore.GetType Is GetType(Int32) Then
                        RisultatoConversione = CInt(Valore).ToString
                    Else
                        RisultatoConversione = (Valore & "")
                    End If
                ' A Boolean False is shown as "V" and True as "X". Any non-Boolean value, such as
                ' a number read from the column, is shown as its own text.
                Case "b", "ti"
                    'controllo se esiste già un campo Booleano, in questi caso si trasforma da Booleano --> numerico
                    If Valore.GetType Is GetType(Boolean) Then
                        If Not CBool(Valore) Then
                            RisultatoConversione = "V"
                        Else

                            RisultatoConversione = "X"
                        End If
                    Else
                        RisultatoConversione = (Valore & "")
                    End If
                ' DateTime values are shown as dd/MM/yyyy; other values are shown as their text,
                ' unchanged.
                Case "di"
                    ' qui ci potrebbe essere un '4 dicembre  1899'
                    If (Valore.GetType Is GetType(System.DateTime)) Then
                        RisultatoConversione = CDate(Valore).ToString("dd/MM/yyyy")
                    Else
                        RisultatoConversione = (Valore & "")
                    End If

                ' DateTime values are shown as dd/MM/yyyy HH:mm; other values are shown as their
                ' text.
                Case "dt"
                    ' qui ci potrebbe essere un '4 dicembre  1899'

                    If Valore.GetType Is GetType(DateTime) Then
                        RisultatoConversione = CDate(Valore).ToString("dd/MM/yyyy HH:mm")
                    Else
                        RisultatoConversione = (Valore & "")
                    End If

                Case "d"
                    If Valore.GetType Is GetType(Decimal) Then
                        RisultatoConversione = CDec(Valore).ToString
                    Else
                        RisultatoConversione = (Valore & "")
                    End If
                ' Only the hour and minute of a DateTime are shown; other values are shown as
                ' their text.
                Case "t"
                    If (Valore.GetType Is GetType(DateTime)) Then
                        RisultatoConversione = CDate(Valore).ToString("HH:mm")
                    Else
                        RisultatoConversione = (Valore & "")


                    End If

                Case "cl"
                    ' Color values are rendered with ColorTranslator.ToHtml; anything else is
                    ' shown as its text.
                    If (Valore.GetType Is GetType(System.Drawing.Color)) Then
                        RisultatoConversione = System.Drawing.ColorTranslator.ToHtml(Valore)
                    Else
                        RisultatoConversione = (Valore & "")
                    End If
                Case "rs", "rm", "rx"
                    ' The value must be a String here, because Trim and Split are bound at run
                    ' time and fail on other types.
                    If Valore.Trim <> "" Then
                        Dim DBConf As OdbcConnection
                        ' DbRiferimento chooses which of the two given connections holds the
                        ' reference table, compared case-insensitively. Any other name throws, so
                        ' the method returns Nothing.
                        If Conf.DbRiferimento.ToLower = "dbdata" Then
                            DBConf = DBData
                        ElseIf Conf.DbRiferimento.ToLower = "dbsys" Then
                            DBConf = DBSys
                        Else
                            Throw New Exception("er_DB_rm_NonValido___" & Conf.NomeTabella & "___" & Conf.Campo)
                        End If

                        ' Each comma-separated code is replaced by its description, or by "code -
                        ' description" unless Opzioni contains {DD}. Commas inside each piece are
                        ' removed so they cannot be confused with the separator. For example,
                        ' "A,B" gives "A - descA,B - descB".
                        For Each Codice As String In Valore.Split(",")
                            If Conf.Opzioni.IndexOf("{DD}") <> -1 Then
                                RisultatoConversione &= Utility.GetCodeValue(DBConf, Conf.TabellaRiferimento, Codice, Conf.CodiceRiferimento, Conf.DescrizioneRiferimento, UsaDitta).ToString.Replace(",", "") & ","
                            Else
                                RisultatoConversione &= (Codice & " - " & Utility.GetCodeValue(DBConf, Conf.TabellaRiferimento, Codice, Conf.CodiceRiferimento, Conf.DescrizioneRiferimento, UsaDitta).ToString).Replace(",", "") & ","
                            End If
                        Next
                        ' Removes the comma left after the last piece, then any surrounding
                        ' spaces.
                        RisultatoConversione = RisultatoConversione.TrimEnd(",")
                        RisultatoConversione = RisultatoConversione.Trim
                    End If
                Case Else

            End Select
            ' In SQL mode, the text is validated and wrapped in single quotes, so it can go
            ' straight into a statement.
            Return If(SQL, "'" & Utility.ValidateString(RisultatoConversione) & "'", RisultatoConversione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Parses request text into the typed object for Config.Tipo, returning Nothing for blank or
    ''' invalid input. It has no error handling of its own, so an unsupported Tipo throws to the
    ''' caller. ToSql produces the text forms this method reads back for "di", "dt", "t", "b" and
    ''' "d".
    ''' </summary>
    Public Shared Function ParseObject(Req As String, Config As ConfigurazioneParametroAgg, Optional DaSQL As Boolean = False) As Object
        Dim Response As Object = Nothing
        Select Case Config.Tipo
            Case "s"
                If Not String.IsNullOrWhiteSpace(Req) Then
                    Response = Req
                End If

            Case "sp"
                If Not String.IsNullOrWhiteSpace(Req) Then
                    Response = If(DaSQL, Req, System.Web.HttpUtility.UrlDecode(Req))
                End If

            ' "vl" always yields Nothing, because its value is not parsed here.
            Case "vl" 'il tipo vl nn ha un Valore proprio

            Case "cl"
                If TelnoVan.Colors.IsValidHexColor(Req) Then
                    Response = TelnoVan.Colors.ColorFromHEX(Req)
                End If

            Case "i" 'Restituisce l'oggetto Numerico
                ' Response is an Object passed ByRef to TryParse, so VB converts it in and copies
                ' the parsed Integer back. A failed parse is reset to Nothing rather than left at
                ' 0.
                If Not Integer.TryParse(If(Req, ""), Response) Then Response = Nothing

            Case "y" 'Anno
                ' Years from 999 to 9999 are kept; for example, "1500" gives 1500, while "99" or
                ' "10000" give Nothing.
                If Not Integer.TryParse(If(Req, ""), Response) OrElse Response > 9999 OrElse Response < 999 Then Response = Nothing

            Case "d" 'Valore Decimale
                ' Dots become commas before parsing, so "3.5" and "3,5" both give 3.5 only where
                ' the current culture uses ',' as the decimal separator.
                Dim testo = If(Req, "").Replace(".", ",")

                If Not Decimal.TryParse(testo, Response) Then Response = Nothing

            Case "di" 'Data in formato yyyyMMdd
                ' Only exactly eight digits in yyyyMMdd form are accepted; the result is a
                ' DateTime at midnight.
                If Not DateTime.TryParseExact(If(Req, ""), "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.None, Response) Then Response = Nothing

            Case "dt" 'Data e ora in formato yyyyMMddHHmm
                ' Only exactly yyyyMMddHHmm is accepted, with a 24-hour hour.
                If Not DateTime.TryParseExact(If(Req, ""), "yyyyMMddHHmm", Nothing, System.Globalization.DateTimeStyles.None, Response) Then Response = Nothing

            Case "t" 'Ora
                ' Only HH:mm is accepted. With no date in the text, the parsed DateTime carries
                ' the current date.
                If Not DateTime.TryParseExact(If(Req, ""), "HH:mm", Nothing, System.Globalization.DateTimeStyles.None, Response) Then Response = Nothing

            Case "c"
                If Not String.IsNullOrWhiteSpace(Req) Then
                    Response = Req
                End If

            Case "rs", "rm", "rx" 'Campi di tipo Coressivita
                If Not String.IsNullOrWhiteSpace(Req) Then
                    Response = Req
                End If

            Case "b", "ti" '  Campo di tipo Bollente
                ' Only text that Boolean.TryParse accepts ("True" or "False", in any letter case)
                ' works; "1" or "si" give Nothing.
                If Not Boolean.TryParse(If(Req, ""), Response) Then Response = Nothing

            Case Else
                ' Thrown without a catch, unlike the instance methods, so callers of this Shared
                ' method must handle it.
                Throw New Exception("er_tipo_PA_non_supportato_" & Config.Tipo)

        End Select
        Return Response

    End Function
    ''' <summary>
    ''' Turns a typed value into the plain, unquoted text forms that ParseObject reads back:
    ''' yyyyMMdd, yyyyMMddHHmm, HH:mm, Boolean text, and decimals with a comma. A value of the wrong
    ''' CLR type for the Tipo gives Nothing. An unsupported Tipo throws to the caller.
    ''' </summary>
    Public Shared Function ToSql(Val As Object, Tipo As String) As String
        ' Nothing gives "", which differs from the Nothing returned for a value of the wrong type.
        If Val Is Nothing Then Return ""
        Dim Response As String = Nothing

        Select Case Tipo
            Case "s", "sp"
                If Val.GetType Is GetType(String) Then Response = Val & ""
            Case "cl"
                If Val.GetType Is GetType(System.Drawing.Color) Then Response = System.Drawing.ColorTranslator.ToHtml(Val)

            Case "i", "y"
                If Val.GetType Is GetType(Int32) Then Response = CInt(Val).ToString

            Case "d"
                ' Dots become commas; for example, 3.5 formatted as "3.5" is returned as "3,5",
                ' which ParseObject turns back into 3.5.
                If Val.GetType Is GetType(Decimal) Then Response = CDec(Val).ToString.Replace(".", ",")

            ' "vl" always returns Nothing.
            Case "vl"
                'Attenzione: il formato del tipo valuta dovrebbe essere xl_exe_str ma le info sui decimali per pa non sono disponibili da questa pagina

            Case "c", "rs", "rm", "rx"
                If Val.GetType Is GetType(String) Then Response = Val & ""

            Case "b", "ti" '  Campo di tipo Bollente
                ' Returns "True" or "False", which Boolean.TryParse in ParseObject accepts.
                If Val.GetType Is GetType(Boolean) Then Response = CBool(Val & "").ToString

            Case "di"
                'formato : "yyyyMMdd" formato DB
                If Val.GetType Is GetType(DateTime) Then Response = CDate(Val & "").ToString("yyyyMMdd")

            Case "dt"
                'formato long : "yyyyMMddHHmm" formato DB   
                If Val.GetType Is GetType(DateTime) Then Response = CDate(Val & "").ToString("yyyyMMddHHmm")

            Case "t"
                'formato long : "HH:mm" formato DB  
                If Val.GetType Is GetType(DateTime) Then Response = CDate(Val & "").ToString("HH:mm")

            Case Else
                Throw New Exception("er_tipo_PA_non_supportato_" & Tipo)

        End Select
        Return Response
    End Function

    '----------------------------------------------------------------------
    Public Function EliminaParametriAgg(ByVal Tabella As String, ByVal tipoChiave As keyType, ByVal Chiave As Object, Optional ByVal NumeroRigaValore As Integer = 1) As Boolean
        ' Deletes in its own transaction and rolls back if the worker reports failure. With the
        ' default NumeroRigaValore of 1, every row of the key is removed, because the worker
        ' filters on row numbers above 1 only.
        Dim DBData As New OdbcConnection
        Dim DBtran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBtran = DBData.BeginTransaction()
            If Not EliminaParametriAgg(DBData, DBtran, Tabella, tipoChiave, Chiave, NumeroRigaValore) Then _
                Throw New Exception("Er_EliminaParametriAgg_" & Chiave & "_tabella_" & Tabella)

            DBtran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBtran IsNot Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    '----------------------------------------------------------------------
    'Cancellazione hard dei parametri aggiuntivi del record
    Public Function EliminaParametriAgg(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String,
                                        ByVal tipoChiave As keyType, ByRef Chiave As Object, Optional ByVal NumeroRigaValore As Integer = 1) As Boolean
        ' Hard-deletes value rows for a key. It first counts the table in information_schema. When
        ' the count is not 1, meaning the table is not found, there is nothing to delete and True
        ' is returned.
        Try
            'verificare se la tabella esiste, se non esiste non ci sono dati aggiuntivi da eliminare

            Dim CmdChechTab As String = "SELECT COUNT(*) FROM information_schema.TABLES WHERE "
            ' When Login.DBType is 2, the database name is matched against TABLE_CATALOG; 0 and
            ' every other value use TABLE_SCHEMA.
            Select Case Login.DBType
                Case 0
                    CmdChechTab &= $" TABLE_SCHEMA = '{DBdata.Database}'"

                Case 2
                    CmdChechTab &= $" TABLE_CATALOG = '{DBdata.Database}'"
                Case Else
                    CmdChechTab &= $" TABLE_SCHEMA = '{DBdata.Database}'"
            End Select
            CmdChechTab &= $"AND TABLE_NAME = '{Tabella}'"

            Dim DMBcmd As New OdbcCommand(CmdChechTab, DBdata, DBdataTran)
            ' The count is compared with 1 as an Object at run time, so any other count, including
            ' 0, skips the delete.
            If DMBcmd.ExecuteScalar() = 1 Then
                Dim MyFilter As New System.Collections.Specialized.StringCollection
                If tipoChiave = keyType.chiave Then
                    ' CHIAVE must parse as an integer; otherwise the exception makes the method
                    ' return False before anything is deleted.
                    MyFilter.Add("CHIAVE=" & CStr(Integer.Parse(Chiave)))

                ElseIf tipoChiave = keyType.codice Then
                    MyFilter.Add("CODICE='" & Utility.ValidateString(Chiave & "") & "'")

                End If
                ' Only numbers above 1 add a row condition. Passing 3 deletes only row 3, while
                ' passing 1 deletes every numbered row of the key.
                If NumeroRigaValore > 1 Then
                    MyFilter.Add("NUMRIGAVALORE=" & CStr(Integer.Parse(NumeroRigaValore)))
                End If
                ' Only a negative result from DeleteRecord counts as failure, so deleting zero
                ' rows still returns True.
                If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, MyFilter, True) < 0 Then _
                    Throw New Exception("Er_EliminaParametriAgg_" & Chiave & "_tabella_" & Tabella)
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------
    Public Function RecuperaValoreDefault(ByVal Tabella As String, ByVal Campo As String, ByVal UsaDitta As Boolean) As String
        ' Own-connection overload. Unlike the other overloads, it returns Nothing on error rather
        ' than "".
        Dim db As New OdbcConnection
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim ParametriConf As String = RecuperaValoreDefault(db, Nothing, Tabella, Campo, UsaDitta)
            db.Close()

            Return ParametriConf

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function
    '--------------------------------------------------------------
    Public Function RecuperaValoreDefault(ByRef dbData As OdbcConnection, ByVal Tabella As String, ByVal Campo As String, ByVal UsaDitta As Boolean) As String
        Try
            Return RecuperaValoreDefault(dbData, Nothing, Tabella, Campo, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed VALOREDEFAULT text of the active configuration row for a field,
    ''' optionally limited to the current company or no company. When no row matches, the result is
    ''' "", because Nothing &amp; "" is empty. With several matches, ExecuteScalar takes the first
    ''' row returned. Errors return Nothing, not "", and callers such as AccodaSql that call Trim on
    ''' the result then fail too.
    ''' </summary>
    Public Function RecuperaValoreDefault(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Tabella As String, ByVal Campo As String, ByVal UsaDitta As Boolean) As String
        '--------------------------------------------
        Try
            Dim StrSql As String
            Dim dbCmd As OdbcCommand

            StrSql = $"SELECT VALOREDEFAULT FROM {TabellaOrigine} WHERE "
            If UsaDitta Then _
                StrSql &= $" (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND "
            StrSql += " (STATO IS NULL OR STATO='')"
            StrSql &= $" AND NOMETABELLA='{Tabella}' AND CAMPO='{Campo}'"

            If dbDataTran Is Nothing Then
                dbCmd = New OdbcCommand(StrSql, dbData)
            Else
                dbCmd = New OdbcCommand(StrSql, dbData, dbDataTran)
            End If
            Dim Result As Object
            Result = dbCmd.ExecuteScalar
            'effettuo il trim per il tipo li ti
            Return (Result & "").ToString.Trim

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
