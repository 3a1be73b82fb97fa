' Wraps a raw JWT, parsing it once to expose its claims as type/value pairs and the value of its
' oid claim.
Imports System.IdentityModel.Tokens.Jwt

Public Class PWJWT
    Public ReadOnly oid As String = ""
    Public ReadOnly Token As String = ""
    Public ReadOnly Claims As List(Of KeyValuePair(Of String, String))
    Public Sub New(Token As String)
        Dim jwtToken = New JwtSecurityToken(Token)
        ' Ottieni tutte le informazioni sull'utente
        Claims = jwtToken.Claims.Select(Function(C) New KeyValuePair(Of String, String)(C.Type, C.Value)).ToList()
        ' If there is no oid claim, FirstOrDefault returns an empty pair, so oid becomes Nothing.
        oid = Claims.FirstOrDefault(Function(kvp) kvp.Key = "oid").Value

        Me.Token = Token

    End Sub

End Class
