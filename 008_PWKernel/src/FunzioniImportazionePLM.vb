''' <summary>PLM import of the job-order screen (app GestioneCommessa): it writes the order details (dt_commes_detail, see FunzioniCommessa "rendicontazione PLM").</summary>
Public Class FunzioniImportazionePLM
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>Releases the order-detail rows the session (or the whole login) holds.</summary>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Return FunzioniBudget.RilasciaRecord(Login, Utility, "dt_commes_detail", SbloccaInteroLogin, SessionID)
    End Function
End Class
