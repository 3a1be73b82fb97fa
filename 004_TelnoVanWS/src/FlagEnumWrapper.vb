' Holds a flags enum value as a ULong and mirrors it as a list of flag descriptions, taken from
' each member's Description attribute or else its name. As an IEnumerable(Of String) with Add
' methods, it can be written and read by a collection serializer as a list of strings. Before
' serializing, the list is rebuilt from Value. After deserializing, Value is rebuilt by OR-ing the
' flag that matches each description.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Reflection

<Serializable()> _
Public Class FlagEnumWrapper(Of T As Structure) : Implements IEnumerable(Of String)
    ''' <summary>
    ''' Value and EnumValue are kept out of the contract, so the description list carries the data.
    ''' </summary>
    <IgnoreDataMember()> _
    Public Property Value As ULong
    <IgnoreDataMember()> _
    Public Property EnumValue As T
        Get
            Return CType(System.Enum.ToObject(GetType(T), Value), T)
        End Get
        Set(value As T)
            ' The setter keeps Value and the description list in step.
            Me.Value = System.Convert.ToUInt64(value)
            Me._descriptions = Me.GetDescriptions(CType([Enum].ToObject(GetType(T), value), [Enum]))
        End Set
    End Property

    Private _descriptions As List(Of String)

    Public Sub New()
        If Not GetType(T).IsEnum Then
            Throw New InvalidOperationException("Generic type argument is not a System.Enum")
        End If

        Me._descriptions = New List(Of String)()
    End Sub

    Public Sub New(ByVal value As T)
        If Not GetType(T).IsEnum Then
            Throw New InvalidOperationException("Generic type argument is not a System.Enum")
        End If

        Me.EnumValue = value
        Me._descriptions = Me.GetDescriptions(CType([Enum].ToObject(GetType(T), value), [Enum]))
    End Sub

    Public Sub Add(ByVal Value As String)
        Me._descriptions.Add(Value)
    End Sub

    Public Sub Add(ByVal Value As Object)
        If Value Is Nothing Then
            Throw New ArgumentNullException("Value")
        ElseIf Not Value.[GetType]() Is GetType(String) Then
            Throw New DataException("Value must be of type string")
        Else
            Me._descriptions.Add(CStr(Value))
        End If
    End Sub

    <OnSerializing()> _
    Private Sub OnSerializing(ByVal context As StreamingContext)
        ' Rebuilds the list from Value, so strings put in through Add are replaced by the current
        ' flags.
        Me._descriptions = Me.GetDescriptions(CType([Enum].ToObject(GetType(T), Me.Value), [Enum]))
    End Sub

    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        ' Value is reset, then each description's flag is OR-ed in. For example, with Read=1 and
        ' Write=2, the list "Read","Write" gives 3. An unknown description throws
        ' InvalidOperationException.
        Me.Value = 0

        For Each description As String In Me._descriptions
            Me.Value = Me.Value Or System.Convert.ToUInt64(GetEnumValueFromDescription(description))
        Next
    End Sub
#Region "IEnumeration"

    Public Function GetEnumerator() As IEnumerator(Of String) Implements System.Collections.Generic.IEnumerable(Of String).GetEnumerator
        Return Me._descriptions.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
#End Region


    Private Function GetDescriptions(ByVal val As [Enum]) As List(Of String)
        ' Zero-valued members are dropped because HasFlag(0) is always true. With None=0, Read=1,
        ' Write=2 and ReadWrite=3, the value 3 yields the descriptions of Read, Write and
        ' ReadWrite, in GetValues order.
        Return (From flag As [Enum] In System.Enum.GetValues(GetType(T)) Where val.HasFlag(flag) AndAlso System.Convert.ToInt64(flag) <> 0 Select GetEnumDescription(flag)).ToList()
    End Function

    Private Function GetEnumDescription(ByVal value As [Enum]) As String
        Dim fieldInfo As FieldInfo = value.[GetType]().GetField(value.ToString)
        Dim descAttribute As DescriptionAttribute = DirectCast(Attribute.GetCustomAttribute(fieldInfo, GetType(DescriptionAttribute)), DescriptionAttribute)
        ' Falls back to the member name when no Description attribute is present.
        Return If(descAttribute IsNot Nothing, descAttribute.Description, value.ToString())
    End Function

    Private Function GetEnumValueFromDescription(ByVal desc As String) As T
        ' Returns the first member in GetValues order whose description matches, so a duplicate
        ' description always maps to that earlier member.
        For Each item As T In System.Enum.GetValues(GetType(T))
            If GetEnumDescription(CType([Enum].ToObject(GetType(T), item), [Enum])) = desc Then
                Return item
            End If
        Next

        Throw New InvalidOperationException("Unknown permission description: " & desc)
    End Function

End Class
