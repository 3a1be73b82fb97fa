' Reads, writes and deletes per-field report configuration rows in pw_report_xls, together with
' their language description rows in pw_report_xls_desc, and builds Siberix page headers for
' generated reports. The overloads without a connection open their own ODBC connection from
' Login.DBString, and the delete wrappers also begin a transaction. They then delegate to
' overloads that take a caller's connection and optional transaction, and every command is bound
' to that transaction when one is given. Failures are not rethrown: each method logs the exception
' through Utility.LogRecord with Login.Utente and returns False or Nothing, so callers must check
' the result.
Imports PWKernel.Report
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text

Partial Public Class Report

#Region "OLD REPORT"

    ''' <summary>
    ''' Inserts or updates one field's configuration row, keyed by DITTA, GRUPPO, UTENTE, NOMEREPORT
    ''' and CAMPO. It runs on the caller's connection and optional transaction, and returns True
    ''' only when exactly one row was written.
    ''' </summary>
    Public Function inserisciConfigurazioneCampo(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByRef config As confReportXls) As Boolean
        Try
            ' Stays False when COUNT(*) comes back as DBNull, which sends the code down the INSERT
            ' path.
            Dim bRecordGiaPresente As Boolean = False
            Dim sFiltri As String = ""
            ' With no filter list, sFiltri stays empty and an empty FILTRI value is stored.
            If config.Filtri IsNot Nothing Then
                For Each sFiltro As String In config.Filtri
                    sFiltri += sFiltro & ","
                Next
                ' Joins the filters into one comma list. For example, {"A","B"} first builds
                ' "A,B," and the trim turns it into "A,B".
                sFiltri = sFiltri.TrimEnd(","c)
            End If

            ' Counts rows with the same five key values to choose between UPDATE and INSERT. Each
            ' text value is trimmed and passed through Utility.ValidateString with the Codice
            ' match type before it is embedded.
            Dim sSql As String = "SELECT COUNT(*) FROM " &
                                      "pw_report_xls " &
                                      "WHERE " &
                                          "DITTA = '" & Utility.ValidateString((config.Ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "GRUPPO = '" & Utility.ValidateString((config.Gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "UTENTE = '" & Utility.ValidateString((config.Utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "CAMPO = '" & Utility.ValidateString((config.Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "NOMEREPORT = '" & Utility.ValidateString((config.NomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "';"

            Dim cmd As OdbcCommand = Nothing
            ' Bind the command to the caller's transaction when one exists, so this check sees
            ' rows written earlier in the same transaction.
            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            Dim ris As Object = cmd.ExecuteScalar
            If Not ris Is DBNull.Value Then bRecordGiaPresente = (ris > 0)

            ' An existing row is overwritten in place rather than duplicated.
            If bRecordGiaPresente Then
                sSql = "UPDATE pw_report_xls "
                ' The update resets the in-use columns and stamps PWDATA with the server's
                ' CURRENT_TIMESTAMP. USERINUSE comes from the single ? parameter added below.
                sSql += "SET INUSE = 0, "
                sSql += "USERINUSE = ?, "
                sSql += "PRGINUSE = '', PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '', PWPROGRAMMA = '', "
                ' ChiaveLingua, Lunghezza and Ordine are concatenated as bare numbers, without
                ' quotes.
                sSql += "CHIAVELINGUA = " & config.ChiaveLingua & ","
                sSql += "DESCRIZIONE = '" & Utility.ValidateString((config.Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "LUNGHEZZA = " & config.Lunghezza & ", "
                sSql += "TIPO = '" & Utility.ValidateString((config.Tipo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "ORDINE = " & config.Ordine & ", "
                sSql += "TABELLA = '" & Utility.ValidateString((config.Tabella & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "CAMPOCODICE = '" & Utility.ValidateString((config.CampoCodice & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "CAMPODESCRIZIONE = '" & Utility.ValidateString((config.CampoDescrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "FILTRI = '" & Utility.ValidateString((sFiltri & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                sSql += "AUTORIZZAZIONI ='" & Utility.ValidateString((config.Autorizzazioni & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "', "
                ' This is the last SET item, so it has no trailing comma before the WHERE clause.
                sSql += "USALINGUE=" & config.UsaValoreInLingua
                sSql += " WHERE " &
                          "DITTA = '" & Utility.ValidateString((config.Ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "GRUPPO = '" & Utility.ValidateString((config.Gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "UTENTE = '" & Utility.ValidateString((config.Utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "NOMEREPORT = '" & Utility.ValidateString((config.NomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "CAMPO = '" & Utility.ValidateString((config.Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "';"
            Else
                ' The column list order must match the VALUES order built below, one value per
                ' column.
                sSql = "INSERT INTO pw_report_xls " &
                          "(INUSE, USERINUSE, PRGINUSE, " &
                          "PWDATA, PWUTENTE, PWPROGRAMMA, " &
                          "CHIAVELINGUA, DITTA, GRUPPO, " &
                          "UTENTE, NOMEREPORT, CAMPO, " &
                          "DESCRIZIONE, LUNGHEZZA, TIPO, " &
                          "ORDINE, TABELLA, CAMPOCODICE, " &
                          "CAMPODESCRIZIONE, FILTRI, AUTORIZZAZIONI, USALINGUE) " &
                          "VALUES"
                ' Supplies INUSE, the USERINUSE placeholder, PRGINUSE, then the timestamp and the
                ' two empty audit columns.
                sSql += "(0,?, '', " &
                         "CURRENT_TIMESTAMP, '', '',"
                sSql += "'" & config.ChiaveLingua & "','" &
                         Utility.ValidateString((config.Ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.Gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.Utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.NomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         config.Lunghezza & "','" &
                         Utility.ValidateString((config.Tipo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         config.Ordine & "','" &
                         Utility.ValidateString((config.Tabella & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.CampoCodice & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.CampoDescrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((sFiltri & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "','" &
                         Utility.ValidateString((config.Autorizzazioni & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "'," &
                         config.UsaValoreInLingua & ");"
            End If

            ' A new command is needed for the write statement and is bound to the same transaction
            ' as the count query.
            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            ' ODBC parameters are positional, so this value fills the one ? in either statement
            ' and the name is not matched. A Nothing user becomes an empty string.
            cmd.Parameters.AddWithValue("USERINUSE", Login.Utente & "")
            ' Exactly one affected row is required; any other count is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserimentoConfigurazione")

            Return True
        Catch ex As Exception
            ' Nothing is rolled back here because the transaction belongs to the caller, who must
            ' check the False result and decide.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Deletes every field configuration of a report for one DITTA/GRUPPO/UTENTE inside its own
    ''' transaction, so the deletion is all or nothing.
    ''' </summary>
    Public Function eliminaConfigurazione(nomeReport As String, ditta As String, gruppo As String, utente As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' The transaction spans the description deletes and row deletes done by every field.
            DBSysTran = DBSys.BeginTransaction

            ' The inner overload returns its Boolean as Object, and False here forces the rollback
            ' path.
            If Not eliminaConfigurazione(DBSys, DBSysTran, nomeReport, ditta, gruppo, utente) Then Throw New Exception("er_eliminaConfigurazione")

            ' Commit happens only after every field has been deleted.
            DBSysTran.Commit()

            DBSys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBSysTran is Nothing when the failure happened before BeginTransaction, for example
            ' on Open, so there is nothing to roll back then.
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Return False
        Finally
            ' Closes the connection when the normal Close was skipped by an exception.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the CAMPO values of the matching rows, then deletes each field through
    ''' eliminaConfigurazioneCampo on the same connection and transaction. A report with no rows
    ''' returns True without deleting anything.
    ''' </summary>
    Public Function eliminaConfigurazione(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, nomeReport As String, ditta As String, gruppo As String, utente As String) As Object
        Try

            Dim sSql As String = "SELECT " &
                                      "CAMPO " &
                                      "FROM " &
                                      "pw_report_xls " &
                                      "WHERE " &
                                          "DITTA ='" & Utility.ValidateString((ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "GRUPPO = '" & Utility.ValidateString((gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "UTENTE = '" & Utility.ValidateString((utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "NOMEREPORT = '" & Utility.ValidateString((nomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "';"

            Dim cmd As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            Dim dtr As OdbcDataReader = cmd.ExecuteReader
            ' Field names are collected first so that the reader can be closed before any delete
            ' runs on the same connection.
            Dim campi As New List(Of Object)

            If dtr.HasRows Then
                While dtr.Read
                    campi.Add(dtr("CAMPO"))
                End While
            End If
            ' The reader must be closed here, because an open data reader keeps the connection
            ' busy and the following commands would fail.
            dtr.Close()

            ' The first field that fails stops the loop. Deletes already done stay pending in the
            ' transaction, which the wrapper then rolls back.
            For Each oCampo As Object In campi
                If Not eliminaConfigurazioneCampo(DBSys, DBSysTran, nomeReport, ditta, gruppo, utente, oCampo) Then Throw New Exception("er_eliminaConfigurazioneCampo")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one field configuration and its language descriptions in a dedicated transaction,
    ''' committing only if both deletes succeed.
    ''' </summary>
    Public Function eliminaConfigurazioneCampo(nomeReport As String, ditta As String, gruppo As String, utente As String, Campo As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            DBSysTran = DBSys.BeginTransaction

            ' Passes the transaction so that both deletes commit or roll back together.
            If Not eliminaConfigurazioneCampo(DBSys, DBSysTran, nomeReport, ditta, gruppo, utente, Campo) Then Throw New Exception("er_eliminaConfigurazioneCampo")

            DBSysTran.Commit()

            DBSys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Undo any partial delete, such as descriptions removed but the configuration row not.
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the CHIAVELINGUA of the matching field row, deletes the pw_report_xls_desc rows with
    ''' that CODICE, then deletes the field row itself.
    ''' </summary>
    Public Function eliminaConfigurazioneCampo(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, nomeReport As String, ditta As String, gruppo As String, utente As String, Campo As String) As Object
        Try
            Dim sSql As String = "SELECT " &
                                      "CHIAVELINGUA " &
                                      "FROM " &
                                      "pw_report_xls " &
                                      "WHERE " &
                                          "DITTA ='" & Utility.ValidateString((ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "GRUPPO = '" & Utility.ValidateString((gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "UTENTE = '" & Utility.ValidateString((utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "NOMEREPORT = '" & Utility.ValidateString((nomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                                          "CAMPO = '" & Utility.ValidateString((Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "';"

            Dim cmd As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            Dim dtr As OdbcDataReader = cmd.ExecuteReader

            ' Each key read is appended as a quoted value followed by " OR '" to build the WHERE
            ' condition.
            sSql = "DELETE FROM pw_report_xls_desc WHERE CODICE = '"
            While dtr.Read
                sSql += dtr("CHIAVELINGUA") & "' OR '"
            End While
            dtr.Close()
            ' Drops the trailing " OR '" (five characters) after the last key. For example,
            ' "CODICE = 'K' OR '" becomes "CODICE = 'K'".
            sSql = sSql.Substring(0, sSql.Length - 5)
            sSql += ";"

            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            ' The description delete must affect exactly one row; any other count raises an error
            ' named after the report.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_CancellazioneDescrizioniLingua_" & nomeReport)

            ' The configuration row is deleted only after its description rows are gone.
            sSql = "DELETE FROM pw_report_xls WHERE " &
                          "DITTA ='" & Utility.ValidateString((ditta & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "GRUPPO = '" & Utility.ValidateString((gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "UTENTE = '" & Utility.ValidateString((utente & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "NOMEREPORT = '" & Utility.ValidateString((nomeReport & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND " &
                          "CAMPO = '" & Utility.ValidateString((Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "';"

            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            ' Exactly one configuration row must be removed. The error text carries the report and
            ' field names for the log.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_CancellazioneConfigurazioneCampo_" & nomeReport & "_" & Campo)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction and returns the default field set of a
    ''' report. It returns Nothing on any failure, so an empty dictionary means no default rows.
    ''' </summary>
    Public Function recuperaConfReportDefault(report As String) As Dictionary(Of Integer, confReportXls)
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Dim Ris As Dictionary(Of Integer, confReportXls) = recuperaConfReportDefault(DBSys, Nothing, report)

            DBSys.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller's open connection when no transaction is involved.
    ''' </summary>
    Public Function recuperaConfReportDefault(ByRef DBSys As OdbcConnection, report As String) As Dictionary(Of Integer, confReportXls)
        Try
            Return recuperaConfReportDefault(DBSys, Nothing, report)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the default configuration of a report, meaning rows whose DITTA, GRUPPO and UTENTE are
    ''' all empty, in ORDINE order.
    ''' </summary>
    Public Function recuperaConfReportDefault(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, report As String) As Dictionary(Of Integer, confReportXls)
        Try
            Dim Configurazioni As New Dictionary(Of Integer, Report.confReportXls)
            Dim sSql As String = "SELECT * FROM pw_report_xls WHERE "
            ' ORDER BY ORDINE fixes the numbering below, so key 1 is the field with the lowest
            ' ORDINE.
            sSql += "NOMEREPORT='" & Utility.ValidateString((report & "").Trim, TelnoVan.TelnoVan.MatchType.Codice) & "' AND DITTA ='' AND GRUPPO='' AND UTENTE='' ORDER BY ORDINE"

            Dim cmd As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBSys)
            Else
                cmd = New OdbcCommand(sSql, DBSys, DBSysTran)
            End If
            Dim dtr As OdbcDataReader = cmd.ExecuteReader

            ' Keys are consecutive from 1. For example, three rows with ORDINE 10, 20 and 30 get
            ' keys 1, 2 and 3.
            Dim idx As Integer = 1
            While dtr.Read
                If Not Configurazioni.ContainsKey(idx) Then
                    ' Builds a confReportXls from the reader's current row.
                    Dim config As confReportXls = riempiObjConfReportXls(dtr)
                    Configurazioni.Add(idx, config)
                    idx += 1
                End If
            End While

            ' The reader is closed before returning; on an exception the method logs and returns
            ' Nothing.
            dtr.Close()
            Return Configurazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Report in Siberix"

#Region "Template chiamati da GENERATORE REPORTISTICA"

#Region "Template ORIZZONTALE - A4"

    ''' <summary>
    ''' Adds a page header with a logo, the company name and four columns of contact and registry
    ''' data, read through FunzioniPegasoWeb for Login.Azienda. It returns Nothing if the company
    ''' header cannot be read.
    ''' </summary>
    Public Function ElnoVelItaly_Header_V(ByRef Section As Section.ISection, ByRef DBSys As OdbcConnection) As Section.IHeader
        Try
            Dim TsrMedio As New Text.Style(
                    New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold),
                    Graphics.Brushes.Black
                )
            Dim TsrMicro As New Text.Style(
                    New Graphics.Font("Arial", 6),
                    Graphics.Brushes.Black
                )
            Dim TsrMicro_B As New Text.Style(
                   New Graphics.Font("Arial", 6, Graphics.FontStyle.Bold),
                   Graphics.Brushes.Black
               )

            Dim iHeader As Section.IHeader = Section.AddHeader
            ' Marks the header to repeat on the pages of the section.
            iHeader.Repeat = True
            iHeader.Height = 60

            ' Layout coordinates: the logo sits at x 20, y 20 and, at 30 high, ends at y 50, just
            ' above the company name at y 55. The contact rows follow at y 65 and y 72.
            Dim LeftImg As Single = 20
            Dim TopImg As Single = 20
            Dim TopDitta As Single = 55
            Dim TopRecapiti As Single = 65
            Dim TopRecapiti1 As Single = 72

            ' The logo path is built under the application root's GENERIC folder.
            Dim ImgLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootApp, "GENERIC", "", "", 0, "") & "FentaFen.png"
            ' A missing logo file is skipped silently, and the rest of the header is still built.
            If System.IO.File.Exists(ImgLogo) Then
                Dim Img As New Graphics.Image(ImgLogo)
                Dim iImage As Siberix.Report.IImage = iHeader.AddImage(Img, LeftImg, TopImg)
                iImage.Width = New FixedWidth(100)
                iImage.Height = New FixedHeight(30)
            End If

            'Ditta
            Dim oPwWeb As New FunzioniPegasoWeb(Login)
            ' Reads the company header on the caller's DBSys connection.
            Dim intAzi = oPwWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            ' An empty Codice is treated as "no company found". The exception is caught below,
            ' logged, and the method returns Nothing.
            If (intAzi.Codice & "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            'RagioneSociale
            Dim iText As Siberix.Report.Text.IText = iHeader.AddText(LeftImg, TopDitta)
            iText.Style = TsrMedio
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.RagioneSociale)

            'Prima fila di recapiti
            iText = iHeader.AddText(LeftImg, TopRecapiti)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito1)

            'Seconda colonna
            Dim Left_2 As Single = 190
            ' Second column at x 190, top-aligned with the first contact row at y 65.
            iText = iHeader.AddText(Left_2, TopRecapiti)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.CapSociale)
            ' Environment.NewLine stacks several lines inside one text block instead of placing
            ' separate texts.
            iText.AddContent(Environment.NewLine & intAzi.RegistroImp & ", " & intAzi.CodiceFiscale)
            iText.AddContent(Environment.NewLine & intAzi.PartitaIva & " - " & intAzi.Rea)

            'Terza Colonna
            Dim Left_3 As Single = 315
            ' Third column at x 315. Its bold first line is at y 65, and the normal lines start at
            ' y 72 below it.
            iText = iHeader.AddText(Left_3, TopRecapiti)
            iText.Style = TsrMicro_B
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito2)

            iText = iHeader.AddText(Left_3, TopRecapiti1)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito3)
            iText.AddContent(Environment.NewLine & intAzi.Telefono1 & " - " & intAzi.Telefono2)

            'Quarta Colonna
            Dim Left_4 As Single = 495
            ' The fourth column starts at y 72 only, level with the second line of the third
            ' column.
            iText = iHeader.AddText(Left_4, TopRecapiti1)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Web)
            iText.AddContent(Environment.NewLine & intAzi.Mail1)

            Return iHeader
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This header matches ElnoVelItaly_Header_V except for the fourth column. That column holds a
    ''' "DIVISIONE" label, a second logo, and then web and mail.
    ''' </summary>
    Public Function VelvoroEtrade_Header_V(ByRef Section As Section.ISection, ByRef DBSys As OdbcConnection) As Section.IHeader
        ' Builds the same layout as the previous header up to the third column, with the same
        ' styles, coordinates, logo and company lookup.
        Try
            Dim TsrMedio As New Text.Style(
                    New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold),
                    Graphics.Brushes.Black
                )
            Dim TsrMicro As New Text.Style(
                    New Graphics.Font("Arial", 6),
                    Graphics.Brushes.Black
                )
            Dim TsrMicro_B As New Text.Style(
                   New Graphics.Font("Arial", 6, Graphics.FontStyle.Bold),
                   Graphics.Brushes.Black
               )

            Dim iHeader As Section.IHeader = Section.AddHeader
            iHeader.Repeat = True
            iHeader.Height = 60

            Dim LeftImg As Single = 20
            Dim TopImg As Single = 20
            Dim TopDitta As Single = 55
            Dim TopRecapiti As Single = 65
            Dim TopRecapiti1 As Single = 72

            Dim ImgLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootApp, "GENERIC", "", "", 0, "") & "FentaFen.png"
            If System.IO.File.Exists(ImgLogo) Then
                Dim Img As New Graphics.Image(ImgLogo)
                Dim iImage As Siberix.Report.IImage = iHeader.AddImage(Img, LeftImg, TopImg)
                iImage.Width = New FixedWidth(100)
                iImage.Height = New FixedHeight(30)
            End If

            'Ditta
            Dim oPwWeb As New FunzioniPegasoWeb(Login)
            Dim intAzi = oPwWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            ' An empty company Codice aborts the header, which is logged and returned as Nothing.
            If (intAzi.Codice & "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            'RagioneSociale
            Dim iText As Siberix.Report.Text.IText = iHeader.AddText(LeftImg, TopDitta)
            iText.Style = TsrMedio
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.RagioneSociale)

            'Prima fila di recapiti
            iText = iHeader.AddText(LeftImg, TopRecapiti)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito1)

            'Seconda colonna
            Dim Left_2 As Single = 190
            iText = iHeader.AddText(Left_2, TopRecapiti)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.CapSociale)
            iText.AddContent(Environment.NewLine & intAzi.RegistroImp & ", " & intAzi.CodiceFiscale)
            iText.AddContent(Environment.NewLine & intAzi.PartitaIva & " - " & intAzi.Rea)

            'Terza Colonna
            Dim Left_3 As Single = 315
            iText = iHeader.AddText(Left_3, TopRecapiti)
            iText.Style = TsrMicro_B
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito2)

            iText = iHeader.AddText(Left_3, TopRecapiti1)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Recapito3)
            iText.AddContent(Environment.NewLine & intAzi.Telefono1 & " - " & intAzi.Telefono2)

            'Quarta Colonna
            Dim Left_4 As Single = 495
            ' The fourth-column label is placed at y 20, level with the top of the main logo.
            iText = iHeader.AddText(Left_4, TopImg)
            iText.Style = TsrMicro_B
            iText.Alignment = TextAlignment.Left
            iText.AddContent("DIVISIONE")

            ' The second logo, loaded from the same GENERIC folder, is optional just like the main
            ' one.
            Dim ImgLogo1 As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootApp, "GENERIC", "", "", 0, "") & "LogoVelvoro.jpg"
            If System.IO.File.Exists(ImgLogo1) Then
                Dim Img1 As New Graphics.Image(ImgLogo1)
                ' Placed at x 505 and y 27. At 38 high it ends at y 65, above the web and mail
                ' lines at y 72.
                Dim iImage As Siberix.Report.IImage = iHeader.AddImage(Img1, Left_4 + 10, 27)
                iImage.Width = New FixedWidth(52)
                iImage.Height = New FixedHeight(38)
            End If

            ' Web address and first mail are stacked in one text block at the bottom of the fourth
            ' column.
            iText = iHeader.AddText(Left_4, TopRecapiti1)
            iText.Style = TsrMicro
            iText.Alignment = TextAlignment.Left
            iText.AddContent(intAzi.Web)
            iText.AddContent(Environment.NewLine & intAzi.Mail1)

            Return iHeader
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the six-argument overload with Nothing as the last argument. Sottotitolo1
    ''' defaults to an empty string.
    ''' </summary>
    Public Function VelvoroEtrade_Header_O(ByRef DBdata As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Section As Section.ISection, Titolo1 As String, Optional Sottotitolo1 As String = "") As Section.IHeader
        Return VelvoroEtrade_Header_O(DBdata, DBsys, Section, Titolo1, Sottotitolo1, Nothing)
    End Function

#End Region

#End Region

#End Region

End Class
