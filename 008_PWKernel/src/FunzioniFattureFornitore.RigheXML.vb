' Reads records tied to a notification key (KNOTIF or KNOTIFICA) from the company database. It
' returns attachment records, counts of rows in three tm_fattele_suppl tables, and the rows of
' tm_fattele_suppl_rows, either all of them, grouped by NUMDDT, minus a set of excluded keys, or
' one by CHIAVE. Each query has three overloads: one opens and closes its own ODBC connection from
' Login.DBAziendaString, one uses the caller's open connection, and one also takes a transaction,
' and the first two both run through the third. Every query accepts rows whose DITTA is null,
' empty or equal to Login.Azienda, bound through a single positional parameter, and drops any row
' whose STATO is set. Errors are logged with Login.Utente and not rethrown: list, map and row
' methods then return Nothing and count methods return -1, so callers must check for these values
' before use.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Gestione Fattura Elettronica Suppl. - Allegati Notifica"

    ''' <summary>
    ''' Opens a private connection on the company database string, runs the connection overload on
    ''' it and closes it. Any failure, including a failed Open, is logged and gives Nothing instead
    ''' of an exception.
    ''' </summary>
    Public Function RecuperaListaAllegatiNotifica(ByVal ChiaveNotifica As Integer) As ArrayList
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaListaAllegatiNotifica = RecuperaListaAllegatiNotifica(CentralConnection, ChiaveNotifica)

            ' The connection is closed here when all goes well, and again in Finally if it is
            ' still open, so it is released even when Open or the query throws.
            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAllegatiNotifica = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller has already opened and still owns, with no transaction. This
    ''' overload never closes DBData.
    ''' </summary>
    Public Function RecuperaListaAllegatiNotifica(ByRef DBData As OdbcConnection, ByVal ChiaveNotifica As Integer) As ArrayList
        Try
            RecuperaListaAllegatiNotifica = RecuperaListaAllegatiNotifica(DBData, Nothing, ChiaveNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAllegatiNotifica = Nothing
        End Try
    End Function

    ''' <summary>
    ''' When DBDataTran is given, the command is enlisted in it. ADO.NET requires this when the
    ''' connection has a pending local transaction, and it lets the read see the caller's
    ''' uncommitted writes.
    ''' </summary>
    Public Function RecuperaListaAllegatiNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNotifica As Integer) As ArrayList
        Try
            Dim strSQL As String

            ' KNOTIFICA is appended as an integer, while the company goes through the single ?
            ' placeholder. Attachments with a null or empty DITTA are returned for every company.
            strSQL = "SELECT * FROM dt_fattele_suppl_al WHERE (DITTA IS NULL OR DITTA  = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIFICA =" & ChiaveNotifica

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' ODBC binds parameters by position, so the name is only a label. A Nothing
            ' Login.Azienda is sent as an empty string, which then matches only the rows with a
            ' null or empty DITTA.
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)
            ' Each row is mapped by passing the enumerator itself, positioned on the current row,
            ' to RiempiStrutturaAllegatoNotifica. The list keeps the order the database returns,
            ' and it is empty, not Nothing, when no rows match.
            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()
            Dim ListaAllegati As New ArrayList

            Do While rows.MoveNext()
                ListaAllegati.Add(RiempiStrutturaAllegatoNotifica(rows))
            Loop

            RecuperaListaAllegatiNotifica = ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAllegatiNotifica = Nothing
        End Try
    End Function

#End Region

