' Parses arithmetic text into an AST tree by recursive descent, and renders such a tree as KaTeX
' markup. The Tokenizer cuts the string into tokens one at a time by trying anchored regexes in
' order, while Parser keeps a single LookAhead token and consumes it with Eat. The grammar
' descends Expression → AdditiveOperation → MultiplicativeOperation → Term, so * and / bind
' tighter than + and -, and both levels associate to the left. Parse must run first, because it
' resets the tokenizer and loads the first LookAhead; that state belongs to the instance and is
' overwritten by each call.
Imports TelnoVan.AST
Imports System.Text.RegularExpressions

Public Class Parser

    ' Token Types
    Private Enum TokenType
        ''' <summary>
        ''' Space tokens are consumed inside the tokenizer and never returned to the parser.
        ''' </summary>
        Space ' Spazio
        Expression
        Term
        Number
        Value
        AdditiveOperation
        MultiplicativeOperation
        OP
        CP
    End Enum

    ' Token Class
    Private Class Token
        Public ReadOnly Type As TokenType
        Public ReadOnly Val As String

        Public Sub New(_Type As TokenType, _Val As String)
            Type = _Type
            Val = _Val
        End Sub

        Public Function Clone() As Token
            Return New Token(Type, Val)
        End Function

    End Class

    ' Tokenizer
    Private Class Tokenizer
        Dim Str As String
        ''' <summary>
        ''' Index in Str of the next unread character; it only moves forward, by the length of each
        ''' match.
        ''' </summary>
        Dim Cursor As Integer
        Private ValueModifiers As HashSet(Of Char)
        ' Note: Gli elementi devono essere inseriti in ordine di importanza!
        Private ReadOnly RegexList As New List(Of Tuple(Of Regex, TokenType)) From {
            New Tuple(Of Regex, TokenType)(New Regex("^\s", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.Space),
            New Tuple(Of Regex, TokenType)(New Regex("^\(", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.OP),
            New Tuple(Of Regex, TokenType)(New Regex("^\)", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.CP),
            New Tuple(Of Regex, TokenType)(New Regex("^(\d+(\.\d*)?|\.\d+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.Number),
            New Tuple(Of Regex, TokenType)(New Regex("^[\+\-]", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.AdditiveOperation),
            New Tuple(Of Regex, TokenType)(New Regex("^[\*\/]", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.MultiplicativeOperation)
        }

        ''' <summary>
        ''' Resets the cursor and rebuilds the variable-name regex. RegexList is tried in order and
        ''' the first match wins, so the Value entry goes at index 4, after the number pattern and
        ''' before the operators.
        ''' </summary>
        Public Sub Init(_str As String, _ValueModifiers As HashSet(Of Char))
            ValueModifiers = _ValueModifiers
            Str = _str
            Cursor = 0

            ' Removes the previous call's Value entry so repeated parses don't stack them.
            RegexList.RemoveAll(Function(t) t.Item2 = TokenType.Value)
            ' With modifiers {"_"} the pattern is ^(_)?[A-Z][A-Z0-9_]*, case-insensitive, matching
            ' "_ROI" or "roi2"; with no modifiers, a name must start with a letter.
            RegexList.Insert(4, New Tuple(Of Regex, TokenType)(New Regex("^" & If(ValueModifiers.Count > 0, "(" & String.Join("|", ValueModifiers) & ")?", "") & "[A-Z][A-Z0-9_]*", RegexOptions.IgnoreCase Or RegexOptions.Compiled), TokenType.Value))
        End Sub

        Private Function HasMoreTokens() As Boolean
            Return Cursor < Str.Length
        End Function

        ''' <summary>
        ''' Each pattern is anchored with ^, so it matches only at the cursor. Returns Nothing at
        ''' the end of the input and skips whitespace by recursing: "  3" yields the Number "3"
        ''' after two skipped spaces.
        ''' </summary>
        Public Function GetNextToken() As Token
            If Not HasMoreTokens() Then Return Nothing

            Dim S As String = Str.Substring(Cursor)
            For Each El In RegexList
                Dim m As Match = El.Item1.Match(S)
                If Not m.Success Then Continue For

                Cursor += m.Value.Length

                If El.Item2 = TokenType.Space Then Return GetNextToken

                Return New Token(El.Item2, m.Value)
            Next

            ' Shows up to ten characters before the cursor, with a caret under the failing one: at
            ' cursor 15 the snippet starts at index 5 and the caret follows 11 spaces, one extra
            ' for the opening quote.
            Throw New Exception("Unexpected Token '" & S(0) & "' at position: " & Cursor & "," & Environment.NewLine & "'" & Str.Substring(Math.Max(0, Cursor - 10), Str.Length - Math.Max(0, Cursor - 10)) & "'" & Environment.NewLine & New String(" "c, Math.Min(Cursor, 10) + 1) & "^")
        End Function

    End Class


    ''' <summary>
    ''' One tokenizer per parser, re-initialised by every Parse call.
    ''' </summary>
    Private ReadOnly _Tokenizer As Tokenizer

    Private BaseString As String
    ''' <summary>
    ''' The current unconsumed token, or Nothing once the input is exhausted.
    ''' </summary>
    Private LookAhead As Token
    Private ReadOnly ValueModifiers As HashSet(Of Char)

    Public Sub New(_ValueModifiers As HashSet(Of Char))
        ' Nothing becomes an empty set, so no modifier prefix is recognised.
        Me.ValueModifiers = If(_ValueModifiers, New HashSet(Of Char))
        Me._Tokenizer = New Tokenizer
    End Sub

    ''' <summary>
    ''' Parsing stops at the first token the grammar cannot continue with and reads no further, so
    ''' "3 4" returns just the number 3.
    ''' </summary>
    Public Function Parse(Str As String) As NODE
        Me.BaseString = Str

        Me._Tokenizer.Init(Me.BaseString, Me.ValueModifiers)

        ' Start with the first token
        Me.LookAhead = Me._Tokenizer.GetNextToken

        ' An empty or all-whitespace string yields no token at all.
        If Me.LookAhead Is Nothing Then Throw New Exception("No token found")
        Return Me.Expression
    End Function

    ''' <summary>
    ''' Consumes the LookAhead only when it has the expected type, then advances the tokenizer and
    ''' returns a copy of the consumed token.
    ''' </summary>
    Private Function Eat(Type As TokenType) As Token
        Dim tok As Token = Me.LookAhead.Clone
        If tok Is Nothing Then Throw New Exception("Expected token '" & Type & "', found nothing")

        If tok.Type <> Type Then Throw New Exception("Expected token '" & Type & "', found '" & tok.Type & "'")

        ' Advance to next token
        Me.LookAhead = Me._Tokenizer.GetNextToken

        Return tok
    End Function

#Region "Parsing"

    ''' <summary>
    ''' A Term is a number, a variable, a unary minus when allowed, or a bracketed full Expression;
    ''' a unary "+" falls through to the error at the end.
    ''' </summary>
    Private Function Term(Optional AllowNegation As Boolean = True) As NODE
        If Me.LookAhead Is Nothing Then Throw New Exception("Expected token found nothing at end of input")

        Select Case Me.LookAhead.Type
            Case TokenType.Number : Return Me.Number
            Case TokenType.Value : Return Me.Value
            Case TokenType.AdditiveOperation
                ' Negation calls back with AllowNegation False, so "--3" throws, while "-(-3)"
                ' parses because the bracket restarts at Expression.
                If AllowNegation AndAlso Me.LookAhead.Val = "-" Then Return Me.Negation()
        End Select

        ' == Se Operatore Aperto
        If Me.LookAhead.Type = TokenType.OP Then

            Me.Eat(TokenType.OP)

            Dim element As NODE = Me.Expression
            If element Is Nothing Then Throw New Exception("Cannot find Expression")

            If Me.LookAhead Is Nothing OrElse Me.LookAhead.Type <> TokenType.CP Then Throw New Exception("Missing closing")

            Me.Eat(TokenType.CP)
            Return element

        End If

        Throw New Exception("No valid type for 'Term' Token [" & Me.LookAhead.Type & "] Val : '" & Me.LookAhead.Val & "'")
    End Function

    ''' <summary>
    ''' The minus covers only the following Term, so "-2*3" parses as (-2)*3.
    ''' </summary>
    Private Function Negation() As NEGAZIONE
        Me.Eat(TokenType.AdditiveOperation)
        Return New NEGAZIONE(Me.Term(AllowNegation:=False))
    End Function

    Private Function Number() As NUMERO
        ' The leading "0" lets ".5" parse as 0.5, and the explicit "." separator keeps parsing
        ' independent of the current culture; "12." gives 12.
        Return New NUMERO(Decimal.Parse("0" & Me.Eat(TokenType.Number).Val, New Globalization.NumberFormatInfo With {.NumberDecimalSeparator = "."}))
    End Function

    Private Function Value() As VALORE
        Dim str = Me.Eat(TokenType.Value).Val
        Dim Modifier = ""
        ' With modifiers {"_"}, "_ROI" becomes Str "ROI" and Modifier "_"; a name without the
        ' prefix gets an empty Modifier.
        If Me.ValueModifiers.Count > 0 AndAlso New Regex("^(" & String.Join("|", Me.ValueModifiers) & ")").IsMatch(str) Then
            Modifier = str(0)
            str = str.Substring(1)
        End If

        Return New VALORE(str, Modifier)
    End Function

    Private Function AdditiveOperation() As NODE
        ' Left-associative: "1-2-3" builds ((1-2)-3), not 1-(2-3).
        Dim res As NODE = Me.MultiplicativeOperation

        Do While Me.LookAhead IsNot Nothing AndAlso Me.LookAhead.Type = TokenType.AdditiveOperation
            Dim op = Me.Eat(TokenType.AdditiveOperation).Val
            res = New OPERAZIONE(res, op, Me.MultiplicativeOperation)
        Loop

        Return res
    End Function

    Private Function MultiplicativeOperation() As NODE
        ' The same left-to-right folding applies to * and /, so "8/4/2" is (8/4)/2, which
        ' evaluates to 1.
        Dim res As NODE = Me.Term

        Do While Me.LookAhead IsNot Nothing AndAlso Me.LookAhead.Type = TokenType.MultiplicativeOperation
            Dim op = Me.Eat(TokenType.MultiplicativeOperation).Val
            res = New OPERAZIONE(res, op, Me.Term)
        Loop

        Return res
    End Function

    Private Function Expression() As NODE
        Dim res As NODE = Me.AdditiveOperation

        Do While Me.LookAhead IsNot Nothing AndAlso Me.LookAhead.Type = TokenType.AdditiveOperation
            Dim op = Me.Eat(TokenType.AdditiveOperation).Val
            res = New OPERAZIONE(res, op, Me.AdditiveOperation)
        Loop

        Return res
    End Function

