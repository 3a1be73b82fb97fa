Partial Public Class Chiusura

    '''<summary>
    '''FormChiusura control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FormChiusura As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ContainerChiusura control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContainerChiusura As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