#Region "Gestione Fattura Elettronica Suppl. - Righe"


    ''' <summary>
    ''' Returns how many tm_fattele_suppl_rows records exist for the notification, or -1 when the
    ''' connection or the query fails, so zero rows and an error stay distinct.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiRigheXML(ByVal KNotif As Integer) As Integer
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaPresenzaAnalisiRigheXML = RecuperaPresenzaAnalisiRigheXML(CentralConnection, Nothing, KNotif)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiRigheXML = -1
        Finally
            ' Releases the private connection on the error path as well.
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiRigheXML(ByRef DBData As OdbcConnection, ByVal KNotif As Integer) As Integer
        Try
            RecuperaPresenzaAnalisiRigheXML = RecuperaPresenzaAnalisiRigheXML(DBData, Nothing, KNotif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiRigheXML = -1
        End Try
    End Function

    Public Function RecuperaPresenzaAnalisiRigheXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer) As Integer
        Try
            Dim strSQL As String

            ' The same company and STATO filter is used as in RecuperaRigheXML, so with
            ' EscludiRegistrate False this count matches the length of that list.
            strSQL = "SELECT COUNT(*) FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' ExecuteScalar returns the COUNT value as an object. It is turned into text and
            ' parsed, so a count of 7 becomes "7" and then 7. A null or non-numeric result makes
            ' Parse throw, and the method then reports -1.
            RecuperaPresenzaAnalisiRigheXML = Integer.Parse(CStr(DbCmd.ExecuteScalar()))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiRigheXML = -1
        End Try
    End Function

#End Region

#Region "Gestione Fattura Elettronica Suppl. - Scadenze"


    ''' <summary>
    ''' Counts the tm_fattele_suppl_scad records for the notification, with the same convention: 0
    ''' when there are none, -1 on any failure.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiScadXML(ByVal KNotif As Integer) As Integer
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaPresenzaAnalisiScadXML = RecuperaPresenzaAnalisiScadXML(CentralConnection, Nothing, KNotif)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiScadXML = -1
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiScadXML(ByRef DBData As OdbcConnection, ByVal KNotif As Integer) As Integer
        Try
            RecuperaPresenzaAnalisiScadXML = RecuperaPresenzaAnalisiScadXML(DBData, Nothing, KNotif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiScadXML = -1
        End Try
    End Function

    Public Function RecuperaPresenzaAnalisiScadXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer) As Integer
        Try
            Dim strSQL As String

            ' Only the table differs from the row-count query. Keep the DITTA and STATO clauses in
            ' step with the other counts.
            strSQL = "SELECT COUNT(*) FROM tm_fattele_suppl_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' The count is parsed the same way as the row count. Any failure to read or parse it
            ' becomes -1.
            RecuperaPresenzaAnalisiScadXML = Integer.Parse(CStr(DbCmd.ExecuteScalar()))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiScadXML = -1
        End Try
    End Function

#End Region

