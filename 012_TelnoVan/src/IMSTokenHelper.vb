''' <summary>
''' Exposes read-only data about a token: user identity, the token string, key/value claims and
''' expiry.
''' </summary>
Public Interface IMSTokenHelper
    ReadOnly Property ObjectID As String
    ReadOnly Property Username As String
    ReadOnly Property Email As String
    ReadOnly Property Token As String
    ReadOnly Property Claims As IReadOnlyList(Of KeyValuePair(Of String, String))
    ReadOnly Property Expired As Boolean

    ReadOnly Property ExpiresOn As DateTimeOffset

End Interface
