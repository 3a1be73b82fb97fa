' Builds an Excel XML Spreadsheet workbook in memory from collections the caller supplies and
' saves it to a file. Callers set the data through write-only properties: sheet rows keyed by
' sheet name, the order of the sheets, style definitions, and per-sheet maps from "row/column"
' keys to cell properties, plus widths, row height and orientation shared by all sheets.
' RandomData can fill these with sample content instead. GenerateFile runs PrintData, which resets
' the document with PrintInit, adds the Styles node through CreateStyle when styles are set, then
' builds one Worksheet per index entry with CreateSheet and fills it with CreateTable. Each method
' catches and logs its own exceptions, so GenerateFile still saves whatever part of the tree was
' built before a failure.
Option Explicit On
Imports TelnoVan
Imports System.Xml

Public Class ExcelMaker


    ''' <summary>
    ''' Used only to log exceptions caught in every method, together with a label naming the method.
    ''' </summary>
    Private Utility As New TelnoVan.TelnoVan
    ''' <summary>
    ''' Sheet name to ArrayList of rows, where each row is an ArrayList of cell values. Entries are
    ''' read only through the names in Indici. A missing entry yields Nothing, and CreateTable then
    ''' fails on it and logs the error.
    ''' </summary>
    Private Dati As Hashtable
    ''' <summary>
    ''' Sets the order of the sheets. Each entry is turned into a string to name its Worksheet, and
    ''' the same entry is used as the key into Dati and ApplicaStili.
    ''' </summary>
    Private Indici As ArrayList
    ''' <summary>
    ''' ArrayList of StyleSheet structures. When it is not Nothing, each one becomes a Style whose
    ''' ss:ID is the name that cells refer to through CellProperty.StyleName.
    ''' </summary>
    Private Stili As ArrayList
    ''' <summary>
    ''' Sheet name to a Hashtable whose keys are "row/column" strings, both zero-based, and whose
    ''' values are CellProperty structures.
    ''' </summary>
    Private ApplicaStili As Hashtable
    Private Proprieta As Hashtable
    ''' <summary>
    ''' One Column element is written per entry, in order, on every sheet. Each entry must unbox to
    ''' Decimal.
    ''' </summary>
    Private WidthColonneValue As ArrayList
    ''' <summary>
    ''' Zero, the default, leaves out ss:Height. Any other value is written on every row of every
    ''' sheet.
    ''' </summary>
    Private AltezzaRigheValue As Decimal
    ''' <summary>
    ''' Defaults to Verticale (0). Only the value 1 adds a Layout element with landscape
    ''' orientation.
    ''' </summary>
    Private OrientamentoValue As ValoreOrientamento

    ''' <summary>
    ''' One document per instance. PrintInit empties it, then appends the declaration and root to it, and the
    ''' other methods add to that root.
    ''' </summary>
    Private Document As New XmlDocument
    ''' <summary>
    ''' The Worksheet that PrintData is building at the moment. CreateTable receives it as a
    ''' parameter of the same name, and that parameter hides this field.
    ''' </summary>
    Private WorkSheet As XmlNode
    ''' <summary>
    ''' The Styles element. PrintInit sets it to Nothing, CreateStyle creates it on first use, and
    ''' PrintData appends it under the root.
    ''' </summary>
    Private StylesSheet As XmlNode

    'Primary entry point.
