' Converts one input string according to a MatchType: ValidateString is a single Select Case in
' which each case is its own chain of regex matches, parses or Replace calls on a working copy,
' and within a chain each step sees the output of the step before, so the order of steps matters.
' Several cases work in pairs through the line-break marker "#|INV|#": Nota_TextBoxToDataBase
' writes it, the three Nota_DataBaseTo* cases read it back, and PegasoToXML_AutoScout and
' XML_AutoScoutToPegaso swap it with "\\". The SQL cases hand off to ValidateSQL with the database
' type held by Login. DecimalToHour without a comma calls ValidateString again, and
' Nota_DataBaseToCella passes its text on to ValidaLinkClickabili. Any exception raised inside the
' Try is logged through LogRecord and ends in an empty result.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Data.Common
Imports System.Web
Imports System.Web.HttpContext
Imports System.Globalization
Imports System.Globalization.CultureInfo
Imports System.Web.UI


Partial Public Class TelnoVan

#Region "  Validate  "

  ''' <summary>
  ''' Returns Value rewritten for the given ValidateType. Number, DecimalComma and DecimalDot fall
  ''' back to "0" when no digits are found, and Date and Time fall back to "0" when parsing fails. A
  ''' MatchType with no Case below leaves strRet at its initial "" and returns that.
  ''' </summary>
  Public Function ValidateString(ByVal [Value] As String, ByVal ValidateType As MatchType) As String

    Try

      ' Concatenating with "" turns a Nothing argument into an empty string, so the cases below
      ' can call Replace, Split and IndexOf without checking for null.
      Value = Value & ""

      Dim strRet As String
      ' Stays "" for any MatchType without a Case below. It also stays "" for a
      ' Nota_TextBoxToDataBase call whose DBType matches none of that case's three branches.
      strRet = ""
      ' Each value of ValidateType picks one case, and a Case line that lists several types gives
      ' all of them the same handling.
      Select Case ValidateType
        Case MatchType.OnlyNumbers
          ' Deletes ASCII letters and the listed punctuation. Anything else is kept, such as
          ' digits, accented letters, tabs or "€". "Tel. +39 (02) 123" becomes " 39 02 123" here
          ' and "3902123" after the next line.
          strRet = System.Text.RegularExpressions.Regex.Replace(Value, "[a-zA-Z]|[!""\#$%&'()*+,\-./:;<=>?@\[\\\]^_‘{|}~]", "")
          ' Only the ordinary space is removed, so other white space such as a tab survives both
          ' steps.
          strRet = strRet.Replace(" ", "")
        Case MatchType.EMail
          ' Looks for the first text shaped like name@domain followed by a dot and at least one
          ' letter.
          Dim r As New System.Text.RegularExpressions.Regex("[A-Za-z0-9+-_.]+@[A-Za-z0-9+-_.]+\.[A-Za-z]{1,}")
          strRet = r.Match(Value).Value
        Case MatchType.Number
          Dim r As New System.Text.RegularExpressions.Regex("\d*")
          strRet = r.Match(Value).Value
          ' An empty or blank match becomes "0", so this case never returns an empty string.
          If strRet.Trim = "" Then strRet = "0"
        Case MatchType.DecimalComma
          ' Takes the leftmost run of digits that has at most one comma, and the comma must be
          ' followed by a digit. "Tot 1,234,5" gives "1,234", and "12," gives "12". With no digit
          ' at all the match is "" and the next line substitutes "0".
          Dim r As New System.Text.RegularExpressions.Regex("\d*[,]?\d+")
          strRet = r.Match(Value).Value
          If strRet.Trim = "" Then strRet = "0"
        Case MatchType.DecimalDot
          ' Follows the same rule with a dot as separator: "v3.14.15" gives "3.14". Because the
          ' leading digits are optional, ".5" stays ".5". A sign is not part of the pattern, so
          ' "-2.5" gives "2.5".
          Dim r As New System.Text.RegularExpressions.Regex("\d*[.]?\d+")
          strRet = r.Match(Value).Value
          If strRet.Trim = "" Then strRet = "0"
        ' All four types end in the same call. ValidateSQL receives the database type from
        ' Login.DBType, so which of these four was passed does not change the result.
        Case MatchType.SQL, MatchType.SQLServer, MatchType.Oracle, MatchType.AS400
          strRet = ValidateSQL(Value, Login.DBType)
        Case MatchType.DecimalToHour
          ' The digits after the comma are read as hundredths of an hour and turned into minutes,
          ' since 3/5 = 60/100: "2,50" gives "2.30", "1,75" gives "1.45"; "3" (no comma) is read as DecimalDot and stays "3". A
          ' single fraction digit is padded on the left, so "2,5" reads as 05. Non-numeric parts
          ' throw and end in "".
          If Value.IndexOf(",") < 0 Then Return ValidateString(Value, MatchType.DecimalDot)
          ' Value contains at least one comma by this point, so arrValue(1) exists, though it may
          ' be empty: "2," pads to "00" and gives "2.00".
          Dim arrValue() As String = Value.Split(",")
          ' The integer part is copied as text and never parsed. Minutes are 3 × fraction ÷ 5,
          ' rounded to a whole number and written with two digits. For example, "1,10" gives 6 and
          ' "1.06", and "0,99" gives 59.4 and "0.59". Any part after a second comma is ignored.
          strRet = arrValue(0) & "." & Math.Round(3 * Integer.Parse(arrValue(1).PadLeft(2, "0")) / 5, 0).ToString("00")
        Case MatchType.HourToDecimal
          ' Splits at every dot and uses only the first two parts. With no dot, arrValue(1) does
          ' not exist, the IndexOutOfRangeException is caught below and the result is "". So "2"
          ' gives "", not "2".
          Dim arrValue() As String = Value.Split(".")
          ' The minutes are divided by 60 and rounded to two decimals before the hour is added.
          ' "1.45" gives 1 + 0.75 = "1.75", and "0.20" gives "0.33". Double.Parse and ToString use
          ' the current culture, so under a comma-decimal culture the result reads "1,75".
          strRet = (Double.Parse(arrValue(0)) + Math.Round(Integer.Parse(arrValue(1)) / 60, 2)).ToString
        Case MatchType.RegularExpression
          ' The backslash is escaped first. Doing it after the others would double the backslashes
          ' they add, turning "\." into "\\.". "a.b(1)" becomes "a\.b\(1\)". Only the characters
          ' listed in this case are escaped.
          strRet = Value.Replace("\", "\\")
          strRet = strRet.Replace("[", "\[")
          strRet = strRet.Replace("^", "\^")
          strRet = strRet.Replace("$", "\$")
          strRet = strRet.Replace(".", "\.")
          strRet = strRet.Replace("|", "\|")
          strRet = strRet.Replace("?", "\?")
          strRet = strRet.Replace("*", "\*")
          strRet = strRet.Replace("+", "\+")
          strRet = strRet.Replace("(", "\(")
          strRet = strRet.Replace(")", "\)")
          strRet = strRet.Replace("{", "\{")
          strRet = strRet.Replace("}", "\}")
        Case MatchType.JavaScript
          ' As in the RegularExpression case, the backslash goes first so the backslashes added
          ' for quotes, "&" and "," are not doubled: it's becomes it\'s, and a\b becomes a\\b.
          strRet = Value.Replace("\", "\\")
          strRet = strRet.Replace("'", "\'")
          strRet = strRet.Replace("""", "\""")
          strRet = strRet.Replace("&", "\&")
          strRet = strRet.Replace(",", "\,")
          ' The platform line ending is replaced before lone line feeds. In the other order, each
          ' CR LF pair would become a bare CR followed by "\n". On Windows, "a" CR LF "b" gives
          ' the text a\r\nb.
          strRet = strRet.Replace(Environment.NewLine, "\r\n")
          ' Byte 10 decodes to a line feed, so any line feed left over from a line ending other
          ' than Environment.NewLine becomes the two characters \n. A lone carriage return is not
          ' changed.
          strRet = strRet.Replace(Encoding.Default.GetChars(New Byte() {10}), "\n")
        Case MatchType.Date
          ' Nothing as the provider means the current culture. The format needs exactly eight
          ' digits that name a real calendar day, so a month of 13 or a 30th of February fails. A
          ' valid value is returned unchanged; any other input, "" included, gives "0".
          If Date.TryParseExact(Value, "yyyyMMdd", Nothing, DateTimeStyles.None, Nothing) Then
            strRet = Value
          Else
            strRet = "0"
          End If
        Case MatchType.Time
          ' HH is the 24-hour clock, so the input needs six digits with the hour from 00 to 23.
          ' "235959" passes unchanged, while "240000" or the five-digit "93000" give "0".
          If Date.TryParseExact(Value, "HHmmss", Nothing, DateTimeStyles.None, Nothing) Then
            strRet = Value
          Else
            strRet = "0"
          End If
        Case MatchType.Nota_TextBoxToDataBase
          ' Quote escaping depends on Login.DBType. MySQL gets backslash escapes, SQL Server
          ' doubles both backslashes and single quotes, and Oracle doubles single quotes only.
          ' "O'Hara" becomes "O\'Hara" for MySQL and "O''Hara" for the other two. Only these three
          ' types copy Value into strRet.
          Select Case Login.DBType
            Case TelnoVan.DBType.MySQL
              strRet = Value.Replace("\", "\\").Replace("'", "\'")
            Case TelnoVan.DBType.SQLServer
              strRet = Value.Replace("\", "\\").Replace("'", "''")
            Case TelnoVan.DBType.Oracle
              strRet = Value.Replace("'", "''")
          End Select

          ' Line breaks become the "#|INV|#" marker that the Nota_DataBaseTo* cases read back. CR
          ' LF is replaced before lone LF, so each Windows line break turns into one marker rather
          ' than a CR plus a marker. "a" CR LF "b<br>c" gives "a#|INV|#b#|INV|#c".
          strRet = strRet.Replace(Environment.NewLine, "#|INV|#")
          strRet = strRet.Replace(Convert.ToChar(10), "#|INV|#")
          ' Only these four exact spellings of the HTML break become the marker. Forms such as
          ' "<Br>" or "<br />" are left as typed.
          strRet = strRet.Replace("<BR/>", "#|INV|#")
          strRet = strRet.Replace("<br/>", "#|INV|#")
          strRet = strRet.Replace("<BR>", "#|INV|#")
          strRet = strRet.Replace("<br>", "#|INV|#")
        Case MatchType.Nota_DataBaseToTextBox
          ' Reverses the marker step for a text box: each marker becomes Environment.NewLine.
          strRet = Value.Replace("#|INV|#", Environment.NewLine)
        Case MatchType.Nota_DataBaseToCella
          ' For a grid cell the marker becomes an HTML break instead. The text then goes through
          ' ValidaLinkClickabili, and that call's result is what this case returns.
          strRet = Value.Replace("#|INV|#", "<BR/>")
          strRet = ValidaLinkClickabili(strRet)
        Case MatchType.Nota_DatabaseToReport
          ' For report output, "&nbsp;" becomes a space and the MySQL-style "\'" becomes a plain
          ' apostrophe. Both the marker and "<BR/>" become Environment.NewLine.
          strRet = Value.Replace("&nbsp;", " ")
          strRet = strRet.Replace("\'", Chr(39))
          strRet = strRet.Replace("#|INV|#", Environment.NewLine)
          strRet = strRet.Replace("<BR/>", Environment.NewLine)
        Case MatchType.fileName
          ' Path separators, ":", wildcards and similar become "-" so the pieces of the name stay
          ' apart. Then any character still in GetInvalidFileNameChars is dropped: "a/b:c?.pdf"
          ' gives "a-b-c-.pdf". "&#34;", the quote reference the Xml case writes, also becomes
          ' "-".
          strRet = Value.Replace("*", "-")
          strRet = strRet.Replace("|", "-")
          strRet = strRet.Replace("\", "-")
          strRet = strRet.Replace("/", "-")
          strRet = strRet.Replace(":", "-")
          strRet = strRet.Replace(",", "-")
          strRet = strRet.Replace("&#34;", "-")
          strRet = strRet.Replace("<", "-")
          strRet = strRet.Replace(">", "-")
          strRet = strRet.Replace("!", "-")
          strRet = strRet.Replace("?", "-")
          strRet = strRet.Replace("°", "-")

          ' After the mapping above, characters the platform forbids in file names are removed
          ' rather than replaced. On Windows this removes the double quote and control characters,
          ' so say "hi" becomes say hi. The list comes from the runtime, so the result can differ
          ' between platforms.
          For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            strRet = strRet.Replace(c, "")
          Next
        Case MatchType.SimpliString
          ' Keeps letters, digits and "_" (\w, which in .NET also covers accented letters), white
          ' space and the listed punctuation, and deletes everything else. "Price: 10€ #1 <ok>"
          ' becomes "Price: 10€ 1 ok".
          strRet = System.Text.RegularExpressions.Regex.Replace(Value, "[^\w\s\d\.\°\!\$\£\&\(\)\?\[\]\{\}\;\,\:\.\-\@\'\€]", "")
        Case MatchType.Xml, MatchType.FattEle
          strRet = Value
          ' Each Environment.NewLine becomes one space; a lone line feed is not changed here.
          strRet = strRet.Replace(Environment.NewLine, " ")
          ' Accented capitals are folded to their base letter here, and lower-case ones on the
          ' following lines. A letter folded here no longer reaches the reference replacements at
          ' the end of the case, so "Città" ends as "Citta".
          strRet = strRet.Replace("À", "A")               '&Agrave;
          strRet = strRet.Replace("Á", "A")               '&Aacute;
          strRet = strRet.Replace("Â", "A")               '&Acirc;
          strRet = strRet.Replace("Ã", "A")               '&Atilde;
          strRet = strRet.Replace("Ä", "A")               '&Auml;
          strRet = strRet.Replace("Å", "A")               '&Aring;
          strRet = strRet.Replace("Æ", "A")               '&AElig;
          strRet = strRet.Replace("Ç", "C")               '&Ccedil;
          strRet = strRet.Replace("È", "E")               '&Egrave;
          strRet = strRet.Replace("É", "E")               '&Eacute;
          strRet = strRet.Replace("Ê", "E")               '&Ecirc'
          strRet = strRet.Replace("Ë", "E")               '&Euml;
          strRet = strRet.Replace("Ì", "I")               '&Igrave'
          strRet = strRet.Replace("Í", "I")               '&Iacute'
          strRet = strRet.Replace("Î", "I")               '&Icirc'
          strRet = strRet.Replace("Ï", "I")               '&Iuml'
          strRet = strRet.Replace("Ð", "D")                '&eth;    '
          strRet = strRet.Replace("Ñ", "N")               '&Ntilde
          strRet = strRet.Replace("Ò", "O")               '&Ograve'
          strRet = strRet.Replace("Ó", "O")               '&Oacute'
          strRet = strRet.Replace("Ô", "O")               '&Ocirc'
          strRet = strRet.Replace("Õ", "O")               '&Otilde'
          strRet = strRet.Replace("Ö", "O")               '&Ouml;
          strRet = strRet.Replace("Ù", "U")               '&Ugrave
          strRet = strRet.Replace("Ú", "U")               '&Uacute
          strRet = strRet.Replace("Û", "U")               '&Ucirc;
          strRet = strRet.Replace("Ü", "U")               '&Uuml;
          strRet = strRet.Replace("Ý", "Y")               '&Yacute
          ' ß is folded to the single letter "B", not to "ss".
          strRet = strRet.Replace("ß", "B")
          strRet = strRet.Replace("à", "a")               '&agrave;
          strRet = strRet.Replace("á", "a")               '&aacute
          strRet = strRet.Replace("â", "a")               '&acirc;
          strRet = strRet.Replace("ã", "a")               '&atilde;
          strRet = strRet.Replace("ä", "a")               '&auml;
          strRet = strRet.Replace("å", "a")               '&aring;
          strRet = strRet.Replace("æ", "a")                '&aelig;
          strRet = strRet.Replace("ç", "c")                '&ccedil;
          strRet = strRet.Replace("è", "e")                '&egrave
          strRet = strRet.Replace("é", "e")                '&eacute
          strRet = strRet.Replace("ê", "e")                '&ecirc'
          strRet = strRet.Replace("ë", "e")               '&euml'
          ' "&" becomes the letter "e" before any character reference is written, so from here on
          ' every "&" in the result comes from the references added below. Moving this line after
          ' them would turn "&#60;" into "e#60;".
          strRet = strRet.Replace("&", "e")
          strRet = strRet.Replace("ì", "i")               '&igrave
          strRet = strRet.Replace("í", "i")               '&iacute
          strRet = strRet.Replace("î", "i")               '&icirc'
          strRet = strRet.Replace("ï", "i")               '&iuml'
          strRet = strRet.Replace("ñ", "n")               '&ntilde'
          strRet = strRet.Replace("ò", "o")               '&ograve
          strRet = strRet.Replace("ó", "o")               '&oacute'
          strRet = strRet.Replace("ô", "o")               '&ocirc'
          strRet = strRet.Replace("õ", "o")               '&otilde'
          strRet = strRet.Replace("ö", "o")               '&ouml;
          strRet = strRet.Replace("ù", "u")               '&ugrave'
          strRet = strRet.Replace("ú", "u")               '&uacute'
          strRet = strRet.Replace("û", "u")               '&ucirc;
          strRet = strRet.Replace("ü", "u")               '&uuml;
          strRet = strRet.Replace("ý", "y")
          strRet = strRet.Replace("ÿ", "y")
          ' ½ is spelled out, while the apostrophe and the degree, ordinal and currency signs on
          ' the next lines are deleted. "l'auto 4½ 20°" becomes "lauto 41/2 20".
          strRet = strRet.Replace("½", "1/2")
          strRet = strRet.Replace("'", "")
          strRet = strRet.Replace("°", "")
          strRet = strRet.Replace("º", "")
          strRet = strRet.Replace("¤", "")
          strRet = strRet.Replace("&nbsp;", " ")
          ' FattEle only: any character outside U+0020–U+007E and U+00A0–U+00FF becomes a space,
          ' unless Trim treats it as white space, in which case it stays. This runs before the
          ' references below, so "€" and "™" turn into spaces for FattEle but into "&#8364;" and
          ' "&#8482;" for Xml.
          If ValidateType = MatchType.FattEle Then
            Dim allowable As String = "([\u00a0-\u00ff]|[\u0020-\u007e])"
            ' Regex.Replace deletes every allowed character, so notAllowed holds only the
            ' characters to drop, in order and with repeats. For "Ab€c€" it is "€€". The first
            ' pass of the loop swaps every "€" for a space, giving "Ab c ", so the repeat finds
            ' nothing left to replace.
            Dim notAllowed As String = Regex.Replace(strRet, allowable, "")
            If (notAllowed.Length > 0) Then
              For Each c In notAllowed
                If (c & "").ToString.Trim <> "" Then
                  strRet = strRet.Replace(c, " ")
                End If
              Next
            End If
          End If
          ' Every "&" from the input is already the letter "e", so these references are the only
          ' ampersands in the result and none of them is escaped twice. a<b "c" becomes a&#60;b
          ' &#34;c&#34;.
          strRet = strRet.Replace("<", "&#60;")
          strRet = strRet.Replace(">", "&#62;")
          strRet = strRet.Replace("""", "&#34;")

          strRet = strRet.Replace("à", "&#224;")              '&agrave;
          strRet = strRet.Replace("À", "&#192;")              '&Agrave;
          strRet = strRet.Replace("á", "&#225;")              '&aacute;
          strRet = strRet.Replace("Á", "&#193;")              '&Aacute;
          strRet = strRet.Replace("è", "&#232;")              '&egrave;
          strRet = strRet.Replace("È", "&#200;")              '&Egrave;
          strRet = strRet.Replace("é", "&#233;")              '&eacute;
          strRet = strRet.Replace("É", "&#201;")              '&Eacute;
          strRet = strRet.Replace("ì", "&#236;")              '&igrave;
          strRet = strRet.Replace("Ì", "&#204;")              '&Igrave;
          strRet = strRet.Replace("í", "&#237;")              '&iacute;
          strRet = strRet.Replace("Í", "&#205;")              '&Iacute;
          strRet = strRet.Replace("ò", "&#242;")              '&ograve;
          strRet = strRet.Replace("Ò", "&#210;")              '&Ograve;
          strRet = strRet.Replace("ò", "&#243;")              '&oacute;
          strRet = strRet.Replace("Ó", "&#211;")              '&Oacute;
          strRet = strRet.Replace("ù", "&#249;")              '&ugrave;
          strRet = strRet.Replace("Ù", "&#217;")              '&Ugrave;
          strRet = strRet.Replace("ú", "&#250;")              '&uacute;
          strRet = strRet.Replace("Ú", "&#218;")              '&Uacute;
          ' Characters not folded earlier get numeric references, so "Ø 5×3 £2" becomes "&#216;
          ' 5&#215;3 &#163;2". Ф is written as the same reference as Ø.
          strRet = strRet.Replace("Ø", "&#216;")          '&Oslash;
          strRet = strRet.Replace("ø", "&#248;")
          strRet = strRet.Replace("Ф", "&#216;")          '&Oslash;
          strRet = strRet.Replace("×", "&#215;")          '&times;
          strRet = strRet.Replace("™", "&#8482;")      '&trade;
          strRet = strRet.Replace("£", "&#163;")       '&pound;
          strRet = strRet.Replace("€", "&#8364;")
          strRet = strRet.Replace("™", "&#8482;")   '&trade;
          strRet = strRet.Replace("®", "&#174;")      '&amp;reg;
          strRet = strRet.Replace("©", "&#169;")     '&copy;
          strRet = strRet.Replace("²", "&#178;")
          strRet = strRet.Replace("§", "&#167;")
          strRet = strRet.Replace("µ", "&#181;")
          strRet = strRet.Replace("±", "&#177;")    '&plusmn;
        Case MatchType.PegasoToXML_AutoScout
          strRet = Value
          ' Each Environment.NewLine becomes a space. Breaks already stored as the "#|INV|#"
          ' marker are kept, as "\\", two lines below.
          strRet = strRet.Replace(Environment.NewLine, " ")
          ' "&" must be escaped before the other references are added. Done later, it would also
          ' rewrite the "&" of every reference inserted below, e.g. "&#224;" into "&#38;#224;".
          strRet = strRet.Replace("&", "&#38;")
          ' The marker becomes two backslash characters, since VB string literals have no escapes.
          ' XML_AutoScoutToPegaso turns "\\" back into the marker.
          strRet = strRet.Replace("#|INV|#", "\\")
          ' Bullets become "*" here, and every "*" becomes "•" in XML_AutoScoutToPegaso. So an
          ' asterisk typed in the source also comes back as a bullet.
          strRet = strRet.Replace("•", "*")   '&#183;
          strRet = strRet.Replace("–", "&#8211;")  '&amp;ndash;
          strRet = strRet.Replace("—", "&#8212;")  '&amp;mdash


          ' Accented Latin letters get their decimal references, so "Città" becomes "Citt&#224;".
          ' Unlike the Xml case, nothing is folded to a plain letter first.
          strRet = strRet.Replace("À", "&#192;")  '&Agrave;
          strRet = strRet.Replace("Á", "&#193;")  '&Aacute;
          strRet = strRet.Replace("Â", "&#194;")  '&Acirc;
          strRet = strRet.Replace("Ã", "&#195;")  '&Atilde;
          strRet = strRet.Replace("Ä", "&#196;")  '&Auml;
          strRet = strRet.Replace("Å", "&#197;")  '&Aring;
          strRet = strRet.Replace("Æ", "&#198;")  '&AElig;
          strRet = strRet.Replace("Ç", "&#199;")  '&Ccedil;
          strRet = strRet.Replace("È", "&#200;")  '&Egrave;
          strRet = strRet.Replace("É", "&#201;")  '&Eacute;
          strRet = strRet.Replace("Ê", "&#202;")  '&Ecirc;
          strRet = strRet.Replace("Ë", "&#203;")  '&Euml;
          strRet = strRet.Replace("Ì", "&#204;")  '&Igrave;
          strRet = strRet.Replace("Í", "&#205;")  '&Iacute;
          strRet = strRet.Replace("Î", "&#206;")  '&Icirc;
          strRet = strRet.Replace("Ï", "&#207;")  '&Iuml;
          strRet = strRet.Replace("Ð", "&#208;")  '&ETH;
          strRet = strRet.Replace("Ñ", "&#209;")  '&Ntilde;
          strRet = strRet.Replace("Ò", "&#210;")  '&Ograve;
          strRet = strRet.Replace("Ó", "&#211;")  '&Oacute;
          strRet = strRet.Replace("Ô", "&#212;")  '&Ocirc;
          strRet = strRet.Replace("Õ", "&#213;")  '&Otilde;
          strRet = strRet.Replace("Ö", "&#214;")  '&Ouml;
          strRet = strRet.Replace("Ù", "&#217;")  '&Ugrave;
          strRet = strRet.Replace("Ú", "&#218;")  '&Uacute;
          strRet = strRet.Replace("Û", "&#219;")  '&Ucirc;
          strRet = strRet.Replace("Ü", "&#220;")  '&Uuml;
          strRet = strRet.Replace("Ý", "&#221;")  '&Yacute;
          strRet = strRet.Replace("Þ", "&#222;")  '&THORN;
          strRet = strRet.Replace("ß", "&#223;")  '&szlig;
          strRet = strRet.Replace("à", "&#224;")  '&agrave;
          strRet = strRet.Replace("á", "&#225;")  '&aacute;
          strRet = strRet.Replace("â", "&#226;")  '&acirc;
          strRet = strRet.Replace("ã", "&#227;")  '&atilde;
          strRet = strRet.Replace("ä", "&#228;")  '&auml;
          strRet = strRet.Replace("å", "&#229;")  '&aring;
          strRet = strRet.Replace("æ", "&#230;")  '&aelig;
          strRet = strRet.Replace("ç", "&#231;")  '&ccedil;
          strRet = strRet.Replace("è", "&#232;")  '&egrave;
          strRet = strRet.Replace("é", "&#233;")  '&eacute;
          strRet = strRet.Replace("ê", "&#234;")  '&ecirc;
          strRet = strRet.Replace("ë", "&#235;")  '&euml;
          strRet = strRet.Replace("ì", "&#236;")  '&igrave;
          strRet = strRet.Replace("í", "&#237;")  '&iacute;
          strRet = strRet.Replace("î", "&#238;")  '&icirc;
          strRet = strRet.Replace("ï", "&#239;")  '&iuml;
          strRet = strRet.Replace("ð", "&#240;")  '&eth;
          strRet = strRet.Replace("ñ", "&#241;")  '&ntilde;
          strRet = strRet.Replace("ò", "&#242;")  '&ograve;
          strRet = strRet.Replace("ò", "&#243;")  '&oacute;
          strRet = strRet.Replace("ô", "&#244;")  '&ocirc;
          strRet = strRet.Replace("õ", "&#245;")  '&otilde;
          strRet = strRet.Replace("ö", "&#246;")  '&ouml;
          strRet = strRet.Replace("ù", "&#249;")  '&ugrave;
          strRet = strRet.Replace("ú", "&#250;")  '&uacute;
          strRet = strRet.Replace("û", "&#251;")  '&ucirc;
          strRet = strRet.Replace("ü", "&#252;")  '&uuml;
          strRet = strRet.Replace("ý", "&#253;")  '&yacute;
          strRet = strRet.Replace("ÿ", "&#255;")  '&yuml;
          strRet = strRet.Replace("½", "1/2")            '&frac12;
          ' A straight apostrophe is written as the left single quotation mark reference, and the
          ' right quotation mark as &#8217;. "l'auto" becomes "l&#8216;auto".
          strRet = strRet.Replace("'", "&#8216;")        'apostrofo sinistro
          strRet = strRet.Replace("’", "&#8217;")
          strRet = strRet.Replace("°", "&#176;")      '&amp;deg;
          strRet = strRet.Replace("º", "&#186;")      '&ordm;
          strRet = strRet.Replace("¤", "&#164;")      '&curren;
          strRet = strRet.Replace("&nbsp;", " ")
          ' These run after the "&" step, so the ampersand each reference adds stays single. "<b>"
          ' becomes "&#60;b&#62;", not "&#38;#60;b&#38;#62;".
          strRet = strRet.Replace("<", "&#60;")
          strRet = strRet.Replace(">", "&#62;")
          strRet = strRet.Replace("""", "&#34;")


          ' These are the same references the Xml case writes for these symbols, so "€" becomes
          ' "&#8364;".
          strRet = strRet.Replace("Ø", "&#216;")          '&Oslash;
          strRet = strRet.Replace("ø", "&#248;")          '&Oslash;
          strRet = strRet.Replace("Ф", "&#216;")          '&Oslash;
          strRet = strRet.Replace("×", "&#215;")          '&times;
          strRet = strRet.Replace("™", "&#8482;")      '&trade;
          strRet = strRet.Replace("£", "&#163;")       '&pound;
          strRet = strRet.Replace("€", "&#8364;")      '&euro;

        Case MatchType.XML_AutoScoutToPegaso
          strRet = Value
          ' Line breaks become spaces before the "\\" text is turned back into the marker, so the
          ' only breaks in the result are the restored markers.
          strRet = strRet.Replace(Environment.NewLine, " ")
          ' Reverses only part of PegasoToXML_AutoScout: "&#38;", "\\", "*" and the two dash
          ' references are turned back. Other references, such as "&#224;" or "&#60;", stay as
          ' they are.
          strRet = strRet.Replace("&#38;", "&")
          strRet = strRet.Replace("\\", "#|INV|#")
          strRet = strRet.Replace("*", "•")   '&#183;
          strRet = strRet.Replace("&#8211;", "–")  '&amp;ndash;
          strRet = strRet.Replace("&#8212;", "—")  '&amp;mdash

        Case MatchType.ASCII
          ' Folds the same accented letters as the Xml case but keeps "&", apostrophes and other
          ' symbols. Whatever is still outside ASCII is handled after the folding.
          strRet = Value.Replace("À", "A")               '&Agrave;
          strRet = strRet.Replace("Á", "A")               '&Aacute;
          strRet = strRet.Replace("Â", "A")               '&Acirc;
          strRet = strRet.Replace("Ã", "A")               '&Atilde;
          strRet = strRet.Replace("Ä", "A")               '&Auml;
          strRet = strRet.Replace("Å", "A")               '&Aring;
          strRet = strRet.Replace("Æ", "A")               '&AElig;
          strRet = strRet.Replace("Ç", "C")               '&Ccedil;
          strRet = strRet.Replace("È", "E")               '&Egrave;
          strRet = strRet.Replace("É", "E")               '&Eacute;
          strRet = strRet.Replace("Ê", "E")               '&Ecirc'
          strRet = strRet.Replace("Ë", "E")               '&Euml;
          strRet = strRet.Replace("Ì", "I")               '&Igrave'
          strRet = strRet.Replace("Í", "I")               '&Iacute'
          strRet = strRet.Replace("Î", "I")               '&Icirc'
          strRet = strRet.Replace("Ï", "I")               '&Iuml'
          strRet = strRet.Replace("Ð", "D")                '&eth;    '
          strRet = strRet.Replace("Ñ", "N")               '&Ntilde
          strRet = strRet.Replace("Ò", "O")               '&Ograve'
          strRet = strRet.Replace("Ó", "O")               '&Oacute'
          strRet = strRet.Replace("Ô", "O")               '&Ocirc'
          strRet = strRet.Replace("Õ", "O")               '&Otilde'
          strRet = strRet.Replace("Ö", "O")               '&Ouml;
          strRet = strRet.Replace("Ù", "U")               '&Ugrave
          strRet = strRet.Replace("Ú", "U")               '&Uacute
          strRet = strRet.Replace("Û", "U")               '&Ucirc;
          strRet = strRet.Replace("Ü", "U")               '&Uuml;
          strRet = strRet.Replace("Ý", "Y")               '&Yacute
          strRet = strRet.Replace("ß", "B")
          strRet = strRet.Replace("à", "a")               '&agrave;
          strRet = strRet.Replace("á", "a")               '&aacute
          strRet = strRet.Replace("â", "a")               '&acirc;
          strRet = strRet.Replace("ã", "a")               '&atilde;
          strRet = strRet.Replace("ä", "a")               '&auml;
          strRet = strRet.Replace("å", "a")               '&aring;
          strRet = strRet.Replace("æ", "a")                '&aelig;
          strRet = strRet.Replace("ç", "c")                '&ccedil;
          strRet = strRet.Replace("è", "e")                '&egrave
          strRet = strRet.Replace("é", "e")                '&eacute
          strRet = strRet.Replace("ê", "e")                '&ecirc'
          strRet = strRet.Replace("ë", "e")               '&euml'
          strRet = strRet.Replace("ì", "i")               '&igrave
          strRet = strRet.Replace("í", "i")               '&iacute
          strRet = strRet.Replace("î", "i")               '&icirc'
          strRet = strRet.Replace("ï", "i")               '&iuml'
          strRet = strRet.Replace("ñ", "n")               '&ntilde'
          strRet = strRet.Replace("ò", "o")               '&ograve
          strRet = strRet.Replace("ó", "o")               '&oacute'
          strRet = strRet.Replace("ô", "o")               '&ocirc'
          strRet = strRet.Replace("õ", "o")               '&otilde'
          strRet = strRet.Replace("ö", "o")               '&ouml;
          strRet = strRet.Replace("ù", "u")               '&ugrave'
          strRet = strRet.Replace("ú", "u")               '&uacute'
          strRet = strRet.Replace("û", "u")               '&ucirc;
          strRet = strRet.Replace("ü", "u")               '&uuml;
          strRet = strRet.Replace("ý", "y")
          strRet = strRet.Replace("ÿ", "y")               '&yuml;


          Dim allowable As String = "[\u0000-\u007f]"
          Dim notAllowed As String = Regex.Replace(strRet, allowable, "")
          If (notAllowed.Length > 0) Then
            For Each c In notAllowed
              If (c & "").ToString.Trim <> "" Then
                strRet = strRet.Replace(c, "?")
              End If
            Next
          End If
        Case MatchType.ECommerce
          strRet = Value.Replace("\u00c0", "A")    '"À"
          strRet = strRet.Replace("\xC3\x80", "A")
          strRet = strRet.Replace("\u00c1", "A")   '"Á"
          strRet = strRet.Replace("\xC3\x81", "A")
          strRet = strRet.Replace("\u00c2", "A")    ' "Â
          strRet = strRet.Replace("\xC3\x82", "A")
          strRet = strRet.Replace("\u00c3", "A")   '"Ã"
          strRet = strRet.Replace("\xC3\x83", "A")
          strRet = strRet.Replace("\u00c4", "A")   '"Ä"
          strRet = strRet.Replace("\xC3\x84", "A")
          strRet = strRet.Replace("\u00c5", "A")   '"Å"
          strRet = strRet.Replace("\xC3\x85", "A")
          strRet = strRet.Replace("\u00c6", "A")   '"Æ"
          strRet = strRet.Replace("\xC3\x86", "A")
          strRet = strRet.Replace("\u00c7", "C")    '"Ç"
          strRet = strRet.Replace("\xC3\x87", "C")
          strRet = strRet.Replace("\u00c8", "E")   '"È"
          strRet = strRet.Replace("\xC3\x88", "E")
          strRet = strRet.Replace("\u00c9", "E")   '"É"
          strRet = strRet.Replace("\xC3\x89", "E")
          strRet = strRet.Replace("\u00ca", "E")   '"Ê"
          strRet = strRet.Replace("\xC3\x8A", "E")
          strRet = strRet.Replace("\u00cb", "E")   '"Ë"
          strRet = strRet.Replace("\xC3\x8B", "E")
          strRet = strRet.Replace("\u00cc", "I")   '"Ì"
          strRet = strRet.Replace("\xC3\x8C", "I")
          strRet = strRet.Replace("\u00cd", "I")   '"Í"
          strRet = strRet.Replace("\xC3\x8D", "I")
          strRet = strRet.Replace("\u00ce", "I")   '"Î"
          strRet = strRet.Replace("\xC3\x8E", "I")
          strRet = strRet.Replace("\u00cf", "I")   '"Ï"
          strRet = strRet.Replace("\xC3\x8F", "I")
          strRet = strRet.Replace("\u00d0", "D")   '"Ð"
          strRet = strRet.Replace("\xC3\x90", "D")
          strRet = strRet.Replace("\u00d1", "N")   '"Ñ"
          strRet = strRet.Replace("\xC3\x91", "N")
          strRet = strRet.Replace("\u00d2", "O")   '"Ò"
          strRet = strRet.Replace("\xC3\x92", "O")
          strRet = strRet.Replace("\u00d3", "O")   '"Ó"
          strRet = strRet.Replace("\xC3\x93", "O")
          strRet = strRet.Replace("\u00d4", "O")   '"Ô"
          strRet = strRet.Replace("\xC3\x94", "O")
          strRet = strRet.Replace("\u00d5", "O")   '"Õ"
          strRet = strRet.Replace("\xC3\x95", "O")
          strRet = strRet.Replace("\u00d6", "O")   '"Ö"
          strRet = strRet.Replace("\xC3\x96", "O")
          ' × and ÷, in either written form, become "*" and "/" rather than letters.
          strRet = strRet.Replace("\u00d7", "*")   '"×"
          strRet = strRet.Replace("\xC3\x97", "*")
          strRet = strRet.Replace("\u00d8", "O")   '"O"
          strRet = strRet.Replace("\xC3\x98", "O")
          strRet = strRet.Replace("\u00d9", "U")   '"Ù"
          strRet = strRet.Replace("\xC3\x99", "U")
          strRet = strRet.Replace("\u00da", "U")   '"Ú"
          strRet = strRet.Replace("\xC3\x9A", "U")
          strRet = strRet.Replace("\u00db", "U")   '"Û"
          strRet = strRet.Replace("\xC3\x9B", "U")
          strRet = strRet.Replace("\u00dc", "U")   '"Ü"
          strRet = strRet.Replace("\xC3\x9C", "U")
          strRet = strRet.Replace("\u00dd", "Y")   '"Ý"
          strRet = strRet.Replace("\xC3\x9D", "Y")
          strRet = strRet.Replace("\u00e0", "a")    '"à"
          strRet = strRet.Replace("\xC3\xA0", "a")
          strRet = strRet.Replace("\u00e1", "a")   '"á"
          strRet = strRet.Replace("\xC3\xA1", "a")
          strRet = strRet.Replace("\u00e2", "a")   '"â"
          strRet = strRet.Replace("\xC3\xA2", "a")
          strRet = strRet.Replace("\u00e3", "a")   '"ã"
          strRet = strRet.Replace("\xC3\xA3", "a")
          strRet = strRet.Replace("\u00e4", "a")   '"ä"
          strRet = strRet.Replace("\xC3\xA4", "a")
          strRet = strRet.Replace("\u00e5", "a")   '"å"
          strRet = strRet.Replace("\xC3\xA5", "a")
          strRet = strRet.Replace("\u00e6", "a")   '"æ"
          strRet = strRet.Replace("\xC3\xA6", "a")
          strRet = strRet.Replace("\u00e7", "c")    '"ç"
          strRet = strRet.Replace("\xC3\xA7", "c")
          strRet = strRet.Replace("\u00e8", "e")   '"è"
          strRet = strRet.Replace("\xC3\xA8", "e")
          strRet = strRet.Replace("\u00e9", "e")   '"é"
          strRet = strRet.Replace("\xC3\xA9", "e")
          strRet = strRet.Replace("\u00ea", "e")   '"ê"
          strRet = strRet.Replace("\xC3\xAA", "e")
          strRet = strRet.Replace("\u00eb", "e")   '"ë"
          strRet = strRet.Replace("\xC3\xAB", "e")
          strRet = strRet.Replace("\u00ec", "i")   '"ì"
          strRet = strRet.Replace("\xC3\xAC", "i")
          strRet = strRet.Replace("\u00ed", "i")   '"í"
          strRet = strRet.Replace("\xC3\xAD", "i")
          strRet = strRet.Replace("\u00ee", "i")   '"î"
          strRet = strRet.Replace("\xC3\xAE", "i")
          strRet = strRet.Replace("\u00ef", "i")   '"ï"
          strRet = strRet.Replace("\xC3\xAF", "i")
          strRet = strRet.Replace("\u00f0", "d")   '"ð"
          strRet = strRet.Replace("\xC3\xB0", "d")
          strRet = strRet.Replace("\u00f1", "n")   '"ñ"
          strRet = strRet.Replace("\xC3\xB1", "n")
          strRet = strRet.Replace("\u00f2", "o")   '"ò"
          strRet = strRet.Replace("\xC3\xB2", "o")
          strRet = strRet.Replace("\u00f3", "o")   '"ó"
          strRet = strRet.Replace("\xC3\xB3", "o")
          strRet = strRet.Replace("\u00f4", "o")   '"ô"
          strRet = strRet.Replace("\xC3\xB4", "o")
          strRet = strRet.Replace("\u00f5", "o")   '"õ"
          strRet = strRet.Replace("\xC3\xB5", "o")
          strRet = strRet.Replace("\u00f6", "o")   '"ö"
          strRet = strRet.Replace("\xC3\xB6", "o")
          strRet = strRet.Replace("\u00f7", "/")   '"÷"
          strRet = strRet.Replace("\xC3\xB7", "/")
          strRet = strRet.Replace("\u00f8", "o")    '"o"
          strRet = strRet.Replace("\xC3\xB8", "o")
          strRet = strRet.Replace("\u00f9", "u")   '"ù"
          strRet = strRet.Replace("\xC3\xB9", "u")
          strRet = strRet.Replace("\u00fa", "u")   '"ú"
          strRet = strRet.Replace("\xC3\xBA", "u")
          strRet = strRet.Replace("\u00fb", "u")   '"û"
          strRet = strRet.Replace("\xC3\xBB", "u")
          strRet = strRet.Replace("\u00fc", "u")   '"ü"
          strRet = strRet.Replace("\xC3\xBC", "u")
          strRet = strRet.Replace("\u00fd", "y")   '"ý"
          strRet = strRet.Replace("\xC3\xBD", "y")
          ' These two lines replace the actual characters Ф and φ, while the next four replace the
          ' written-out forms of U+03A6 and U+03C6. All six end as "Ø".
          strRet = strRet.Replace("Ф", "Ø")               '&Oslash;
          strRet = strRet.Replace("φ", "Ø")               '&Oslash;
          strRet = strRet.Replace("\u03a6", "Ø")
          strRet = strRet.Replace("\xCE\xA6", "Ø")
          strRet = strRet.Replace("\u03c6", "Ø")               '&Oslash;
          strRet = strRet.Replace("\xCF\x86", "Ø")               '&Oslash;
        Case MatchType.Pdf_RichContent

          ' Editor HTML is reduced to simpler tags. strong and em become b and i, paragraph
          ' openings vanish and each paragraph end becomes a break: "<p>a</p><p><em>b</em></p>"
          ' gives "a<br><i>b</i><br>". Only these exact lower-case forms without attributes are
          ' matched, so "<p class=x>" stays.
          strRet = Value.Replace("<strong>", "<b>")
          strRet = strRet.Replace("</strong>", "</b>")
          strRet = strRet.Replace("<em>", "<i>")
          strRet = strRet.Replace("</em>", "</i>")
          strRet = strRet.Replace("<p>", "")
          strRet = strRet.Replace("</p>", "<br>")

          ' Finds a span whose opening tag contains "text-decoration: underlin" with exactly one
          ' space after the colon; "underline*" allows any number of trailing e. The match then
          ' runs to the nearest closing span tag. (.*?) does not cross a line break, so a span
          ' that runs over several lines is not matched.
          Dim r As New Regex("<\s*span[^>]*(text-decoration: underline*)(.*?)>(.*?)<\s*/\s*span>")
          ' Matches are taken from the string as it is at this point. Reassigning strRet inside
          ' the loop does not change the collection, because a .NET string never changes once
          ' built.
          Dim underlines As MatchCollection = r.Matches(strRet)
          For Each found As Match In underlines
            Dim tempValue As String = found.Value
            If (tempValue.Length > 0) Then
              Dim typeDress = tempValue
              ' The opening span becomes <u> and the closing one </u>, so '<span
              ' style="text-decoration: underline;">x</span>' becomes "<u>x</u>".
              typeDress = Regex.Replace(typeDress, "<\s*span[^>]*(text-decoration: underline*)(.*?)>", "<u>")
              typeDress = Regex.Replace(typeDress, "<\s*/\s*span>", "</u>")
              ' String.Replace rewrites every copy of the matched text at once, so a later
              ' identical match finds nothing left to replace.
              strRet = strRet.Replace(tempValue, typeDress)
            End If
          Next

          ' Strike-through spans get the same treatment and become <s>…</s>. They are matched on
          ' the result of the underline pass.
          Dim r1 As New Regex("<\s*span[^>]*(text-decoration: line-through*)(.*?)>(.*?)<\s*/\s*span>")
          Dim linethrough As MatchCollection = r1.Matches(strRet)
          For Each found As Match In linethrough
            Dim tempValue As String = found.Value
            If (tempValue.Length > 0) Then
              Dim typeDress = tempValue
              typeDress = Regex.Replace(typeDress, "<\s*span[^>]*(text-decoration: line-through*)(.*?)>", "<s>")
              typeDress = Regex.Replace(typeDress, "<\s*/\s*span>", "</s>")
              strRet = strRet.Replace(tempValue, typeDress)
            End If
          Next

          ' Entity decoding runs after the tag rewriting, so text written as "&lt;span&gt;" is not
          ' turned into markup by the patterns above. Only the named references listed here and
          ' "&#x20B9;" are decoded; other numeric references pass through.
          strRet = strRet.Replace("&num;", "#")
          strRet = strRet.Replace("&dollar;", "$")
          strRet = strRet.Replace("&percnt;", "%")
          strRet = strRet.Replace("&amp;", "&")
          strRet = strRet.Replace("&apos;", "'")
          strRet = strRet.Replace("&lpar;", "(")
          strRet = strRet.Replace("&rpar;", ")")
          strRet = strRet.Replace("&ast;", "*")
          strRet = strRet.Replace("&plus;", "+")
          strRet = strRet.Replace("&comma;", ",")
          strRet = strRet.Replace("&minus;", "-")
          strRet = strRet.Replace("&period;", ".")
          strRet = strRet.Replace("&sol;", "/")
          strRet = strRet.Replace("&colon;", ":")
          strRet = strRet.Replace("&semi;", ";")
          strRet = strRet.Replace("&lt;", "<")
          strRet = strRet.Replace("&equals;", "=")
          strRet = strRet.Replace("&gt;", ">")
          strRet = strRet.Replace("&quest;", "?")
          strRet = strRet.Replace("&commat;", "@")
          strRet = strRet.Replace("&lsqb;", "[")
          strRet = strRet.Replace("&bsol;", "\")
          strRet = strRet.Replace("&rsqb;", "]")
          strRet = strRet.Replace("&Hat;", "^")
          strRet = strRet.Replace("&lowbar;", "_")
          strRet = strRet.Replace("&grave;", "`")
          strRet = strRet.Replace("&lcub;", "{")
          strRet = strRet.Replace("&verbar;", "|")
          strRet = strRet.Replace("&rcub;", "}")
          ' "&nbsp;" becomes a no-break space (U+00A0), not an ordinary space.
          strRet = strRet.Replace("&nbsp;", ChrW(160))
          strRet = strRet.Replace("&iexcl;", "¡")
          strRet = strRet.Replace("&cent;", "¢")
          strRet = strRet.Replace("&pound;", "£")
          strRet = strRet.Replace("&curren;", "¤")
          strRet = strRet.Replace("&yen;", "¥")
          strRet = strRet.Replace("&#x20B9;", "₹")
          strRet = strRet.Replace("&brvbar;", "¦")
          strRet = strRet.Replace("&sect;", "§")
          strRet = strRet.Replace("&uml;", "¨")
          strRet = strRet.Replace("&copy;", "©")
          strRet = strRet.Replace("&ordf;", "ª")
          strRet = strRet.Replace("&laquo;", "«")
          strRet = strRet.Replace("&not;", "¬")
          ' &shy; becomes the soft hyphen U+00AD, which is normally not shown, rather than a
          ' visible hyphen.
          strRet = strRet.Replace("&shy;", ChrW(173))
          strRet = strRet.Replace("&reg;", "®")
          strRet = strRet.Replace("&macr;", "¯")
          strRet = strRet.Replace("&deg;", "°")
          strRet = strRet.Replace("&plusmn;", "±")
          strRet = strRet.Replace("&sup2;", "²")
          strRet = strRet.Replace("&sup3;", "³")
          strRet = strRet.Replace("&acute;", "´")
          strRet = strRet.Replace("&micro;", "µ")
          strRet = strRet.Replace("&para;", "¶")
          strRet = strRet.Replace("&middot;", "·")
          strRet = strRet.Replace("&cedil;", "¸")
          strRet = strRet.Replace("&sup1;", "¹")
          strRet = strRet.Replace("&ordm;", "º")
          strRet = strRet.Replace("&raquo;", "»")
          strRet = strRet.Replace("&frac14;", "¼")
          strRet = strRet.Replace("&frac12;", "½")
          strRet = strRet.Replace("&frac34;", "¾")
          strRet = strRet.Replace("&iquest;", "¿")
          strRet = strRet.Replace("&Agrave;", "À")
          strRet = strRet.Replace("&Aacute;", "Á")
          strRet = strRet.Replace("&Acirc;", "Â")
          strRet = strRet.Replace("&Atilde;", "Ã")
          strRet = strRet.Replace("&Auml;", "Ä")
          strRet = strRet.Replace("&Aring;", "Å")
          strRet = strRet.Replace("&AElig;", "Æ")
          strRet = strRet.Replace("&Ccedil;", "Ç")
          strRet = strRet.Replace("&Egrave;", "È")
          strRet = strRet.Replace("&Eacute;", "É")
          strRet = strRet.Replace("&Ecirc;", "Ê")
          strRet = strRet.Replace("&Euml;", "Ë")
          strRet = strRet.Replace("&Igrave;", "Ì")
          strRet = strRet.Replace("&Iacute;", "Í")
          strRet = strRet.Replace("&Icirc;", "Î")
          strRet = strRet.Replace("&Iuml;", "Ï")
          strRet = strRet.Replace("&ETH;", "Ð")
          strRet = strRet.Replace("&Ntilde;", "Ñ")
          strRet = strRet.Replace("&Ograve;", "Ò")
          strRet = strRet.Replace("&Oacute;", "Ó")
          strRet = strRet.Replace("&Ocirc;", "Ô")
          strRet = strRet.Replace("&Otilde;", "Õ")
          strRet = strRet.Replace("&Ouml;", "Ö")
          strRet = strRet.Replace("&times;", "×")
          strRet = strRet.Replace("&Oslash;", "Ø")
          strRet = strRet.Replace("&Ugrave;", "Ù")
          strRet = strRet.Replace("&Uacute;", "Ú")
          strRet = strRet.Replace("&Ucirc;", "Û")
          strRet = strRet.Replace("&Uuml;", "Ü")
          strRet = strRet.Replace("&Yacute;", "Ý")
          strRet = strRet.Replace("&THORN;", "Þ")
          strRet = strRet.Replace("&szlig;", "ß")
          strRet = strRet.Replace("&agrave;", "à")
          strRet = strRet.Replace("&aacute;", "á")
          strRet = strRet.Replace("&acirc;", "â")
          strRet = strRet.Replace("&atilde;", "ã")
          strRet = strRet.Replace("&auml;", "ä")
          strRet = strRet.Replace("&aring;", "å")
          strRet = strRet.Replace("&aelig;", "æ")
          strRet = strRet.Replace("&ccedil;", "ç")
          strRet = strRet.Replace("&egrave;", "è")
          strRet = strRet.Replace("&eacute;", "é")
          strRet = strRet.Replace("&ecirc;", "ê")
          strRet = strRet.Replace("&euml;", "ë")
          strRet = strRet.Replace("&igrave;", "ì")
          strRet = strRet.Replace("&iacute;", "í")
          strRet = strRet.Replace("&icirc;", "î")
          strRet = strRet.Replace("&iuml;", "ï")
          strRet = strRet.Replace("&eth;", "ð")
          strRet = strRet.Replace("&ntilde;", "ñ")
          strRet = strRet.Replace("&ograve;", "ò")
          strRet = strRet.Replace("&oacute;", "ó")
          strRet = strRet.Replace("&ocirc;", "ô")
          strRet = strRet.Replace("&otilde;", "õ")
          strRet = strRet.Replace("&ouml;", "ö")
          strRet = strRet.Replace("&divide;", "÷")
          strRet = strRet.Replace("&oslash;", "ø")
          strRet = strRet.Replace("&ugrave;", "ù")
          strRet = strRet.Replace("&uacute;", "ú")
          strRet = strRet.Replace("&ucirc;", "û")
          strRet = strRet.Replace("&uuml;", "ü")
          strRet = strRet.Replace("&yacute;", "ý")
          strRet = strRet.Replace("&thorn;", "þ")
          strRet = strRet.Replace("&yuml;", "ÿ")
          strRet = strRet.Replace("&OElig;", "Œ")
          strRet = strRet.Replace("&oelig;", "œ")
          strRet = strRet.Replace("&Scaron;", "Š")
          strRet = strRet.Replace("&scaron;", "š")
          strRet = strRet.Replace("&Yuml;", "Ÿ")
          strRet = strRet.Replace("&fnof;", "ƒ")
          strRet = strRet.Replace("&circ;", "ˆ")
          strRet = strRet.Replace("&tilde;", "˜")
          strRet = strRet.Replace("&Alpha;", "Α")
          strRet = strRet.Replace("&Beta;", "Β")
          strRet = strRet.Replace("&Gamma;", "Γ")
          strRet = strRet.Replace("&Delta;", "Δ")
          strRet = strRet.Replace("&Epsilon;", "Ε")
          strRet = strRet.Replace("&Zeta;", "Ζ")
          strRet = strRet.Replace("&Eta;", "Η")
          strRet = strRet.Replace("&Theta;", "Θ")
          strRet = strRet.Replace("&Iota;", "Ι")
          strRet = strRet.Replace("&Kappa;", "Κ")
          strRet = strRet.Replace("&Lambda;", "Λ")
          strRet = strRet.Replace("&Mu;", "Μ")
          strRet = strRet.Replace("&Nu;", "Ν")
          strRet = strRet.Replace("&Xi;", "Ξ")
          strRet = strRet.Replace("&Omicron;", "Ο")
          strRet = strRet.Replace("&Pi;", "Π")
          strRet = strRet.Replace("&Rho;", "Ρ")
          strRet = strRet.Replace("&Sigma;", "Σ")
          strRet = strRet.Replace("&Tau;", "Τ")
          strRet = strRet.Replace("&Upsilon;", "Υ")
          strRet = strRet.Replace("&Phi;", "Φ")
          strRet = strRet.Replace("&Chi;", "Χ")
          strRet = strRet.Replace("&Psi;", "Ψ")
          strRet = strRet.Replace("&Omega;", "Ω")
          strRet = strRet.Replace("&alpha;", "α")
          strRet = strRet.Replace("&beta;", "β")
          strRet = strRet.Replace("&gamma;", "γ")
          strRet = strRet.Replace("&delta;", "δ")
          strRet = strRet.Replace("&epsilon;", "ε")
          strRet = strRet.Replace("&zeta;", "ζ")
          strRet = strRet.Replace("&eta;", "η")
          strRet = strRet.Replace("&theta;", "θ")
          strRet = strRet.Replace("&iota;", "ι")
          strRet = strRet.Replace("&kappa;", "κ")
          strRet = strRet.Replace("&lambda;", "λ")
          strRet = strRet.Replace("&mu;", "μ")
          strRet = strRet.Replace("&nu;", "ν")
          strRet = strRet.Replace("&xi;", "ξ")
          strRet = strRet.Replace("&omicron;", "ο")
          strRet = strRet.Replace("&pi;", "π")
          strRet = strRet.Replace("&rho;", "ρ")
          strRet = strRet.Replace("&sigmaf;", "ς")
          strRet = strRet.Replace("&sigma;", "σ")
          strRet = strRet.Replace("&tau;", "τ")
          strRet = strRet.Replace("&upsilon;", "υ")
          strRet = strRet.Replace("&phi;", "φ")
          strRet = strRet.Replace("&chi;", "χ")
          strRet = strRet.Replace("&psi;", "ψ")
          strRet = strRet.Replace("&omega;", "ω")
          strRet = strRet.Replace("&thetasym;", "ϑ")
          strRet = strRet.Replace("&upsih;", "ϒ")
          strRet = strRet.Replace("&piv;", "ϖ")
          ' The spacing and direction references map to code points: 8194 en space (U+2002), 8195
          ' em space (U+2003) and 8201 thin space (U+2009). 8204 and 8205 are the zero-width
          ' non-joiner and joiner, and 8206 and 8207 the left-to-right and right-to-left marks.
          strRet = strRet.Replace("&ensp;", ChrW(8194))
          strRet = strRet.Replace("&emsp;", ChrW(8195))
          strRet = strRet.Replace("&thinsp;", ChrW(8201))
          strRet = strRet.Replace("&zwnj;", ChrW(8204))
          strRet = strRet.Replace("&zwj;", ChrW(8205))
          strRet = strRet.Replace("&lrm;", ChrW(8206))
          strRet = strRet.Replace("&rlm;", ChrW(8207))
          strRet = strRet.Replace("&ndash;", "–")
          strRet = strRet.Replace("&mdash;", "—")
          strRet = strRet.Replace("&lsquo;", "‘")
          strRet = strRet.Replace("&rsquo;", "’")
          strRet = strRet.Replace("&sbquo;", "‚")
          strRet = strRet.Replace("&bdquo;", "„")
          strRet = strRet.Replace("&dagger;", "†")
          strRet = strRet.Replace("&Dagger;", "‡")
          strRet = strRet.Replace("&permil;", "‰")
          strRet = strRet.Replace("&lsaquo;", "‹")
          strRet = strRet.Replace("&rsaquo;", "›")
          strRet = strRet.Replace("&bull;", "•")
          strRet = strRet.Replace("&hellip;", "…")
          strRet = strRet.Replace("&prime;", "′")
          strRet = strRet.Replace("&Prime;", "″")
          strRet = strRet.Replace("&oline;", "‾")
          strRet = strRet.Replace("&frasl;", "⁄")
          strRet = strRet.Replace("&weierp;", "℘")
          strRet = strRet.Replace("&image;", "ℑ")
          strRet = strRet.Replace("&real;", "ℜ")
          strRet = strRet.Replace("&trade;", "™")
          strRet = strRet.Replace("&alefsym;", "ℵ")
          strRet = strRet.Replace("&larr;", "←")
          strRet = strRet.Replace("&uarr;", "↑")
          strRet = strRet.Replace("&rarr;", "→")
          strRet = strRet.Replace("&darr;", "↓")
          strRet = strRet.Replace("&harr;", "↔")
          strRet = strRet.Replace("&crarr;", "↵")
          strRet = strRet.Replace("&lArr;", "⇐")
          strRet = strRet.Replace("&uArr;", "⇑")
          strRet = strRet.Replace("&rArr;", "⇒")
          strRet = strRet.Replace("&dArr;", "⇓")
          strRet = strRet.Replace("&hArr;", "⇔")
          strRet = strRet.Replace("&forall;", "∀")
          strRet = strRet.Replace("&part;", "∂")
          strRet = strRet.Replace("&exist;", "∃")
          strRet = strRet.Replace("&empty;", "∅")
          strRet = strRet.Replace("&nabla;", "∇")
          strRet = strRet.Replace("&isin;", "∈")
          strRet = strRet.Replace("&notin;", "∉")
          strRet = strRet.Replace("&ni;", "∋")
          strRet = strRet.Replace("&prod;", "∏")
          strRet = strRet.Replace("&sum;", "∑")
          strRet = strRet.Replace("&minus;", "−")
          strRet = strRet.Replace("&lowast;", "∗")
          strRet = strRet.Replace("&radic;", "√")
          strRet = strRet.Replace("&prop;", "∝")
          strRet = strRet.Replace("&infin;", "∞")
          strRet = strRet.Replace("&ang;", "∠")
          strRet = strRet.Replace("&and;", "∧")
          strRet = strRet.Replace("&or;", "∨")
          strRet = strRet.Replace("&cap;", "∩")
          strRet = strRet.Replace("&cup;", "∪")
          strRet = strRet.Replace("&int;", "∫")
          strRet = strRet.Replace("&there4;", "∴")
          strRet = strRet.Replace("&sim;", "∼")
          strRet = strRet.Replace("&cong;", "≅")
          strRet = strRet.Replace("&asymp;", "≈")
          strRet = strRet.Replace("&ne;", "≠")
          strRet = strRet.Replace("&equiv;", "≡")
          strRet = strRet.Replace("&le;", "≤")
          strRet = strRet.Replace("&ge;", "≥")
          strRet = strRet.Replace("&sub;", "⊂")
          strRet = strRet.Replace("&sup;", "⊃")
          strRet = strRet.Replace("&nsub;", "⊄")
          strRet = strRet.Replace("&sube;", "⊆")
          strRet = strRet.Replace("&supe;", "⊇")
          strRet = strRet.Replace("&oplus;", "⊕")
          strRet = strRet.Replace("&otimes;", "⊗")
          strRet = strRet.Replace("&perp;", "⊥")
          strRet = strRet.Replace("&sdot;", "⋅")
          strRet = strRet.Replace("&lceil;", "⌈")
          strRet = strRet.Replace("&rceil;", "⌉")
          strRet = strRet.Replace("&lfloor;", "⌊")
          strRet = strRet.Replace("&rfloor;", "⌋")
          strRet = strRet.Replace("&lang;", "〈")
          strRet = strRet.Replace("&rang;", "〉")
          strRet = strRet.Replace("&loz;", "◊")
          strRet = strRet.Replace("&spades;", "♠")
          strRet = strRet.Replace("&clubs;", "♣")
          strRet = strRet.Replace("&hearts;", "♥")
          strRet = strRet.Replace("&diams;", "♦")
      End Select
      ' If ValidateSQL or ValidaLinkClickabili returned Nothing, concatenating with "" turns it
      ' into an empty string, so this path does not return Nothing.
      strRet = strRet & ""

      Return strRet

    Catch ex As Exception
      ' Any exception raised in the cases above, such as a failed parse in DecimalToHour or
      ' HourToDecimal, is logged twice under "PWNET". The original Value is logged first at Error
      ' level, then the exception itself.
      LogRecord("validatestring", [Value], LogLevel.Error, "PWNET")
      LogRecord(ex, "PWNET")
      ' The caller gets "", so a failure looks the same as an empty result. HourToDecimal with
      ' "2", for example, ends here.
      Return ""
    End Try

  End Function

#End Region

End Class
