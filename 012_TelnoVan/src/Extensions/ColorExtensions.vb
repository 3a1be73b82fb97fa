' Colour helpers that delegate lightening, darkening and lightness changes to HLSColor, plus a hex
' formatter.
Imports System.Runtime.CompilerServices
Imports System.Drawing.Color
Imports System.Math

Namespace Extensions
Public Module ColorExtensions

  <Extension()>
  Public Function Lighten(Value As Color, Optional Percentage As Single = 0.5) As Color
    Return New HLSColor(Value).Lighter(Percentage)
  End Function

  <Extension()>
  Public Function Darken(Value As Color, Optional Percentage As Single = 0.5) As Color
    Return New HLSColor(Value).Darker(Percentage)
  End Function

  ''' <summary>
  ''' Clamp Percentage to 0-1 range, and return actual lightness value (0-255) 
  ''' </summary>
  <Extension()>
  Public Function ToLightness(Value As Color, Optional Percentage As Single = 0.5) As Color
    ' Out-of-range percentages are clamped first, so 1.7 becomes 1 and -0.2 becomes 0.
    Return New HLSColor(Value).ToLightness(Max(0, Min(1, Percentage)))
  End Function

  <Extension()>
  Public Function ToHTML(Value As Color) As String
    ' Alpha comes last, so opaque red formats as "#FF0000FF" and fully transparent black as
    ' "#00000000".
    Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", Value.R, Value.G, Value.B, Value.A)
  End Function

End Module
End Namespace
