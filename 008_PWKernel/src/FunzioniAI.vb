' Works out which configured AI provider serves a given company, application and feature, and
' defines the request, response and tool types that providers exchange. Each lookup reads the
' shared Applications map first. That map goes from company to application to feature and gives a
' provider key, which is then resolved through the shared Providers map. Both maps must be filled
' before any check or lookup runs. A company with no entry for a feature falls back to the entry
' under the empty-string company, which acts as the default. RAGEngine sits on top of a provider:
' it splits text into word chunks for embedding, then answers a query by fetching matching chunks
' and sending them in one chat prompt.
Imports PWKernel.FunzioniAI.ChatMessage
Imports System.Data.OleDb
Imports System.Threading
Imports TelnoVan.Extensions

Public Partial Class FunzioniAI
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Keyed by provider name. The values stored in Applications must match these keys, or the
    ''' feature counts as disabled.
    ''' </summary>
    Public Shared Providers As Dictionary(Of String, IAIProvider)
    ''' <summary>
    ''' Company, then application, then feature, giving a provider key. The empty-string company
    ''' holds the defaults used when a company has no entry of its own.
    ''' </summary>
    Public Shared Applications As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))

    Sub New(login As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = login
        Me.Utility = New TelnoVan.TelnoVan(login)
    End Sub

    ''' <summary>
    ''' Falls back to the default company only when the company has no entry at all. For example,
    ''' company "A" lacking App/Chat is checked under "" instead, while "A" mapping App/Chat to an
    ''' empty or unknown provider stays disabled with no fallback.
    ''' </summary>
    Public Shared Function CheckFeatureEnabled(Ditta As String, Applicazione As String, Funzionalita As String) As Boolean
        Dim state As EnabledState = _CheckFeatureEnabled(Ditta, Applicazione, Funzionalita)
        Select Case state
            Case EnabledState.CheckDefault
                Return _CheckFeatureEnabled("", Applicazione, Funzionalita) = EnabledState.Enabled
            Case Else
                Return state = EnabledState.Enabled
        End Select
    End Function

    Private Shared Function _CheckFeatureEnabled(Ditta As String, Applicazione As String, Funzionalita As String) As EnabledState
        If Not (Applications.ContainsKey(Ditta)) OrElse
            Not Applications(Ditta).ContainsKey(Applicazione) OrElse
            Not Applications(Ditta)(Applicazione).ContainsKey(Funzionalita) Then

            ' Only a non-empty company can ask for the default check, so a lookup under "" that
            ' misses ends as Disabled.
            Return If(Ditta.IsNotEmpty(), EnabledState.CheckDefault, EnabledState.Disabled)
        End If

        ' An explicit empty provider key switches the feature off for this company, overriding any
        ' default entry.
        If Applications(Ditta)(Applicazione)(Funzionalita).IsEmpty() Then
            Return EnabledState.Disabled
        End If

        ' A key naming no registered provider is treated like a missing one, but still without
        ' falling back to the default.
        If Not Providers.ContainsKey(Applications(Ditta)(Applicazione)(Funzionalita)) Then
            Return EnabledState.Disabled
        End If

        Return EnabledState.Enabled
    End Function

    ''' <summary>
    ''' Follows the same resolution as CheckFeatureEnabled and returns the provider instance.
    ''' Callers that skip that check get InvalidOperationException when neither the company entry
    ''' nor the default entry is usable.
    ''' </summary>
    Public Shared Function GetProvider(Ditta As String, Applicazione As String, Funzionalita As String) As IAIProvider

        Select Case _CheckFeatureEnabled(Ditta, Applicazione, Funzionalita)
            Case EnabledState.Enabled
                Return Providers(Applications(Ditta)(Applicazione)(Funzionalita))
            Case EnabledState.CheckDefault
                Select Case _CheckFeatureEnabled("", Applicazione, Funzionalita)
                    Case EnabledState.Enabled
                        Return Providers(Applications("")(Applicazione)(Funzionalita))
                End Select
        End Select

        Throw New InvalidOperationException($"Feature {Applicazione}.{Funzionalita} not enabled")
    End Function

    ''' <summary>
    ''' CheckDefault means the company has no entry for the feature, as distinct from an entry that
    ''' exists but is disabled.
    ''' </summary>
    Private Enum EnabledState
        CheckDefault
        Enabled
        Disabled
    End Enum

    Public Enum AIProviderType
        OpenAI
        AzureOpenAI
        Gemini
    End Enum

    Public MustInherit Class BaseRequest
        Public Property Model As String
        Public Property MaxTokens As Integer?
        Public Property Temperature As Single?
        Public Property TopP As Single?
        Public Property PresencePenalty As Single?
        Public Property FrequencyPenalty As Single?

        ''' <summary>
        ''' Copies the model and sampling settings, overwriting this request's own values, Nothing
        ''' included. Returns Me so it can be chained onto an object initializer, as RAGEngine does.
        ''' </summary>
        Public Function GetParamsFromOtherRequest(other As BaseRequest) As BaseRequest
            Model = other.Model
            MaxTokens = other.MaxTokens
            Temperature = other.Temperature
            TopP = other.TopP
            PresencePenalty = other.PresencePenalty
            FrequencyPenalty = other.FrequencyPenalty
            Return Me
        End Function
    End Class

    Public Class ChatMessage
        ''' <summary>
        ''' The factory methods stamp each message with the current local time and one of the role
        ''' constants below.
        ''' </summary>
        Public Shared Function SystemMessage(content As String) As ChatMessage
            Return New ChatMessage(Date.Now, SystemRole, content)
        End Function

        Public Shared Function AssistantMessage(content As String) As ChatMessage
            Return New ChatMessage(Date.Now, AssistantRole, content)
        End Function

        Public Shared Function UserMessage(content As String) As ChatMessage
            Return New ChatMessage(Date.Now, UserRole, content)
        End Function

        Public Sub New()
            Created = Date.Now
        End Sub

        Public Sub New(Created As Date, role As String, content As String)
            Me.Created = Date.Now
            Me.Created = Created
            Me.Role = role
            Me.Content = content
        End Sub

        Public Property Created As Date
        Public Property Role As String
        Public Property Content As String

        Public Const SystemRole As String = "system"
        Public Const AssistantRole As String = "assistant"
        Public Const UserRole As String = "user"

        Public Overrides Function ToString() As String
            Return $"{Role}: {Content}"
        End Function
    End Class

    Public Class ChatRequest
        Inherits BaseRequest
        Public Property Messages As List(Of ChatMessage)
    End Class

    Public Class ChatResponse
        Public Property Model As String
        Public Property Response As ChatMessage
        Public Property Usage As UsageInfo
    End Class

    Public Class EmbeddingRequest
        Public Property Model As String
        Public Property Input As List(Of String)
        Public Property Dimentions As Integer?
        Public Property FileChunks As String
        ''' <summary>
        ''' Not read in this file; providers receive it along with the request.
        ''' </summary>
        Public Property MaxParallelism As Integer = 5
    End Class

    Public Class EmbeddingQueryRequest
        Public Property Model As String
        Public Property Input As String
        Public Property Dimentions As Integer?
        Public Property TopN As Integer?
    End Class

    Public Class EmbeddingResponse
        Public Property Embeddings As Single()()
    End Class

    Public Class FileUploadResponse
        Public Property FileId As String
        Public Property FileName As String
        Public Property Purpose As UploadFileType
        Public Property CreatedAt As Date
    End Class

    Public Enum UploadFileType
        Assistant
        FineTune
        Vision
        Batch
    End Enum

    Public Class RAGRequest
        Inherits BaseRequest
        Public Property Query As String
        Public Property SysInstruction As String
        Public Property TopN As Integer?
    End Class

    ''' <summary>
    ''' Common contract for provider implementations. FunzioniAI hands out instances of it through
    ''' GetProvider.
    ''' </summary>
    Public Interface IAIProvider
        ReadOnly Property Settings As IAISettings

        Function GetModels(Optional cancellationToken As CancellationToken = Nothing) As Task(Of List(Of String))
        Function ChatAsync(request As ChatRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ChatResponse)

        Function ChatStreamAsync(request As ChatRequest, tokenHandler As Func(Of String, Task), Optional cancellationToken As CancellationToken = Nothing) As Task

        Function UploadFileAsync(filePath As String, purpose As UploadFileType, Optional cancellationToken As CancellationToken = Nothing) As Task(Of FileUploadResponse)
        Function DeleteFileAsync(fileId As String, Optional cancellationToken As CancellationToken = Nothing) As Task

        Function AddChunksAsync(request As EmbeddingRequest, Optional cancellationToken As CancellationToken = Nothing) As Task
        Function GetChunkContextFromQuery(request As EmbeddingQueryRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of List(Of String))
        Function CreateRAGEngine(Optional model As String = Nothing) As RAGEngine

        Function CreateAssistant(creation As AssistantCreationRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Object)

        Function WebSearchChatAsync(creation As WebResponseCreationRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ChatResponse)
        Sub WebSearchChatStreamAsync(creation As WebResponseCreationRequest, onTokenCallback As Action(Of String), Optional cancellationToken As CancellationToken = Nothing)
    End Interface

    Public Class AssistantCreationRequest
        Public Property Name As String
        Public Property Model As String
        Public Property SysInstruction As String
        Public Property Temperature As Single?
        Public Property FunctionTools As List(Of ToolDefinition)
    End Class

    Public Interface IFunctionTool
        Function GetDefinition() As ToolDefinition
    End Interface

    Public Class WebResponseCreationRequest
        Inherits BaseRequest

        Public Property SysInstruction As String
        Public Property UserQuery As String
    End Class

    Public Class ToolDefinition
        Public Property Name As String
        Public Property Description As String
        Public Property Parameters As ToolParametersDefinition
    End Class

    Public Class ToolParametersDefinition
        Public Property ReturnType As String
        Public Property Properties As Dictionary(Of String, ToolPropertyParameterDefinition)
        Public Property Required As List(Of String)
    End Class

    Public Class ToolPropertyParameterDefinition
        Public Property Type As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Holds a shared helper only; Chunkify is called without an instance.
    ''' </summary>
    Public MustInherit Class ChunkProcessor
        ''' <summary>
        ''' Counts words, not characters. Text is split on spaces only, so tabs and newlines stay
        ''' inside words. For example, 450 words with the default of 200 give chunks of 200, 200 and
        ''' 50 words; empty or all-space text gives an empty list.
        ''' </summary>
        Public Shared Function Chunkify(text As String, Optional maxChunkLength As Integer = 200) As List(Of String)
            Dim words = text.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
            Dim chunks As New List(Of String)
            Dim currentChunkWords As New List(Of String)

            For Each word In words
                currentChunkWords.Add(word)
                If currentChunkWords.Count >= maxChunkLength Then
                    chunks.Add(String.Join(" ", currentChunkWords))
                    currentChunkWords.Clear()
                End If
            Next

            ' Flushes the last partial chunk so trailing words are not dropped.
            If currentChunkWords.Count > 0 Then
                chunks.Add(String.Join(" ", currentChunkWords))
            End If

            Return chunks
        End Function
    End Class

    Public Class StoredChunk
        Public Property Text As String
        Public Property Embedding As Single()
    End Class

    Public Class UsageInfo
        Public Property PromptTokens As Integer
        Public Property CompletionTokens As Integer
        Public Property TotalTokens As Integer

        ''' <summary>
        ''' Three labeled lines separated by Environment.NewLine.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "PromptTokens: " & PromptTokens & Environment.NewLine &
                "CompletionTokens: " & CompletionTokens & Environment.NewLine &
                "TotalTokens: " & TotalTokens
        End Function
    End Class

    ''' <summary>
    ''' Pairs a provider with an optional embedding model. That model is used when storing and
    ''' retrieving chunks, while the chat model comes from each RAGRequest.
    ''' </summary>
    Public Class RAGEngine
        Private _provider As IAIProvider
        Private _model As String

        Sub New(provider As IAIProvider, Optional model As String = Nothing)
            _provider = provider
            _model = model
        End Sub

        Public Async Function LoadDocument(
                filePath As String,
                Optional chunkFile As String = Nothing,
                Optional chunkSize As Integer = 200,
                Optional cancellationToken As CancellationToken = Nothing
            ) As Task(Of Boolean)
            Dim documentContent As String = ""
            If documentContent Is Nothing Then
                Throw New Exception("er_ExtractPDFText_" & filePath)
            End If

            If documentContent.Trim() = "" Then
                Throw New Exception("Unable to extract text from PDF")
            End If
            ' chunkSize is a word count passed to Chunkify. All chunks go to the provider in a
            ' single request, tagged with chunkFile.
            Dim chunks As List(Of String) = ChunkProcessor.Chunkify(documentContent, chunkSize)
            Await _provider.AddChunksAsync(New EmbeddingRequest() With {
                .Input = chunks,
                .Model = _model,
                .FileChunks = chunkFile
            }, cancellationToken)
            Return True
        End Function

        ''' <summary>
        ''' Fetches the stored chunks most relevant to the query, then sends one chat made of the
        ''' system instruction and a user prompt. That prompt holds the context, the question and a
        ''' closing answer cue.
        ''' </summary>
        Public Async Function GetResponse(request As RAGRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of ChatResponse)

            ' Uses the engine's embedding model, not request.Model. A Nothing TopN is passed
            ' through unchanged to the provider.
            Dim contextChunks As List(Of String) = Await _provider.GetChunkContextFromQuery(New EmbeddingQueryRequest() With {
                .Input = request.Query,
                .Model = _model,
                .TopN = request.TopN
            }, cancellationToken)

            Dim systemInstruction As String = request.SysInstruction
            ' Context chunks are joined one per line. With no chunks, the context label is
            ' followed by nothing.
            Dim userPrompt As String = $"Contesto rilevante: {String.Join(Environment.NewLine, contextChunks)}" & Environment.NewLine & $"Domanda: {request.Query}" & Environment.NewLine & "Risposta:"

            Dim messages As List(Of ChatMessage) = New List(Of ChatMessage)
            messages.Add(SystemMessage(systemInstruction))
            messages.Add(UserMessage(userPrompt))

            ' Model and sampling parameters are copied from the RAGRequest, so request.Model
            ' selects the chat model.
            Dim renderedRequest As ChatRequest = New ChatRequest() With {
                .Messages = messages
            }.GetParamsFromOtherRequest(request)

            Dim response As ChatResponse = Await _provider.ChatAsync(renderedRequest, cancellationToken)
            Return response
        End Function
    End Class
End Class
