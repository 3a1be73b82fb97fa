' Wraps an MSAL AuthenticationResult and decodes its access token into claim pairs that the
' identity properties read. Token behaves differently by construction: an instance from
' FromAccessTokenOBO returns its stored token until it expires, while a directly built one renews
' silently through Utils.AppAuth on each read and re-decodes the claims. Errors that need user
' interaction surface as MSAuthRequiredException.
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.Identity.Client
Imports PWKernel.FunzioniMicrosoft
Imports TelnoVan

Public Class MSTokenHelper : Implements IMSTokenHelper
	Private AuthRes As AuthenticationResult
	Private Scopes As IEnumerable(Of String)

	''' <summary>
	''' Claim type/value pairs; duplicate types are kept and lookups take the first match.
	''' </summary>
	Private _Claims As List(Of KeyValuePair(Of String, String))
	Private IsOBO As Boolean = False
	Friend ReadOnly Property Account As IAccount
		Get
			Return AuthRes?.Account
		End Get
	End Property
	''' <summary>
	''' Crea MSTokenHelper (uso standalone)
	''' </summary>
	Public Sub New(AuthRes As AuthenticationResult)
		Me.AuthRes = AuthRes
		Me.Scopes = AuthRes.Scopes
		' Only decodes the token, without signature checks; a malformed token makes this throw.
		Dim jwtToken As New JwtSecurityToken(AuthRes.AccessToken)
		_Claims = jwtToken.Claims.Select(Function(C)
											 Return New KeyValuePair(Of String, String)(C.Type, C.Value)
										 End Function).ToList
	End Sub
	Private Sub New()

	End Sub
	''' <summary>
	''' Crea MSTokenHelper (come On Behalf Of)
	''' </summary>
	''' <param name="scopes"></param>
	''' <param name="accessToken">Access Token da passare come client assertion</param>
	''' <returns></returns>
	Public Shared Function FromAccessTokenOBO(scopes As IEnumerable(Of String), accessToken As String) As MSTokenHelper
		Dim jwtToken As New JwtSecurityToken(accessToken)
		Dim UserAccessTokenAssertion As New UserAssertion(accessToken)
		' Blocks on .Result, so any failure arrives wrapped in AggregateException.
		Dim AuthRes = Utils.AppAuth.AcquireTokenOnBehalfOf(scopes, UserAccessTokenAssertion).ExecuteAsync.Result
		Dim msThIstance As New MSTokenHelper(AuthRes)
		' Set after construction so Token skips silent renewal for this instance.
		msThIstance.IsOBO = True
		Return msThIstance
	End Function

	Public ReadOnly Property ObjectID As String Implements IMSTokenHelper.ObjectID
		Get
			Return AuthRes.Account.HomeAccountId.ObjectId
		End Get
	End Property
	''' <summary>
	''' True se il token è scaduto
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Expired As Boolean Implements IMSTokenHelper.Expired
		Get
			' Strictly less than, so a token expiring exactly now counts as not expired.
			Return AuthRes.ExpiresOn < DateTimeOffset.UtcNow
		End Get
	End Property
	Public ReadOnly Property ExpiresOn As DateTimeOffset Implements IMSTokenHelper.ExpiresOn
		Get
			Return AuthRes.ExpiresOn
		End Get
	End Property

	Public ReadOnly Property Username As String Implements IMSTokenHelper.Username
		Get
			Dim FirstClaim = _Claims.FirstOrDefault(Function(C) C.Key = "name")
			' A missing claim yields a default pair with a Nothing key, so the key check falls
			' back to the account username.
			If FirstClaim.Key = "name" Then Return FirstClaim.Value Else Return AuthRes.Account.Username
		End Get
	End Property

	Public ReadOnly Property Email As String Implements IMSTokenHelper.Email
		Get
			' Returns Nothing when there is no upn claim.
			Return _Claims.FirstOrDefault(Function(C) C.Key = "upn").Value
		End Get
	End Property

	''' <summary>
	''' Access Token
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Token As String Implements IMSTokenHelper.Token
		Get
			Try
				Dim appIDClaim = _Claims.FirstOrDefault(Function(C) C.Key = "azp")
				If IsOBO Then
					If ExpiresOn < DateTime.UtcNow Then
						Throw New MSAuthRequiredException
					Else
						Return AuthRes.AccessToken
					End If
				Else
					Dim _AuthRes = Utils.AppAuth.AcquireTokenSilent(Scopes, AuthRes.Account).ExecuteAsync.Result
					' Replacing the result keeps ExpiresOn, Account and Claims in step with the
					' renewed token.
					Me.AuthRes = _AuthRes
					Dim JwtToken As New JwtSecurityToken(_AuthRes.AccessToken)

					_Claims = JwtToken.Claims.Select(Function(C)
														 Return New KeyValuePair(Of String, String)(C.Type, C.Value)
													 End Function).ToList
					Return _AuthRes.AccessToken
				End If
			Catch ex As MsalUiRequiredException
				Throw New MSAuthRequiredException
			Catch ex As AggregateException
				' Only an exact MsalUiRequiredException as direct inner exception is mapped;
				' anything else is rethrown.
				If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType = GetType(MsalUiRequiredException) Then
					Throw New MSAuthRequiredException
				Else
					Throw ex
				End If
			End Try
		End Get
	End Property
	''' <summary>
	''' User Claims
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Claims As IReadOnlyList(Of KeyValuePair(Of String, String)) Implements IMSTokenHelper.Claims
		Get
			Return _Claims
		End Get
	End Property
End Class
