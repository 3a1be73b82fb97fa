Option Strict On
Option Explicit On


Partial Public Class PWNET

	
	Protected WithEvents FormDefault As Global.System.Web.UI.HtmlControls.HtmlForm
	
	
	Protected WithEvents ContainerDefault As Global.System.Web.UI.HtmlControls.HtmlGenericControl
	
End Class
