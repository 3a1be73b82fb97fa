Partial Public Class FunzioniTicket

    Partial Public Structure TicketSave
        ' Configuration codes of the extra parameters that give a child ticket its entity (CnsParametroAgg),
        ' product (CHK), plant (INC), department (RIF) and lot (SER); read from the template's CNSPARAMETROAGG* columns.
        Public Property CnsParametroAgg As String
        Public Property CnsParametroAggCHK As String
        Public Property CnsParametroAggINC As String
        Public Property CnsParametroAggRIF As String
        Public Property CnsParametroAggSER As String
    End Structure

    ' Fills the Cns* codes from the row when the template table has those columns.
    Private Shared Sub LeggiCnsParametroAgg(ByRef Ritorno As TicketSave, ByVal Riga As DataRow)
        Dim Leggi = Function(Suffisso As String) If(Riga.Table.Columns.Contains("CNSPARAMETROAGG" & Suffisso), Riga("CNSPARAMETROAGG" & Suffisso) & "", "")
        Ritorno.CnsParametroAgg = Leggi("")
        Ritorno.CnsParametroAggCHK = Leggi("CHK")
        Ritorno.CnsParametroAggINC = Leggi("INC")
        Ritorno.CnsParametroAggRIF = Leggi("RIF")
        Ritorno.CnsParametroAggSER = Leggi("SER")
    End Sub

End Class
