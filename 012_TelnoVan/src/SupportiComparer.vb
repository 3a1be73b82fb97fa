''' <summary>
''' Represents an inclusive range of values.
''' </summary>
''' <typeparam name="T">The type of the value range.</typeparam>
Public Class ValueRange(Of T As IComparable(Of T))
    ''' <summary>
    ''' Gets the min value.
    ''' </summary>
    Public Min As T
    ''' <summary>
    ''' Gets the max value.
    ''' </summary>
    Public Max As T

    ''' <summary>
    ''' There is one comparer per closed type T, shared by all instances of that type.
    ''' </summary>
    Private Shared defaultComparer As Comparer(Of T) = Comparer(Of T).[Default]

    ''' <summary>
    ''' Initializes a new <see cref="ValueRange{T}"/> instance.
    ''' </summary>
    ''' <param name="min">The min value.</param>
    ''' <param name="max">The max value.</param>
    Public Sub New(min As T, max As T)
        Me.Min = min
        Me.Max = max
    End Sub

    ''' <summary>
    ''' Initializes a new <see cref="ValueRange{T}"/> instance.
    ''' </summary>
    ''' <param name="Original">The original interval.</param>
    Public Sub New(Original As ValueRange(Of T))
        Me.Min = Original.Min
        Me.Max = Original.Max
    End Sub

    ''' <summary>
    ''' Get a disjoint set of the two range.
    ''' </summary>
    ''' <param name="Other">The other range.</param>
    ''' <returns>The disjoint set.</returns>
    Public Function [Except](Other As ValueRange(Of T)) As List(Of ValueRange(Of T))
        If Other Is Nothing Then
            Throw New ArgumentNullException("Other")
        End If

        Dim result As New List(Of ValueRange(Of T))()
        ' Ranges are inclusive, so ranges that only touch at an endpoint still count as
        ' overlapping and go on below.
        If defaultComparer.Compare(Other.Max, Me.Min) < 0 OrElse defaultComparer.Compare(Other.Min, Me.Max) > 0 Then
            result.Add(New ValueRange(Of T)(Me))
            Return result
        End If

        ' Other covers the whole of this range, so nothing is left.
        If defaultComparer.Compare(Other.Min, Me.Min) <= 0 AndAlso Not (defaultComparer.Compare(Other.Max, Me.Max) < 0) Then
            Return result
        End If

        If defaultComparer.Compare(Other.Min, Me.Min) > 0 Then
            ' The pieces keep Other's endpoints, because the bounds are inclusive. For example,
            ' [0,10] except [3,5] gives [0,3] and [5,10].
            result.Add(New ValueRange(Of T)(Me.Min, Other.Min))
        End If
        ' Both pieces are added when Other lies strictly inside this range. Otherwise at most one
        ' is added.
        If defaultComparer.Compare(Other.Max, Me.Max) < 0 Then
            result.Add(New ValueRange(Of T)(Other.Max, Me.Max))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Union this range.
    ''' </summary>
    ''' <param name="Other">The other range.</param>
    ''' <returns>The merged range.</returns>
    Public Function UnionWith(Other As ValueRange(Of T)) As ValueRange(Of T)
        If Other Is Nothing Then
            Throw New ArgumentNullException("Other")
        End If

        ' This works on a copy, so this instance stays unchanged. Union below changes this
        ' instance in place.
        Return New ValueRange(Of T)(Me).Union(Other)
    End Function

    ''' <summary>
    ''' Union this range.
    ''' </summary>
    ''' <param name="Other">The other range.</param>
    ''' <returns>The merged range.</returns>
    Public Function Union(Other As ValueRange(Of T)) As ValueRange(Of T)
        If Other Is Nothing Then
            Throw New ArgumentNullException("Other")
        End If

        ' Union does not check for overlap, so [0,2] union [5,7] gives [0,7], gap included.
        If defaultComparer.Compare(Other.Min, Me.Min) < 0 Then
            Me.Min = Other.Min
        End If
        If defaultComparer.Compare(Other.Max, Me.Max) > 0 Then
            Me.Max = Other.Max
        End If

        ' Returns this same instance, now widened, not a new one.
        Return Me
    End Function

    ''' <summary>
    ''' Intersect this range.
    ''' </summary>
    ''' <param name="Other">The other range.</param>
    ''' <returns>The joint range.</returns>
    Public Function Intersect(Other As ValueRange(Of T)) As ValueRange(Of T)
        If Other Is Nothing Then
            Throw New ArgumentNullException("Other")
        End If

        If defaultComparer.Compare(Other.Max, Me.Min) < 0 OrElse defaultComparer.Compare(Other.Min, Me.Max) > 0 Then
            ' Disjoint ranges give Nothing, not an empty range, so callers must check for it.
            Return Nothing
        End If

        ' Touching ranges give a single point: [0,5] with [5,9] gives [5,5].
        Dim lowerBound As T = If(defaultComparer.Compare(Me.Min, Other.Min) > 0, Me.Min, Other.Min)
        Dim upperBound As T = If(defaultComparer.Compare(Me.Max, Other.Max) < 0, Me.Max, Other.Max)

        Return New ValueRange(Of T)(lowerBound, upperBound)
    End Function

    ''' <summary>
    ''' Whether the value is in the range.
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <returns>True if value is in the range.</returns>
    Public Function Includes(value As T) As Boolean
        ' Both ends are inclusive.
        Return defaultComparer.Compare(value, Me.Min) >= 0 AndAlso Not (defaultComparer.Compare(value, Me.Max) > 0)
    End Function
