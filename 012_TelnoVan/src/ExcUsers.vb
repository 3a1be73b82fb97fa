''' <summary>
''' Holds a fixed set of user names with two caller-supplied strings, all read-only once built; the
''' default property checks membership by exact, case-sensitive string match.
''' </summary>
Public NotInheritable Class ExcUsers

    Private _Str As String
    Private _SqlStr As String
    Private _List As IList(Of String)

    Public ReadOnly Property Stringa As String
        Get
            Return _Str
        End Get
    End Property

    Public ReadOnly Property StringaSQL As String
        Get
            Return _SqlStr
        End Get
    End Property

    Public ReadOnly Property Lista As IList(Of String)
        Get
            Return _List
        End Get
    End Property


    Default Public ReadOnly Property Contiene(Utente As String) As Boolean
        Get
            Return _List.Contains(Utente)
        End Get
    End Property

    Sub New(Str As String, StrSql As String, Users As IEnumerable(Of String))
        _Str = Str
        _SqlStr = StrSql
        ' Copies Users into a new list before wrapping it, so later changes to the source sequence
        ' do not show up in Lista.
        _List = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String)(Users))
    End Sub

End Class
