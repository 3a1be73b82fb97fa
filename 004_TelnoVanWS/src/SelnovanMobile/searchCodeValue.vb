' A serializable code and text pair, used as the element type of searchResult.resultList.
Namespace SelnovanMobile

    <System.Runtime.Serialization.DataContract()>
    Public Structure searchCodeValue
        <System.Runtime.Serialization.DataMember()>
        Public Property code As String
        <System.Runtime.Serialization.DataMember()>
        Public Property value As String
    End Structure

End Namespace
