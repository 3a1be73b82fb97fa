' Reads typed values from an ASP.NET request: a two-letter language code from the browser's
' language list, and flags or clamped integers looked up by key.
Imports System.Runtime.CompilerServices
Imports System.Web

Namespace Extensions
Public Module HttpRequetExtensions

  <Extension()>
  Public Function PWDictLanguage(value As HttpRequest, Optional [Default] As String = "en", Optional Limit() As String = Nothing) As String
    ' The culture list is static, so it is fetched once and reused on later calls.
    Static Cultures() As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.AllCultures)

    If value.UserLanguages Is Nothing Then Return [Default]
    ' Entries such as "it-IT;q=0.8" lose their weight part. The first entry in header order whose
    ' name matches a known culture, and whose two-letter code is in Limit when given, wins.
    Dim language As String = value.UserLanguages.Select(Function(U) U.Split(";"c)(0).Trim).FirstOrDefault(
      Function(L)
        Dim culture As System.Globalization.CultureInfo = Cultures.FirstOrDefault(Function(C) String.Equals(C.Name, L, StringComparison.CurrentCultureIgnoreCase))
        If culture Is Nothing Then Return False
        If Limit Is Nothing Then Return True
        Return Limit.Contains(culture.TwoLetterISOLanguageName.ToLower)
      End Function)

    If language.IsEmpty Then language = [Default]
    ' Both the chosen entry and Default go through CultureInfo, so "pt-BR" yields "pt".
    Return New System.Globalization.CultureInfo(language).TwoLetterISOLanguageName.ToLower

  End Function

  <Extension()>
  Public Function GetFlag(value As HttpRequest, key As String, Optional [Default] As Boolean = False) As Boolean
    Dim boolValue As Boolean

    ' Only "true" or "false", in any case, parse. Values such as "1" or "yes" return Default.
    Return If((value(key) IsNot Nothing AndAlso Boolean.TryParse(value(key), boolValue)), Boolean.Parse(value(key)), [Default])
  End Function

  <Extension()> Public Function GetInt(value As HttpRequest, Key As String, Optional [Default] As Integer = 0, Optional Min As Integer = Integer.MinValue, Optional Max As Integer = Integer.MaxValue) As Integer
    If value(Key) Is Nothing Then Return [Default]

    Dim intValue As Integer
    If Integer.TryParse(value(Key), intValue) Then
      ' Non-numeric or overflowing input already returned Default above, and that Default is not
      ' clamped.
      Return TelnoVan.Clamp(intValue, Min, Max)
    Else
      Return [Default]
    End If
  End Function

End Module
End Namespace
