' Compiles an arithmetic tree into a delegate that takes a dictionary of named Decimal values and
' returns the result. The tree is either passed in ready-made or parsed from a string, using a
' default parser with no modifiers or one the caller supplies. AST_To_Exp walks the tree
' recursively, turning each variable into a dictionary lookup and recording its name in
' Parameters. Eval checks that every recorded name has a value before it calls the compiled
' delegate.
Imports System.Linq.Expressions
Imports TelnoVan.AST
Imports LinqExpression = System.Linq.Expressions.Expression

Public Class Expression
    ''' <summary>
    ''' Filled as a side effect of AST_To_Exp during construction; names are stored without their
    ''' modifier, so "_X" and "X" share one key.
    ''' </summary>
    Public ReadOnly Parameters As New HashSet(Of String) ' Parametri della funzione
    Public ReadOnly CalcFunc As Func(Of Dictionary(Of String, Decimal), Decimal) ' Funzione compilata che calcola il risultato

    Public Sub New(Albero As NODE)
        ' The single lambda parameter; every variable in the tree becomes an indexer read on this
        ' dictionary.
        Dim Param As ParameterExpression = LinqExpression.Parameter(GetType(Dictionary(Of String, Decimal)), "HashValori")
        Me.CalcFunc = LinqExpression.Lambda(Of Func(Of Dictionary(Of String, Decimal), Decimal))(AST_To_Exp(Albero, Param, Me.Parameters), Param).Compile
    End Sub

    Public Sub New(exp As String)
        ' Nothing gives the parser an empty modifier set.
        Dim _p As New Parser(Nothing)
        Dim Albero As NODE = _p.Parse(exp)

        Dim Param As ParameterExpression = LinqExpression.Parameter(GetType(Dictionary(Of String, Decimal)), "HashValori")
        Me.CalcFunc = LinqExpression.Lambda(Of Func(Of Dictionary(Of String, Decimal), Decimal))(AST_To_Exp(Albero, Param, Me.Parameters), Param).Compile
    End Sub

    Public Sub New(exp As String, _par As Parser)
        Dim Albero As NODE = _par.Parse(exp)

        Dim Param As ParameterExpression = LinqExpression.Parameter(GetType(Dictionary(Of String, Decimal)), "HashValori")
        Me.CalcFunc = LinqExpression.Lambda(Of Func(Of Dictionary(Of String, Decimal), Decimal))(AST_To_Exp(Albero, Param, Me.Parameters), Param).Compile
    End Sub

    Public Function Eval(valori As Dictionary(Of String, Decimal)) As Decimal
        For Each param As String In Parameters
            ' Checked up front so that a missing name is reported by name, instead of failing
            ' inside the compiled indexer call.
            If Not valori.ContainsKey(param) Then Throw New Exception("Parameter '" & param & "' has no value")
        Next

        Return Me.CalcFunc(valori)
    End Function

    Private Shared Function AST_To_Exp(N As NODE, ByRef Param As ParameterExpression, ByRef Params As HashSet(Of String)) As LinqExpression
        If N Is Nothing Then Throw New Exception("Nodo è Nothing!")

        Select Case N.GetType

            Case GetType(AST.NUMERO)
                Return LinqExpression.Constant(DirectCast(N, NUMERO).Val, GetType(Decimal))

            Case GetType(VALORE)
                Dim str As String = DirectCast(N, VALORE).Str
                If Not Params.Contains(str) Then Params.Add(str)
                ' Builds the indexer access HashValori("name") through the Item property.
                Return LinqExpression.Property(Param, "Item", LinqExpression.Constant(str, GetType(String)))

            Case GetType(NEGAZIONE)
                Return LinqExpression.Negate(AST_To_Exp(DirectCast(N, NEGAZIONE).Exp, Param, Params))

            Case GetType(OPERAZIONE)
                Dim tmp As OPERAZIONE = DirectCast(N, OPERAZIONE)
                Dim exptype As ExpressionType
                Select Case tmp.Op
                    Case Operazioni.Somma : exptype = ExpressionType.Add
                    Case Operazioni.Sottrazione : exptype = ExpressionType.Subtract
                    Case Operazioni.Divisione : exptype = ExpressionType.Divide
                    Case Operazioni.Moltiplicazione : exptype = ExpressionType.Multiply
                End Select
                ' With Decimal operands, MakeBinary uses Decimal's operator methods, so a zero
                ' divisor throws DivideByZeroException when the delegate runs.
                Return LinqExpression.MakeBinary(exptype, AST_To_Exp(tmp.Left, Param, Params), AST_To_Exp(tmp.Right, Param, Params))

            Case Else
                Throw New Exception("Nodo di tipo: '" & N.GetType.ToString & "' non supportato")

        End Select
    End Function

End Class
