' Builds an A4 landscape PDF of the hours recorded in one week of one year, optionally narrowed to
' a department or a production line. GeneraReportPDF opens the ODBC connection, adds the header,
' footer and data container to a single section, publishes the file and returns its path passed
' through Utility.CryptData. The header and footer routines log their own errors and let the
' report go on. The data routine rethrows, so any error there ends in an empty string for the
' caller. SQL IN lists use "?" placeholders whose values are collected in one shared list, in
' query order.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan
Imports System.Globalization
Imports Siberix.Graphics

Public Class ReportTotaliOreRilevate
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private ListaParametri As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)

    ''' <summary>
    ''' Stores the login and the two dictionaries, and creates each helper object bound to that same
    ''' login; ListaFunzioni is later read for the LINEEAUTORIZZATE key.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
    End Sub

    ''' <summary>
    ''' The file name prefers the department over the line, e.g. year 2024, week 7, department "A/B"
    ''' gives TotaleRilevazioni_2024_7_A_B.pdf. The query in GeneraReportPDF_Dati instead applies
    ''' the line filter first when both are given.
    ''' </summary>
    Function GeneraReportPDF(ByVal Anno As Integer, ByVal Settimana As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Rendo collezionato il report
            Dim NomeFile As String = "TotaleRilevazioni_" & Anno & "_" & Settimana & ".pdf"
            If If(FiltraReparto, "").Trim <> "" Then
                NomeFile = "TotaleRilevazioni_" & Anno & "_" & Settimana & "_" & NormalizzaPerNomeFile(FiltraReparto) & ".pdf"
            ElseIf If(FiltraLinea, "").Trim <> "" Then
                NomeFile = "TotaleRilevazioni_" & Anno & "_" & Settimana & "_" & NormalizzaPerNomeFile(FiltraLinea) & ".pdf"
            End If

            Dim PathGeneric As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "")
            ' The file name is appended to the generic path with no separator added here.
            Dim FilePDF As String = PathGeneric & NomeFile

            Dim Report As New Siberix.Report.Report
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape
            ' Header and footer are attached to the section before the data container is added to
            ' it.
            GeneraReportPDF_Header(Section, Anno, Settimana)
            GeneraReportPDF_Footer(Section)
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            GeneraReportPDF_Dati(DBData, Container, Anno, Settimana, FiltraReparto, FiltraLinea)
            Report.Publish(FilePDF, Siberix.Report.FileFormat.Pdf)

            ' Closed before encryption on success; the Finally block closes it only if it is still
            ' open, which covers the error path.
            DBData.Close()
            Return Utility.CryptData(FilePDF)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Places the logo, if the file exists, at (10,10). A 150x20 title table follows; the header
    ''' repeats on every page. A missing logo still leaves the title.
    ''' </summary>
    Private Sub GeneraReportPDF_Header(ByRef Section As Siberix.Report.Section.ISection, ByVal Anno As Integer, ByVal Settimana As Integer)
        Try
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
            'Aggiungo il logo
            Dim FileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Images, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
            If System.IO.File.Exists(FileLogo) Then
                Dim ImgTmp As System.Drawing.Image = System.Drawing.Image.FromFile(FileLogo)
                ' The logo is always stretched to 105x70, whatever its aspect ratio, into a
                ' bitmap of the default format, which Graphics.FromImage takes also for an
                ' indexed logo.
                Dim NewImage As System.Drawing.Image = New System.Drawing.Bitmap(105, 70)

                Dim SourceGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(NewImage)
                SourceGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                SourceGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                SourceGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality

                Dim DestinationRect As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, 105, 70)
                SourceGraphics.DrawImage(ImgTmp, DestinationRect)
                SourceGraphics.Dispose()
                ImgTmp.Dispose()

                Dim ImmagineLogo As New Siberix.Graphics.Image(NewImage)
                ' The resized bitmap is stored in the PDF with Flate compression, which is
                ' lossless.
                ImmagineLogo.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
                Header.AddImage(ImmagineLogo, 10, 10)
            End If

            ' At x 150 the title sits right of the logo, which spans x 10 to 115.
            Dim Table As Siberix.Report.Table.ITable = Header.AddTable(150, 20)
            Table.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center
            Dim Text As Siberix.Report.Text.IText = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitolo
            Text.AddContent("Totale rilevazioni settimana " & Settimana & " anno " & Anno)
            Header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up page numbering and a repeating 13-high footer with the print date and time. Both are
    ''' taken from the local clock at generation.
    ''' </summary>
    Private Sub GeneraReportPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            'Imposto la label della numerazione pagine che verrà stampata sul pie di pagina
            Dim StyleFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim [Continue] As New Siberix.Report.Section.PageNumbering
            [Continue].Template = "Pagina {0} di {2}"
            [Continue].Style = StyleFooter
            ' The numbering offset equals the footer height set below.
            [Continue].OffsetY = 13
            [Continue].Continue = False
            [Continue].SkipFirst = False
            Section.PageNumbering = [Continue]

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 13
            Dim text6 As Siberix.Report.Text.IText = Footer.AddText(15, 0)
            text6.Style = StyleFooter
            text6.Alignment = Siberix.Report.TextAlignment.Left
            text6.AddContent("Stampato il " & DateTime.Now.ToString("dd/MM/yyyy") & " alle " & DateTime.Now.ToString("HH:mm"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the week's recordings and, per row, looks up the production order and derives
    ''' quantity, net hours and a saturation percentage.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal Anno As Integer, ByVal Settimana As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String)
        Try
            Dim Table As Siberix.Report.Table.ITable = Container.AddTable()
            Table.Spacings.Top = 70
            Table.Spacings.Bottom = 20
            Table.Spacings.Horizontal = 20
            Dim TableRiporto As Siberix.Report.Table.ITable = Nothing

            'Recupero elenco impianti/centri di lavoro
            Dim HashImpianti As Hashtable = FunzioniAnagrafiche.RecuperaHashImpianti(DBData, False)
            Dim StyleDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'Imposto inizio e fine settimana
            Dim DataInizioSettimana As Date = Utility.GetFirstDayOfWeek(Anno, Settimana)
            ' The week bounds are kept as yyyyMMdd integers and turned back into text for
            ' ParseExact, then written as yyyy-MM-dd with dot-separated times.
            Dim InizioSettimana As Integer = DataInizioSettimana.ToString("yyyyMMdd")
            Dim FineSettimana As Integer = DataInizioSettimana.AddDays(6).ToString("yyyyMMdd")

            Dim ElencoOPIniziati As New ArrayList
            Dim ElencoRilevazioni As New SortedList
            Dim Parametri As New List(Of String)
            'Per ogni giorno della settimana, genero tutti gli OP che hanno una registrazione valida
            Dim Sql As String = "SELECT * FROM dt_ordprz_ril"
            Sql += " WHERE DATAORAINIZIO>='" & Date.ParseExact(InizioSettimana, "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd") & " 00.00.00'"
            ' The end bound is the week start plus 6 days, up to 23.59.59.
            Sql += " AND DATAORAINIZIO<='" & Date.ParseExact(FineSettimana, "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd") & " 23.59.59'"
            ' The authorized-lines condition is always present. With no LINEEAUTORIZZATE value it
            ' becomes IN(''), which keeps only rows with an empty line. A user filter adds a
            ' second IN, so a requested line outside the authorized list returns no rows.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso If(ListaFunzioni("LINEEAUTORIZZATE"), "").Trim <> "" Then
                Sql += " AND LINEAPRODUZIONE IN(" & AggiungiParametriIn(Parametri, If(ListaFunzioni("LINEEAUTORIZZATE"), "").Trim) & ")"
            Else
                Sql += " AND LINEAPRODUZIONE IN('')"
            End If
            ' A line filter takes precedence; the department filter is used only when no line is
            ' given.
            If If(FiltraLinea, "").Trim <> "" Then
                Sql += " AND LINEAPRODUZIONE IN(" & AggiungiParametriIn(Parametri, FiltraLinea) & ")"
            ElseIf If(FiltraReparto, "").Trim <> "" Then
                Sql += " AND REPARTO IN(" & AggiungiParametriIn(Parametri, FiltraReparto) & ")"
            End If
            ' Rows come grouped by department, line and work center, then in time order.
            Sql += " ORDER BY REPARTO,LINEAPRODUZIONE,CENTRODILAVORO,DATAORAINIZIO,DATAORAFINE,CHIAVEORDINE,CHIAVEFASE,CHIAVE"
            Dim Adapter As New OdbcDataAdapter(Sql, DBData)
            ' Values bind in the order they were added, matching the "?" order in the SQL. E.g.
            ' LINEEAUTORIZZATE "L1,L2" and FiltraLinea "L3" give IN(?,?) and IN(?) with L1, L2,
            ' L3.
            For Each Valore As String In Parametri
                Adapter.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim DtResult As New DataTable
            Adapter.Fill(DtResult)
            ' All rows are loaded into the DataTable before the loop, so the per-row order lookups
            ' can run on the same connection.
            Dim DrDati As IDataReader = DtResult.CreateDataReader
            While DrDati.Read
                'Recupero dati ordine
                Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, DrDati("CHIAVEORDINE"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' An unreadable order ends the whole data loop. The error reaches the caller,
                ' which logs it and publishes no report.
                If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                'Verifico se devo considerare l'ordine produzione
                If OrdineProduzione.TempoTotalePrevisto <= 0 Then
                    ' Orders with no planned total time are only collected here and get no
                    ' saturation calculation.
                    ElencoOPIniziati.Add(OrdineProduzione)
                Else
                    Dim Quantita As Decimal = DrDati("QUANTITA")
                    ' HashImpianti is keyed by work center; when its Controllo flag is set, the
                    ' checked quantity replaces the produced one.
                    If HashImpianti(DrDati("CENTRODILAVORO")).Controllo Then Quantita = DrDati("QUANTITACONTROLLATA")

                    ' Recorded hours net of pause hours.
                    Dim TotaleOreRilevate As Decimal = DrDati("TOTALEORE") - DrDati("TOTOREPAUSAOR")
                    Dim DataRilevazione As Date = DrDati("DATAORAINIZIO")

                    'Calcolo percentuale di saturazione del centro di lavoro
                    'Moltiplico la produttività per 100
                    Dim PercSaturazione As Integer = 0
                    ' Any zero or negative operand leaves the percentage at 0 and avoids division
                    ' by zero. E.g. planned time 10 for 100 pieces gives 10. Recorded 2 hours for
                    ' 25 pieces with 2 workers gives 0.16. 10/0.16 = 62.5, which the Integer
                    ' conversion rounds to even, 62.
                    If Quantita > 0 AndAlso TotaleOreRilevate > 0 AndAlso DrDati("NUMDIPENDENTI") > 0 AndAlso OrdineProduzione.TempoTotalePrevisto > 0 AndAlso OrdineProduzione.Quantita > 0 Then
                        PercSaturazione = ((OrdineProduzione.TempoTotalePrevisto / OrdineProduzione.Quantita * 100) / (TotaleOreRilevate / Quantita * DrDati("NUMDIPENDENTI")))
                    End If

                    'Verifico se ho già inserito quella data
                    If ElencoRilevazioni.ContainsKey(DataRilevazione) Then
                    End If

                End If
            End While


        Catch ex As Exception
            ' Rethrown so GeneraReportPDF logs it and returns an empty string without publishing.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with "_", keeping the length. The
    ''' value is not trimmed, and callers pass only non-blank values.
    ''' </summary>
    Private Function NormalizzaPerNomeFile(ByVal Valore As String) As String
        Dim Caratteri As Char() = Valore.ToCharArray()
        Dim NonValidi As Char() = System.IO.Path.GetInvalidFileNameChars()
        For i As Integer = 0 To Caratteri.Length - 1
            If Array.IndexOf(NonValidi, Caratteri(i)) >= 0 Then Caratteri(i) = "_"c
        Next
        Return New String(Caratteri)
    End Function

    ''' <summary>
    ''' Splits on commas without trimming, so "L1, L2" binds " L2" with its space, and "A,,B" gives
    ''' three placeholders, one empty. Each value is appended to the shared list; the returned text
    ''' is the matching "?,?..." placeholder list.
    ''' </summary>
    Private Function AggiungiParametriIn(ByVal Parametri As List(Of String), ByVal Valori As String) As String
        Dim Segnaposti As New List(Of String)
        For Each Valore As String In Valori.Split(","c)
            Parametri.Add(Valore)
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function


End Class
