Imports System.Data.Odbc
Imports ExcelMaker

Public Class ReportXlsEfficienzeProduzione
    ''' <summary>
    ''' Login supplies the connection string, company code and user name used for logging; Utility
    ''' is built from it in the constructor.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function flags read as strings; GeneraExcel_Body checks the LINEEAUTORIZZATETUTTE and
    ''' LINEEAUTORIZZATE entries to limit which production lines appear.
    ''' </summary>
    Dim ListaFunzioni As Dictionary(Of String, String)
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, LanguageValue As Dictionary(Of String, String), ListaFunzioniValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        ListaFunzioni = ListaFunzioniValue
    End Sub
    ''' <summary>
    ''' DataInizio and DataFine are compared directly against the DATA column, which the body parses
    ''' as yyyyMMdd, so they are expected as integers in that form. Utility.IsDate decides whether
    ''' each bound is applied at all. Returns the full file path, or "" if an exception reaches this
    ''' method.
    ''' </summary>
    Public Function GeneraReport(DataInizio As Integer, DataFine As Integer, Reparto As String, LineaProduzione As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The name carries only today's date, so two runs on the same day produce the same
            ' file path.
            Dim XlsName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "EfficProd_" & Date.Now.ToString("yyyyMMdd") & ".xls"

            Dim Righe As New ArrayList
            Dim Cella As New Hashtable
            Dim ContaRighe As Integer = 0
            ' Errors inside GeneraExcel are logged there and not rethrown, so execution continues
            ' here and a file is still generated with whatever rows were added before the failure.
            GeneraExcel(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione)

            Dim myExcel As New ExcelMaker.ExcelMaker
            ' The key "RilevProd" links the row data, the cell-style map and the index list; all
            ' three must use the same string for ExcelMaker to match them as one sheet.
            Dim htRighe As New Hashtable
            htRighe.Add("RilevProd", Righe)
            Dim htApplyCell As New Hashtable
            htApplyCell.Add("RilevProd", Cella)

            Dim Index As New ArrayList
            Index.Add("RilevProd")

            myExcel.Orientamento = ExcelMaker.ExcelMaker.ValoreOrientamento.Landscape
            ' GeneraExcel_CreaStile returns Nothing if building the styles fails, and that value
            ' is passed on to ExcelMaker unchanged.
            myExcel.StyleCollection = GeneraExcel_CreaStile()
            myExcel.DataCollection = htRighe
            myExcel.IndexCollection = Index
            myExcel.ApplyStyleCollection = htApplyCell

            ' There are eleven widths, one for each header column in order: 60 for the code, date
            ' and numeric columns and 100 for the four description columns. Adding or removing a
            ' column means changing this list too.
            Dim ArrColumnsWidth As New ArrayList
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(100)
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(100)
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(100)
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(100)
            ArrColumnsWidth.Add(60)
            ArrColumnsWidth.Add(60)

            myExcel.WidthColonne = ArrColumnsWidth
            myExcel.GenerateFile(XlsName)
            ' The connection is closed here on success; the Finally block closes it only if it is
            ' still open, which covers the exception path without closing twice.
            DBData.Close()
            Return XlsName
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The header must be written before the body. With ContaRighe starting at 0, the header takes
    ''' row 0, body cells get keys from "1/0" upward, and the Cella keys stay aligned with the
    ''' positions in Righe.
    ''' </summary>
    Private Sub GeneraExcel(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, DataInizio As Integer, DataFine As Integer, Reparto As String, LineaProduzione As String)
        Try
            GeneraExcel_Header(Righe, Cella, ContaRighe)
            GeneraExcel_Body(DBData, Righe, Cella, ContaRighe, DataInizio, DataFine, Reparto, LineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the four named styles that cells refer to through CellProperty.StyleName. A name used
    ''' by a cell must match one defined here exactly. DecimalStyle adds the "Standard" number
    ''' format and is used by the two numeric columns.
    ''' </summary>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            Dim myStyleColl As New ArrayList
            Dim stIntestazione As New ExcelMaker.ExcelMaker.StyleSheet
            stIntestazione.Font.Color = Drawing.Color.Black
            stIntestazione.Font.Family = "Arial Unicode MS"
            stIntestazione.Font.Bold = True
            stIntestazione.Font.Enable = True
            stIntestazione.Name = "StyleIntestazione"
            myStyleColl.Add(stIntestazione)
            Dim stHeader As New ExcelMaker.ExcelMaker.StyleSheet
            stHeader.Font.Color = Drawing.Color.Black
            stHeader.Font.Family = "Arial Unicode MS"
            stHeader.Font.Bold = True
            stHeader.Font.Enable = True
            stHeader.Font.Size = 6
            stHeader.BackColor = Drawing.Color.LightGray
            stHeader.Name = "StyleHeader"
            myStyleColl.Add(stHeader)
            Dim stStyle As New ExcelMaker.ExcelMaker.StyleSheet
            stStyle.Font.Color = Drawing.Color.Black
            stStyle.Font.Family = "Arial Unicode MS"
            stStyle.Font.Bold = False
            stStyle.Font.Enable = True
            stStyle.Name = "Style"
            myStyleColl.Add(stStyle)
            Dim DecimalStyle As New ExcelMaker.ExcelMaker.StyleSheet
            DecimalStyle.NumberFormat = "Standard"
            DecimalStyle.Font.Color = Drawing.Color.Black
            DecimalStyle.Font.Family = "Arial Unicode MS"
            DecimalStyle.Font.Bold = False
            DecimalStyle.Font.Enable = True
            DecimalStyle.Name = "DecimalStyle"
            myStyleColl.Add(DecimalStyle)

            Return myStyleColl
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes a title row and a blank row, advancing ContaRighe by two. GenerateReport's path calls
    ''' GeneraExcel_Header directly instead of this method.
    ''' </summary>
    Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim nColonna As Integer = 0
            Dim row As New ArrayList

            Dim CellProperty As New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleIntestazione"

            row.Add("Efficienze produzione")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            Righe.Add(row)
            ContaRighe += 1

            row = New ArrayList
            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleIntestazione"

            row.Add(" ")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            Righe.Add(row)
            ContaRighe += 1

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Writes one row of eleven column titles and registers a StyleHeader CellProperty for each.
    ''' With ContaRighe at 0 the keys run "0/0" to "0/10". Hashtable.Add throws on a duplicate key,
    ''' so writing this row twice at the same ContaRighe would fail; the exception is logged and the
    ''' row is not added.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            Dim nColonna As Integer = 0
            Dim row As New ArrayList

            ' A new CellProperty is created for every cell, so each Cella entry holds its own
            ' object.
            Dim CellProperty As New ExcelMaker.ExcelMaker.CellProperty

            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("REPARTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("DESCRIZIONE REPARTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty

            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("LINEA P.")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty

            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("DESCRIZIONE LINEA P.")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("IMPIANTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("DESCRIZIONE IMPIANTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty

            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("DATA")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("PRODOTTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("DESCRIZIONE PRODOTTO")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("NUMERO PERSONE")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            CellProperty = New ExcelMaker.ExcelMaker.CellProperty
            CellProperty.CellSpan = 0
            CellProperty.RowSpan = 0
            CellProperty.StyleName = "StyleHeader"
            row.Add("EFFICIENZA")
            Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
            nColonna += 1

            Righe.Add(row)
            ContaRighe += 1
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Turns a comma-separated value list into one "?" placeholder per item and appends each item
    ''' to Parametri in the same order. For example, "A,B,C" returns "?,?,?" and adds A, B and C.
    ''' Items are not trimmed, so "A, B" passes " B" with its leading space. An empty string still
    ''' yields one "?" bound to "".
    ''' </summary>
    Private Function ParametriLista(Valori As String, Parametri As List(Of String)) As String
        Dim Segnaposti As New List(Of String)
        For Each Valore As String In Valori.Split(","c)
            Segnaposti.Add("?")
            Parametri.Add(Valore)
        Next
        Return String.Join(",", Segnaposti)
    End Function
    ''' <summary>
    ''' Builds the query with positional ODBC "?" placeholders. Every clause that adds a "?" must
    ''' add its value to Parametri at the same point, because values are bound purely by list order.
    ''' </summary>
    Private Sub GeneraExcel_Body(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, DataInizio As Integer, DataFine As Integer, Reparto As String, LineaProduzione As String)
        Try
            Dim Parametri As New List(Of String)
            ' Rows with an empty or NULL DITTA are included alongside rows for the login company.
            ' Only rows with an empty or NULL STATO are read.
            Dim SQL As String = "SELECT * FROM st_effprz WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO='' OR STATO IS NULL)"
            ' Concatenating with "" turns a Nothing company code into an empty string before it is
            ' bound.
            Parametri.Add(Login.Azienda & "")
            If (Reparto & "").Trim <> "" Then
                SQL &= " AND REPARTO=?"
                Parametri.Add(Reparto)
            End If
            ' Boolean.Parse accepts only "True"/"False" text, ignoring case and surrounding
            ' spaces. Any other value throws, and the outer Catch then logs it and no body rows
            ' are produced.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                ' vede tutto, non filtra
            Else
                ' vede solo le linee autorizzate
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                    ' The authorized lines come from the ListaFunzioni entry and go through
                    ' ParametriLista, so each line code becomes its own bound parameter.
                    SQL &= " AND LINEAPRODUZIONE IN(" & ParametriLista(ListaFunzioni("LINEEAUTORIZZATE").ToString, Parametri) & ")"
                Else
                    ' Without an authorized-lines entry, only rows whose LINEAPRODUZIONE is an
                    ' empty string match.
                    SQL &= " AND LINEAPRODUZIONE=''"
                End If
            End If
            ' The caller's line filter is ANDed with the authorization filter. For example, with
            ' authorized lines "L1,L2" and a request for "L2,L3", only L2 rows are returned.
            If (LineaProduzione & "").Trim <> "" Then SQL &= " AND LINEAPRODUZIONE IN(" & ParametriLista(LineaProduzione, Parametri) & ")"
            ' The date bounds are appended as integer literals rather than as parameters, so they
            ' add no entries to Parametri.
            If Utility.IsDate(DataInizio) Then SQL &= " AND DATA>=" & DataInizio
            If Utility.IsDate(DataFine) Then SQL &= " AND DATA<=" & DataFine
            SQL &= " ORDER BY DATA,CODICEPRODOTTO"
            ' Parameters are added in list order. The name "?" does not matter; ODBC binds them by
            ' position.
            Dim cmd As New OdbcDataAdapter(SQL, DBData)
            For Each Valore As String In Parametri
                cmd.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            ' All rows are loaded into a DataTable before reading. The connection is therefore no
            ' longer tied up by an open reader when GetCodeValue uses it for each description
            ' lookup in the loop.
            Dim Tabella As New DataTable
            cmd.Fill(Tabella)
            Dim RecordSet As IDataReader = Tabella.CreateDataReader

            Do While RecordSet.Read()
                ' Each record produces eleven cells in the same order as the header, with keys
                ' from "ContaRighe/0" to "ContaRighe/10".
                Dim nColonna As Integer = 0
                Dim row As New ArrayList

                Dim CellProperty As New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                row.Add(RecordSet("REPARTO"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                ' A description is looked up only when the code is not blank; otherwise the cell
                ' gets an empty string and no lookup query runs.
                If (RecordSet("REPARTO") & "").Trim <> "" Then
                    row.Add(Utility.GetCodeValue(DBData, "an_prz_reparti", RecordSet("REPARTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    row.Add("")
                End If
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                row.Add(RecordSet("LINEAPRODUZIONE"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                If (RecordSet("LINEAPRODUZIONE") & "").Trim <> "" Then
                    row.Add(Utility.GetCodeValue(DBData, "an_prz_linee", RecordSet("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    row.Add("")
                End If
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                row.Add(RecordSet("CENTRODILAVORO"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                If (RecordSet("CENTRODILAVORO") & "").Trim <> "" Then
                    row.Add(Utility.GetCodeValue(DBData, "an_prz_impianti", RecordSet("CENTRODILAVORO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    row.Add("")
                End If
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                ' DATA is read as yyyyMMdd text and shown as dd/MM/yyyy. A value not in that form
                ' throws, which ends the loop; rows already added stay in Righe.
                row.Add(Date.ParseExact(RecordSet("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                row.Add(RecordSet("CODICEPRODOTTO"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "Style"
                If (RecordSet("CODICEPRODOTTO") & "").Trim <> "" Then
                    row.Add(Utility.GetCodeValue(DBData, "an_prod", RecordSet("CODICEPRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                Else
                    row.Add("")
                End If
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                ' The two numeric columns use DecimalStyle so their values get the "Standard"
                ' number format.
                CellProperty.StyleName = "DecimalStyle"
                row.Add(RecordSet("NUMEROPERSONE"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                CellProperty = New ExcelMaker.ExcelMaker.CellProperty
                CellProperty.CellSpan = 0
                CellProperty.RowSpan = 0
                CellProperty.StyleName = "DecimalStyle"
                row.Add(RecordSet("EFFICIENZA"))
                Cella.Add(ContaRighe & "/" & nColonna, CellProperty)
                nColonna += 1

                Righe.Add(row)
                ' The counter advances once per row so the next record's Cella keys match its
                ' position in Righe.
                ContaRighe += 1
            Loop
            RecordSet.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