#End Region

    ''' <summary>
    ''' Recursively builds KaTeX text. Numbers use the "N" format with NumeroDecimali decimals in
    ''' the current culture. A variable shows its HashValori value when one is present, otherwise
    ''' its name inside \text{} with underscores escaped. VB strings do not escape backslashes, so
    ''' commands come out doubled, as "\\times".
    ''' </summary>
    Public Shared Function TreeToKatex(Albero As NODE, NumeroDecimali As Integer, Optional HashValori As Dictionary(Of String, Decimal) = Nothing) As String
        Dim Str As String = ""

        Select Case Albero.GetType

            Case GetType(NUMERO)
                Str &= DirectCast(Albero, NUMERO).Val.ToString("N" & NumeroDecimali)

            Case GetType(VALORE)
                Dim valore As String = DirectCast(Albero, VALORE).Str
                If HashValori IsNot Nothing AndAlso HashValori.ContainsKey(valore) Then
                    Str &= HashValori(valore).ToString("N" & NumeroDecimali)
                Else
                    Str &= "\\text{" & valore.Replace("_", "\_") & "}"
                End If

            Case GetType(NEGAZIONE)
                ' Only an operation child needs brackets, so a negated number renders as "-5"
                ' while a negated sum is wrapped as "-(...)".
                If DirectCast(Albero, NEGAZIONE).Exp.GetType IsNot GetType(OPERAZIONE) Then
                    Str &= "-" & TreeToKatex(DirectCast(Albero, NEGAZIONE).Exp, NumeroDecimali, HashValori)
                Else
                    Str &= "-(" & TreeToKatex(DirectCast(Albero, NEGAZIONE).Exp, NumeroDecimali, HashValori) & ")"
                End If

            Case GetType(OPERAZIONE)
                Dim tmp As OPERAZIONE = DirectCast(Albero, OPERAZIONE)
                Dim _left As String = TreeToKatex(tmp.Left, NumeroDecimali, HashValori)
                Dim _right As String = TreeToKatex(tmp.Right, NumeroDecimali, HashValori)

                ' A child operation is bracketed when it is of the other precedence class and
                ' neither it nor the parent divides, since \over already groups a fraction, or when
                ' it is a sum or difference on the right of a subtraction:
                ' (a+b)*c renders "(a+b)\\times c".
                If tmp.Left.GetType Is GetType(OPERAZIONE) AndAlso Not OpEcq(tmp.Op, DirectCast(tmp.Left, OPERAZIONE).Op) AndAlso tmp.Op <> Operazioni.Divisione AndAlso DirectCast(tmp.Left, OPERAZIONE).Op <> Operazioni.Divisione Then _left = "(" & _left & ")"
                ' At 0 decimals, 1-(2-3) renders "1-(2-3)" while (1-2)-3 renders "1-2-3", since a
                ' same-class child is bracketed only on the right of a subtraction.
                If tmp.Right.GetType Is GetType(OPERAZIONE) AndAlso ((Not OpEcq(tmp.Op, DirectCast(tmp.Right, OPERAZIONE).Op) AndAlso tmp.Op <> Operazioni.Divisione AndAlso DirectCast(tmp.Right, OPERAZIONE).Op <> Operazioni.Divisione) OrElse (tmp.Op = Operazioni.Sottrazione AndAlso OpEcq(tmp.Op, DirectCast(tmp.Right, OPERAZIONE).Op))) Then _right = "(" & _right & ")"
                Select Case tmp.Op
                    Case Operazioni.Sottrazione : Str &= _left & "-" & _right
                    Case Operazioni.Somma : Str &= _left & "+" & _right
                    Case Operazioni.Moltiplicazione : Str &= _left & "\\times" & _right
                    ' For 1/2 at 0 decimals this gives "{1\\over2}".
                    Case Operazioni.Divisione : Str &= "{" & _left & "\\over" & _right & "}"
                End Select

            Case Else
                ' Node types other than the four handled above produce an inline error marker
                ' instead of throwing.
                Str &= "\\text{ERRORE!}"

        End Select

        Return Str
    End Function

    ''' <summary>
    ''' True when both operations are in the same precedence class, both additive or both
    ''' multiplicative: OpEcq(Somma, Sottrazione) is True, and OpEcq(Somma, Divisione) is False.
    ''' </summary>
    Public Shared Function OpEcq(Op1 As Operazioni, Op2 As Operazioni) As Boolean
        If Op1 = Operazioni.Somma OrElse Op1 = Operazioni.Sottrazione Then
            Select Case Op2
                Case Operazioni.Somma, Operazioni.Sottrazione : Return True
            End Select
            Return False
        Else
            Return (Op1 = Operazioni.Divisione OrElse Op1 = Operazioni.Moltiplicazione) AndAlso (Op2 = Operazioni.Divisione OrElse Op2 = Operazioni.Moltiplicazione)
        End If
    End Function

End Class
