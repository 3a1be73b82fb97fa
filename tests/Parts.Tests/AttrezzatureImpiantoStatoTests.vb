' The plant's tooling window (page 11's tooling warning posts it to page 2): a tool that needs an internal ordinary check shows
' that state, on an orange row.
Public Class AttrezzatureImpiantoStatoTests

    <Fact>
    Public Sub ToolNeedingACheckShowsItsState()
        Sql("INSERT INTO an_prod_attr (CODICEPRODOTTO, DESCRIZIONE, STATOATTREZZATURA, DITTA) VALUES ('ATT-IS1', 'Stampo prova', ?, '01')", CInt(PWKernel.FunzioniAttrezzature.StatoAttrezzatura.NecessitaControlloInternoOrdinario))
        Sql("INSERT INTO dt_attr_impianti (IMPIANTO, ATTREZZO, DITTA) VALUES ('PRESSA-IS', 'ATT-IS1', '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=infoattrinpianto&impianto=PRESSA-IS&container1=C1&container2=C2&container3=C3")
            Assert.True(Regex.IsMatch(Html, "DarkOrangeRow[^>]*>(.(?!</tr>))*Necessita controllo interno ordinario", RegexOptions.Singleline), Html & Log())
        Finally
            Sql("DELETE FROM dt_attr_impianti WHERE IMPIANTO='PRESSA-IS'") : Sql("DELETE FROM an_prod_attr WHERE CODICEPRODOTTO='ATT-IS1'")
        End Try
    End Sub
End Class
