' Holds Microsoft Entra app settings, per-document configuration and a logger. DecryptAll replaces
' the seven string settings, which are stored as AES-encrypted base64, with plain text in place,
' so call it once before using them.
Imports TelnoVan.Extensions

Public Class MicrosoftEntraConfiguration
    Public ClientID As String
    Public TenantId As String
    Public RedirectUri As String
    Public ClientSecret As String
    Public CertificateCN As String
    Public AppApi As String
    Public AppRedirectUri As String
    Public FullDocumentConfiguration As Dictionary(Of String, Dictionary(Of String, PWKernel.FunzioniMicrosoft.DocumentConfiguration))
    Public Logger As New MSLogger


    ''' <summary>
    ''' Fields that fail IsNotEmpty keep their value, and FullDocumentConfiguration and Logger are
    ''' not touched. A second call would try to decrypt text that is already plain.
    ''' </summary>
    Public Sub DecryptAll(Psw As String)
        If ClientID.IsNotEmpty Then ClientID = TelnoVan.TelnoVan.AES_DecryptB64String(ClientID, Psw, True)
        If TenantId.IsNotEmpty Then TenantId = TelnoVan.TelnoVan.AES_DecryptB64String(TenantId, Psw, True)
        If RedirectUri.IsNotEmpty Then RedirectUri = TelnoVan.TelnoVan.AES_DecryptB64String(RedirectUri, Psw, True)
        If ClientSecret.IsNotEmpty Then ClientSecret = TelnoVan.TelnoVan.AES_DecryptB64String(ClientSecret, Psw, True)
        If CertificateCN.IsNotEmpty Then CertificateCN = TelnoVan.TelnoVan.AES_DecryptB64String(CertificateCN, Psw, True)
        If AppApi.IsNotEmpty Then AppApi = TelnoVan.TelnoVan.AES_DecryptB64String(AppApi, Psw, True)
        If AppRedirectUri.IsNotEmpty Then AppRedirectUri = TelnoVan.TelnoVan.AES_DecryptB64String(AppRedirectUri, Psw, True)

    End Sub

End Class
