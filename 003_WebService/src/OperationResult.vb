' Carries an operation's success flag and its error messages to service clients.
Imports System.Runtime.Serialization

<DataContract>
Public Structure OperationResult
    <DataMember> Public Result As Boolean
    <DataMember> Public ErrorList As List(Of String)
End Structure
