' Connection details and defaults for one provider: key, endpoint, default chat, embedding and
' web-search models, sampling values, embedding dimensions and retrieval TopN. The nullable fields
' may be left as Nothing.
Partial Public Class FunzioniAI
    Public Interface IAISettings
        Property Name As String
        Property Provider As AIProviderType
        Property Icon As String
        Property ApiKey As String
        Property Endpoint As String
        Property DefaultModel As String
        Property MaxTokens As Integer?
        Property Temperature As Single?
        Property TopP As Single?
        Property PresencePenalty As Single?
        Property FrequencyPenalty As Single?
        Property DefaultEmbeddingModel As String
        Property DefaultEmbeddingDimentions As Integer?
        Property EmbeddingContextTopN As Integer?
        Property DefaultWebSearchModel As String
    End Interface
End Class
