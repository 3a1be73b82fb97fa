' Converts between Boolean, the BooleanFilter enum and the 1/0 integers used in SQL.
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module BooleanExtensions

  <Extension()>
  Public Function ToBooleanFilter(Value As Boolean) As BooleanFilter
    ' CInt(True) is -1 in VB, so negating it gives 1 for True and 0 for False, which become the
    ' enum's underlying values.
    Return CType(-CInt(Value), BooleanFilter)
  End Function

  <Extension()>
  Public Function ToBoolean(Value As BooleanFilter) As Boolean
    Select Case Value
      Case BooleanFilter.TrueFilter : Return True
      Case BooleanFilter.FalseFilter : Return False
      ' NoFilter, and any unlisted value, falls through and returns the default False.
      Case BooleanFilter.NoFilter
    End Select
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function ToSqlInt(Value As Boolean) As Integer
    Return If(Value, 1, 0)
  End Function

End Module
End Namespace
