' Shape of AI configuration: named provider settings plus feature-to-provider mappings.
Partial Public Class FunzioniAI
    Public Interface IAIConfiguration
        Property Settings As Dictionary(Of String, IAISettings)
        Property Applications As Dictionary(Of String, Dictionary(Of String, String))
    End Interface
End Class
