Partial Public Class FunzioniStatistiche
    Partial Private Structure TipoRiga
        ' WHERE on the row-type column: True the revenue rows (delivered, invoiced), False the cost rows.
        Public Function GetSQLString_Cond(Ricavi As Boolean, Optional Colonna As String = "STATO") As String
            Return " WHERE " & Colonna & " IN (" & GetSQLString(If(Ricavi, Flag_Cons_Fatt, Flag_Costi)) & ")"
        End Function
    End Structure
End Class
