''' <summary>
''' Wraps the header, body and footer tables in one outer table and puts the body in a panel that
''' the client script scrolls. Body is required; header and footer are optional.
''' </summary>
Public Class ScrollTable
    Inherits System.Web.UI.Control

    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    Public Property Header() As System.Web.UI.WebControls.Table
        Get
            Return HeaderTable
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Table)
            HeaderTable = value
        End Set
    End Property

    Public Property Body() As System.Web.UI.WebControls.Table
        Get
            Return BodyTable
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Table)
            BodyTable = value
        End Set
    End Property

    Public Property Footer() As System.Web.UI.WebControls.Table
        Get
            Return FooterTable
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Table)
            FooterTable = value
        End Set
    End Property

    Private HeaderTable As System.Web.UI.WebControls.Table
    Private BodyTable As System.Web.UI.WebControls.Table
    Private FooterTable As System.Web.UI.WebControls.Table
    Private HeightScroll As Integer
    Private IDPadre As String
    Private IDContainerScroll As String
    Public ConsideraAltezzaCompleta As Boolean
    Private IFWindow As Boolean
    Private LarghezzaWindow As Integer
    Private HeaderAllineato As Boolean
    Private FooterAllineato As Boolean

    ''' <summary>
    ''' With the defaults, IFWindow is false and both header and footer get the scrollbar-width
    ''' filler cell.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IDPadreValue As String, ByVal IDContainerScrollValue As String, ByVal HeightScrollValue As Integer, Optional ByVal IFWindowValue As Boolean = False, Optional ByVal LarghezzaWindowValue As Integer = 0, Optional ByVal FooterAllineatoValue As Boolean = True, Optional ByVal HeaderAllineatoValue As Boolean = True)
        MyBase.New()

        'Il ScrollTable contiene una griglia (per forza(!)) che permette di suddividere un ParWin in sottoparti: Intestazione, Dati e Footer
        '            Nella parte centrale sono contenuti solo i dati, i dati possono essere manipolati con lo Scroll del ScrollTable.
        '            E' il ScrollTable che determina la misura delle 3 parti.
        '            Il posizionamento da HTML della griglia, o di una sua parte, non è ininfluente.

        'Con ScrollTable.Header = MiaGrigliaIntestazione.Table, la parte superiore dello schermo non scorre e non viene toccata durante lo Scroll
        'Con ScrollTable.Body = MiaGrigliaDati.Table, la parte centrale dello schermo scorre e immetto le mie informazioni, non ho limiti legati alla dimensione di questa grigilia.
        'Con ScrollTable.Footer = MiaGrigliaFooter.Table, la parte inferiore dello schermo scorre e immetto le mie informazioni, non ha limiti legati alla dimensione di questa grigilia.

        'Il ScrollTable DEVE contenere una Body, ma Header e/o Footer possono anche non essere presenti

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            HeightScroll = HeightScrollValue
            IDPadre = IDPadreValue
            IDContainerScroll = IDContainerScrollValue
            IFWindow = IFWindowValue
            LarghezzaWindow = LarghezzaWindowValue
            HeaderAllineato = HeaderAllineatoValue
            FooterAllineato = FooterAllineatoValue
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub ScrollTable_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Dim ScrollTableMain As New System.Web.UI.WebControls.Table
            ScrollTableMain.Width = New System.Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
            ScrollTableMain.CellPadding = 0
            ScrollTableMain.CellSpacing = 0
            ScrollTableMain.CssClass = "TableGenericaGrigia"
            ' The client script looks this ID up with an IDPadre & "_" prefix, so IDPadre must be
            ' the prefix the naming container gives its children.
            ScrollTableMain.ID = IDContainerScroll & "_Complete"
            ' Header and HeaderTable read the same field; the header row exists only when a table
            ' was assigned.
            If Not (Header Is Nothing OrElse HeaderTable Is Nothing) Then
                Dim RowHeader As New System.Web.UI.WebControls.TableRow
                RowHeader.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                Dim HeaderCell As New System.Web.UI.WebControls.TableCell
                HeaderCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
                HeaderCell.Width = New System.Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
                HeaderCell.ID = IDContainerScroll & "_HeaderScrollCell"
                HeaderCell.Controls.Add(HeaderTable)

                ' When aligned, a second cell as wide as --scrlW (17px if the variable is unset)
                ' sits above the body's scrollbar. This keeps header columns under the same widths
                ' as the body columns.
                If HeaderAllineato Then
                    RowHeader.Cells.Add(HeaderCell)
                    ' HeaderCell is reused: after the real cell is added, the variable points to
                    ' the filler. So the Add below adds the filler when aligned, or the single
                    ' two-column cell when not.
                    HeaderCell = New Web.UI.WebControls.TableCell
                    HeaderCell.Text = "&nbsp;"
                    HeaderCell.Style.Item("width") = "var(--scrlW, 17px)"
                    HeaderCell.Attributes.Add("class", "ScrollCell")
                Else
                    'Se la griglia non viene allineata l'unica cella deve estendersi per tutta la larghezza
                    HeaderCell.ColumnSpan = 2
                End If

                RowHeader.Cells.Add(HeaderCell)

                ScrollTableMain.Rows.Add(RowHeader)
            End If

            'Riga con il corpo della pagina
            If Body Is Nothing OrElse BodyTable Is Nothing Then
                ' Caught below. ScrollTableMain is never added, so a missing body renders nothing,
                ' not even a header already built.
                Throw New Exception("er_bodytale_is_nothing")
            End If

            Dim RowBody As New System.Web.UI.WebControls.TableRow
            Dim BodyCell As New System.Web.UI.WebControls.TableCell
            ' Spans both columns, matching the header and footer rows, which always take two
            ' column widths.
            BodyCell.ColumnSpan = 2
            BodyCell.Width = New System.Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)

            'Container del corpo dello Scroll
            Dim ContainerBodyScroll As New System.Web.UI.WebControls.Panel
            ContainerBodyScroll.ID = IDContainerScroll
            ' ConsideraAltezzaCompleta is a public field and must be set before PreRender to have
            ' effect.
            If ConsideraAltezzaCompleta Then
                'Se utilizzo il 100% d'altezza del browser io non ho più header e footer
                RowBody.Height = New Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
                ContainerBodyScroll.Height = New Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
            End If
            ContainerBodyScroll.Attributes.Add("class", "ContainerScrollable")
            ContainerBodyScroll.Controls.Add(BodyTable)
            BodyCell.Controls.Add(ContainerBodyScroll)
            RowBody.Cells.Add(BodyCell)

            ScrollTableMain.Rows.Add(RowBody)
            'Fine Riga con il corpo della pagina

            'Riga Footer
            If Not (Footer Is Nothing OrElse FooterTable Is Nothing) Then
                Dim RowFooter As New System.Web.UI.WebControls.TableRow
                Dim FooterCell As New System.Web.UI.WebControls.TableCell
                FooterCell.Width = New System.Web.UI.WebControls.Unit(100, Web.UI.WebControls.UnitType.Percentage)
                FooterCell.Controls.Add(FooterTable)
                FooterCell.ID = IDContainerScroll & "_FooterScrollCell"

                If FooterAllineato Then
                    RowFooter.Cells.Add(FooterCell)
                    FooterCell = New Web.UI.WebControls.TableCell
                    FooterCell.Text = "&nbsp;"
                    FooterCell.Style.Item("width") = "var(--scrlW, 17px)"
                    FooterCell.Attributes.Add("class", "ScrollCell")
                Else
                    FooterCell.ColumnSpan = 2
                End If

                RowFooter.Cells.Add(FooterCell)

                ScrollTableMain.Rows.Add(RowFooter)
            End If

            Me.Controls.Add(ScrollTableMain)

            'JScript Per Effetto Scroll
            Dim ScrollTag As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            If ConsideraAltezzaCompleta Then
                ' In full-height mode the script targets the whole outer table, otherwise only the
                ' body panel. IFWindow is lowercased because VB gives "True"/"False" while the
                ' script needs true/false; HeightScroll 300 is passed as '300'.
                ScrollTag.InnerHtml = "ScrollaContainer('" & IDPadre & "_" & IDContainerScroll & "_Complete','" & HeightScroll & "', " & IFWindow.ToString.ToLower & ");"
            Else
                ScrollTag.InnerHtml = "ScrollaContainer('" & IDPadre & "_" & IDContainerScroll & "','" & HeightScroll & "', " & IFWindow.ToString.ToLower & ");"
            End If
            Me.Controls.Add(ScrollTag)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

End Class
