' Reads and updates the supplier electronic-invoice tables over ODBC: due-date rows in
' tm_fattele_suppl_scad, VAT split rows in tm_fattele_suppl_iva and header rows in
' dt_fattele_suppl. Each operation comes in three overloads. One opens its own connection from
' Login.DBAziendaString and closes it in Finally, one uses a caller's open connection, and the
' full one also takes a transaction that its commands join when it is not Nothing. Each query
' written here, except the document-key update, keeps only rows whose DITTA is empty or equals
' Login.Azienda and whose STATO is empty. Every failure is logged through Utility.LogRecord and
' returned as Nothing or False instead of rethrown, so callers must test the result.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Net.Mail
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports ConvalidateSerialKey
Imports OfficeOpenXml

Partial Public Class FunzioniFattureFornitore

#Region "Metodi Pubblici - Scadenze"
    ''' <summary>
    ''' Opens a dedicated connection and passes no transaction to the full overload. It returns
    ''' Nothing only on error, so callers must tell Nothing (failure, already logged) apart from an
    ''' empty list (no due dates).
    ''' </summary>
    Public Function RecuperaScadXML(ByVal KNotif As Integer) As ArrayList
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As ArrayList = RecuperaScadXML(DBData, Nothing, KNotif)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on every exit path, so the connection is closed even when Open succeeded and a
            ' later step raised; the state check avoids a second Close after the normal-path
            ' Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection as is: it must already be open, and it is neither opened nor
    ''' closed here.
    ''' </summary>
    Public Function RecuperaScadXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                    ByVal KNotif As Integer) As ArrayList
        Try
            Dim Result As ArrayList = RecuperaScadXML(DBData, Nothing, KNotif)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads each due-date row of notification KNotif that passes the company and STATO filters and
    ''' maps it through RiempiStrutturaScadFattEleSuppl. With no matching rows the result is an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Function RecuperaScadXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                              ByRef DBDataTran As System.Data.Odbc.OdbcTransaction,
                              ByVal KNotif As Integer) As ArrayList
        Try
            Dim SQLSelect As String
            ' KNotif is an Integer and is concatenated into the text as digits; only DITTA goes
            ' through a ? marker.
            SQLSelect = "SELECT * FROM tm_fattele_suppl_scad" & _
                            " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')" & _
                            " AND KNOTIF = " & KNotif
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be given that transaction
            ' explicitly, or it will not run inside it.
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            ' ODBC parameters are positional, so the name is ignored and this value binds to the
            ' only ? in the WHERE clause. Appending "" turns a Nothing company into an empty
            ' string, and then only rows with empty or NULL DITTA match.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Recordset As System.Data.Odbc.OdbcDataAdapter
            Recordset = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim DBTable As New System.Data.DataTable
            ' Fill reuses the already open connection and leaves it open for the caller.
            Recordset.Fill(DBTable)
            Dim Appo As ScadFattEleSuppl
            Dim Result As New ArrayList
            For Each DBRow As DataRow In DBTable.Rows
                Appo = RiempiStrutturaScadFattEleSuppl(DBRow)
                Result.Add(Appo)
            Next
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for a single lookup by key. Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaScadenzaXML(ByVal Chiave As Integer) As ScadFattEleSuppl
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As ScadFattEleSuppl = RecuperaScadenzaXML(DBData, Nothing, Chiave)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller owns the open connection; no transaction is used.
    ''' </summary>
    Public Function RecuperaScadenzaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                ByVal Chiave As Integer) As ScadFattEleSuppl
        Try
            Dim Result As ScadFattEleSuppl = RecuperaScadenzaXML(DBData, Nothing, Chiave)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the due-date row whose CHIAVE equals Chiave under the same company and STATO
    ''' filters. If no row matches, the freshly created empty ScadFattEleSuppl is returned rather
    ''' than Nothing.
    ''' </summary>
    Public Function RecuperaScadenzaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                              ByRef DBDataTran As System.Data.Odbc.OdbcTransaction,
                                ByVal Chiave As Integer) As ScadFattEleSuppl
        Try
            Dim SQLSelect As String
            SQLSelect = "SELECT * FROM tm_fattele_suppl_scad" & _
                            " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')" & _
                            " AND CHIAVE = " & Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Recordset As System.Data.Odbc.OdbcDataAdapter
            Recordset = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim DBTable As New System.Data.DataTable
            Recordset.Fill(DBTable)
            Dim Result As New ScadFattEleSuppl
            ' When several rows match, each one overwrites Result and the last row read is
            ' returned.
            For Each DBRow As DataRow In DBTable.Rows
                Result = RiempiStrutturaScadFattEleSuppl(DBRow)
            Next
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodi Pubblici - Suddivisioni IVA"
    ''' <summary>
    ''' Opens a dedicated connection for the VAT split list and closes it in Finally. Nothing means
    ''' failure, while an empty list means no rows.
    ''' </summary>
    Public Function RecuperaSuddIvaXML(ByVal KNotif As Integer) As ArrayList
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As ArrayList = RecuperaSuddIvaXML(DBData, Nothing, KNotif)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaSuddIvaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                ByVal KNotif As Integer) As ArrayList
        Try
            Dim Result As ArrayList = RecuperaSuddIvaXML(DBData, Nothing, KNotif)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as RecuperaScadXML, but it reads tm_fattele_suppl_iva and maps rows with
    ''' RiempiStrutturaSuddIvaFattEleSuppl. A notification with no VAT rows yields an empty list.
    ''' </summary>
    Public Function RecuperaSuddIvaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                              ByRef DBDataTran As System.Data.Odbc.OdbcTransaction,
                              ByVal KNotif As Integer) As ArrayList
        Try
            Dim SQLSelect As String
            SQLSelect = "SELECT * FROM tm_fattele_suppl_iva" & _
                            " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')" & _
                            " AND KNOTIF = " & KNotif
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            ' Single positional binding for the DITTA marker. A Nothing company becomes an empty
            ' string.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Recordset As System.Data.Odbc.OdbcDataAdapter
            Recordset = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim DBTable As New System.Data.DataTable
            Recordset.Fill(DBTable)
            Dim Appo As SuddIvaFattEleSuppl
            Dim Result As New ArrayList
            For Each DBRow As DataRow In DBTable.Rows
                Appo = RiempiStrutturaSuddIvaFattEleSuppl(DBRow)
                Result.Add(Appo)
            Next
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for a single VAT split lookup by key.
    ''' </summary>
    Public Function RecuperaSuddivisioneIvaXML(ByVal Chiave As Integer) As SuddIvaFattEleSuppl
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As SuddIvaFattEleSuppl = RecuperaSuddivisioneIvaXML(DBData, Nothing, Chiave)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaSuddivisioneIvaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                ByVal Chiave As Integer) As SuddIvaFattEleSuppl
        Try
            Dim Result As SuddIvaFattEleSuppl = RecuperaSuddivisioneIvaXML(DBData, Nothing, Chiave)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lookup by CHIAVE. An empty SuddIvaFattEleSuppl is returned when nothing matches, and the
    ''' last row read is kept when several do.
    ''' </summary>
    Public Function RecuperaSuddivisioneIvaXML(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                           ByRef DBDataTran As System.Data.Odbc.OdbcTransaction,
                              ByVal Chiave As Integer) As SuddIvaFattEleSuppl
        Try
            Dim SQLSelect As String
            SQLSelect = "SELECT * FROM tm_fattele_suppl_iva" & _
                            " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')" & _
                            " AND CHIAVE = " & Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Recordset As System.Data.Odbc.OdbcDataAdapter
            Recordset = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim DBTable As New System.Data.DataTable
            Recordset.Fill(DBTable)
            Dim Result As New SuddIvaFattEleSuppl
            For Each DBRow As DataRow In DBTable.Rows
                Result = RiempiStrutturaSuddIvaFattEleSuppl(DBRow)
            Next
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodi Pubblici - Fatture Elettroniche"
    ''' <summary>
    ''' Returns False both when the connection cannot be opened and when the update did not touch
    ''' exactly one row.
    ''' </summary>
    Public Function AggiornaStatoFatturaElettronica(ByVal Chiave As Integer, ByVal Visualizzata As StatoFattura) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As Boolean = AggiornaStatoFatturaElettronica(DBData, Chiave, Visualizzata)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller keeps ownership of the open connection; the update runs without a transaction, so it
    ''' is not tied to any other statement.
    ''' </summary>
    Public Function AggiornaStatoFatturaElettronica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                       ByVal Chiave As Integer, ByVal Visualizzata As StatoFattura) As Boolean
        Try
            Dim Result As Boolean = AggiornaStatoFatturaElettronica(DBData, Nothing, Chiave, Visualizzata)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets VISUALIZZATA on header row Chiave. It stamps PWDATA with the database clock and
    ''' PWUTENTE and PWPROGRAMMA with the current user and program. The row must belong to the
    ''' current company or to none and have an empty STATO; otherwise nothing is updated and the
    ''' method returns False.
    ''' </summary>
    Public Function AggiornaStatoFatturaElettronica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                       ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                       ByVal Chiave As Integer, _
                       ByVal Visualizzata As StatoFattura) As Boolean
        Try
            Dim SQLSelect As String
            ' The StatoFattura value and Chiave are written straight into the SQL text. User,
            ' program and company travel as the three ? markers, in that order.
            SQLSelect = "UPDATE dt_fattele_suppl SET" & _
                            " PWDATA = CURRENT_TIMESTAMP" & _
                            ", PWUTENTE = ?" & _
                            ", PWPROGRAMMA = ?" & _
                            ", VISUALIZZATA = " & Visualizzata
            SQLSelect += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')"
            SQLSelect += " AND CHIAVE = " & Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            ' These three calls must follow the order of the ? markers: PWUTENTE and PWPROGRAMMA
            ' in SET, then DITTA in WHERE. Swapping them would store the company code in PWUTENTE
            ' and filter on the user name.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Righe As Integer = DBCommand.ExecuteNonQuery()
            ' Exactly one row is required. Zero means the key is missing or excluded by the
            ' company and STATO filters; more than one means CHIAVE is not unique under them. The
            ' exception is caught below and becomes False, and any rows already changed stay
            ' changed, so with a transaction the caller decides whether to roll back.
            If Righe <> 1 Then
                Throw New Exception("er_AggiornaVisualizzazioneFatturaElettronica_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns False on any failure, including an update that did not
    ''' hit exactly one row.
    ''' </summary>
    Public Function AggiornaStatoCoGeFatturaElettronica(ByVal Chiave As Integer, ByVal RegCoge As Boolean, ByVal KRegCoge As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As Boolean = AggiornaStatoCoGeFatturaElettronica(DBData, Chiave, RegCoge, KRegCoge)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller's open connection, no transaction.
    ''' </summary>
    Public Function AggiornaStatoCoGeFatturaElettronica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                       ByVal Chiave As Integer, ByVal RegCoge As Boolean, ByVal KRegCoge As Integer) As Boolean
        Try
            Dim Result As Boolean = AggiornaStatoCoGeFatturaElettronica(DBData, Nothing, Chiave, RegCoge, KRegCoge)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes REGCOGE, converted from RegCoge by Utility.Convert_BooleanToInt, and KREGCOGE on
    ''' header Chiave. For example, KRegCoge = 42 appends ", KREGCOGE=42" to the SET list. The audit
    ''' columns, filters and one-row rule are the same as in AggiornaStatoFatturaElettronica.
    ''' </summary>
    Public Function AggiornaStatoCoGeFatturaElettronica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                       ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                       ByVal Chiave As Integer, _
                       ByVal RegCoge As Boolean, ByVal KRegCoge As Integer) As Boolean
        Try
            Dim SQLSelect As String
            SQLSelect = "UPDATE dt_fattele_suppl SET" & _
                            " PWDATA = CURRENT_TIMESTAMP" & _
                            ", PWUTENTE = ?" & _
                            ", PWPROGRAMMA = ?" & _
                            ", REGCOGE = " & Utility.Convert_BooleanToInt(RegCoge) & _
                            ", KREGCOGE=" & KRegCoge
            SQLSelect += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                            " AND (STATO IS NULL OR STATO = '')"
            SQLSelect += " AND CHIAVE = " & Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            ' Positional bindings again: user, program, then company, matching the order of the ?
            ' markers in SET and WHERE.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Righe As Integer = DBCommand.ExecuteNonQuery()
            ' Same one-row check. The message carries Chiave so the log identifies the header row.
            If Righe <> 1 Then
                Throw New Exception("er_AggiornaStatoCoGeFatturaElettronica_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and calls the full overload without a transaction, so the
    ''' notification lookup and the update are not grouped.
    ''' </summary>
    Public Function AggiornaDocNotifica(ByVal ChiaveNotifica As Integer, ByVal KDocXml As Integer, _
                                ByVal KDocAssoSW As Integer, ByVal KDocOrdinario As Integer) As Boolean
        Dim DBAZData As New System.Data.Odbc.OdbcConnection
        Try
            DBAZData.ConnectionString = Login.DBAziendaString
            DBAZData.Open()
            Dim Result As Boolean = AggiornaDocNotifica(DBAZData, Nothing, ChiaveNotifica, KDocXml, KDocAssoSW, KDocOrdinario)
            DBAZData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAZData.State <> ConnectionState.Closed Then
                DBAZData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller's open connection; no transaction is passed on.
    ''' </summary>
    Public Function AggiornaDocNotifica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                   ByVal ChiaveNotifica As Integer, ByVal KDocXml As Integer, _
                                   ByVal KDocAssoSW As Integer, ByVal KDocOrdinario As Integer) As Boolean
        Try
            Dim Result As Boolean = AggiornaDocNotifica(DBData, Nothing, ChiaveNotifica, KDocXml, KDocAssoSW, KDocOrdinario)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves ChiaveNotifica through RecuperaNotificaSuppl, then writes KDOCXML, KDOCASSOSW and
    ''' KDOCORDINARIO on the header row identified by the returned Notifica.Chiave. Unlike the state
    ''' updates, the WHERE clause filters only on CHIAVE, with no company or STATO condition.
    ''' </summary>
    Public Function AggiornaDocNotifica(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                              ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                              ByVal ChiaveNotifica As Integer, ByVal KDocXml As Integer, _
                              ByVal KDocAssoSW As Integer, ByVal KDocOrdinario As Integer) As Boolean
        Try
            ' The lookup shares the same connection and transaction, so it sees rows the caller's
            ' transaction has not yet committed.
            Dim Notifica As FunzioniFattureFornitore.NotificaFattEleSuppl = RecuperaNotificaSuppl(DBData, DBDataTran, ChiaveNotifica)
            ' A Chiave of zero or less counts as not found. The throw goes to the Catch, which
            ' logs and returns False before any update runs.
            If Notifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotificaSuppl_" & ChiaveNotifica)
            End If
            Dim SQLUpdate As String
            SQLUpdate = "UPDATE dt_fattele_suppl SET" & _
                            " PWDATA = CURRENT_TIMESTAMP" & _
                            ", PWUTENTE = ?" & _
                            ", PWPROGRAMMA = ?,"
            SQLUpdate += " KDOCXML = " & KDocXml & ","
            SQLUpdate += " KDOCASSOSW = " & KDocAssoSW & ","
            SQLUpdate += " KDOCORDINARIO = " & KDocOrdinario & ","
            ' The last line appended ends with a comma, so the comma is removed to keep the SQL
            ' valid before WHERE. For example, "KDOCORDINARIO = 7," becomes "KDOCORDINARIO = 7".
            If SQLUpdate.EndsWith(",") Then
                SQLUpdate = SQLUpdate.TrimEnd(","c)
            End If
            SQLUpdate += " WHERE CHIAVE = " & Notifica.Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLUpdate, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLUpdate, DBData, DBDataTran)
            End If
            ' Only two ? markers appear here, so only user and program are bound, in that order.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim Richieste As Integer = DBCommand.ExecuteNonQuery()
            ' Any row count other than one, including zero when the header row is gone, is logged
            ' and returns False.
            If Richieste <> 1 Then
                Throw New Exception("er_UPDATE dt_fattele_suppl KDOC")
            Else
                Return True
            End If
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Metodi Pubblici - Notifiche Elettroniche"

    ''' <summary>
    ''' Opens its own connection; each state change inside runs without a transaction, so changes
    ''' made before a failure are kept.
    ''' </summary>
    Public Function AggiornaStatoNotificaConFornitoriPresenti() As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As Boolean = AggiornaStatoNotificaConFornitoriPresenti(DBData)
            DBData.Close()
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller's open connection, no transaction.
    ''' </summary>
    Public Function AggiornaStatoNotificaConFornitoriPresenti(ByRef DBData As System.Data.Odbc.OdbcConnection) As Boolean
        Try
            Dim Result As Boolean = AggiornaStatoNotificaConFornitoriPresenti(DBData, Nothing)
            Return Result
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct FORNITORE values of the current company's headers with empty STATO. It
    ''' keeps those for which PrelevaAnagraficaElementiDaPartitaIva returns a non-blank Codice. For
    ''' each kept value, every notification still in state NessunFornitore is moved to
    ''' NonVisualizzata. It returns True when there is nothing to change.
    ''' </summary>
    Public Function AggiornaStatoNotificaConFornitoriPresenti(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                           ByRef DBDataTran As System.Data.Odbc.OdbcTransaction) As Boolean
        Try
            Dim FunzioniEL As New FunzioniElementi(Login)
            Dim SQLSelect As String = "SELECT DISTINCT FORNITORE" & _
                                      " FROM dt_fattele_suppl" & _
                                      " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                      " AND (STATO IS NULL OR STATO = '')"
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLSelect, DBData, DBDataTran)
            End If
            ' Single positional binding for DITTA; the lookup and update calls below reuse the
            ' same connection and transaction.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Recordset As System.Data.Odbc.OdbcDataAdapter
            Recordset = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim DBTable As New System.Data.DataTable
            Recordset.Fill(DBTable)
            Dim DictPIva As Hashtable = New Hashtable
            For Each DBRow As Object In DBTable.Rows
                ' Keys are trimmed before insertion. Values that become equal after trimming
                ' share a single entry. The stored
                ' False value is never read.
                DictPIva((DBRow("FORNITORE") & "").Trim) = False
            Next

            Dim PIvaDaAggiornare As ArrayList = New ArrayList
            If DictPIva.Count > 0 Then
                Dim Fornitore As FunzioniElementi.AnagraficaElementi = Nothing
                ' Hashtable enumeration order is unspecified, so suppliers are looked up in no
                ' particular order.
                For Each FoundValue As DictionaryEntry In DictPIva
                    ' An empty key, from a NULL or blank FORNITORE, is looked up too. Even if it
                    ' yields a code, it is skipped by the blank check in the next loop.
                    Fornitore = FunzioniEL.PrelevaAnagraficaElementiDaPartitaIva(DBData, DBDataTran, FoundValue.Key, "FORNITORE",
                                                                                 FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                 False, False, False, False, False, False)
                    ' Only a non-blank Codice counts as a known supplier. Values without a match
                    ' are left out, and their invoices keep their current state.
                    If (Fornitore.Codice & "").Trim <> "" Then
                        PIvaDaAggiornare.Add(FoundValue.Key)
                    End If
                Next

                For Each PIvaFornitore As String In PIvaDaAggiornare
                    If (PIvaFornitore & "").Trim <> "" Then
                        ' The trimmed value selects the notifications. Nothing or an empty list
                        ' skips this supplier instead of failing.
                        Dim DBTableElencoChiaviNotifica As ArrayList = RecuperaListaNotificaSupplDaPIvaFornitore(DBData, DBDataTran, (PIvaFornitore & "").Trim)
                        If Not DBTableElencoChiaviNotifica Is Nothing AndAlso DBTableElencoChiaviNotifica.Count > 0 Then
                            For Each Notifica As FunzioniFattureFornitore.NotificaFattEleSuppl In DBTableElencoChiaviNotifica
                                ' Only rows still in NessunFornitore are changed. A second run
                                ' therefore leaves rows already moved to NonVisualizzata, or in
                                ' any other state, untouched.
                                If Notifica.Visualizzato = FunzioniFattureFornitore.StatoFattura.NessunFornitore Then
                                    Dim ReturnValueU As Boolean = AggiornaStatoFatturaElettronica(DBData, DBDataTran,
                                                                                                 Notifica.Chiave,
                                                                                                 FunzioniFattureFornitore.StatoFattura.NonVisualizzata)
                                    ' One failed update ends both loops through the Catch and
                                    ' returns False. Updates already executed remain unless the
                                    ' caller rolls back the transaction it supplied.
                                    If Not ReturnValueU Then
                                        Throw New Exception("er_AggiornaVisualizzazioneFatturaElettronica_" & Notifica.Chiave)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            'signal error
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