#Region "Gestione Fattura Elettronica Suppl. - Suddivisione IVA"


    ''' <summary>
    ''' Counts the tm_fattele_suppl_iva records for the notification, with the same return
    ''' convention, where -1 means the count could not be read.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiSuddIvaXML(ByVal KNotif As Integer) As Integer
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaPresenzaAnalisiSuddIvaXML = RecuperaPresenzaAnalisiSuddIvaXML(CentralConnection, Nothing, KNotif)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiSuddIvaXML = -1
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaPresenzaAnalisiSuddIvaXML(ByRef DBData As OdbcConnection, ByVal KNotif As Integer) As Integer
        Try
            RecuperaPresenzaAnalisiSuddIvaXML = RecuperaPresenzaAnalisiSuddIvaXML(DBData, Nothing, KNotif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiSuddIvaXML = -1
        End Try
    End Function

    Public Function RecuperaPresenzaAnalisiSuddIvaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer) As Integer
        Try
            Dim strSQL As String

            ' Same filter as the other two counts, applied to tm_fattele_suppl_iva.
            strSQL = "SELECT COUNT(*) FROM tm_fattele_suppl_iva WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            RecuperaPresenzaAnalisiSuddIvaXML = Integer.Parse(CStr(DbCmd.ExecuteScalar()))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaAnalisiSuddIvaXML = -1
        End Try
    End Function

#End Region

#Region "Gestione Fattura Elettronica Suppl. - Corpo"

    ''' <summary>
    ''' Loads the rows for a notification as a list of RigaFattEleSuppl built by
    ''' RiempiStrutturaRigaFattEleSuppl. EscludiRegistrate narrows the list to rows not flagged with
    ''' REGISTRATA = 1.
    ''' </summary>
    Public Function RecuperaRigheXML(ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaRigheXML = RecuperaRigheXML(CentralConnection, Nothing, KNotif, EscludiRegistrate)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXML = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaRigheXML(ByRef DBData As OdbcConnection, ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Try
            RecuperaRigheXML = RecuperaRigheXML(DBData, Nothing, KNotif, EscludiRegistrate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXML = Nothing
        End Try
    End Function

    Public Function RecuperaRigheXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Try
            Dim strSQL As String

            strSQL = "SELECT * FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            ' The added clause is REGISTRATA <> 1. Under SQL comparison rules a row whose
            ' REGISTRATA is NULL is dropped as well, not only rows equal to 1. When the flag is
            ' False, every row that passes the base filter is returned.
            If EscludiRegistrate Then
                strSQL = strSQL + " AND REGISTRATA <> " & 1
            End If

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)

            Dim ListaRighe As New ArrayList

            ' No ORDER BY is given, so the list order is whatever the database returns. Each
            ' element comes from the enumerator positioned on its row.
            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()

            Do While rows.MoveNext()
                ListaRighe.Add(RiempiStrutturaRigaFattEleSuppl(rows))
            Loop

            ' An empty list means no rows matched, while Nothing is returned only from the Catch.
            RecuperaRigheXML = ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a Hashtable keyed by NUMDDT with DATADDT as the value, for the notification's rows
    ''' that carry a document number. Returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaDDTRigheXML(ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As Hashtable
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaListaDDTRigheXML = RecuperaListaDDTRigheXML(CentralConnection, Nothing, KNotif, EscludiRegistrate)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTRigheXML = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaListaDDTRigheXML(ByRef DBData As OdbcConnection, ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As Hashtable
        Try
            RecuperaListaDDTRigheXML = RecuperaListaDDTRigheXML(DBData, Nothing, KNotif, EscludiRegistrate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTRigheXML = Nothing
        End Try
    End Function

    Public Function RecuperaListaDDTRigheXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal EscludiRegistrate As Boolean) As Hashtable
        Try
            Dim strSQL As String

            ' DISTINCT works on the pair, so a number that appears with two different dates
            ' produces two rows with the same NUMDDT.
            strSQL = "SELECT DISTINCT NUMDDT, DATADDT FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            ' Same REGISTRATA rule as in RecuperaRigheXML, so the map lists only the numbers of
            ' the rows that method would return.
            If EscludiRegistrate Then
                strSQL = strSQL + " AND REGISTRATA <> " & 1
            End If

            ' Rows with an empty NUMDDT are skipped. A NULL NUMDDT is excluded too, because NULL
            ' <> '' is not true in SQL.
            strSQL += " AND NUMDDT <> ''"

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)

            Dim ListaDDT As New Hashtable

            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()

            Do While rows.MoveNext()
                ' Hashtable.Add throws on a duplicate key. A NUMDDT with two dates, for example,
                ' makes the whole call log the error and return Nothing instead of a partial map.
                ' Keys and values are the raw column objects, so lookups must use the same types.
                ListaDDT.Add(rows.Current("NUMDDT"), rows.Current("DATADDT"))
            Loop

            RecuperaListaDDTRigheXML = ListaDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDDTRigheXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the notification's rows for one NUMDDT and DATADDT pair, such as a key and value
    ''' taken from the map built by RecuperaListaDDTRigheXML.
    ''' </summary>
    Public Function RecuperaRigheXMLDaDDT(ByVal KNotif As Integer, ByVal NumDDT As String, ByVal DataDDT As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaRigheXMLDaDDT = RecuperaRigheXMLDaDDT(CentralConnection, Nothing, KNotif, NumDDT, DataDDT, EscludiRegistrate)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLDaDDT = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaRigheXMLDaDDT(ByRef DBData As OdbcConnection, ByVal KNotif As Integer, ByVal NumDDT As String, ByVal DataDDT As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Try
            RecuperaRigheXMLDaDDT = RecuperaRigheXMLDaDDT(DBData, Nothing, KNotif, NumDDT, DataDDT, EscludiRegistrate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLDaDDT = Nothing
        End Try
    End Function

    Public Function RecuperaRigheXMLDaDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal NumDDT As String, ByVal DataDDT As Integer, ByVal EscludiRegistrate As Boolean) As ArrayList
        Try
            Dim strSQL As String

            strSQL = "SELECT * FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            ' The REGISTRATA filter matches the map method, so a pair taken from that map with the
            ' same flag finds its rows here.
            If EscludiRegistrate Then
                strSQL = strSQL + " AND REGISTRATA <> " & 1
            End If

            ' NumDDT is trimmed, with Nothing treated as empty, then passed through
            ' Utility.ValidateString with MatchType.SqlString and placed between quotes. An empty
            ' NumDDT therefore looks for rows with an empty NUMDDT, which the map method never
            ' lists.
            strSQL = strSQL + " AND NUMDDT = '" & Utility.ValidateString(If(NumDDT, "").Trim(), MatchType.SqlString) & "'"
            ' DataDDT is an Integer and is appended without quotes, so it must be in the same
            ' integer form as the DATADDT column.
            strSQL = strSQL + " AND DATADDT = " & DataDDT

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)

            Dim ListaRighe As New ArrayList

            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()

            Do While rows.MoveNext()
                ListaRighe.Add(RiempiStrutturaRigaFattEleSuppl(rows))
            Loop

            RecuperaRigheXMLDaDDT = ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLDaDDT = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the notification's rows except those whose CHIAVE appears in ChiaviDaEscludere, a
    ''' comma-separated list of integer keys. Nothing or a blank string means nothing is excluded.
    ''' </summary>
    Public Function RecuperaRigheXMLNonInserite(ByVal KNotif As Integer, ByVal ChiaviDaEscludere As String) As ArrayList
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaRigheXMLNonInserite = RecuperaRigheXMLNonInserite(CentralConnection, Nothing, KNotif, ChiaviDaEscludere)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLNonInserite = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaRigheXMLNonInserite(ByRef DBData As OdbcConnection, ByVal KNotif As Integer, ByVal ChiaviDaEscludere As String) As ArrayList
        Try
            RecuperaRigheXMLNonInserite = RecuperaRigheXMLNonInserite(DBData, Nothing, KNotif, ChiaviDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLNonInserite = Nothing
        End Try
    End Function

    Public Function RecuperaRigheXMLNonInserite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotif As Integer, ByVal ChiaviDaEscludere As String) As ArrayList
        Try
            Dim strSQL As String

            strSQL = "SELECT * FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KNOTIF = " & KNotif

            Dim ChiaviEscluse As New ArrayList
            ' Example: "12, 15,,20" splits into "12", " 15", "" and "20". The blank item is
            ' skipped and the rest are trimmed and parsed, giving 12, 15 and 20. Any non-numeric
            ' item makes Integer.Parse throw, and the method then returns Nothing.
            If If(ChiaviDaEscludere, "").Trim() <> "" Then
                For Each Elemento As String In ChiaviDaEscludere.Split(","c)
                    If Elemento.Trim() <> "" Then
                        ChiaviEscluse.Add(Integer.Parse(Elemento.Trim()))
                    End If
                Next
            End If

            ' One ? is written per key, so the three keys above produce " AND CHIAVE NOT IN
            ' (?,?,?)". With no keys the clause is left out entirely, because NOT IN () is not
            ' valid SQL.
            If ChiaviEscluse.Count > 0 Then
                Dim Segnaposti As String = ""
                For i As Integer = 0 To ChiaviEscluse.Count - 1
                    If i > 0 Then Segnaposti &= ","
                    Segnaposti &= "?"
                Next
                strSQL = strSQL + " AND CHIAVE NOT IN (" & Segnaposti & ")"
            End If

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Parameters must be added in placeholder order: DITTA first, for the ? in the base
            ' WHERE, then the keys in list order. The CHIAVE names are only labels, since ODBC
            ' binds by position.
            For i As Integer = 0 To ChiaviEscluse.Count - 1
                DbCmd.Parameters.AddWithValue("CHIAVE" & i, CInt(ChiaviEscluse(i)))
            Next
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)

            Dim ListaRighe As New ArrayList

            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()

            Do While rows.MoveNext()
                ListaRighe.Add(RiempiStrutturaRigaFattEleSuppl(rows))
            Loop

            ' Duplicate keys in the input just repeat a placeholder and do not change the result.
            RecuperaRigheXMLNonInserite = ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheXMLNonInserite = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a single row of tm_fattele_suppl_rows by its CHIAVE, opening and closing its own
    ''' connection.
    ''' </summary>
    Public Function RecuperaRigaXML(ByVal Chiave As Integer) As RigaFattEleSuppl
        Dim CentralConnection As New OdbcConnection
        Try
            CentralConnection.ConnectionString = Login.DBAziendaString
            CentralConnection.Open()
            'apro il database aziendale
            RecuperaRigaXML = RecuperaRigaXML(CentralConnection, Nothing, Chiave)

            CentralConnection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaXML = Nothing
        Finally
            If CentralConnection.State <> ConnectionState.Closed Then CentralConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaRigaXML(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As RigaFattEleSuppl
        Try
            RecuperaRigaXML = RecuperaRigaXML(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaXML = Nothing
        End Try
    End Function

    Public Function RecuperaRigaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaFattEleSuppl
        Try
            Dim strSQL As String

            ' The company and STATO filter still applies, so a key that belongs to another
            ' company, or whose STATO is set, is treated as not found.
            strSQL = "SELECT * FROM tm_fattele_suppl_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            Dim DbCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBData)
            Else
                DbCmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DdApt As OdbcDataAdapter = New OdbcDataAdapter(DbCmd)
            Dim DbDat As New DataTable()

            DdApt.Fill(DbDat)

            ' Starting from a new empty RigaFattEleSuppl means a key that is not found returns
            ' that empty structure, not Nothing. Nothing signals only an error.
            Dim Riga As New RigaFattEleSuppl

            Dim rows As IEnumerator = DbDat.Rows.GetEnumerator()

            ' If several rows matched, each one replaces the previous, so the last row returned by
            ' the database is the result.
            Do While rows.MoveNext()
                Riga = RiempiStrutturaRigaFattEleSuppl(rows)
            Loop

            RecuperaRigaXML = Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigaXML = Nothing
        End Try
    End Function

#End Region

End Class
