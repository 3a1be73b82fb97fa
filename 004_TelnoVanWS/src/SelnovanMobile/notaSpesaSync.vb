' Packages one notaSpesa header with its list of rows, plus a nullable result and error text, so
' that one serialized object carries both the data and its outcome.
Namespace SelnovanMobile

    <System.Runtime.Serialization.DataContract()>
    Public Structure notaSpesaSync
        <System.Runtime.Serialization.DataMember()>
        Public Property header As notaSpesa
        <System.Runtime.Serialization.DataMember()>
        Public Property rows As List(Of notaSpesaRow)
        ''' <summary>
        ''' A nullable flag, so Nothing means no outcome has been recorded yet.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()>
        Public Property result As Boolean?
        <System.Runtime.Serialization.DataMember()>
        Public Property [error] As String
    End Structure


End Namespace
