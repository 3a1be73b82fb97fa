Imports System.Web.UI

''' <summary>
''' Mobile tile whose DIV is built in the constructor but joins this control's children only at
''' PreRender. Anything passed to AggiungiControllo before then renders inside the tile, after the
''' icons and text.
''' </summary>
Public Class Icon_Mobile_Produzione
    Inherits Control

#Region "Attributes"
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    '------------------------
    Private Controllo As HtmlControls.HtmlGenericControl
#End Region

#Region "Constructors"
    'Costruttore di default
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal Text As String, ByVal JavaScript As String, ByVal Icon As String, ByVal Icon2 As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            'Creazione del div contenitore
            Controllo = New HtmlControls.HtmlGenericControl("DIV")
            Controllo.Attributes.Add("Class", "MobileIcon")

            'Inserisce l'icona se enabled
            If (Icon & "").Trim <> "" Then
                Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
                ' Icon is appended to the class list, so it must be CSS class names separated by
                ' spaces.
                IconDiv.Attributes.Add("Class", "Icon " & Icon)
                IconDiv.InnerHtml = "&nbsp;"
                Controllo.Controls.Add(IconDiv)
            End If

            'Inserisce il testo
            Dim TextDiv As New HtmlControls.HtmlGenericControl("DIV")
            TextDiv.Attributes.Add("Class", "TextProduzione")
            ' The trailing &nbsp; keeps the text DIV from being empty when Text is blank.
            TextDiv.InnerHtml = Text & "&nbsp;"
            Controllo.Controls.Add(TextDiv)

            'Inserisce il secondo icon se enabled
            If (Icon2 & "").Trim <> "" Then
                Dim Icon2Div As New HtmlControls.HtmlGenericControl("DIV")
                Icon2Div.Attributes.Add("Class", "Icon OrdState " & Icon2)
                Icon2Div.InnerHtml = "&nbsp;"
                Controllo.Controls.Add(Icon2Div)
            End If

            'Aggiunge il javascript
            Controllo.Attributes.Add("OnClick", JavaScript)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region


#Region "Public Methods"
    'Metodo pubblico per l'aggiunta del controllo alla pagina
    Public Sub AggiungiControllo(ByVal Oggetto As Control)
        Try
            ' If the constructor failed before creating Controllo, this call throws and the
            ' exception is only logged.
            Me.Controllo.Controls.Add(Oggetto)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region


#Region "Events"
    'PreRender, carica il controllo
    Private Sub Icon_Mobile_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        'Effettua il caricamento sulla pagina
        Me.Controls.Add(Controllo)
    End Sub
#End Region

End Class
