' The serializable outcome of a search: a success flag, a result string and an error string, and a
' list of code and value pairs. Like any structure field, the list is Nothing until someone
' assigns it.
Namespace SelnovanMobile

    <System.Runtime.Serialization.DataContract()>
    Public Structure searchResult
        <System.Runtime.Serialization.DataMember()>
        Public Property success As Boolean
        <System.Runtime.Serialization.DataMember()>
        Public Property strResult As String
        <System.Runtime.Serialization.DataMember()>
        Public Property strError As String
        <System.Runtime.Serialization.DataMember()>
        Public Property resultList As List(Of searchCodeValue)
    End Structure

End Namespace
