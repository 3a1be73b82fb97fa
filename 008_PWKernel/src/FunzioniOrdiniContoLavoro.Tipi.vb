Partial Public Class FunzioniOrdiniContoLavoro

    Partial Public Structure DistintaRigaOrdineContoLavoro
        ' Number and date of the order row the component belongs to (dt_ordter_rows), when read with it.
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
    End Structure

    ' Fills the structure from one DataRow through the IEnumerator overload, plus the order's number and date when the row has them.
    Private Function RiempiStrutturaDistinteRigaOrdineContoLavoro(ByVal Riga As DataRow) As DistintaRigaOrdineContoLavoro
        Dim E As IEnumerator = New DataRow() {Riga}.GetEnumerator
        E.MoveNext()
        Dim Distinta As DistintaRigaOrdineContoLavoro = RiempiStrutturaDistinteRigaOrdineContoLavoro(E)
        If Riga.Table.Columns.Contains("NUMEROORDINE") Then Distinta.NumeroOrdine = Riga("NUMEROORDINE") & "" : Distinta.DataOrdine = CInt(Val(Riga("DATAORDINE") & ""))
        Return Distinta
    End Function

End Class
