' Formats decimals for SQL text with a dot separator and no grouping, optionally rounding first.
Imports System.Globalization
Imports System.Math
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module DecimalExtensions

  ''' <summary> Sql Data format (dot as decimal separator and no thousands separator)
  ''' </summary>
  Public SQLNumberFormatting As New NumberFormatInfo() With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = ""}

  <Extension()> _
  Public Function ToSql(Value As Decimal) As String
    Return Value.ToString(SQLNumberFormatting)
  End Function

  <Extension()> _
  Public Function ToSql(Value As Decimal, NDecimali As Integer) As String
    ' AwayFromZero rounds 2.345 to two places as "2.35", where the default banker's rounding would
    ' give "2.34".
    Return Round(Value, NDecimali, MidpointRounding.AwayFromZero).ToString(SQLNumberFormatting)
  End Function

End Module
End Namespace
