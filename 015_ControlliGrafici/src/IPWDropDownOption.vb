' Defines settable color, text and disabled, hidden and selected flags for a drop-down option.
Imports System.Drawing

Public Interface IPWDropDownOption
    Property AccentColor() As Color
    Property Text() As String
    Property Disabled() As Boolean
    Property Hidden() As Boolean
    Property Selected() As Boolean
End Interface
