' Produces an Excel workbook of pallet label records from the company database, filtered by an
' optional date range, with one row per record under a translated header row. GeneraStampa removes
' any earlier file at the generic output path and opens an EPPlus package on it. It then registers
' the named styles, writes the header, writes the data rows and saves. The row counter is passed
' by reference, so the header leaves it on row 2 and the body continues from there. Decimal counts
' read once in the constructor set the number formats of the styles, and an exception reaching
' GeneraStampa returns an empty string instead of a path.
Imports PWKernel
Imports TelnoVan
Imports PWReport

Public Class ReportXlsPalletID
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Caption lookup keyed by lowercase labels; when an entry is absent, the header shows the key
    ''' itself.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    Dim ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Configuration values; only the decimal-count keys are read, and only in the constructor.
    ''' </summary>
    Dim ListaParametri As Dictionary(Of String, String)
    Private ReportXLS As PWKernel.Report
    ''' <summary>
    ''' Decimal places for each family of number formats built in GeneraExcel_CreaStile; each
    ''' defaults to 2.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    ''' <summary>
    ''' Stores the session context and reads the decimal settings. A missing or blank parameter
    ''' keeps the default, while a non-numeric value makes Integer.Parse throw out of the
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ReportXLS = New PWKernel.Report(Login)
        Language = LanguageValue
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue

        NumeroDecimaliValori = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim() <> "" Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))

        NumeroDecimaliQuantita = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim() <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))

        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim() <> "" Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

        ' Totals precision has no parameter and stays at 2.
        NumeroDecimaliTotali = 2

    End Sub

    ''' <summary>
    ''' Both bounds are expected as yyyyMMdd digit strings, because they go through CInt here and
    ''' are later sliced by character position. A non-numeric bound throws inside the Try, so the
    ''' method logs the error and returns an empty string. On success it returns the full path of
    ''' the saved workbook.
    ''' </summary>
    Public Function GeneraStampa(ByVal CercaDataDa As String, ByVal CercaDataA As String) As String
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBString
            DBAzienda.Open()

            Dim PathFile As String
            Dim NomeFile As String = "ReportXLSLabelPallet.xlsx"
            ' The file name is fixed within the generic folder, so each run replaces the previous
            ' report.
            PathFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & NomeFile

            ' Deleting first makes ExcelPackage start from an empty workbook; opening an existing
            ' file would load its sheets, and adding a sheet with a name that is already taken
            ' fails.
            If System.IO.File.Exists(PathFile) = True Then
                System.IO.File.Delete(PathFile)
            End If

            Dim FileD As New System.IO.FileInfo(PathFile)
            Using package As New OfficeOpenXml.ExcelPackage(FileD)
                Dim Worksheet As OfficeOpenXml.ExcelWorksheet = package.Workbook.Worksheets.Add(NomeFile)

                ' Styles must exist before the header and body assign them by name.
                GeneraExcel_CreaStile(Worksheet)

                Dim ContaRighe As Integer = 1
                GeneraExcel_Header(Worksheet, ContaRighe)
                GeneraExcel_Body(DBAzienda, Worksheet, ContaRighe, CInt(CercaDataDa), CInt(CercaDataA))

                ' Autofit runs after all rows are written, so column widths reflect the data.
                Worksheet.Cells.AutoFitColumns()
                package.Save()
            End Using
            DBAzienda.Close()
            Return PathFile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Registers workbook-level named styles that cells later reference through StyleName. Each
    ''' numeric format is "#,#0" plus a decimal point and one zero per decimal place: 3 places give
    ''' "#,#0.000", and 0 places give just "#,#0" with no point. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub GeneraExcel_CreaStile(ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet)
        Try
            Dim Formato_Valori As String = "#,#0"
            ' The point is added only when at least one decimal follows, so a zero count leaves no
            ' trailing separator.
            If NumeroDecimaliValori > 0 Then
                Formato_Valori &= "."
            End If
            For i As Integer = 1 To NumeroDecimaliValori
                Formato_Valori &= "0"
            Next
            Dim Formato_Quantita As String = "#,#0"
            If NumeroDecimaliQuantita > 0 Then
                Formato_Quantita &= "."
            End If
            For i As Integer = 1 To NumeroDecimaliQuantita
                Formato_Quantita &= "0"
            Next
            Dim Formato_Sconti As String = "#,#0"
            If NumeroDecimaliSconti > 0 Then
                Formato_Sconti &= "."
            End If
            For i As Integer = 1 To NumeroDecimaliSconti
                Formato_Sconti &= "0"
            Next
            Dim Formato_Totali As String = "#,#0"
            If NumeroDecimaliTotali > 0 Then
                Formato_Totali &= "."
            End If
            For i As Integer = 1 To NumeroDecimaliTotali
                Formato_Totali &= "0"
            Next

            ' The text styles differ only in alignment, weight and font colour.
            Dim StyleBlack As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlack")
            StyleBlack.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
            StyleBlack.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center


            Dim StyleGreen As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleGreen")
            StyleGreen.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
            StyleGreen.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleGreen.Style.Font.Color.SetColor(System.Drawing.Color.Green)

            Dim StyleBlue As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlue")
            StyleBlue.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
            StyleBlue.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleBlue.Style.Font.Color.SetColor(System.Drawing.Color.Blue)


            Dim StyleBlackCenter As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackCenter")
            StyleBlackCenter.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
            StyleBlackCenter.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center

            Dim StyleHeader As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleHeader")
            StyleHeader.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
            StyleHeader.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleHeader.Style.Font.Bold = True


            Dim StyleBlackBold As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackBold")
            StyleBlackBold.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
            StyleBlackBold.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleBlackBold.Style.Font.Bold = True


            ' Each numeric family has a plain and a bold variant that share the same format
            ' string.
            Dim StyleDecimalBlack_Valori As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Valori")
            StyleDecimalBlack_Valori.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlack_Valori.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlack_Valori.Style.Numberformat.Format = Formato_Valori

            Dim StyleDecimalBlackBold_Valori As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Valori")
            StyleDecimalBlackBold_Valori.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlackBold_Valori.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlackBold_Valori.Style.Numberformat.Format = Formato_Valori
            StyleDecimalBlackBold_Valori.Style.Font.Bold = True


            Dim StyleDecimalBlack_Quantita As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Quantita")
            StyleDecimalBlack_Quantita.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlack_Quantita.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlack_Quantita.Style.Numberformat.Format = Formato_Quantita

            Dim StyleDecimalBlackBold_Quantita As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Quantita")
            StyleDecimalBlackBold_Quantita.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlackBold_Quantita.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlackBold_Quantita.Style.Numberformat.Format = Formato_Quantita
            StyleDecimalBlackBold_Quantita.Style.Font.Bold = True


            Dim StyleDecimalBlack_Sconti As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Sconti")
            StyleDecimalBlack_Sconti.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlack_Sconti.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlack_Sconti.Style.Numberformat.Format = Formato_Sconti

            Dim StyleDecimalBlackBold_Sconti As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Sconti")
            StyleDecimalBlackBold_Sconti.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlackBold_Sconti.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlackBold_Sconti.Style.Numberformat.Format = Formato_Sconti
            StyleDecimalBlackBold_Sconti.Style.Font.Bold = True


            Dim StyleDecimalBlack_Totali As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Totali")
            StyleDecimalBlack_Totali.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlack_Totali.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlack_Totali.Style.Numberformat.Format = Formato_Totali

            Dim StyleDecimalBlackBold_Totali As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlackBold_Totali")
            StyleDecimalBlackBold_Totali.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
            StyleDecimalBlackBold_Totali.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            StyleDecimalBlackBold_Totali.Style.Numberformat.Format = Formato_Totali
            StyleDecimalBlackBold_Totali.Style.Font.Bold = True


            Dim StyleBlackCenterData As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackCenterData")
            StyleBlackCenterData.Style.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
            StyleBlackCenterData.Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
            ' Style applied to the first body column, which holds the record date.
            StyleBlackCenterData.Style.Numberformat.Format = "dd/MM/yyyy"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the five column captions on the current row, in the same order the body fills its
    ''' columns, then advances the row counter so data starts on the row below. A caption comes from
    ''' Language when its key is present; otherwise the lowercase key is shown as is. Errors are
    ''' logged and swallowed, and the counter is unchanged if the failure happens before its
    ''' increment.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer)
        Try
            Dim Lingue As New FunzioniLingue(Login)
            Dim ColumnIndex As Integer = 1
            If Language.ContainsKey("dataeora") Then
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = Language.Item("dataeora")
            Else
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = "dataeora"
            End If
            ColumnIndex += 1
            If Language.ContainsKey("codiceprodotto") Then
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = Language.Item("codiceprodotto")
            Else
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = "codiceprodotto"
            End If
            ColumnIndex += 1
            If Language.ContainsKey("quantita") Then
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = Language.Item("quantita")
            Else
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = "quantita"
            End If
            ColumnIndex += 1
            If Language.ContainsKey("palletid") Then
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = Language.Item("palletid")
            Else
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = "palletid"
            End If
            ColumnIndex += 1
            If Language.ContainsKey("seriale") Then
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = Language.Item("seriale")
            Else
                WorkSheet.Cells(ContaRighe, ColumnIndex).Value = "seriale"
            End If
            ColumnIndex += 1

            ' Applies the bold centred header style across the caption row in a single range
            ' assignment.
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, ColumnIndex).StyleName = "StyleHeader"
            ContaRighe += 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection using Login.DBAziendaString and fills a DataTable. Each record
    ''' becomes one sheet row, and a blank field leaves its cell empty. Errors are logged and
    ''' rethrown, so the caller does not save the workbook.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBSys As Odbc.OdbcConnection, ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByVal CercaDataDa As Integer, ByVal CercaDataA As Integer)
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            ' Lists only records whose STATO is empty or null. DITTA must be empty or equal to the
            ' session company, so records with no company appear for every company.
            Dim sqlQuery As String = "SELECT PWDATA,CODICEPRODOTTO, QTA, PALLETID, SERIALE FROM dt_label_pallet"
            sqlQuery &= " WHERE (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA=?)"

            ' A bound is applied only when Utility.IsDate accepts it. The integer is split by
            ' position into year (characters 0-3), month (4-5) and day (6-7), so it needs at least
            ' eight digits. The lower bound starts at 00:00:00 and the upper bound ends at
            ' 23:59:59, so both days are included.
            If Utility.IsDate(CercaDataDa) = True Then
                sqlQuery += " AND PWDATA >= '" & CercaDataDa.ToString.Substring(0, 4) & "-" & CercaDataDa.ToString.Substring(4, 2) & "-" & CercaDataDa.ToString.Substring(6, 2) & " 00:00:00'"
            End If
            If Utility.IsDate(CercaDataA) = True Then
                sqlQuery += " AND PWDATA <= '" & CercaDataA.ToString.Substring(0, 4) & "-" & CercaDataA.ToString.Substring(4, 2) & "-" & CercaDataA.ToString.Substring(6, 2) & " 23:59:59'"
            End If

            Dim rs As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(sqlQuery, DBAzienda)
            ' ODBC binds placeholders by position, not by name, so this value fills the single ?
            ' in the WHERE clause; a parameter added before it would shift the binding. Appending
            ' an empty string turns a Nothing company into an empty one.
            rs.SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim dt As New DataTable
            rs.Fill(dt)

            ' ColumnIndex advances after every field whether or not it was written, so a blank
            ' value leaves a gap instead of shifting later values left.
            For Each riga In dt.Rows
                Dim ColumnIndex As Integer = 1
                If (riga("PWDATA") & "").Trim <> "" Then
                    Dim dataora As DateTime
                    ' Parsing succeeds only when the field's text form matches this exact pattern.
                    ' On failure dataora keeps DateTime.MinValue, whose year is 1, so the check
                    ' below leaves the cell empty.
                    System.DateTime.TryParseExact(riga("PWDATA").ToString, "dd/MM/yyyy HH:mm:ss", New System.Globalization.DateTimeFormatInfo, Globalization.DateTimeStyles.None, dataora)
                    If dataora.Year > 1 Then
                        WorkSheet.Cells(ContaRighe, ColumnIndex).StyleName = "StyleBlackCenterData"
                        ' The cell receives the formatted string, with the time included.
                        WorkSheet.Cells(ContaRighe, ColumnIndex).Value = dataora.ToString("dd/MM/yyyy HH:mm:ss")
                    End If
                End If
                ColumnIndex += 1
                If (riga("CODICEPRODOTTO") & "").Trim <> "" Then
                    WorkSheet.Cells(ContaRighe, ColumnIndex).StyleName = "StyleBlack"
                    WorkSheet.Cells(ContaRighe, ColumnIndex).Value = (riga("CODICEPRODOTTO") & "").Trim
                End If
                ColumnIndex += 1
                If (riga("QTA") & "").Trim <> "" Then
                    WorkSheet.Cells(ContaRighe, ColumnIndex).StyleName = "StyleDecimalBlack_Quantita"
                    ' Quantity is written as the raw field value, not as trimmed text, so a
                    ' numeric value keeps its type and the quantity number format can apply to it.
                    WorkSheet.Cells(ContaRighe, ColumnIndex).Value = riga("QTA")
                End If
                ColumnIndex += 1
                If (riga("PALLETID") & "").Trim <> "" Then
                    WorkSheet.Cells(ContaRighe, ColumnIndex).StyleName = "StyleBlack"
                    WorkSheet.Cells(ContaRighe, ColumnIndex).Value = (riga("PALLETID") & "").Trim
                End If
                ColumnIndex += 1
                If (riga("SERIALE") & "").Trim <> "" Then
                    WorkSheet.Cells(ContaRighe, ColumnIndex).StyleName = "StyleBlack"
                    WorkSheet.Cells(ContaRighe, ColumnIndex).Value = (riga("SERIALE") & "").Trim
                End If
                ColumnIndex += 1

                ' After the last record the caller's counter points one row past the final data
                ' row.
                ContaRighe += 1
            Next

            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds a number format with one integer zero per digit of valore, then precisione decimal
    ''' zeros, an optional percent sign and a red negative section. The loop multiplies i by 10
    ''' until valore Mod i equals valore, which happens once i exceeds the integer part. For 1234.5
    ''' it stops at i = 10000 after four zeros; with precisione 2 the result is
    ''' "#,#0000.00;[Red]-#,#0000.00". A magnitude below 10 gives one zero, and 1,000,000,000 or
    ''' more overflows i and throws.
    ''' </summary>
    Private Function calcolaStringaFormatoValore(ByVal valore As Decimal, ByVal precisione As Integer, Optional percentuale As Boolean = False) As String
        Dim result As String = "#,#"
        Dim i As Integer = 1

        Do
            result &= "0"
            i *= 10
        Loop While valore Mod i <> valore

        If precisione > 0 Then
            result &= "."
        End If

        For i2 As Integer = 1 To precisione
            result &= "0"
        Next

        If percentuale = True Then
            result &= "%"
        End If

        ' The part after the semicolon shows negatives in red with an explicit minus and reuses
        ' the same digit pattern.
        Return result & ";[Red]" & "-" & result

    End Function
End Class
