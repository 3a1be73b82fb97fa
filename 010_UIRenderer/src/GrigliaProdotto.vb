' Renders a product's quantity-entry grid as two ASP.NET tables, a column-header table and a body
' table, assigned to a ScrollTable. The overload that takes only the ScrollTable opens its own
' ODBC connection and transaction, delegates to the overload that accepts them, and commits only
' on success. That overload loads the grid definition, then builds the header (one label cell per
' column) and the body (one label cell per row plus the input cells). Every builder logs its
' exception and returns Nothing, which the caller turns into False. Each editable cell carries
' client script that keeps a hidden field of "X-Y_qty$" entries, the same layout parsed from
' CoordinateCompilate.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports ControlliGrafici
Imports PWKernel

Public Class GrigliaProdotto
    Inherits UIElement

    Public Sub New(ByVal _Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal _ContainerID As String)
        MyBase.New(_Login, _ContainerID)
    End Sub


    ''' <summary>
    ''' Wraps the work in a private connection and transaction. A False from the inner overload is
    ''' turned into an exception so the catch path rolls back and logs it a second time with this
    ''' message.
    ''' </summary>
    Public Function StampaGrigliaInserimento(ByRef ScrollTable As ControlliGrafici.ScrollTable, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal CoordinateCompilate As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is begun before any read so the grid lookup and both value lookups
            ' in the body builder run inside it.
            DBDataTran = DBData.BeginTransaction

            If Not StampaGrigliaInserimento(DBData, DBDataTran, ScrollTable, Prodotto, CoordinateCompilate) Then
                Throw New Exception("er_StampaGrigliaInserimento")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed; this covers the exception path.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the connection and transaction; nothing here commits or closes them. On
    ''' failure ScrollTable.Header may already have been replaced before False is returned.
    ''' </summary>
    Public Function StampaGrigliaInserimento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef ScrollTable As ControlliGrafici.ScrollTable, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal CoordinateCompilate As String) As Boolean
        Try
            Dim FL As New PWKernel.FunzioniProdotti(Login)
            Dim GL As PWKernel.FunzioniGriglia.Griglia = FL.RecuperaGriglia(DBData, DBDataTran, Prodotto.Codice, Prodotto.CodiceGriglia)

            ' A missing or blank grid code is treated as "grid not found".
            If (GL.Codice Is Nothing OrElse GL.Codice.Trim = "") Then
                Throw New System.Exception("er_RecuperaGriglia")
            End If

            ScrollTable.Header = StampaGrigliaInserimento_Header(GL)
            ScrollTable.Body = StampaGrigliaInserimento_Dati(DBData, DBDataTran, GL, Prodotto, CoordinateCompilate)

            ' Builders signal failure by returning Nothing rather than throwing.
            If ScrollTable.Header Is Nothing OrElse ScrollTable.Body Is Nothing Then
                Throw New System.Exception("er_StampaGrigliaInserimento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one row of Colonne+1 grey 80x50 cells plus a trailing borderless cell. Cell 0 is the
    ''' blank corner above the row labels, and cells 1..Colonne get a label table, so Colonne=3
    ''' gives 5 cells.
    ''' </summary>
    Private Function StampaGrigliaInserimento_Header(ByVal Griglia As PWKernel.FunzioniGriglia.Griglia) As Table
        Try
            Dim Tab As New Table
            Tab.CssClass = "Griglia"
            Tab.CellSpacing = 0
            Tab.CellPadding = 0

            Dim TR As New TableRow
            Dim TD As TableCell
            Dim StrTemp As String = ""

            For NumColonna = 0 To Griglia.Colonne
                TD = New TableCell
                TD.Width = Unit.Pixel(80)
                TD.Height = Unit.Pixel(50)
                TD.CssClass = "Grigia"
                TD.HorizontalAlign = HorizontalAlign.Center
                TD.VerticalAlign = VerticalAlign.Top
                If NumColonna > 0 Then TD.Controls.Add(StampaGrigliaInserimento_Header_Cella(Griglia, NumColonna))
                TR.Cells.Add(TD)
            Next
            TD = New TableCell
            TD.Height = Unit.Pixel(50)
            TD.CssClass = "CellaNoGriglia"
            TR.Cells.Add(TD)
            Tab.Rows.Add(TR)

            Return Tab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Two-row layout: a spacer row, then the label. Interior columns (1 &lt; NumColonna &lt;
    ''' Colonne) get two extra 18px spacers and a label spanning 3, while the first and last columns
    ''' span 2.
    ''' </summary>
    Private Function StampaGrigliaInserimento_Header_Cella(ByVal Griglia As PWKernel.FunzioniGriglia.Griglia, ByVal NumColonna As Integer) As Table
        Try
            Dim Tab As New Table
            Tab.Width = Unit.Percentage(100)
            Tab.CellPadding = 0
            Tab.CellSpacing = 0


            Dim TR As New TableRow
            Dim TD As TableCell
            Dim StrTemp As String = ""

            If NumColonna > 1 AndAlso NumColonna < Griglia.Colonne Then
                TD = New TableCell
                TD.CssClass = "CellaNoGriglia"
                TD.Width = Unit.Pixel(18)
                TD.Height = Unit.Pixel(18)
                TR.Cells.Add(TD)
                TD = New TableCell
                TD.CssClass = "CellaNoGriglia"
                TD.Width = Unit.Pixel(18)
                TD.Height = Unit.Pixel(18)
                TR.Cells.Add(TD)
            End If
            TD = New TableCell
            TD.CssClass = "CellaNoGriglia"
            TD.Height = Unit.Pixel(18)
            TD.HorizontalAlign = HorizontalAlign.Right
            TR.Cells.Add(TD)
            Tab.Rows.Add(TR)

            TR = New TableRow
            TD = New TableCell
            TD.CssClass = "CellaNoGriglia"
            TD.HorizontalAlign = HorizontalAlign.Center
            If NumColonna > 1 AndAlso NumColonna < Griglia.Colonne Then TD.ColumnSpan = 3 Else TD.ColumnSpan = 2
            Dim Lbl As New Label
            Lbl.CssClass = "LabelBlue"
            ' Column labels are comma-separated and zero-based, hence NumColonna-1: with "S,M,L"
            ' column 2 shows "M". Fewer labels than columns throws, and the method returns
            ' Nothing.
            If NumColonna = 0 Then Lbl.Text = "&nbsp;" Else Lbl.Text = Griglia.ElencoValoriColonne.Split(","c)(NumColonna - 1)
            TD.Controls.Add(Lbl)
            TR.Cells.Add(TD)
            Tab.Rows.Add(TR)

            Return Tab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Body rows map grid coordinates to cells. Key "X-Y" uses X = zero-based data column and Y =
    ''' row.
    ''' </summary>
    Private Function StampaGrigliaInserimento_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Griglia As PWKernel.FunzioniGriglia.Griglia, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal CoordinateCompilate As String) As Table
        Try
            Dim FL As New PWKernel.FunzioniProdotti(Login)
            ' A truthy HsScritto entry makes a cell editable. In HsStato the value "A" blocks
            ' input and marks the cell red.
            Dim HsScritto As Hashtable = FL.RecuperaValoriGriglia(DBData, DBDataTran, Prodotto.Codice, Prodotto.CodiceGriglia)
            Dim HsStato As Hashtable = FL.RecuperaValoriStatoArticoliGriglia(DBData, DBDataTran, Prodotto.Codice, Prodotto.CodiceGriglia)

            Dim HsCompilati As New Hashtable
            ' Expected input is "$"-separated "X-Y_qty" entries, e.g. "0-1_2$3-0_4$" gives keys
            ' "0-1" and "3-0". The empty piece after a trailing "$" is skipped. A repeated key
            ' makes Hashtable.Add throw, and an entry lacking "-" or "_" throws on indexing.
            ' Either way the whole body returns Nothing.
            If Not (CoordinateCompilate Is Nothing OrElse CoordinateCompilate.Trim = "") Then
                Dim CoordX As String = ""
                Dim CoordY As String = ""
                Dim ValQTA As Double = 0
                Dim NFI As New System.Globalization.NumberFormatInfo
                NFI.CurrencyDecimalSeparator = ","
                For Each CoordinataQta As String In CoordinateCompilate.Split("$"c)
                    If Not CoordinataQta.Trim = "" Then
                        CoordX = CoordinataQta.Split("_"c)(0).Split("-"c)(0).Trim
                        CoordY = CoordinataQta.Split("_"c)(0).Split("-"c)(1).Trim
                        ValQTA = Double.Parse(CoordinataQta.Split("_"c)(1), NFI)

                        HsCompilati.Add(CoordX & "-" & CoordY, ValQTA)
                    End If
                Next
            End If


            Dim Tab As New Table
            Tab.CssClass = "Griglia"
            Tab.CellSpacing = 0
            Tab.CellPadding = 0

            Dim Scriptaculo As New HtmlGenericControl("SCRIPT")

            Dim TD As TableCell
            Dim TB As TextBox = Nothing
            Dim TR As TableRow
            Dim Function0 As String = ""

            ' Column 0 holds the row label, so data column X is NumColonna-1, and the label cell
            ' gets the ID "Cella_-1-Y".
            For NumRiga = 0 To Griglia.Righe - 1
                TR = New TableRow
                For NumColonna = 0 To Griglia.Colonne
                    TD = New TableCell
                    ' The onchange script recolours this cell by looking it up as
                    ' ContainerID_Cella_X-Y.
                    TD.ID = "Cella_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga)
                    TD.Width = Unit.Pixel(80)
                    TD.Height = Unit.Pixel(50)
                    TD.HorizontalAlign = HorizontalAlign.Center
                    If NumColonna = 0 Then
                        TD.CssClass = "Grigia"
                        TD.VerticalAlign = VerticalAlign.Top
                        TD.Controls.Add(StampaGrigliaInserimento_Dati_Cella(Griglia, NumRiga))
                    Else
                        ' Input is created only when the cell is writable and its state is null or
                        ' anything but "A". A key missing from HsScritto gives Nothing, which
                        ' CBool treats as False.
                        If CBool(HsScritto(CStr(NumColonna - 1) & "-" & CStr(NumRiga))) AndAlso (HsStato(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) Is DBNull.Value OrElse CBool(Not (HsStato(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) = "A"))) Then
                            TB = New TextBox
                            TB.ID = CStr(NumColonna - 1) & "-" & CStr(NumRiga)
                            TB.Width = Unit.Percentage(75)
                            TB.CssClass = "InputWhiteRight"
                            TB.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            ' Commas are rewritten to dots on every input event.
                            TB.Attributes.Add("oninput", "$('" & ContainerID & "_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').value = $('" & ContainerID & "_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').value.replace(/,/g, '.');")

                            ' Removes this cell's existing hidden entry, if any, then re-adds it
                            ' only when the new value is positive, so each cell appears at most
                            ' once. The search prepends "$" so "1-1_" cannot match inside "11-1_".
                            ' Because that index is one past the real position, substring(0, idx)
                            ' keeps the preceding "$". Example: "0-0_3$1-2_5$" with cell 1-2 set
                            ' to 0 becomes "0-0_3$", and the cell's class is cleared.
                            Function0 = "if (('$' + $('" & ContainerID & "_HiddenGriglia').value).indexOf('$" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "_') >= 0 ) {"
                            Function0 = Function0 & "$('" & ContainerID & "_HiddenGriglia').value ="
                            Function0 = Function0 & "$('" & ContainerID & "_HiddenGriglia').value.substring(0, ('$' + $('" & ContainerID & "_HiddenGriglia').value).indexOf('$" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "_')) + "
                            Function0 = Function0 & "$('" & ContainerID & "_HiddenGriglia').value.substring("
                            Function0 = Function0 & "$('" & ContainerID & "_HiddenGriglia').value.indexOf('$', ('$' + $('" & ContainerID & "_HiddenGriglia').value).indexOf('$" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "_')) +1"
                            Function0 = Function0 & "); "
                            Function0 = Function0 & "$('" & ContainerID & "_Cella_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').className = '';"
                            Function0 = Function0 & "};"
                            ' Blank, zero or non-numeric values fail the > 0 test and leave the
                            ' cell uncoloured and absent from the hidden field.
                            Function0 = Function0 & "if (encodeURIComponent(+$('" & ContainerID & "_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').value) > 0){"
                            Function0 = Function0 & "$('" & ContainerID & "_HiddenGriglia').value =  $('" & ContainerID & "_HiddenGriglia').value + '" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "_' + encodeURIComponent($('" & ContainerID & "_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').value) + '$';"
                            Function0 = Function0 & "$('" & ContainerID & "_Cella_" & CStr(NumColonna - 1) & "-" & CStr(NumRiga) & "').className = 'Verde';"
                            Function0 = Function0 & "};"

                            TB.Attributes.Add("onchange", Function0)
                            TD.Controls.Add(TB)
                            ' Restores quantities from CoordinateCompilate; zero or missing
                            ' entries leave the box empty.
                            If CBool(HsCompilati(CStr(NumColonna - 1) & "-" & CStr(NumRiga))) Then
                                If HsCompilati(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) > 0 Then
                                    TB.Text = HsCompilati(CStr(NumColonna - 1) & "-" & CStr(NumRiga)).ToString
                                End If
                            End If
                        End If
                        ' State "A" colours the cell red whether or not an input box was created.
                        ' A missing or null state leaves the class as set above.
                        If Not HsStato(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) Is Nothing AndAlso Not HsStato(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) Is DBNull.Value Then
                            If HsStato(CStr(NumColonna - 1) & "-" & CStr(NumRiga)) = "A" Then TD.CssClass = "Rossa"
                        End If
                    End If
                    TR.Cells.Add(TD)
                Next
                Tab.Rows.Add(TR)
            Next

            Scriptaculo = New HtmlGenericControl("SCRIPT")
            Me.Controls.Add(Scriptaculo)

            ' Closing row of Colonne+1 borderless 80px cells that keeps column widths aligned with
            ' the header; every cell except column 0 holds a non-breaking space.
            TR = New TableRow
            For NumColonna = 0 To Griglia.Colonne
                TD = New TableCell
                TD.Width = Unit.Pixel(80)
                TD.HorizontalAlign = HorizontalAlign.Center
                TD.CssClass = "CellaNoGriglia"
                If NumColonna <> 0 Then TD.Text = "&nbsp;"
                TR.Cells.Add(TD)
            Next
            Tab.Rows.Add(TR)

            Return Tab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same two-row layout as the column header cell, but keyed on rows: interior rows (0 &lt;
    ''' NumRiga &lt; Righe-1) get two spacers and a span of 3.
    ''' </summary>
    Private Function StampaGrigliaInserimento_Dati_Cella(ByVal Griglia As PWKernel.FunzioniGriglia.Griglia, ByVal NumRiga As Integer) As Table
        Try
            Dim Tab As New Table
            Tab.Width = Unit.Percentage(100)
            Tab.CellPadding = 0
            Tab.CellSpacing = 0

            Dim TR As New TableRow
            Dim TD As TableCell
            Dim StrTemp As String = ""

            If NumRiga > 0 AndAlso NumRiga < Griglia.Righe - 1 Then
                TD = New TableCell
                TD.CssClass = "CellaNoGriglia"
                TD.Width = Unit.Pixel(18)
                TD.Height = Unit.Pixel(18)
                TR.Cells.Add(TD)
                TD = New TableCell
                TD.CssClass = "CellaNoGriglia"
                TD.Width = Unit.Pixel(18)
                TD.Height = Unit.Pixel(18)
                TR.Cells.Add(TD)
            End If
            TD = New TableCell
            TD.Height = Unit.Pixel(18)
            TD.CssClass = "CellaNoGriglia"
            TD.HorizontalAlign = HorizontalAlign.Right
            TR.Cells.Add(TD)
            Tab.Rows.Add(TR)


            TR = New TableRow
            TD = New TableCell
            TD.CssClass = "CellaNoGriglia"
            TD.HorizontalAlign = HorizontalAlign.Center
            If NumRiga > 0 AndAlso NumRiga < Griglia.Righe - 1 Then TD.ColumnSpan = 3 Else TD.ColumnSpan = 2
            Dim Lbl As New Label
            Lbl.CssClass = "LabelBlue"
            ' Row labels are indexed directly by NumRiga, with no offset, unlike column labels.
            ' Too few labels throws and the method returns Nothing.
            Lbl.Text = Griglia.ElencoValoriRighe.Split(","c)(NumRiga)
            TD.Controls.Add(Lbl)
            TR.Cells.Add(TD)
            Tab.Rows.Add(TR)

            Return Tab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
