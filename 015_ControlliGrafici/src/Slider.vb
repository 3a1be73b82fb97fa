''' <summary>
''' Renders a slider as a div holding a handle div, followed by an inline script that builds a
''' Control.Slider on that markup once the DOM has loaded. The properties only store values;
''' PreRender reads them, so they must be set before that event. The script finds the slider by
''' ControlloID, which the constructor builds from the parent and control IDs, while the server div
''' itself carries only ContainerID.
''' </summary>
Public Class Slider
    Inherits System.Web.UI.Control

    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    Dim ValoreMassimo As Short                      'Valore massimo che può assumere lo Slider 
    Dim ValoreMinimo As Short                       'Valore minino che può assumere lo Slider 
    Dim Intervallo As String                        'Permette di identificare un intervallo anziche un numero fisso in cui può muoversi lo Slider 
    Dim ContainerID As String                       'ID dello Slider non accessibile programmaticamente (wd_slider1)
    Dim ControlloID As String                       'ID dello Slider accessibile programmaticamente    (ContainerParentId_wd_slider1)
    Dim Valore As Short                             'Valore iniziale dello Slider 
    ''' <summary>
    ''' Optional script bodies placed inside the onSlide and onChange callbacks, where the current
    ''' position is available as value.
    ''' </summary>
    Dim OnSlideAction As String
    Dim OnChangeAction As String


    Public Property OnChange() As String
        Get
            Return OnChangeAction
        End Get
        Set(ByVal value As String)
            OnChangeAction = value
        End Set
    End Property

    Public Property OnSlide() As String
        Get
            Return OnSlideAction
        End Get
        Set(ByVal value As String)
            OnSlideAction = value
        End Set
    End Property

    Public Property Value() As Short
        Get
            Return Valore
        End Get
        Set(ByVal value As Short)
            Valore = value
        End Set
    End Property

    Public Property MaxValue() As Short
        Get
            Return ValoreMassimo
        End Get
        Set(ByVal value As Short)
            ValoreMassimo = value
        End Set
    End Property

    Public Property MinValue() As Short
        Get
            Return ValoreMinimo
        End Get
        Set(ByVal value As Short)
            ValoreMinimo = value
        End Set
    End Property

    Public Property Interval() As String
        Get
            Return Intervallo
        End Get
        Set(ByVal value As String)
            Intervallo = value
        End Set
    End Property

    ''' <summary>
    ''' ID becomes ContainerID; ControlloID prefixes a non-blank ParentID with an underscore, e.g.
    ''' ID "wd_slider1" and ParentID "Cont" give "Cont_wd_slider1", while a Nothing or blank
    ''' ParentID leaves "wd_slider1".
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal ParentID As String)
        MyBase.New()

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ValoreMassimo = 100
            Valore = 0
            ValoreMinimo = 0
            Intervallo = Nothing
            OnSlideAction = Nothing
            OnChangeAction = Nothing
            ContainerID = ID
            If (ParentID IsNot Nothing AndAlso ParentID.Trim <> "") Then
                ControlloID = ParentID & "_" & ID
            Else
                ControlloID = ID
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub Slider_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            'Slider nasce come un Div
            Dim DivSlider As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivSlider.Attributes.Add("Class", "Slider")
            DivSlider.ID = ContainerID

            'Inserisco le pulsantiera di interazione sul Div
            Dim DivSliderHandle As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivSliderHandle.Attributes.Add("Class", "SliderHandle")
            ' The handle first shows the initial value; onSlide overwrites this text later.
            DivSliderHandle.InnerHtml = Valore.ToString
            DivSlider.Controls.Add(DivSliderHandle)

            Me.Controls.Add(DivSlider)

            'Java Script di generazione slider, manca in questa parte l'effettivo utilizzo dello Slider (tipo: casella between, casella di Testo popola...)
            Dim ScrSlider As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Construction waits for dom:loaded; the final "});});" closes the options object, the
            ' constructor call, the handler and the observe call.
            ScrSlider.InnerHtml &= "document.observe('dom:loaded', function(){"

            ' .down() returns the first child element, the handle div, which becomes the handle;
            ' the outer div is the track.
            ScrSlider.InnerHtml &= "new Control.Slider($('" & ControlloID & "').down(), $('" & ControlloID & "'), {"

            ' With the defaults this yields range: $R(0, 100),sliderValue: 0; each later option
            ' starts with a comma so it can simply be appended.
            ScrSlider.InnerHtml &= "range: $R(" & ValoreMinimo.ToString & ", " & ValoreMassimo.ToString & ")"
            ScrSlider.InnerHtml &= ",sliderValue: " & Valore.ToString

            ' Interval text goes in verbatim inside brackets, so "0,25,50" becomes
            ' values:[0,25,50]; a blank or Nothing value omits the option.
            If (Intervallo IsNot Nothing AndAlso Intervallo.Trim <> "") Then
                ScrSlider.InnerHtml &= ",values:[" & Intervallo & "]"
            End If

            Dim StrSlide As String
            ' onSlide is always emitted: it first copies the value into the handle, then runs
            ' OnSlideAction, if any, inside the same function.
            StrSlide = ",onSlide: function(value) {$('" & ControlloID & "').down().innerHTML=value;"
            If (OnSlideAction IsNot Nothing AndAlso OnSlideAction.Trim <> "") Then
                StrSlide &= OnSlideAction & "}"
            Else
                StrSlide &= "}"
            End If

            ScrSlider.InnerHtml &= StrSlide

            ' onChange is emitted only when an action is set.
            If (OnChangeAction IsNot Nothing AndAlso OnChangeAction.Trim <> "") Then
                ScrSlider.InnerHtml &= ",onChange: function(value) {" & OnChangeAction & "}"
            End If

            ScrSlider.InnerHtml &= "});});"
            Me.Controls.Add(ScrSlider)

        Catch ex As Exception
            ' On an exception it is logged, and any controls added before the failure stay in
            ' place.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

End Class
