Option Strict On
Option Explicit On


Partial Public Class ExecuteAjax

    '''<summary>
    '''AjaxForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AjaxForm As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
