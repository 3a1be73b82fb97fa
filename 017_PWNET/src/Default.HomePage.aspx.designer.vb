Option Strict On
Option Explicit On


Partial Public Class PWNETHomePage

    '''<summary>
    '''FormHomePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents FormHomePage As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ContainerHome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContainerHome As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