#Region "Entry Points"

    ''' <summary>
    ''' Horizontal, Landscape and L are aliases with value 1, so the check against Orizzontale in
    ''' CreateOptionSheet matches any of them.
    ''' </summary>
    Public Enum ValoreOrientamento
        Verticale = 0
        Orizzontale = 1
        Horizontal = Orizzontale
        Landscape = Orizzontale
        L = Orizzontale
    End Enum

    ''' <summary>
    ''' Enable decides whether an Alignment element is written at all. Empty Horizontal or Vertical
    ''' strings are left out, and MandaACapo adds ss:WrapText="1".
    ''' </summary>
    Public Structure Alignment
        Public Enable As Boolean
        Public Horizontal As String
        Public Vertical As String
        Public MandaACapo As Boolean
    End Structure

    ''' <summary>
    ''' Position and LineStyle are meant to take the string constants of BorderPosition and
    ''' BorderLineStyle. An empty Color is left out, and Weight is written only when it is strictly
    ''' between 0 and 3.5.
    ''' </summary>
    Public Structure Border
        Public Position As String
        Public Color As System.Drawing.Color
        Public LineStyle As String
        Public Weight As Single
    End Structure

    ''' <summary>
    ''' StyleName has to match the Name of a StyleSheet in Stili. CellSpan and RowSpan are written
    ''' as ss:MergeAcross and ss:MergeDown only when greater than zero, so the default of 0 writes
    ''' neither.
    ''' </summary>
    Public Structure CellProperty
        Public StyleName As String
        Public CellSpan As Integer
        Public RowSpan As Integer
    End Structure

    ''' <summary>
    ''' Enable decides whether a Font element is written. Size is a string copied as it is, and a
    ''' Color left unset is Empty and so is omitted.
    ''' </summary>
    Public Structure FontProperty
        Public Enable As Boolean
        Public Bold As Boolean
        Public Italic As Boolean
        Public Color As System.Drawing.Color
        Public Family As String
        Public Size As String
    End Structure

    ''' <summary>
    ''' Name becomes ss:ID. Borders set to Nothing writes no Borders element, while an empty list
    ''' writes an empty one. A BackColor left unset is skipped.
    ''' </summary>
    Public Structure StyleSheet
        Public Name As String
        Public NumberFormat As String
        Public Alignment As Alignment
        Public Borders As ArrayList
        Public Font As FontProperty
        Public BackColor As System.Drawing.Color
    End Structure

    Public Structure TableProperty
        Public Title As String
        Public Description As String
    End Structure

    ''' <summary>
    ''' Named format strings written verbatim into ss:Format. VB requires a Structure to have at
    ''' least one instance member, and constants do not count, which is why the private None field
    ''' is there.
    ''' </summary>
    Public Structure NumberFormat
        Private ReadOnly None As String
        Public Const General As String = "General"
        Public Const GeneralNumber As String = "General Number"
        Public Const GeneralDate As String = "General Date"
        Public Const LongDate As String = "Long Date"
        Public Const MediumDate As String = "Medium Date"
        Public Const ShortDate As String = "Short Date"
        Public Const LongTime As String = "Long Time"
        Public Const MediumTime As String = "Medium Time"
        Public Const ShortTime As String = "Short Time"
        Public Const Currency As String = "Currency"
        Public Const EuroCurrency As String = "Euro Currency"
        Public Const Fixed As String = "Fixed"
        Public Const Standard As String = "Standard"
        Public Const Percent As String = "Percent"
        Public Const Scientific As String = "Scientific"
        Public Const YesNo As String = "Yes/No"
        Public Const TrueFalse As String = "True/False"
        Public Const OnOff As String = "On/Off"
    End Structure

    ''' <summary>
    ''' String constants for Alignment.Vertical, which CreateStyle copies into ss:Vertical
    ''' unchanged.
    ''' </summary>
    Public Structure VerticalAlign
        Private ReadOnly None As String
        Public Const Automatic As String = "Automatic"
        Public Const Top As String = "Top"
        Public Const Bottom As String = "Bottom"
        Public Const Justify As String = "Justify"
        Public Const Distributed As String = "Distributed"
        Public Const Center As String = "Center"
        Public Const JustifyDistributed As String = "JustifyDistributed"
    End Structure

    ''' <summary>
    ''' String constants for Alignment.Horizontal, which CreateStyle copies into ss:Horizontal
    ''' unchanged.
    ''' </summary>
    Public Structure HorizontalAlign
        Private ReadOnly None As String
        Public Const CenterAcrossSelection As String = "CenterAcrossSelection"
        Public Const Fill As String = "Fill"
        Public Const Left As String = "Left"
        Public Const Right As String = "Right"
        Public Const Justify As String = "Justify"
        Public Const Distributed As String = "Distributed"
        Public Const Center As String = "Center"
        Public Const Automatic As String = "Automatic"
        Public Const JustifyDistributed As String = "JustifyDistributed"
    End Structure

    ''' <summary>
    ''' String constants for Border.Position, written as ss:Position.
    ''' </summary>
    Public Structure BorderPosition
        Private ReadOnly none As String
        Public Const Left As String = "Left"
        Public Const Top As String = "Top"
        Public Const Right As String = "Right"
        Public Const Bottom As String = "Bottom"
        Public Const DiagonalLeft As String = "DiagonalLeft"
        Public Const DiagonalRight As String = "DiagonalRight"
    End Structure

    ''' <summary>
    ''' String constants for Border.LineStyle. NoLine and DoubleLine carry the values "None" and
    ''' "Double", so the value differs from the member name.
    ''' </summary>
    Public Structure BorderLineStyle
        Private ReadOnly None As String
        Public Const NoLine As String = "None"
        Public Const Continuous As String = "Continuous"
        Public Const Dash As String = "Dash"
        Public Const Dot As String = "Dot"
        Public Const DashDot As String = "DashDot"
        Public Const DashDotDot As String = "DashDotDot"
        Public Const SlantDashDot As String = "SlantDashDot"
        Public Const DoubleLine As String = "Double"
    End Structure

    ''' <summary>
    ''' Stores the caller's Hashtable reference, so changes the caller makes before GenerateFile are
    ''' picked up.
    ''' </summary>
    Public WriteOnly Property DataCollection() As Hashtable
        Set(ByVal Value As Hashtable)
            Dati = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's list reference. Every entry must also be a key in the data collection.
    ''' </summary>
    Public WriteOnly Property IndexCollection() As ArrayList
        Set(ByVal Value As ArrayList)
            Indici = Value
        End Set
    End Property

    Public WriteOnly Property StyleCollection() As ArrayList
        Set(ByVal Value As ArrayList)
            Stili = Value
        End Set
    End Property

    Public WriteOnly Property PropertyCollection() As Hashtable
        Set(ByVal Value As Hashtable)
            Proprieta = Value
        End Set
    End Property

    ''' <summary>
    ''' Sheet name to a "row/column" map of CellProperty. Sheets with no entry get cells without
    ''' style or merge attributes.
    ''' </summary>
    Public WriteOnly Property ApplyStyleCollection() As Hashtable
        Set(ByVal Value As Hashtable)
            ApplicaStili = Value
        End Set
    End Property

    Public WriteOnly Property WidthColonne() As ArrayList
        Set(ByVal Value As ArrayList)
            WidthColonneValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero means no explicit height. For example, 15.75 is written as "15.75" even under a culture
    ''' that uses a comma.
    ''' </summary>
    Public WriteOnly Property AltezzaRighe() As Decimal
        Set(ByVal Value As Decimal)
            AltezzaRigheValue = Value
        End Set
    End Property

    Public WriteOnly Property Orientamento() As ValoreOrientamento
        Set(ByVal Value As ValoreOrientamento)

            OrientamentoValue = Value
        End Set
    End Property

    ''' <summary>
    ''' In VB, a Nothing string compares equal to "", so both an empty name and Nothing return
    ''' before anything is built.
    ''' </summary>
    Public Sub GenerateFile(ByVal FileName As String)
        Try
            If FileName = "" Then
                Exit Sub
            End If
            ' The whole document is rebuilt from the current collections on every call, so calling
            ' GenerateFile twice writes two independent full workbooks.
            PrintData()
            Document.Save(FileName)
        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.GenerateFile")
        End Try
    End Sub


#End Region

    'Fa la creazione del file xml x excell
#Region "PrintOpenOffice"

    ''' <summary>
    ''' Rebuilds Document from scratch: header and root, then Styles, then one Worksheet per name in
    ''' Indici, in that order.
    ''' </summary>
    Private Sub PrintData()
        Try
            Dim Sheet As XmlNode
            Dim NomeDS As Object

            PrintInit()
            ' The root is the Workbook element that PrintInit appended last, which makes it the
            ' DocumentElement.
            Sheet = Document.DocumentElement

            ' Appending Styles before the loop places it ahead of every Worksheet under the root.
            If Not Stili Is Nothing Then
                CreateStyle()
                Sheet.AppendChild(StylesSheet)
            End If

            ' If Indici is Nothing, For Each throws. The exception is logged and the document
            ' keeps only the header and the styles.
            For Each NomeDS In Indici
                WorkSheet = CreateSheet(CStr(NomeDS))
                ' A sheet's cell map is passed only when ApplicaStili exists and holds its name.
                ' Otherwise Nothing is passed and no cell gets style or merge attributes.
                If ApplicaStili Is Nothing Then
                    CreateTable(WorkSheet, CType(Dati(NomeDS), ArrayList), Nothing)
                Else
                    If ApplicaStili.Contains(NomeDS) Then
                        CreateTable(WorkSheet, CType(Dati(NomeDS), ArrayList), ApplicaStili(NomeDS))
                    Else
                        CreateTable(WorkSheet, CType(Dati(NomeDS), ArrayList), Nothing)
                    End If
                End If
                ' The worksheet is appended even if CreateTable failed. In that case it holds the
                ' options but no Table, because CreateTable appends the Table only at the very
                ' end.
                Sheet.AppendChild(WorkSheet)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.PrintData()")
        End Try
    End Sub

    ''' <summary>
    ''' StyleSheet is typed Object, and Contains and the default indexer are resolved at run time
    ''' through late binding. The argument must therefore be a Hashtable or something with the same
    ''' members, or Nothing.
    ''' </summary>
    Private Sub CreateTable(ByVal WorkSheet As XmlNode, ByVal DataSheet As ArrayList, ByVal StyleSheet As Object)
        Try
            ' Starts at -1 so the first increment gives row 0, matching the zero-based row part of
            ' the style keys.
            Dim IndiceRiga As Integer = -1
            Dim Attributo As XmlAttribute
            Dim Cella As XmlNode
            Dim Testo As XmlNode
            Dim RigaNode As XmlNode
            Dim Table As XmlNode
            Dim colonne As XmlNode


            Dim ColonnaWidth As Decimal


            Dim CellaProp As CellProperty
            Dim DataTipo As String

            'scrivo width della tabella se presente

            Table = Document.CreateElement("Table", "urn:schemas-microsoft-com:office:spreadsheet")
            ' The same column widths are applied to every sheet. A Nothing or empty list writes no
            ' Column elements.
            If Not WidthColonneValue Is Nothing AndAlso WidthColonneValue.Count > 0 Then
                For Each ColonnaWidth In WidthColonneValue
                    colonne = Document.CreateElement("Column", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo = Document.CreateAttribute("ss:Width", "urn:schemas-microsoft-com:office:spreadsheet")
                    ' CStr follows the current culture, so under a comma-decimal culture 12.5
                    ' becomes "12,5", and the Replace turns it into "12.5".
                    Attributo.Value = CStr(ColonnaWidth).Replace(",", ".")
                    colonne.Attributes.Append(Attributo)
                    Table.AppendChild(colonne)
                Next
            End If

            ' Each row must be an ArrayList. Rows may differ in length, and an empty row yields an
            ' empty Row element.
            For Each MyRow As ArrayList In DataSheet
                IndiceRiga += 1
                RigaNode = Document.CreateElement("Row", "urn:schemas-microsoft-com:office:spreadsheet")
                If AltezzaRigheValue <> 0 Then
                    Attributo = Document.CreateAttribute("ss:Height", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo.Value = AltezzaRigheValue.ToString.Replace(",", ".")
                    RigaNode.Attributes.Append(Attributo)
                End If

                For IndCella As Integer = 0 To MyRow.Count - 1
                    Cella = Document.CreateElement("Cell", "urn:schemas-microsoft-com:office:spreadsheet")
                    If Not StyleSheet Is Nothing Then
                        ' The key joins the zero-based row and cell indexes. For example, the
                        ' third cell of the first row looks up "0/2".
                        If StyleSheet.Contains(CStr(IndiceRiga) & "/" & CStr(IndCella)) Then
                            CellaProp = CType(StyleSheet(CStr(IndiceRiga) & "/" & CStr(IndCella)), CellProperty)
                            If CellaProp.StyleName <> "" Then
                                Attributo = Document.CreateAttribute("ss:StyleID", "urn:schemas-microsoft-com:office:spreadsheet")
                                Attributo.Value = CellaProp.StyleName
                                Cella.Attributes.Append(Attributo)
                            End If
                            ' The span counts are copied as they are. A span still writes one Cell
                            ' per value present in the row.
                            If CellaProp.CellSpan > 0 Then
                                Attributo = Document.CreateAttribute("ss:MergeAcross", "urn:schemas-microsoft-com:office:spreadsheet")
                                Attributo.Value = CellaProp.CellSpan.ToString
                                Cella.Attributes.Append(Attributo)
                            End If
                            If CellaProp.RowSpan > 0 Then
                                Attributo = Document.CreateAttribute("ss:MergeDown", "urn:schemas-microsoft-com:office:spreadsheet")
                                Attributo.Value = CellaProp.RowSpan.ToString
                                Cella.Attributes.Append(Attributo)
                            End If
                        End If
                    End If

                    Testo = Document.CreateElement("Data", "urn:schemas-microsoft-com:office:spreadsheet")
                    ' Chooses the ss:Type from the CLR type name in lower case. For example, a
                    ' boxed Integer gives "Int32", which becomes "int32" and matches the number
                    ' case. A Nothing value throws here and stops the table for that sheet.
                    DataTipo = LCase(MyRow(IndCella).GetType.Name)
                    ' Values of any other type, such as Boolean, get a Data element with no
                    ' ss:Type and no text.
                    Select Case DataTipo
                        Case "string"
                            Attributo = Document.CreateAttribute("ss:Type", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = "String"
                            Testo.Attributes.Append(Attributo)
                            Testo.InnerText = CStr(MyRow(IndCella))
                        Case "integer", "int16", "int32", "int64", "long", "short", "byte", "decimal", "single", "double"
                            Attributo = Document.CreateAttribute("ss:Type", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = "Number"
                            Testo.Attributes.Append(Attributo)
                            ' A Double 3.5 formatted as "3,5" under a comma culture becomes "3.5"
                            ' here.
                            Testo.InnerText = MyRow(IndCella).ToString.Replace(",", ".")
                        Case "datetime"
                            Attributo = Document.CreateAttribute("ss:Type", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = "DateTime"

                            Dim dt As Date = CDate(MyRow(IndCella))
                            ' Builds a year-month-day "T" hour:minute:second.millisecond string
                            ' with zero padding. Hours come in 24-hour form, and a four-digit year
                            ' is left as it is.
                            Dim strdt As String = dt.Year.ToString("00") & _
                                        "-" & dt.Month.ToString("00") & _
                                        "-" & dt.Day.ToString("00") & _
                                        "T" & dt.Hour.ToString("00") & ":" & dt.Minute.ToString("00") & _
                                        ":" & dt.Second.ToString("00") & "." & _
                                        dt.Millisecond.ToString("000")

                            ' The formatted string replaces the Date in the caller's row list, so
                            ' Dati afterwards holds a String in that cell.
                            MyRow(IndCella) = strdt
                            Testo.Attributes.Append(Attributo)
                            Testo.InnerText = MyRow(IndCella).ToString.Replace(",", ".")
                    End Select
                    Cella.AppendChild(Testo)
                    RigaNode.AppendChild(Cella)
                Next
                Table.AppendChild(RigaNode)
            Next
            WorkSheet.AppendChild(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.CreateTable")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a named Worksheet whose first child is the options block. CreateTable appends the
    ''' Table after it. On failure the error is logged and Nothing is returned.
    ''' </summary>
    Private Function CreateSheet(ByVal SheetName As String) As XmlNode

        Try
            'genero il worksheet
            Dim Workbook As XmlNode
            Dim Attributo As XmlAttribute

            Workbook = Document.CreateElement("Worksheet", "urn:schemas-microsoft-com:office:spreadsheet")
            Attributo = Document.CreateAttribute("ss:Name", "urn:schemas-microsoft-com:office:spreadsheet")
            Attributo.Value = SheetName
            Workbook.Attributes.Append(Attributo)

            Workbook.AppendChild(CreateOptionSheet())
            Return Workbook

        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.CreateSheet")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Page setup written to every sheet: landscape Layout only for orientation value 1, all four
    ''' margins fixed at 0.25, and a fixed PaperSizeIndex under Print. Elements use the excel
    ''' namespace, and their attributes use the x prefix declared on the root.
    ''' </summary>
    Private Function CreateOptionSheet() As XmlNode
        Try
            Dim Workbook, PageSetup, Layout, PageMargins, Print, PageSize As XmlNode
            Dim Attributo As XmlAttribute
            Workbook = Document.CreateElement("WorksheetOptions", "urn:schemas-microsoft-com:office:excel")

            PageSetup = Document.CreateElement("PageSetup", "urn:schemas-microsoft-com:office:excel")

            If OrientamentoValue = ValoreOrientamento.Orizzontale Then
                Layout = Document.CreateElement("Layout", "urn:schemas-microsoft-com:office:excel")
                Attributo = Document.CreateAttribute("x:Orientation", "urn:schemas-microsoft-com:office:excel")
                Attributo.Value = "Landscape"
                Layout.Attributes.Append(Attributo)
                PageSetup.AppendChild(Layout)
            End If

            PageMargins = Document.CreateElement("PageMargins", "urn:schemas-microsoft-com:office:excel")
            Attributo = Document.CreateAttribute("x:Bottom", "urn:schemas-microsoft-com:office:excel")
            Attributo.Value = "0.25"
            PageMargins.Attributes.Append(Attributo)
            Attributo = Document.CreateAttribute("x:Left", "urn:schemas-microsoft-com:office:excel")
            Attributo.Value = "0.25"
            PageMargins.Attributes.Append(Attributo)
            Attributo = Document.CreateAttribute("x:Right", "urn:schemas-microsoft-com:office:excel")
            Attributo.Value = "0.25"
            PageMargins.Attributes.Append(Attributo)
            Attributo = Document.CreateAttribute("x:Top", "urn:schemas-microsoft-com:office:excel")
            Attributo.Value = "0.25"
            PageMargins.Attributes.Append(Attributo)
            PageSetup.AppendChild(PageMargins)

            Workbook.AppendChild(PageSetup)
            Print = Document.CreateElement("Print", "urn:schemas-microsoft-com:office:excel")
            PageSize = Document.CreateElement("PaperSizeIndex", "urn:schemas-microsoft-com:office:excel")
            PageSize.InnerText = CStr(9)
            Print.AppendChild(PageSize)
            Workbook.AppendChild(Print)

            Return Workbook

        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.CreateSheet")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns an empty Styles element that CreateStyle fills with Style children.
    ''' </summary>
    Private Function CreateStylesSheet() As XmlNode

        Try
            Dim Styles As XmlNode

            Styles = Document.CreateElement("Styles", "urn:schemas-microsoft-com:office:spreadsheet")
            Return Styles

        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.CreateSheet")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Empties Document and writes the XML declaration, the mso-application processing instruction
    ''' and the Workbook root. PrintData must call this first, because it needs the root to exist.
    ''' </summary>
    Private Sub PrintInit()
        Try
            Dim XmlNode As XmlNode
            Dim Workbook As XmlNode
            Dim Attributo As XmlAttribute

            ' Clearing everything lets a repeated GenerateFile start from an empty tree, and
            ' resetting StylesSheet makes CreateStyle build a new Styles node instead of reusing
            ' the one from the earlier tree.
            Document.RemoveAll()
            StylesSheet = Nothing

            ' An empty encoding argument leaves out the encoding attribute, and "yes" sets
            ' standalone.
            XmlNode = Document.CreateXmlDeclaration("1.0", "", "yes")
            Document.AppendChild(XmlNode)

            XmlNode = Document.CreateProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            Document.AppendChild(XmlNode)

            ' The spreadsheet URI is the default namespace of the root. The explicit xmlns
            ' attributes below declare the o, x, ss and html prefixes used by the attribute names
            ' elsewhere.
            Workbook = Document.CreateElement("Workbook", "urn:schemas-microsoft-com:office:spreadsheet")
            Attributo = Document.CreateAttribute("xmlns:o")
            Attributo.Value = "urn:schemas-microsoft-com:office:office"
            Workbook.Attributes.Append(Attributo)

            Attributo = Document.CreateAttribute("xmlns:x")
            Attributo.Value = "urn:schemas-microsoft-com:office:excel"
            Workbook.Attributes.Append(Attributo)

            Attributo = Document.CreateAttribute("xmlns:ss")
            Attributo.Value = "urn:schemas-microsoft-com:office:spreadsheet"
            Workbook.Attributes.Append(Attributo)

            Attributo = Document.CreateAttribute("xmlns:html")
            Attributo.Value = "http://www.w3.org/TR/REC-html40"
            Workbook.Attributes.Append(Attributo)

            Document.AppendChild(Workbook)
        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.PrintInit")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Stili, Dati, Indici and ApplicaStili with sample content: five styles and one sheet
    ''' of 11 rows, each holding a label, its row number and the current date. Column widths, row
    ''' height and orientation are left as they are. Call it before GenerateFile.
    ''' </summary>
    Public Sub RandomData()
        Try
            Dim OggettoRiga() As Object = New Object(1) {}
            Dim Applies As System.Collections.Hashtable = New Hashtable
            Dim Celle As System.Collections.ArrayList = New ArrayList
            Dim NewStyle As StyleSheet
            Dim Border As Border
            Dim IndiceRiga As Integer
            Dim MyRow As ArrayList

            Stili = New ArrayList
            NewStyle = New StyleSheet
            NewStyle.NumberFormat = NumberFormat.ShortDate
            NewStyle.Name = "DateTime"
            Stili.Add(NewStyle)

            NewStyle = New StyleSheet
            NewStyle.Alignment.Enable = True
            NewStyle.Alignment.Horizontal = HorizontalAlign.Right
            NewStyle.Name = "AlignRight"
            Stili.Add(NewStyle)

            NewStyle = New StyleSheet
            NewStyle.Font.Enable = True
            NewStyle.Font.Bold = True
            NewStyle.Font.Color = Drawing.Color.HotPink
            NewStyle.Name = "NewFont"
            Stili.Add(NewStyle)

            NewStyle = New StyleSheet
            NewStyle.BackColor = Drawing.Color.BurlyWood
            NewStyle.Name = "BGBG"
            Stili.Add(NewStyle)

            NewStyle = New StyleSheet
            NewStyle.Borders = New ArrayList
            ' Border is a structure, so each Add stores a boxed copy. Changing the same variable
            ' for the bottom border afterwards does not alter the top border already in the list.
            Border = New Border
            Border.Color = Drawing.Color.Blue
            Border.LineStyle = BorderLineStyle.Dash
            Border.Position = BorderPosition.Top
            Border.Weight = CType(2, Single)
            NewStyle.Borders.Add(Border)

            Border.Color = Drawing.Color.Blue
            Border.LineStyle = BorderLineStyle.Dash
            Border.Position = BorderPosition.Bottom
            Border.Weight = CType(1, Single)
            NewStyle.Borders.Add(Border)
            NewStyle.Name = "BorderH"
            Stili.Add(NewStyle)


            ' 0 To 10 is inclusive, so it makes 11 rows and the date-style keys "0/2" through
            ' "10/2".
            For IndiceRiga = 0 To 10
                MyRow = New ArrayList
                MyRow.Add("Riga " & IndiceRiga)
                MyRow.Add(IndiceRiga)
                MyRow.Add(Today)
                Celle.Add(MyRow)
                Applies.Add(CStr(IndiceRiga) & "/2", NuovaCellProperty("DateTime"))
            Next
            ' Hashtable.Add throws on a duplicate key. These keys use columns 0 and 1, so they
            ' never collide with the column-2 keys added above.
            Applies.Add("0/0", NuovaCellProperty("AlignRight"))
            Applies.Add("4/1", NuovaCellProperty("BorderH"))
            Applies.Add("7/0", NuovaCellProperty("NewFont"))
            Applies.Add("3/1", NuovaCellProperty("BGBG"))

            Dati = New Hashtable
            ' The sheet key has to be identical in Dati, Indici and ApplicaStili for PrintData to
            ' match them up.
            Dati.Add("LUCA", Celle)
            Indici = New ArrayList
            Indici.Add("LUCA")
            ApplicaStili = New Hashtable
            ApplicaStili.Add("LUCA", Applies)
        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.RandomData")
        End Try
    End Sub

    ''' <summary>
    ''' Only the style name is set. Both spans stay 0, so CreateTable writes no merge attributes for
    ''' these cells.
    ''' </summary>
    Private Function NuovaCellProperty(ByVal NomeStile As String) As CellProperty
        Dim Cella As New CellProperty
        Cella.StyleName = NomeStile
        Return Cella
    End Function


    ''' <summary>
    ''' Turns each StyleSheet in Stili into a Style element under the shared Styles node. That
    ''' node is created only on the first call after PrintInit.
    ''' </summary>
    Private Sub CreateStyle()

        Try
            Dim Style As StyleSheet
            Dim StyleSheet As XmlNode
            Dim Style2 As XmlNode
            Dim Attributo As XmlAttribute
            Dim Border As Border
            Dim Bordi As XmlNode
            Dim Bord As XmlNode
            ' Because of this check, calling CreateStyle twice before another PrintInit would add
            ' the styles to the same node again.
            If StylesSheet Is Nothing Then
                StylesSheet = CreateStylesSheet()
            End If
            ' Each entry is unboxed to StyleSheet. Any other type throws InvalidCastException,
            ' which is logged, and the styles that remain are skipped.
            For Each Style In Stili
                StyleSheet = Document.CreateElement("Style", "urn:schemas-microsoft-com:office:spreadsheet")
                Attributo = Document.CreateAttribute("ss:ID", "urn:schemas-microsoft-com:office:spreadsheet")
                ' This ss:ID is what a cell's ss:StyleID refers to. RandomData, for example,
                ' defines "DateTime" and points every column-2 cell at it.
                Attributo.Value = Style.Name
                StyleSheet.Attributes.Append(Attributo)

                ' Only the non-empty parts of a style are written. Each part becomes its own child
                ' element, in a fixed order: NumberFormat, Alignment, Font, Interior, Borders.
                If Style.NumberFormat <> "" Then
                    Style2 = Document.CreateElement("NumberFormat", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo = Document.CreateAttribute("ss:Format", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo.Value = Style.NumberFormat
                    Style2.Attributes.Append(Attributo)
                    StyleSheet.AppendChild(Style2)
                End If

                If Style.Alignment.Enable Then
                    Style2 = Document.CreateElement("Alignment", "urn:schemas-microsoft-com:office:spreadsheet")
                    If Style.Alignment.Horizontal <> "" Then
                        Attributo = Document.CreateAttribute("ss:Horizontal", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = Style.Alignment.Horizontal
                        Style2.Attributes.Append(Attributo)
                    End If
                    If Style.Alignment.Vertical <> "" Then
                        Attributo = Document.CreateAttribute("ss:Vertical", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = Style.Alignment.Vertical
                        Style2.Attributes.Append(Attributo)
                    End If

                    If Style.Alignment.MandaACapo Then
                        Attributo = Document.CreateAttribute("ss:WrapText", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = "1"
                        Style2.Attributes.Append(Attributo)
                    End If
                    StyleSheet.AppendChild(Style2)
                End If

                If Style.Font.Enable Then
                    Style2 = Document.CreateElement("Font", "urn:schemas-microsoft-com:office:spreadsheet")
                    If Style.Font.Bold Then
                        Attributo = Document.CreateAttribute("ss:Bold", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = "1"
                        Style2.Attributes.Append(Attributo)
                    End If
                    If Style.Font.Italic Then
                        Attributo = Document.CreateAttribute("ss:Italic", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = "1"
                        Style2.Attributes.Append(Attributo)
                    End If
                    ' A Color left at its default is Empty, so a font with no colour set writes no
                    ' ss:Color.
                    If Not Style.Font.Color.IsEmpty Then
                        Attributo = Document.CreateAttribute("ss:Color", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = System.Drawing.ColorTranslator.ToHtml(Style.Font.Color)
                        Style2.Attributes.Append(Attributo)
                    End If
                    If Style.Font.Size <> "" Then
                        Attributo = Document.CreateAttribute("ss:Size", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = Style.Font.Size
                        Style2.Attributes.Append(Attributo)
                    End If
                    If Style.Font.Family <> "" Then
                        Attributo = Document.CreateAttribute("ss:FontName", "urn:schemas-microsoft-com:office:spreadsheet")
                        Attributo.Value = Style.Font.Family
                        Style2.Attributes.Append(Attributo)
                    End If
                    StyleSheet.AppendChild(Style2)
                End If

                ' A set BackColor becomes an Interior with a solid pattern. Without ss:Pattern the
                ' colour alone would not fill the cell.
                If Not Style.BackColor.IsEmpty Then
                    Style2 = Document.CreateElement("Interior", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo = Document.CreateAttribute("ss:Color", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo.Value = System.Drawing.ColorTranslator.ToHtml(Style.BackColor)
                    Style2.Attributes.Append(Attributo)
                    Attributo = Document.CreateAttribute("ss:Pattern", "urn:schemas-microsoft-com:office:spreadsheet")
                    Attributo.Value = "Solid"
                    Style2.Attributes.Append(Attributo)
                    StyleSheet.AppendChild(Style2)
                End If

                If Not Style.Borders Is Nothing Then
                    Bordi = Document.CreateElement("Borders", "urn:schemas-microsoft-com:office:spreadsheet")
                    ' Each list entry must unbox to the Border structure. One Border element is
                    ' written per entry, in list order.
                    For Each Border In Style.Borders
                        Bord = Document.CreateElement("Border", "urn:schemas-microsoft-com:office:spreadsheet")
                        If Not Border.Color.IsEmpty Then
                            Attributo = Document.CreateAttribute("ss:Color", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = System.Drawing.ColorTranslator.ToHtml(Border.Color)
                            Bord.Attributes.Append(Attributo)
                        End If
                        If Border.LineStyle <> "" Then
                            Attributo = Document.CreateAttribute("ss:LineStyle", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = Border.LineStyle
                            Bord.Attributes.Append(Attributo)
                        End If
                        If Border.Position <> "" Then
                            Attributo = Document.CreateAttribute("ss:Position", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = Border.Position
                            Bord.Attributes.Append(Attributo)
                        End If
                        ' The default weight of 0 is skipped, as is anything from 3.5 up.
                        ' RandomData's weights of 2 and 1 pass and are written as "2" and "1".
                        If Border.Weight > 0 And Border.Weight < 3.5 Then
                            Attributo = Document.CreateAttribute("ss:Weight", "urn:schemas-microsoft-com:office:spreadsheet")
                            Attributo.Value = Border.Weight.ToString
                            Bord.Attributes.Append(Attributo)
                        End If
                        Bordi.AppendChild(Bord)
                    Next
                    StyleSheet.AppendChild(Bordi)
                End If

                ' Each finished Style is added to the shared Styles node, which PrintData attaches
                ' to the root.
                StylesSheet.AppendChild(StyleSheet)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "ExcelMaker.CreateStyle")
        End Try
    End Sub


#End Region
End Class
