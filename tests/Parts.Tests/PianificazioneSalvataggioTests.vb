' 006 page 9's save: the board's lists, posted by its save button and confirmed in its window, go to the production system's programme
' file (lannetia_fil.pdpro00f, through the company's second connection), which the save then reads back into the board's pdpro00f.
Public Class PianificazioneSalvataggioTests
    Implements IDisposable
    Private ReadOnly Base As New PianificazioneTests

    Sub New()
        Sql("INSERT INTO lannetia_fil.pdpro00f (PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDCOC, PDLNP, PDDTP, PDORD, PDTOL1) SELECT PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDCOC, PDLNP, PDDTP, PDORD, PDTOL1 FROM pdpro00f WHERE PDFAM='RTST29'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM lannetia_fil.pdpro00f WHERE PDFAM='RTST29'") : Base.Dispose()
    End Sub

    ' The suspended programme dragged to the plant's Wednesday (its lists' fields as the sortable callbacks leave them), saved and confirmed.
    <Fact>
    Public Sub SavedMoveIsStored()
        Dim Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, "app=GestioneOrdiniProduzione&page=9&azione=caricatabella&repartoprod=RTST29&anno=2024&mese=4&giorno=1&container1=c1&container2=c2&container3=c3")
        Dim Salva = Clic(Html, "ButtonSave", Valori:=New Dictionary(Of String, String) From {{"_RTST29_Sospesi", ""}, {"PTST29_Data20240403", "29001-0"}})
        ' the confirm window opens on the board's page, whose fields its button reads
        Dim Finestra = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, Salva, Post:=True)
        Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, Clic(Finestra & Html, "ButtonBlue", "confermato=true"), Post:=True)
        Assert.True("PTST29 20240403" = CStr(Sql("SELECT CONCAT(PDLNP, ' ', PDDTP) FROM lannetia_fil.pdpro00f WHERE PDPRG=29001")), Salva & Html & Log())
        Assert.Equal("PTST29 20240403", CStr(Sql("SELECT CONCAT(PDLNP, ' ', PDDTP) FROM pdpro00f WHERE PDPRG=29001 AND DITTA='01'")))
    End Sub
End Class
