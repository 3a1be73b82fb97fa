' Builds an Excel report of production readings for a date range, optional department and optional
' production lines, and returns the path of the generated file, or an empty string on failure.
' GeneraReport opens one ODBC connection and passes it to GeneraExcel, which fills a list of rows
' and a table of per-cell style properties through GeneraExcel_Header and then GeneraExcel_Body.
' The body queries the readings joined to their orders and resolves department, line and plant
' descriptions with lookups on that same connection. The row counter is shared by reference across
' these calls, so the header must be written before the body. The styles built by
' GeneraExcel_CreaStile are matched by name to the StyleName given to each cell.
Imports System.Data.Odbc
Imports System.Globalization

Public Class ReportXlsRilevazioniProduzione
    ''' <summary>
    ''' Login data for the session: its DBAziendaString is the connection string and its Utente is
    ''' recorded when an exception is logged.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Function flags for the user. Only the keys LINEEAUTORIZZATETUTTE and LINEEAUTORIZZATE are
    ''' read, both in GeneraExcel_Body, to restrict which production lines reach the report.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Stores the session data and builds the Utility helper from the login. The helper is used for
    ''' the file path, for description lookups and for logging.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String))
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.Language = LanguageValue
        Me.ListaFunzioni = ListaFunzioniValue
    End Sub

    ''' <summary>
    ''' DataInizio and DataFine are integer dates in yyyyMMdd form. A blank Reparto or
    ''' LineaProduzione applies no filter of its own, and LineaProduzione may hold several
    ''' comma-separated codes. The result is the written file path, or "" if any step throws.
    ''' </summary>
    Public Function GeneraReport(ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                 ByVal Reparto As String, ByVal LineaProduzione As String) As String

        Dim DBData As New OdbcConnection
        Try

            ' One connection serves the whole report: the main query and every description lookup
            ' in the row loop use it.
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' The name depends only on the current day, so two reports built on the same day get
            ' the same path.
            Dim NomeFile As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "RilevProd_" & Date.Now.ToString("yyyyMMdd") & ".xls"

            ' ExcelData collects one ArrayList per sheet row. StyleCella maps "row/column" keys to
            ' cell properties. ContaRighe is the next free row index, starting at 0 for the
            ' header.
            Dim ExcelData As New ArrayList
            Dim StyleCella As New Hashtable
            Dim ContaRighe As Integer = 0

            ' GeneraExcel logs and rethrows its exceptions, so a failed query ends in the Catch
            ' below and no file path is returned.
            Call GeneraExcel(DBData, ExcelData, StyleCella, ContaRighe, _
                             DataInizio, DataFine, Reparto, LineaProduzione)

            Dim xls As New ExcelMaker.ExcelMaker
            Dim DataCollection As New Hashtable
            Dim ApplyStyleCollection As New Hashtable

            ' The same key "RilevProd" ties the rows, the cell styles and the sheet index list
            ' together. All three must use it for the sheet to be built.
            DataCollection.Add("RilevProd", ExcelData)
            ApplyStyleCollection.Add("RilevProd", StyleCella)

            Dim kList As New ArrayList
            kList.Add("RilevProd")

            xls.Orientamento = ExcelMaker.ExcelMaker.ValoreOrientamento.L
            ' If GeneraExcel_CreaStile fails it logs the error and returns Nothing, so no styles
            ' are available for the names that the cells refer to.
            xls.StyleCollection = GeneraExcel_CreaStile()
            xls.DataCollection = DataCollection
            xls.IndexCollection = kList
            xls.ApplyStyleCollection = ApplyStyleCollection
            ' Widths are listed in column order from the first column: the code and date columns
            ' get 60, and the fourth, fifth and seventh columns get 100.
            Dim WidthColonne As New ArrayList
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            xls.WidthColonne = WidthColonne

            xls.GenerateFile(NomeFile)


            ' Closes on the success path. The Finally below covers every exit, including a throw
            ' from GenerateFile.
            DBData.Close()

            Return NomeFile

        Catch ex As Exception
            ' Every failure, whether in the query, date parsing, flag parsing or file writing,
            ' ends here. Callers can detect it only by the empty return value.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Closing only when not already closed avoids a second Close after the explicit one on
            ' the success path.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' The header goes first because it takes row 0 and advances ContaRighe to 1, and the body
    ''' numbers its cell keys from there. The collections and the counter are passed ByRef, so both
    ''' helpers write into the caller's objects.
    ''' </summary>
    Private Sub GeneraExcel(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, _
                            ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Reparto As String, ByVal LineaProduzione As String)
        Try

            Call Me.GeneraExcel_Header(Righe, Cella, ContaRighe)
            Call Me.GeneraExcel_Body(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Builds the named styles the cells refer to: StyleIntestazione, StyleHeader, Style and
    ''' DecimalStyle. Each name must match a StyleName set on a CellProperty, or that cell has no
    ''' matching style.
    ''' </summary>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            Dim StyleCollection As New ArrayList
            Dim crs As ExcelMaker.ExcelMaker.StyleSheet

            crs = New ExcelMaker.ExcelMaker.StyleSheet
            crs.Font.Color = Drawing.Color.Black
            crs.Font.Family = "Arial Unicode MS"
            crs.Font.Bold = True
            crs.Font.Enable = True
            crs.Name = "StyleIntestazione"
            StyleCollection.Add(crs)

            crs = New ExcelMaker.ExcelMaker.StyleSheet
            crs.Font.Color = Drawing.Color.Black
            crs.Font.Family = "Arial Unicode MS"
            crs.Font.Bold = True
            crs.Font.Enable = True
            ' The column header style uses a small font size of 6 and a light gray background to
            ' set it apart from the data rows.
            crs.Font.Size = 6
            crs.BackColor = Drawing.Color.LightGray
            crs.Name = "StyleHeader"
            StyleCollection.Add(crs)

            crs = New ExcelMaker.ExcelMaker.StyleSheet
            crs.Font.Color = Drawing.Color.Black
            crs.Font.Family = "Arial Unicode MS"
            crs.Font.Bold = False
            crs.Font.Enable = True
            crs.Name = "Style"
            StyleCollection.Add(crs)

            crs = New ExcelMaker.ExcelMaker.StyleSheet
            ' The only style with a number format, used by the body for quantities, times, counts
            ' and weight.
            crs.NumberFormat = "Standard"
            crs.Font.Color = Drawing.Color.Black
            crs.Font.Family = "Arial Unicode MS"
            crs.Font.Bold = False
            crs.Font.Enable = True
            crs.Name = "DecimalStyle"
            StyleCollection.Add(crs)

            Return StyleCollection

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Report Excell"


    ''' <summary>
    ''' Writes a title row and a blank row, each with one cell in StyleIntestazione, and advances
    ''' the shared row counter by two.
    ''' </summary>
    Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonne As Integer = 0

            'Intestazione
            Dim Riga As ArrayList = New ArrayList
            Dim PropertyCella As ExcelMaker.ExcelMaker.CellProperty
            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleIntestazione"
            Riga.Add("Rilevazioni produzione")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1
            Righe.Add(Riga)

            ContaRighe += 1

            Riga = New ArrayList
            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleIntestazione"
            Riga.Add(" ")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1
            Righe.Add(Riga)

            ContaRighe += 1

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the single column header row. The column order here must match the order in which
    ''' GeneraExcel_Body adds values, because cells are matched by position only.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try

            ' The column index restarts at 0 for each row and together with ContaRighe forms the
            ' style key, so the first header cell is "0/0".
            Dim ContaColonne As Integer = 0
            Dim Riga As ArrayList = New ArrayList
            Dim PropertyCella As ExcelMaker.ExcelMaker.CellProperty

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("REPARTO")
            ' Hashtable.Add throws on a duplicate key. Keys stay unique because the column index
            ' grows within a row and the row index grows between rows.
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DESCRIZIONE REPARTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DESCRIZIONE LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("IMPIANTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DESCRIZIONE IMPIANTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DATA-ORA INIZIO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DATA-ORA FINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("N. ORDINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("DESCRIZIONE PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("QTA' ORDINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("TEMPO PREVISTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("QTA' PRODOTTA")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("QTA' CONTROLLATA")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("QTA' SCARTI")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("QTA' NON RECUPERATI")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("TOT. ORE")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("TOT. PAUSA")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("N. DIPENDENTI")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            Riga.Add("N. MACCHINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1

            PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
            PropertyCella.CellSpan = 0
            PropertyCella.RowSpan = 0
            PropertyCella.StyleName = "StyleHeader"
            ' The last header column, with key "0/21" when the header starts at row 0, so each row
            ' has 22 cells.
            Riga.Add("PESO")
            Cella.Add(ContaRighe & "/" & ContaColonne, PropertyCella)
            ContaColonne += 1


            Righe.Add(Riga)

            ' Advancing the shared counter makes the first data row use keys "1/0", "1/1" and so
            ' on.
            ContaRighe += 1

        Catch ex As Exception
            ' An error here is logged and not rethrown, so GeneraExcel goes on to the body.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Runs one parameterised query for the readings in range and turns each result row into a
    ''' sheet row of 22 values with matching style entries. Lookups on DBData provide the
    ''' department, line and plant descriptions.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, _
                                 ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                 ByVal Reparto As String, ByVal LineaProduzione As String)

        Try
            Dim Parametri As New List(Of String)
            ' The inner join on CHIAVEORDINE = CHIAVE supplies the order number, ordered quantity,
            ' planned time and product description. Readings with no matching order are left out.
            Dim SQLString As String = "SELECT dt_ordprz_ril.REPARTO,dt_ordprz_ril.LINEAPRODUZIONE,dt_ordprz_ril.CENTRODILAVORO, "
            SQLString += "dt_ordprz_ril.DATAORAINIZIO,dt_ordprz_ril.DATAORAFINE,dt_ordprz.NUMEROORDINE,dt_ordprz_ril.CODICEPRODOTTO,"
            SQLString += "dt_ordprz.QUANTITA AS QUANTITAORDINE,dt_ordprz.TEMPOTOTALEPREVISTO AS TEMPOTOTALEPREVISTOORDINE, "
            SQLString += "dt_ordprz_ril.QUANTITA, dt_ordprz_ril.QUANTITACONTROLLATA,"
            SQLString += "dt_ordprz_ril.TOTALEORE, dt_ordprz_ril.TOTOREPAUSAOR,"
            SQLString += "dt_ordprz_ril.NUMDIPENDENTI,dt_ordprz_ril.NUMEROMACCHINE,dt_ordprz_ril.TOTALEDIFETTOSITA,dt_ordprz_ril.TOTALENONRECUPERATI,dt_ordprz.DESCPROD,dt_ordprz_ril.PESO"
            SQLString += " from dt_ordprz_ril inner join dt_ordprz "
            SQLString += " ON dt_ordprz_ril.CHIAVEORDINE=dt_ordprz.CHIAVE "

            ' ParseExact requires an eight-digit yyyyMMdd value. Any other integer throws, is
            ' logged by the Catch below, and the report is not generated.
            Dim myDateTimeFormat As DateTimeFormatInfo = New DateTimeFormatInfo()
            Dim myDateTime As Date = Date.ParseExact(DataInizio.ToString, "yyyyMMdd", myDateTimeFormat)
            ' The start day becomes midnight in invariant culture, so the literal keeps the
            ' yyyy-MM-dd form whatever the server's locale.
            Dim myDateTimeString As String = myDateTime.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture)
            SQLString += " WHERE dt_ordprz_ril.DATAORAINIZIO>='" & myDateTimeString & "' "
            myDateTime = Date.ParseExact(DataFine.ToString, "yyyyMMdd", myDateTimeFormat)
            ' The end day is widened to 23:59:59, so both days are included in full. A reading
            ' must start on or after the first day and end by the last day, so runs that cross
            ' either edge are left out.
            myDateTimeString = myDateTime.ToString("yyyy-MM-dd 23:59:59", System.Globalization.CultureInfo.InvariantCulture)
            SQLString += " AND dt_ordprz_ril.DATAORAFINE<='" & myDateTimeString & "' "
            ' Null start and end times are excluded here, so Date.Parse in the row loop always
            ' receives a value.
            SQLString += " AND dt_ordprz_ril.DATAORAINIZIO IS NOT NULL"
            SQLString += " AND dt_ordprz_ril.DATAORAFINE  IS NOT NULL"
            ' String.Concat turns a Nothing argument into "" before Trim, and a blank department
            ' adds no condition.
            If String.Concat(Reparto, "").Trim <> "" Then
                SQLString += " AND dt_ordprz_ril.REPARTO=?"
                Parametri.Add(Reparto)
            End If

            ' Lines are restricted unless LINEEAUTORIZZATETUTTE is present and parses as True.
            ' Boolean.Parse throws on any text other than True/False, and the report is then not
            ' generated.
            If Not ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") OrElse Not Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                    ' The list is split on commas and each item is used as it stands, without
                    ' trimming, as one parameter value.
                    Dim LineeAutorizzate() As String = ListaFunzioni("LINEEAUTORIZZATE").ToString.Split(","c)
                    ' One "?" is generated per code. For example, "A,B" produces IN(?,?) and adds
                    ' A and B as parameters.
                    SQLString += " AND dt_ordprz_ril.LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeAutorizzate.Length)) & ")"
                    Parametri.AddRange(LineeAutorizzate)
                Else
                    ' Without an authorised list, only readings whose line code is empty can
                    ' match.
                    SQLString += " AND dt_ordprz_ril.LINEAPRODUZIONE=''"
                End If
            End If

            ' This filter is added with AND to the authorised-lines filter, so the result is their
            ' intersection. With authorised "A,B" and requested "B,C", the parameters are A,B,B,C
            ' and only line B appears.
            If String.Concat(LineaProduzione, "").Trim <> "" Then
                Dim Linee() As String = LineaProduzione.Split(","c)
                SQLString += " AND dt_ordprz_ril.LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", Linee.Length)) & ")"
                Parametri.AddRange(Linee)
            End If


            ' Rows come out by start time and then product code, and the sheet keeps this order.
            SQLString += " order by dt_ordprz_ril.DATAORAINIZIO,dt_ordprz_ril.CODICEPRODOTTO"


            Dim Command As OdbcDataAdapter
            Command = New OdbcDataAdapter(SQLString, DBData)
            ' ODBC markers are positional, so parameters must be added in the order the markers
            ' appear: department, then authorised lines, then requested lines, which is the order
            ' Parametri was filled.
            For Each Valore As String In Parametri
                Command.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next

            Dim DataTable As New DataTable
            ' All rows are loaded into memory first, so the reader below does not hold the
            ' connection open while GetCodeValue runs its lookups on DBData.
            Command.Fill(DataTable)

            Dim Reader As IDataReader
            Reader = DataTable.CreateDataReader
            Do While Reader.Read
                ' Each result row starts a new sheet row with column index 0, keyed on the current
                ' ContaRighe.
                Dim ContaColonne As Integer = 0
                Dim Riga As ArrayList = New ArrayList
                Dim PropertyCella As ExcelMaker.ExcelMaker.CellProperty

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                ' Raw field values are added as they come, so a null field reaches the sheet as
                ' DBNull.
                Riga.Add(Reader.Item("REPARTO"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                ' Concatenating with "" turns a null field into text before Trim. An empty code
                ' skips the lookup and leaves the description cell blank.
                If (Reader.Item("REPARTO") & "").trim <> "" Then
                    ' Looks up DESCRIPTION by CODICE in an_prz_reparti on the same connection. The
                    ' trailing & "" keeps a Nothing result as an empty string.
                    Riga.Add(Utility.GetCodeValue(DBData, "an_prz_reparti", Reader.Item("REPARTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    Riga.Add("")
                End If
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                Riga.Add(Reader.Item("LINEAPRODUZIONE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                If (Reader.Item("LINEAPRODUZIONE") & "").trim <> "" Then
                    ' The same lookup pattern as for the department, against an_prz_linee.
                    Riga.Add(Utility.GetCodeValue(DBData, "an_prz_linee", Reader.Item("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    Riga.Add("")
                End If
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1


                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                Riga.Add(Reader.Item("CENTRODILAVORO"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                If (Reader.Item("CENTRODILAVORO") & "").trim <> "" Then
                    ' The plant description comes from an_prz_impianti, keyed by the reading's
                    ' CENTRODILAVORO.
                    Riga.Add(Utility.GetCodeValue(DBData, "an_prz_impianti", Reader.Item("CENTRODILAVORO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    Riga.Add("")
                End If
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                ' The timestamp is parsed and written as dd/MM/yyyy HH:mm text, so the cell holds
                ' a string rather than a date value.
                Riga.Add(Date.Parse(Reader.Item("DATAORAINIZIO")).ToString("dd/MM/yyyy HH:mm"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                Riga.Add(Date.Parse(Reader.Item("DATAORAFINE")).ToString("dd/MM/yyyy HH:mm"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1


                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                Riga.Add(Reader.Item("NUMEROORDINE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                Riga.Add(Reader.Item("CODICEPRODOTTO"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "Style"
                If (Reader.Item("DESCPROD") & "").trim <> "" Then
                    ' The product description is trimmed. A null or blank description becomes "".
                    Riga.Add((Reader.Item("DESCPROD") & "").trim)
                Else
                    Riga.Add("")
                End If
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1


                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                ' From here to the end of the row, every numeric field uses DecimalStyle, the
                ' style with the "Standard" number format.
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("QUANTITAORDINE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                ' Filled from the order's TEMPOTOTALEPREVISTO through its alias, under the TEMPO
                ' PREVISTO header.
                Riga.Add(Reader.Item("TEMPOTOTALEPREVISTOORDINE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1


                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                ' QUANTITA is the reading's quantity, shown under QTA' PRODOTTA. The order
                ' quantity uses the QUANTITAORDINE alias instead.
                Riga.Add(Reader.Item("QUANTITA"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("QUANTITACONTROLLATA"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1


                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                ' TOTALEDIFETTOSITA fills the QTA' SCARTI column, and TOTALENONRECUPERATI below
                ' fills QTA' NON RECUPERATI.
                Riga.Add(Reader.Item("TOTALEDIFETTOSITA"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("TOTALENONRECUPERATI"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("TOTALEORE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                ' TOTOREPAUSAOR fills the TOT. PAUSA column, which follows TOT. ORE.
                Riga.Add(Reader.Item("TOTOREPAUSAOR"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("NUMDIPENDENTI"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("NUMEROMACCHINE"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                PropertyCella = New ExcelMaker.ExcelMaker.CellProperty
                PropertyCella.CellSpan = 0
                PropertyCella.RowSpan = 0
                PropertyCella.StyleName = "DecimalStyle"
                Riga.Add(Reader.Item("PESO"))
                Cella.Add(String.Concat(ContaRighe, "/", ContaColonne), PropertyCella)
                ContaColonne += 1

                ' The row is added after all 22 cells, and the counter then moves on so the next
                ' row's keys do not collide.
                Righe.Add(Riga)

                ContaRighe += 1
            Loop
            ' Closes the in-memory reader once every row has been written. The DataTable stays in
            ' scope until the method returns.
            Reader.Close()
        Catch ex As Exception
            ' The exception is logged and passed on, so no partial report is generated.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

#End Region


End Class
