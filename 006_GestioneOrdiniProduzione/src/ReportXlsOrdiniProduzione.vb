' Builds a one-sheet Excel report of production orders, filtered by order date, department,
' production line and order status, and returns the path of the written file, or an empty string
' on failure. GeneraReport opens an ODBC connection from the login's company connection string. It
' then has GeneraExcel fill a row list (Righe) and a cell-style table (Cella) through
' GeneraExcel_Header and GeneraExcel_Body. The shared counter ContaRighe, passed by reference,
' gives every cell its "row/column" key in Cella, so each written row must advance it exactly
' once. The StyleName strings placed in Cella refer to the styles built by GeneraExcel_CreaStile,
' and the ExcelMaker instance receives rows, styles, cell styles and column widths before
' GenerateFile writes the .xls file.
Imports System.Data.Odbc
Imports TelnoVan
Imports ExcelMaker

Public Class ReportXlsOrdiniProduzione
    ''' <summary>
    ''' Supplies the company connection string (DBAziendaString) and the user name (Utente) that
    ''' GeneraReport, GeneraExcel and GeneraExcel_CreaStile pass to the error log.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor; it provides the output folder path, the error log and
    ''' the code-to-description lookups used while writing body rows.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Read only by GeneraExcel_Body, for the keys LINEEAUTORIZZATETUTTE and LINEEAUTORIZZATE,
    ''' which restrict the production lines the query may return.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)

    ''' <summary>
    ''' Stores the login and the two dictionaries, and creates the Utility helper from the same
    ''' login value.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        ListaFunzioni = ListaFunzioniValue
    End Sub

    ''' <summary>
    ''' Returns the full path of the generated file, or an empty string when any step fails, so
    ''' callers must test for an empty result rather than catch an exception. DataInizio and
    ''' DataFine are integers compared directly with DATAORDINE, which the body reads as yyyyMMdd,
    ''' and both bounds are inclusive. Reparto, LineaProduzione (comma-separated codes) and
    ''' StatoOrdine narrow the query only when they are not blank.
    ''' </summary>
    Function GeneraReport(ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Reparto As String, ByVal LineaProduzione As String, ByVal StatoOrdine As String) As String
        ' Declared outside the Try so that the Finally block can reach it and close it on every
        ' path.
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            Dim Righe As ArrayList
            Dim Cella As Hashtable
            Dim ContaRighe As Integer

            DBData.ConnectionString = Login.DBAziendaString
            ' The connection stays open for the whole build, because the body runs its query and
            ' every description lookup through it.
            DBData.Open()

            ' The name carries only the current day, so two runs on the same day produce the same
            ' path.
            Dim NomeFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "OrdiniProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"

            Righe = New ArrayList
            Cella = New Hashtable
            ' Row numbering starts at 0, so with no title rows the header lands on row 0 and the
            ' first order on row 1; GeneraExcel advances this counter through ByRef.
            ContaRighe = 0

            'DataTable 
            GeneraExcel(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione, StatoOrdine)

            'Creo il file excel
            Dim ExcelClass As New ExcelMaker.ExcelMaker()

            'Creo Datacollection
            Dim DataCollection As Hashtable = New Hashtable
            ' The key OrdiniProd is used in DataCollection, ApplyStyleCollection and
            ' IndexCollection, and it pairs the row list with the cell-style table Cella, so all
            ' three must carry the same string.
            DataCollection.Add("OrdiniProd", Righe)

            'Creo apply stile
            Dim ApplyStyleCollection As Hashtable = New Hashtable
            ApplyStyleCollection.Add("OrdiniProd", Cella)

            Dim IndexCollection As New ArrayList
            IndexCollection.Add("OrdiniProd")

            ExcelClass.Orientamento = 1
            ' If building the styles fails, GeneraExcel_CreaStile logs the error and returns
            ' Nothing, and that Nothing is what gets assigned here.
            ExcelClass.StyleCollection = GeneraExcel_CreaStile()
            ExcelClass.DataCollection = DataCollection
            ExcelClass.IndexCollection = IndexCollection
            ExcelClass.ApplyStyleCollection = ApplyStyleCollection

            'Creo l'elenco delle larghezze colonne
            Dim WidthColonne As New ArrayList
            ' One width per column, in the order of the 25 header cells: index 0 department code,
            ' 1 its description, 3 line description, 4 ANNO, 5 SET, 9 product, 10 product
            ' description, 12 warehouse description; the others are 60. Adding or removing a
            ' column in the header and body needs a matching entry here.
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(150)
            WidthColonne.Add(40)
            WidthColonne.Add(20)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(150)
            WidthColonne.Add(60)
            WidthColonne.Add(150)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(60)

            ExcelClass.WidthColonne = WidthColonne
            ' Called only after every collection and the width list have been set; an exception
            ' from it reaches the Catch below, so the method returns an empty string.
            ExcelClass.GenerateFile(NomeFile)

            ' Closed here before returning; the Finally check then skips a second Close, because
            ' the state is already Closed.
            DBData.Close()
            Return NomeFile
        Catch ex As Exception
            ' Every failure ends here, including those rethrown by GeneraExcel and
            ' GeneraExcel_Body: it is logged under the current user and reaches the caller only as
            ' an empty path.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs after both the Return in the Try and the Return in the Catch, so a connection
            ' left open by a failure part-way through is still closed.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The header must be written before the body. ContaRighe is passed ByRef so the body rows
    ''' start where the header ended. Errors here are logged and passed on, so GeneraReport
    ''' writes no file.
    ''' </summary>
    Private Sub GeneraExcel(ByRef DBData As Odbc.OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Reparto As String, ByVal LineaProduzione As String, ByVal StatoOrdine As String)
        Try
            'Non genero l'intestazione

            'Genero l'intestazione
            GeneraExcel_Header(Righe, Cella, ContaRighe)

            'Ciclo i dati
            GeneraExcel_Body(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione, StatoOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Throw with no argument rethrows the same exception with its stack trace, so the
            ' failure is logged here and then again by GeneraReport.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the four named styles that cells point to through StyleName: StyleIntestazione for
    ''' title rows, StyleHeader for column titles, Style for text and dates, and DecimalStyle for
    ''' times and quantities. Each Name value must match the StyleName strings set by the row
    ''' builders.
    ''' </summary>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            Dim StyleCollection As New ArrayList
            Dim CurStyle As ExcelMaker.ExcelMaker.StyleSheet

            'Creo stile intestazione
            CurStyle = Nothing
            ' Assigning Nothing before each style resets CurStyle, so the BackColor and Font.Size
            ' set for the header style do not carry into the styles built after it.
            CurStyle.Font.Color = Drawing.Color.Black
            CurStyle.Font.Family = "Arial Unicode MS"
            CurStyle.Font.Bold = True
            CurStyle.Font.Enable = True
            CurStyle.Name = "StyleIntestazione"
            StyleCollection.Add(CurStyle)

            'Creo stile header
            CurStyle = Nothing
            CurStyle.Font.Color = Drawing.Color.Black
            CurStyle.Font.Family = "Arial Unicode MS"
            CurStyle.Font.Bold = True
            CurStyle.Font.Enable = True
            ' Only the header style gets a background colour and a font size of 6; the other
            ' styles leave both at their defaults.
            CurStyle.BackColor = Drawing.Color.LightGray
            CurStyle.Name = "StyleHeader"
            CurStyle.Font.Size = 6
            StyleCollection.Add(CurStyle)

            'Creo stile body
            CurStyle = Nothing
            CurStyle.Font.Color = Drawing.Color.Black
            CurStyle.Font.Family = "Arial Unicode MS"
            CurStyle.Font.Bold = False
            CurStyle.Font.Enable = True
            CurStyle.Name = "Style"
            StyleCollection.Add(CurStyle)

            'Creo stile Decimale
            CurStyle = Nothing
            ' The Standard number format applies only to cells given DecimalStyle, which the body
            ' uses for the time and quantity columns.
            CurStyle.NumberFormat = "Standard"
            CurStyle.Font.Color = Drawing.Color.Black
            CurStyle.Font.Family = "Arial Unicode MS"
            CurStyle.Font.Bold = False
            CurStyle.Font.Enable = True
            CurStyle.Name = "DecimalStyle"
            StyleCollection.Add(CurStyle)

            Return StyleCollection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the caller receives Nothing instead of a list, after the error is logged
            ' under the current user.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds two one-cell rows, a title text and a blank spacer, both with StyleIntestazione, and
    ''' advances ContaRighe by 2. Calling it before GeneraExcel_Header would move the header to row
    ''' 2 and push every order row down by two.
    ''' </summary>
    Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonne As Integer = 0
            Dim CurrRow As ArrayList
            Dim CurStyle As ExcelMaker.ExcelMaker.CellProperty

            CurrRow = New ArrayList
            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleIntestazione"
            CurrRow.Add("Rilevazioni produzione")
            ' Keys in Cella are "row/column" strings, and Hashtable.Add throws on a key that is
            ' already present, so each cell key may be added only once.
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            Righe.Add(CurrRow)
            ContaRighe = ContaRighe + 1

            CurrRow = New ArrayList
            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleIntestazione"
            CurrRow.Add(" ")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            Righe.Add(CurrRow)
            ContaRighe = ContaRighe + 1
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the single column-title row, 25 cells all with StyleHeader, and advances ContaRighe
    ''' by one. The order of these titles must match the order in which GeneraExcel_Body adds values
    ''' and the widths listed in GeneraReport. An error here is logged under the fixed name PWNET
    ''' and not rethrown, so the body still runs after it.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonne As Integer = 0
            Dim CurrRow As ArrayList

            Dim CurStyle As ExcelMaker.ExcelMaker.CellProperty

            CurrRow = New ArrayList
            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("REPARTO")
            ' With ContaRighe at 0, the keys run from 0/0 for REPARTO to 0/24 for QTA' RESIDUA.
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DESCRIZIONE REPARTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DESCRIZIONE LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            ' ANNO and SET head the body's ANNO and SETTIMANA values, which come right after the
            ' line columns, as in the query's sort order.
            CurrRow.Add("ANNO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("SET")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("N. ORDINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. ORDINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. CONSEGNA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1


            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DESCRIZIONE PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("MAGAZZINO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DESCRIZIONE MAGAZZINO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. INIZIO PREVISTA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. FINE PREVISTA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("TEMPO PREVISTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. INIZIO EFFETTIVA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("DT. FINE EFFETTIVA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("TEMPO EFFETTIVO")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' ORDINE")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' PROGRAMMATA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' PRODOTTA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' SCARTI")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' VERSATA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            CurStyle = Nothing
            CurStyle.CellSpan = 0
            CurStyle.RowSpan = 0
            CurStyle.StyleName = "StyleHeader"
            CurrRow.Add("QTA' RESIDUA")
            Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
            ContaColonne = ContaColonne + 1

            ' The row is added only after all its cells are keyed, and ContaRighe then moves on,
            ' so the first order row uses row 1.
            Righe.Add(CurrRow)
            ContaRighe = ContaRighe + 1
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the filtered query on production orders and appends one 25-cell row per result, in the
    ''' same column order as GeneraExcel_Header, advancing ContaRighe once per row. Text and date
    ''' cells use Style; numeric time and quantity cells use DecimalStyle.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Reparto As String, ByVal LineaProduzione As String, ByVal StatoOrdine As String)
        Try
            Dim CurReader As IDataReader
            Dim CurTable As DataTable
            Dim CurAdapter As Odbc.OdbcDataAdapter
            Dim StrSQL As String
            Dim ContaColonne As Integer
            Dim CurrRow As ArrayList
            Dim CurStyle As ExcelMaker.ExcelMaker.CellProperty
            Dim Parametri As New List(Of String)

            ' Only rows whose STATO is the empty literal are read; the two integer date bounds are
            ' written into the text directly, and both are inclusive.
            StrSQL = "SELECT * FROM dt_ordprz WHERE STATO=''"
            StrSQL = StrSQL & " AND DATAORDINE>=" & DataInizio
            StrSQL = StrSQL & " AND DATAORDINE<=" & DataFine

            ' String.Concat with an empty string turns Nothing into an empty string, so a missing
            ' argument is treated like a blank one and adds no filter.
            If String.Concat(Reparto, "").Trim <> "" Then
                StrSQL += " AND REPARTO=?"
                Parametri.Add(Reparto)
            End If

            ' LINEEAUTORIZZATETUTTE set to true lifts the line restriction. Boolean.Parse
            ' throws on anything but "True" or "False" (any case), and the body catch then
            ' passes that on, so no file is written. Without either key the query is
            ' limited to orders with an empty line code.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                ' Each comma-separated code becomes one ? placeholder: for example "L1,L2" gives
                ' IN(?,?) and two parameters. Codes are not trimmed, so a space after a comma
                ' stays part of the code.
                Dim LineeAutorizzate As String() = ListaFunzioni("LINEEAUTORIZZATE").ToString.Split(","c)
                StrSQL += " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeAutorizzate.Length)) & ")"
                Parametri.AddRange(LineeAutorizzate)
            Else
                StrSQL += " AND LINEAPRODUZIONE=''"
            End If

            ' This IN list is joined with AND to any authorized list, so only codes present in
            ' both are returned: authorized "A,B" with requested "B,C" yields only line B.
            If String.Concat(LineaProduzione, "").Trim <> "" Then
                Dim LineeRichieste As String() = LineaProduzione.Split(","c)
                StrSQL += " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeRichieste.Length)) & ")"
                Parametri.AddRange(LineeRichieste)
            End If

            ' Z keeps every order not in state F; Y also drops state C; any other non-blank value
            ' must match STATOORDINE exactly; a blank value applies no state filter. The
            ' comparison uses the trimmed value, but the parameter sent is StatoOrdine as given.
            If String.Concat(StatoOrdine, "").Trim = "Z" Then
                'Tutti gli Aperti
                StrSQL += " AND STATOORDINE<>'F'"
            ElseIf String.Concat(StatoOrdine, "").Trim = "Y" Then
                StrSQL += " AND (STATOORDINE<>'F' AND STATOORDINE<>'C')"
            ElseIf String.Concat(StatoOrdine, "").Trim <> "" Then
                StrSQL += " AND STATOORDINE=?"
                Parametri.Add(StatoOrdine)
            End If

            ' Rows come grouped by department, then line, ANNO and SETTIMANA, and finally by
            ' requested delivery date and order number.
            StrSQL += " ORDER BY REPARTO,LINEAPRODUZIONE,ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE"

            CurAdapter = New Odbc.OdbcDataAdapter(StrSQL, DBData)
            ' ODBC placeholders are positional, so parameters must be added in the order their ?
            ' marks appear in the text: department, authorized lines, requested lines, then state.
            ' Parametri was filled in exactly that order.
            For Each Valore As String In Parametri
                CurAdapter.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            CurTable = New DataTable
            CurAdapter.Fill(CurTable)
            ' The reader walks the DataTable already loaded in memory by Fill, not the connection,
            ' so DBData stays free for the GetCodeValue lookups made inside the loop.
            CurReader = CurTable.CreateDataReader

            While CurReader.Read()
                ' Column numbering restarts at 0 for each row while ContaRighe keeps rising, so
                ' keys stay unique: the first order fills 1/0 through 1/24.
                ContaColonne = 0
                CurrRow = New ArrayList

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("REPARTO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                ' The description is looked up only when the code is not blank, and the trailing &
                ' "" turns a Nothing result into an empty string; the line and warehouse columns
                ' below follow the same pattern with their own tables.
                If (CurReader("REPARTO") & "").trim <> "" Then
                    CurrRow.Add(Utility.GetCodeValue(DBData, "an_prz_reparti", CurReader("REPARTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    CurrRow.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("LINEAPRODUZIONE"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If (CurReader("LINEAPRODUZIONE") & "").trim <> "" Then
                    CurrRow.Add(Utility.GetCodeValue(DBData, "an_prz_linee", CurReader("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    CurrRow.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("ANNO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("SETTIMANA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("NUMEROORDINE"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                ' A zero date stays as the number 0 in the cell; any other value is read as
                ' yyyyMMdd and written as dd/MM/yyyy text. A value that does not fit that pattern
                ' makes ParseExact throw, which ends the body, so no file is written.
                If CurReader("DATAORDINE") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATAORDINE"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If CurReader("DATACONSEGNARICHIESTA") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("CODICEPRODOTTO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                ' The product description comes trimmed from DESCPROD in the same result row, with
                ' no lookup.
                If (CurReader("DESCPROD") & "").trim <> "" Then
                    CurrRow.Add((CurReader("DESCPROD") & "").trim)
                Else
                    CurrRow.Add("")
                End If
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                CurrRow.Add(CurReader("MAGAZZINO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If (CurReader("MAGAZZINO") & "").trim <> "" Then
                    CurrRow.Add(Utility.GetCodeValue(DBData, "an_magazzini", CurReader("MAGAZZINO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    CurrRow.Add("")
                End If
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1


                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If CurReader("DATAINIZIOPRODPREVISTA") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATAINIZIOPRODPREVISTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If CurReader("DATAFINEPRODPREVISTA") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATAFINEPRODPREVISTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                ' Time and quantity columns use DecimalStyle, the only style built with the
                ' Standard number format.
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("TEMPOTOTALEPREVISTO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If CurReader("DATAINIZIOPRODEFFETTIVA") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATAINIZIOPRODEFFETTIVA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "Style"

                If CurReader("DATAFINEPRODEFFETTIVA") <> 0 Then
                    CurrRow.Add(DateTime.ParseExact(CurReader("DATAFINEPRODEFFETTIVA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("TOTALEORE"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("QUANTITA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("QUANTITAPROGRAMMATA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("QUANTITAPRODOTTA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("QUANTITASCARTI"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                CurrRow.Add(CurReader("QUANTITAVERSATA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                CurStyle = Nothing
                CurStyle.CellSpan = 0
                CurStyle.RowSpan = 0
                CurStyle.StyleName = "DecimalStyle"

                ' For any order not in state F, the remaining quantity is QUANTITA minus
                ' QUANTITAVERSATA: for example 100 and 40 give 60. Orders in state F show 0.
                If (CurReader("STATOORDINE") & "").trim <> "F" Then
                    CurrRow.Add(Decimal.Parse(CurReader("QUANTITA") - CurReader("QUANTITAVERSATA")))
                Else
                    CurrRow.Add(0)
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, CurStyle)
                ContaColonne = ContaColonne + 1

                Righe.Add(CurrRow)
                ' Advancing the counter after each row keeps the next row's cell keys distinct
                ' from this one's.
                ContaRighe = ContaRighe + 1
            End While

            CurReader.Close()
        Catch ex As Exception
            ' An exception stops the loop and is passed on, so no partial file is written.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub
End Class
