' Carries one approval step of a permit request over a data contract: the assigned user, the state
' with its display text and colour, an optional approval date and a note. The date lives in the
' nullable ApprovalDate field and reaches serialization only through ApprovalDateString, which
' writes and reads one fixed invariant pattern.
Imports System.Globalization
Imports System.Runtime.Serialization
Imports PWKernel

Namespace HumanResources
<DataContract()>
Public Class PermitApprovalInfo

    <DataMember(name:="assignedUser")>
    Public AssignedUser As String

    <DataMember(name:="assignedUserObj")>
    Public AssignedUserObj As Utente

    <DataMember(name:="approvalState")>
    Public ApprovalState As FunzioniHR.Approvazione

    <DataMember(name:="approvalStateDesc")>
    Public ApprovalStateDesc As String

    <DataMember(name:="approvalStateColor")>
    Public ApprovalStateColor As String

    <DataMember(name:="approvalDate")>
    Public Property ApprovalDateString As String
        Get
            Return If(ApprovalDate.HasValue, ApprovalDate.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"), Nothing)
        End Get
        Set(value As String)
            Dim tmp As DateTime = Nothing
            ' Text that is Nothing or does not match the pattern clears the date instead of
            ' throwing.
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, tmp) Then
                ApprovalDate = tmp
            Else
                ApprovalDate = Nothing
            End If
        End Set
    End Property
    Public ApprovalDate As Nullable(Of DateTime)

    <DataMember(name:="note")>
    Public Note As String

End Class
End Namespace
