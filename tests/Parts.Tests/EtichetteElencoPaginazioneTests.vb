' 014 page 1: the labels list searched by customer runs over two pages; its pager's forward arrow keeps the search.
Public Class EtichetteElencoPaginazioneTests

    ' 25 labels of one customer and 25 of another; the list searched by the first shows 20, and forward the other 5 of that
    ' customer, not page 2 of every label.
    <Fact>
    Public Sub PagingKeepsTheCustomerFilter()
        For I = 1 To 50
            Sql("INSERT INTO dt_label (CHIAVE, TIPOETICHETTA, CODICEPRODOTTO, UM, QUANTITA, QUANTITADISPONIBILE, ELEMENTO, DITTA) VALUES (?, 0, 'ART-PG1', 'PZ', 1, 1, ?, '01')", 99500 + I, If(I <= 25, "CLTPG1", "CLTPG2"))
        Next
        Try
            Dim Lista = Schermo(New GestioneEtichette.RicercaEtichette, "app=GestioneEtichette&page=1&azione=showtable&container1=C1&container2=C2&container3=C3", Nothing, True)
            Lista = Schermo(New GestioneEtichette.RicercaEtichette, Clic(Lista, "ButtonCerca", "", New Dictionary(Of String, String) From {{"_FindElemento_Hidden", "CLTPG1"}}), Nothing, True)
            Dim Avanti = Clic(Lista, "PageForward")
            Dim Pagina2 = Schermo(New GestioneEtichette.RicercaEtichette, Avanti, Nothing, True)
            Dim Chiavi = Regex.Matches(Pagina2, "ButtonMenu_(\d+)""").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).Distinct.ToList
            Assert.True(Chiavi.Count = 5 AndAlso Chiavi.All(Function(k) k <= 99525), Avanti & vbLf & String.Join(",", Chiavi) & Log())
        Finally
            Sql("DELETE FROM dt_label WHERE CHIAVE BETWEEN 99501 AND 99550")
        End Try
    End Sub
End Class