End Class
''' <summary>
''' Classe che definisce un comparatore di tipo DESC.
''' </summary>
''' <remarks>Questa classe è il comparator utilizzato in ICollection.Sort() per le stringhe</remarks>
Public Class DESCComparer
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    ''' <summary>
    ''' Costruttore.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Esegue la comparazione fra due stringhe e ne restituisce il risultato.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            ' The arguments are swapped, which reverses the ascending case-insensitive order. The
            ' comparison follows the current thread culture.
            Return (New CaseInsensitiveComparer()).Compare(y, x)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

End Class

''' <summary>
''' Classe che definisce un comparatore di tipo ASC.
''' </summary>
''' <remarks>Questa classe è il comparator utilizzato in ICollection.Sort() per le stringhe</remarks>
Public Class ASCComparer
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Esegue la comparazione fra due stringhe e ne restituisce il risultato.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            ' Case-insensitive, using the current thread culture.
            Return (New CaseInsensitiveComparer()).Compare(x, y)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

End Class

Public Class ASCFileCreationTimeSorter
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            ' Elements must be FileInfo. Any other element fails the conversion, and that
            ' exception is caught and logged below.
            Dim i1 As IO.FileInfo = x
            Dim i2 As IO.FileInfo = y
            ' CreationTime is local time. Oldest comes first.
            If DateTime.Compare(i1.CreationTime, i2.CreationTime) < 0 Then
                Return -1
            ElseIf DateTime.Compare(i1.CreationTime, i2.CreationTime) > 0 Then
                Return 1
            ElseIf DateTime.Compare(i1.CreationTime, i2.CreationTime) = 0 Then
                Return 0
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

End Class
Public Class DESCFileCreationTimeSorter
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            Dim i1 As IO.FileInfo = x
            Dim i2 As IO.FileInfo = y
            ' Signs are reversed from the ascending sorter, so newest comes first.
            If DateTime.Compare(i1.CreationTime, i2.CreationTime) < 0 Then
                Return 1
            ElseIf DateTime.Compare(i1.CreationTime, i2.CreationTime) > 0 Then
                Return -1
            ElseIf DateTime.Compare(i1.CreationTime, i2.CreationTime) = 0 Then
                Return 0
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function
End Class

Public Class ASCFileLastWriteSorter
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            Dim i1 As IO.FileInfo = x
            Dim i2 As IO.FileInfo = y
            ' Oldest last write comes first.
            If DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) < 0 Then
                Return -1
            ElseIf DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) > 0 Then
                Return 1
            ElseIf DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) = 0 Then
                Return 0
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

End Class

Public Class DESCFileLastWriteSorter
    Implements IComparer

    Private Login As StrutturaLogin
    Private Utility As TelnoVan

    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan(Login)
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            Dim i1 As IO.FileInfo = x
            Dim i2 As IO.FileInfo = y
            ' Signs are reversed, so the most recently written file comes first.
            If DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) < 0 Then
                Return 1
            ElseIf DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) > 0 Then
                Return -1
            ElseIf DateTime.Compare(i1.LastWriteTime, i2.LastWriteTime) = 0 Then
                Return 0
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function
End Class

''' <summary>
''' Classe user-defined utilizzata al posto dell'EqualityComparer di default per le colonne,
''' confrontate in base alla Caption.
''' </summary>
Public Class DataColumnComparer
    Implements System.Collections.Generic.IEqualityComparer(Of Data.DataColumn)

    Public Overloads Function Equals(x As Data.DataColumn, y As Data.DataColumn) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Data.DataColumn).Equals
        ' Only Caption counts. Columns from different tables, or with different names, are equal
        ' if their captions match.
        Return x.Caption = y.Caption
    End Function

    Public Overloads Function GetHashCode(obj As Data.DataColumn) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Data.DataColumn).GetHashCode
        ' Must stay consistent with Equals, which compares Caption only.
        Return obj.Caption.GetHashCode
    End Function
End Class
Public Class ObjectArrayComparer
    Implements IEqualityComparer(Of Object())

    Public Overloads Function Equals(x() As Object, y() As Object) As Boolean Implements IEqualityComparer(Of Object()).Equals
        If x.Length <> y.Length Then
            Return False
        End If
        ' Elements are compared in order with Object.Equals.
        For i = 0 To x.Length - 1
            If Not Object.Equals(x(i), y(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overloads Function GetHashCode(obj() As Object) As Integer Implements IEqualityComparer(Of Object()).GetHashCode
        'per fare un hash di un'array devi mischiare gli hash dei suoi elementi, se invece fai solo una sommatoria
        'se ho {{1;0}{0;1}} lo hash sarà 1, mentre in {{1;0}{1;0}} è lo stesso
        Dim prime As Long = 2147483647L
        Dim total As Long = 17L
        For Each obje As Object In obj
            ' total stays below prime, which is Int32.MaxValue, so total*23 plus an Integer hash
            ' fits in a Long without overflow. Example: {1,0} gives (17*23+1)*23+0 = 9016, while
            ' {0,1} gives (17*23+0)*23+1 = 8994.
            total = total * 23L + obje.GetHashCode
            ' Mod keeps the sign of total, so a negative element hash can leave total negative,
            ' but its magnitude stays under prime.
            total = total Mod prime
        Next
        ' total lies strictly between -prime and prime, so CInt cannot overflow.
        Return CInt(total) 'la formula è la stessa usata per java
    End Function
End Class
