' 006 page 9's planning board: a department's suspended programmes and its plants' days, lists that jQuery UI's sortable lets one
' drag between; its callbacks (Script/pwnet.js) keep each list's hidden field, which the save button posts.
Public Class PianificazioneTests
    Implements IDisposable

    Sub New()
        Sql("INSERT IGNORE INTO an_prz_linee (CODICE, DESCRIZIONE, REPARTO, DITTA) VALUES ('LTST29', 'Linea pianificazione', 'RTST29', '01')")
        Sql("INSERT IGNORE INTO an_prz_impianti (CODICE, DESCRIZIONE, LINEAPRODUZIONE, DITTA) VALUES ('PTST29', 'Pressa pianificazione', 'LTST29', '01')")
        Sql("INSERT INTO pdpro00f (PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDCOC, PDLNP, PDDTP, PDORD, PDTOL1, DITTA, STATO) VALUES (29001, 0, 'RTST29', 'PRD-OP1', 'Supporto motore', 4729, 20240405, '', 0, 40, 'Ordine 4729', '01', ''), (29002, 0, 'RTST29', 'PRD-OP1', 'Supporto motore', 4730, 20240405, 'PTST29', 20240402, 25, 'Ordine 4730', '01', '')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pdpro00f WHERE PDFAM='RTST29'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE='PTST29'") : Sql("DELETE FROM an_prz_linee WHERE CODICE='LTST29'")
    End Sub

    ' The suspended programme dropped on the plant's Wednesday: the day lists' receive callback, called as sortable calls it (on the
    ' list that now holds the item), fills that day's field, and the save button posts the programme under the plant and day.
    <Fact>
    Public Sub DroppedProgrammeIsPostedUnderItsDay()
        Dim Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, "app=GestioneOrdiniProduzione&page=9&azione=caricatabella&repartoprod=RTST29&anno=2024&mese=4&giorno=1&container1=c1&container2=c2&container3=c3")
        Dim Riceve = Regex.Match(Html, "PTST29_Data20240401,[^']*'\)\.sortable\(\{connectWith: '\.dragprogprod',receive: (function \(event, ui\) \{.*?\}), beforeStop").Groups(1).Value
        Dim Salva = HttpUtility.HtmlDecode(Regex.Match(Html, "class=""ButtonSave[^""]*"" onclick=""([^""]*)""").Groups(1).Value)
        Dim Li = "Melrotro_ProgProd_RTST29_Carico29001-0"
        Dim Script = "var ul = document.getElementById('Melrotro_ProgProd_PTST29_Data20240403'), li = document.getElementById('" & Li & "');" &
                     "ul.id = 'Melrotro_ProgProd_PTST29_Data20240403'; li.id = '" & Li & "'; ul.getElementsByTagName = function () { return [li]; }; li.getAttribute = function (a) { return { prodotto: 'PRD-OP1', qta: '40' }[a]; };" &
                     "(" & Riceve & ").call(ul, null, { item: { context: li } });" & Salva
        Dim Q = Clic(Html & "<a id=""Trascina"" onclick=""" & HttpUtility.HtmlAttributeEncode(Script) & """></a>", "Trascina")
        Assert.True(Q.Contains("&PTST29_Data20240402=29002-0&PTST29_Data20240403=29001-0&"), Q)
    End Sub

    ' A programme's information window: the customer order's date shows that date (PDDOC), the production order's its own (PDDOP).
    <Fact>
    Public Sub InfoWindowShowsTheCustomerOrderDate()
        Sql("INSERT INTO pdpro00f (PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDDOC, PDDOP, PDCOC, PDORD, DITTA, STATO) VALUES (29003, 0, 'RTST29', 'PRD-OP1', 'Supporto motore', 4731, 20240310, 20240320, 20240405, 10, '01', '')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, "app=GestioneOrdiniProduzione&page=9&azione=infoordine&chiavecarico=29003-0&container1=c1&container2=c2&container3=c3")
        Assert.True(Html.Contains(New Date(2024, 3, 10).ToShortDateString) AndAlso Html.Contains(New Date(2024, 3, 20).ToShortDateString), Html)
    End Sub
End Class
