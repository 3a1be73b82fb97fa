''' <summary>
''' Builds a production efficiency spreadsheet and returns the path of the written file.
''' GeneraReport opens an ODBC connection using the login's company connection string. GeneraExcel
''' then fills a shared list of rows and a hashtable of per-cell styles: first one header row, then
''' one row per record read from velvoro_st_effprz. Style keys have the form "row/column" and come
''' from a running row counter passed ByRef, so the header and body must add rows in order and share
''' that counter. The rows, the four named styles, the sheet key "RilevProd" and eleven fixed column
''' widths go to ExcelMaker, which writes a date-stamped .xls file; on any error the method logs it
''' and returns "" instead of the path.
''' </summary>
Public Class VELVORO_ReportXlsEfficienzeProduzione
    ''' <summary>
    ''' Login supplies the company connection string, the company code used to filter records, and
    ''' the user name written with errors logged by GeneraReport and GeneraExcel.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan 'OggettoUtility
    Dim Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' ListaFunzioni maps function keys to string values; GeneraExcel_Body reads
    ''' LINEEAUTORIZZATETUTTE and LINEEAUTORIZZATE from it to decide which production lines the
    ''' report may show.
    ''' </summary>
    Dim ListaFunzioni As Generic.Dictionary(Of String, String)
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String))
        Login = LoginValue
        ' Utility is built from the same login and is used by every method for path creation, date
        ' checks, code-to-description lookups and error logging.
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        ListaFunzioni = ListaFunzioniValue
    End Sub
    ''' <summary>
    ''' DataInizio and DataFine are compared directly with the DATA column, which the body parses as
    ''' yyyyMMdd, so the bounds are expected as eight-digit numbers in that form; each bound is
    ''' applied only if Utility.IsDate accepts it. A blank Reparto or LineaProduzione means no
    ''' filter on that field, and LineaProduzione may hold several comma-separated codes.
    ''' </summary>
    Public Function GeneraReport(ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Reparto As String, LineaProduzione As String) As String
        ' The connection is declared outside Try so that Finally can still reach and close it if
        ' Open or any later step fails.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim PathWindows As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "")
            ' The name carries only today's date, so two reports generated on the same day get the
            ' same path.
            Dim Path As String = PathWindows & "EfficProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"
            Dim Righe As New ArrayList
            Dim Cella As New Hashtable
            ' ContaRighe is the index of the next row to be added. It starts at 0, and the header
            ' and body advance it ByRef so that each "row/column" style key matches the row's
            ' position in Righe.
            Dim ContaRighe As Integer = 0
            ' An error while building the body rows is logged and passed on by GeneraExcel, so a
            ' failed query makes this method return "" instead of a header-only file.
            GeneraExcel(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione)
            Dim myExcelMaker As New ExcelMaker.ExcelMaker
            'Excel Maker
            'Inserisco dentro il file excel tutte le informazioni che ho raccolto
            Dim DataCollection_1 As New Hashtable
            ' The same key "RilevProd" is used in DataCollection, ApplyStyleCollection and
            ' IndexCollection, which links this sheet's rows to its cell styles.
            DataCollection_1.Add("RilevProd", Righe)

            Dim ApplyStyleCollection As New Hashtable
            ApplyStyleCollection.Add("RilevProd", Cella)

            'Indexcollection
            Dim IndexCollection As New ArrayList
            IndexCollection.Add("RilevProd")

            myExcelMaker.Orientamento = ExcelMaker.ExcelMaker.ValoreOrientamento.Horizontal
            ' If building the styles fails, GeneraExcel_CreaStile logs the error and returns
            ' Nothing, and that value is assigned here unchanged.
            myExcelMaker.StyleCollection = GeneraExcel_CreaStile()
            myExcelMaker.DataCollection = DataCollection_1
            myExcelMaker.IndexCollection = IndexCollection
            myExcelMaker.ApplyStyleCollection = ApplyStyleCollection

            Dim WidthColonne As New ArrayList
            ' There are eleven widths, one per column in header order: 60 for the code, date and
            ' numeric columns and 100 for the three description columns that follow a code, plus
            ' the product description.
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            WidthColonne.Add(100)
            WidthColonne.Add(60)
            WidthColonne.Add(60)
            myExcelMaker.WidthColonne = WidthColonne


            myExcelMaker.GenerateFile(Path)
            ' The connection is closed here on success; Finally closes it only if it is still
            ' open, which covers every exit through the Catch.
            DBData.Close()
            Return Path
        Catch ex As Exception
            ' Errors rethrown by GeneraExcel and errors from ExcelMaker or path creation all end
            ' here, so the caller only sees "" and must check for it.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs the header and then the body against the same row list, style map and counter. Errors
    ''' are logged with the login user and rethrown, so a body failure is logged once in the body,
    ''' again here, and a third time by GeneraReport.
    ''' </summary>
    Private Sub GeneraExcel(ByRef DBData As Odbc.OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, DataInizio As Integer, DataFine As Integer, Reparto As String, LineaProduzione As String)
        Try

            ' GeneraExcel_Header catches and logs its own errors without rethrowing, so the body
            ' still runs even if the header row is incomplete.
            GeneraExcel_Header(Righe, Cella, ContaRighe)
            GeneraExcel_Body(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Returns four named styles. Their names must match the StyleName strings set on cells:
    ''' StyleHeader for the title row, Style for text body cells, DecimalStyle for the two numeric
    ''' body columns, and StyleIntestazione.
    ''' </summary>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            Dim StyleCollection As New ArrayList
            Dim Sheet As ExcelMaker.ExcelMaker.StyleSheet = Nothing
            'Stile Intestazione
            Sheet = New ExcelMaker.ExcelMaker.StyleSheet
            Sheet.Font.Color = Drawing.Color.Black
            Sheet.Font.Family = "Arial Unicode MS"
            Sheet.Font.Bold = True
            Sheet.Font.Enable = True
            Sheet.Name = "StyleIntestazione"
            StyleCollection.Add(Sheet)

            'Stile Header
            Sheet = New ExcelMaker.ExcelMaker.StyleSheet
            Sheet.Font.Color = Drawing.Color.Black
            Sheet.Font.Family = "Arial Unicode MS"
            Sheet.Font.Bold = True
            Sheet.Font.Enable = True
            ' Only the header style sets a font size and a background colour; the other styles
            ' leave both unset.
            Sheet.Font.Size = 6
            Sheet.BackColor = Drawing.Color.LightGray
            Sheet.Name = "StyleHeader"
            StyleCollection.Add(Sheet)

            'Stile Descrizione
            Sheet = New ExcelMaker.ExcelMaker.StyleSheet
            Sheet.Font.Color = Drawing.Color.Black
            Sheet.Font.Family = "Arial Unicode MS"
            Sheet.Font.Bold = False
            Sheet.Font.Enable = True
            Sheet.Name = "Style"
            StyleCollection.Add(Sheet)


            Sheet = New ExcelMaker.ExcelMaker.StyleSheet
            ' The "Standard" number format reaches the NUMERO PERSONE and EFFICIENZA body cells
            ' through the name DecimalStyle.
            Sheet.NumberFormat = "Standard"
            Sheet.Font.Color = Drawing.Color.Black
            Sheet.Font.Family = "Arial Unicode MS"
            Sheet.Font.Bold = False
            Sheet.Font.Enable = True
            Sheet.Name = "DecimalStyle"
            StyleCollection.Add(Sheet)


            Return StyleCollection

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonne As Integer = 0
            Dim NewRigaArrayExcel As ArrayList

            'C_1
            NewRigaArrayExcel = New ArrayList
            Dim InfoCelleExcel As New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleIntestazione"
            'V_1
            NewRigaArrayExcel.Add("Efficienze produzione")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1


            Righe.Add(NewRigaArrayExcel)
            ContaRighe = ContaRighe + 1

            NewRigaArrayExcel = New ArrayList
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleIntestazione"
            'V_11
            NewRigaArrayExcel.Add(" ")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            Righe.Add(NewRigaArrayExcel)
            ContaRighe = ContaRighe + 1
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Adds a single row of eleven column titles in the same order the body fills its values. Each
    ''' title gets its own CellProperty using StyleHeader, keyed "ContaRighe/c" for c from 0 to 10.
    ''' Entering with ContaRighe at 0 gives keys "0/0" to "0/10" and leaves the counter at 1 for the
    ''' body.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonne As Integer = 0
            Dim NewRigaArrayExcel As ArrayList

            'C_1
            NewRigaArrayExcel = New ArrayList
            Dim InfoCelleExcel As New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_1
            NewRigaArrayExcel.Add("REPARTO")
            ' Hashtable.Add throws on a key that already exists. Keys stay unique only because
            ' ContaColonne rises after each cell and ContaRighe rises after each row.
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_2
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_2
            NewRigaArrayExcel.Add("DESCRIZIONE REPARTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_3
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_3
            NewRigaArrayExcel.Add("LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_4
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_4
            NewRigaArrayExcel.Add("DESCRIZIONE LINEA P.")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_5
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_5
            NewRigaArrayExcel.Add("IMPIANTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_6
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_6
            NewRigaArrayExcel.Add("DESCRIZIONE IMPIANTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_7
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_7
            NewRigaArrayExcel.Add("DATA")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_8
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_8
            NewRigaArrayExcel.Add("PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_9
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_9
            NewRigaArrayExcel.Add("DESCRIZIONE PRODOTTO")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_10
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_10
            NewRigaArrayExcel.Add("NUMERO PERSONE")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1

            'C_11
            InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
            InfoCelleExcel.CellSpan = 0
            InfoCelleExcel.RowSpan = 0
            InfoCelleExcel.StyleName = "StyleHeader"
            'V_11
            NewRigaArrayExcel.Add("EFFICIENZA")
            Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
            ContaColonne = ContaColonne + 1


            ' The row is appended only after all eleven cells and styles are added. The counter
            ' then moves on, so the first body row uses index 1.
            Righe.Add(NewRigaArrayExcel)
            ContaRighe = ContaRighe + 1
        Catch ex As Exception
            ' Errors are logged under the fixed name "PWNET" rather than Login.Utente, and they
            ' are not rethrown.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Adds one row per record of velvoro_st_effprz, in 11 columns matching the header order.
    ''' Parameters are positional, so each "?" appended to SQL must be matched by one entry in
    ''' Parametri, in the same order.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, DataInizio As Integer, DataFine As Integer, Reparto As String, LineaProduzione As String)
        Try
            ' Values are collected here in the same order their "?" markers are appended to SQL,
            ' and are bound in that order after the query text is complete.
            Dim Parametri As New List(Of String)
            ' Keeps records with no company or with the login's company, and only those whose
            ' STATO is empty or null. Appending & "" to Login.Azienda turns Nothing into an empty
            ' string before binding.
            Dim SQL As String = "SELECT * FROM velvoro_st_effprz WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO='' OR STATO IS NULL)"
            Parametri.Add(Login.Azienda & "")
            ' Concatenating with "" lets a Nothing Reparto count as blank, so no department filter
            ' is added and all departments are included.
            If (Reparto & "").Trim <> "" Then
                SQL = SQL & " AND REPARTO=?"
                Parametri.Add(Reparto)
            End If
            ' Boolean.Parse accepts only "True" or "False", ignoring case. Any other value throws,
            ' and the catch below logs it and passes it on, so the report fails.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                'Nessun filtro
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                ' Splitting "L1,L2" gives two codes, which produce "IN(?,?)" and two bound values.
                ' The parts are not trimmed, so "L1, L2" binds " L2" with a leading space.
                Dim LineeAutorizzate() As String = ListaFunzioni("LINEEAUTORIZZATE").ToString.Split(","c)
                SQL = SQL & " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeAutorizzate.Length)) & ")"
                Parametri.AddRange(LineeAutorizzate)
            Else
                ' When neither key exists, only records with an empty LINEAPRODUZIONE pass this
                ' filter.
                SQL = SQL & " AND LINEAPRODUZIONE=''"
            End If

            ' This filter is combined with the authorisation filter using AND. With authorised
            ' lines "A,B" and a chosen line "C", the query returns no rows.
            If (LineaProduzione & "").Trim <> "" Then
                Dim LineeScelte() As String = LineaProduzione.Split(","c)
                SQL = SQL & " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeScelte.Length)) & ")"
                Parametri.AddRange(LineeScelte)
            End If

            ' The date bounds are written into the text as integer literals rather than "?"
            ' markers, so they do not shift the order of the values in Parametri.
            If Utility.IsDate(DataInizio) Then
                SQL = SQL & " AND DATA>=" & DataInizio
            End If
            If Utility.IsDate(DataFine) Then
                SQL = SQL & " AND DATA<=" & DataFine
            End If
            ' Sorting by DATA and then CODICEPRODOTTO sets the order of the body rows in the
            ' sheet.
            SQL = SQL & " ORDER BY DATA,CODICEPRODOTTO"
            Dim DAEfficienze As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(SQL, DBData)
            ' ODBC binds "?" markers by position, so the name "?" passed here plays no part; only
            ' the order of the AddWithValue calls matters.
            For Each Parametro As String In Parametri
                DAEfficienze.SelectCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DTEfficienze As New Data.DataTable
            ' Fill loads every matching row into memory. The connection stays open because each
            ' row below runs further lookups through DBData.
            DAEfficienze.Fill(DTEfficienze)
            ' The reader walks the in-memory DataTable, not the database, so the description
            ' lookups inside the loop can use the same connection while it is being read.
            Dim RowEfficienze As IDataReader = DTEfficienze.CreateDataReader
            Do While RowEfficienze.Read
                Dim ContaColonne As Integer = 0
                Dim NewRigaArrayExcel As ArrayList
                NewRigaArrayExcel = New ArrayList
                Dim InfoCelleExcel As New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_1
                NewRigaArrayExcel.Add(RowEfficienze("REPARTO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_2
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_2
                If (RowEfficienze("REPARTO") & "").trim <> "" Then
                    NewRigaArrayExcel.Add(Utility.GetCodeValue(DBData, "an_prz_reparti", RowEfficienze("REPARTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    NewRigaArrayExcel.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_3
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_3
                NewRigaArrayExcel.Add(RowEfficienze("LINEAPRODUZIONE"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1
                'C_4
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_4
                If (RowEfficienze("LINEAPRODUZIONE") & "").trim <> "" Then
                    ' This is the same lookup as for the department, but against an_prz_linee for
                    ' the line code.
                    NewRigaArrayExcel.Add(Utility.GetCodeValue(DBData, "an_prz_linee", RowEfficienze("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    NewRigaArrayExcel.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_5
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_5
                NewRigaArrayExcel.Add(RowEfficienze("CENTRODILAVORO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_6
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_6
                If (RowEfficienze("CENTRODILAVORO") & "").trim <> "" Then
                    ' The plant description comes from an_prz_impianti, keyed by CENTRODILAVORO.
                    NewRigaArrayExcel.Add(Utility.GetCodeValue(DBData, "an_prz_impianti", RowEfficienze("CENTRODILAVORO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    NewRigaArrayExcel.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_7
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_7
                NewRigaArrayExcel.Add(Date.ParseExact(RowEfficienze("DATA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_8
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_8
                NewRigaArrayExcel.Add(RowEfficienze("CODICEPRODOTTO"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_9
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "Style"
                'V_9
                If (RowEfficienze("CODICEPRODOTTO") & "").trim <> "" Then
                    ' The product description is looked up in an_prod using CODICEPRODOTTO, the
                    ' same field that sets the sort order.
                    NewRigaArrayExcel.Add(Utility.GetCodeValue(DBData, "an_prod", RowEfficienze("CODICEPRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    NewRigaArrayExcel.Add("")
                End If

                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_10
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                ' The two numeric columns use DecimalStyle and keep the raw field values, so any
                ' formatting comes from that style.
                InfoCelleExcel.StyleName = "DecimalStyle"
                'V_10
                NewRigaArrayExcel.Add(RowEfficienze("NUMEROPERSONE"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                'C_11
                InfoCelleExcel = New ExcelMaker.ExcelMaker.CellProperty
                InfoCelleExcel.CellSpan = 0
                InfoCelleExcel.RowSpan = 0
                InfoCelleExcel.StyleName = "DecimalStyle"
                'V_11
                NewRigaArrayExcel.Add(RowEfficienze("EFFICIENZA"))
                Cella.Add(ContaRighe & "/" & ContaColonne, InfoCelleExcel)
                ContaColonne = ContaColonne + 1

                ' The row is appended only after its eleven style keys are added, so the key
                ' "ContaRighe/c" always points at this row.
                Righe.Add(NewRigaArrayExcel)
                ContaRighe = ContaRighe + 1
            Loop
            ' The reader is closed only on success; if the loop throws, control skips to the Catch
            ' without this call.
            RowEfficienze.Close()
        Catch ex As Exception
            ' Errors are logged under "PWNET" and then rethrown to GeneraExcel, so a failed query
            ' or a bad DATA value makes the whole report return "".
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub
End Class
