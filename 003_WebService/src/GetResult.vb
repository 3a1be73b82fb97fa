' Wraps a result with an error flag and message list for serialization; both constructors go
' through Init, which sets error True only when the list exists and holds at least one message.
Imports System.Runtime.Serialization

<DataContract()> _
Public Structure GetResult(Of T)
    Public Sub New(ByVal resultValue As T, ByVal errorDescriptionValue As String)
        ' VB string equality treats Nothing as "", so Nothing or empty text gives a Nothing list
        ' and error False; other text becomes a one-item list.
        Init(resultValue, If(errorDescriptionValue = "", Nothing, New List(Of String) From {errorDescriptionValue}))
    End Sub

    Public Sub New(ByVal resultValue As T, ByVal errors As List(Of String))
        Init(resultValue, errors)
    End Sub

    <DataMember()> _
    Public result As T
    <DataMember()> _
    Public [error] As Boolean
    <DataMember()> _
    Public errorDescription As List(Of String)

    Private Sub Init(ByVal value As T, ByVal errors As List(Of String))
        result = value
        [error] = If(errors IsNot Nothing AndAlso errors.Count() > 0, True, False)
        errorDescription = errors
    End Sub
End Structure
