Partial Public Class FileUploadEngine

    '''<summary>
    '''Controllo FileUploadForm.
    '''</summary>
    '''<remarks>
    '''Campo generato automaticamente.
    '''Per la modifica, spostare la dichiarazione di campo dal file di progettazione al file code-behind.
    '''</remarks>
    Protected WithEvents FileUploadForm As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
