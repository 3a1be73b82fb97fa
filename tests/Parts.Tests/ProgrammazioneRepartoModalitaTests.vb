' The weekly programming by department (006 page 9), whose list mode is named Lista and read mode Lettura: opened, it takes the
' department in edit mode (dragging offered); its view button gives the list mode, which offers the edit button and no dragging.
Public Class ProgrammazioneRepartoModalitaTests
    Implements IDisposable
    Private ReadOnly Base As New ParametriMacchineTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pdpro00f WHERE PDFAM='RTST28'") : Sql("DELETE FROM pdpro00f_blkt WHERE PDFAM='RTST28'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub WeeklyProgrammingListModeOffersEditing()
        Sql("INSERT INTO pdpro00f (PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDCOC, PDLNP, PDDTP, PDORD, PDTOL1, DITTA, STATO) VALUES (28001, 0, 'RTST28', 'PRD-OP1', 'Supporto motore', 4728, 20240405, 'PRESSA1', 0, 40, 'Ordine 4728', '01', '')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, "app=GestioneOrdiniProduzione&page=9&azione=caricatabella&repartoprod=RTST28&container1=c1&container2=c2&container3=c3")
        Dim Lista = Clic(Html, {"azione=passamodalitavisualizza&"})
        Assert.True(Lista <> "", Html & Log())
        Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, Lista)
        Dim Modifica = Clic(Html, {"azione=passamodalitamodifica&"})
        Assert.True(Modifica <> "" AndAlso Clic(Html, {"azione=passamodalitavisualizza&"}) = "" AndAlso Not Html.Contains(".sortable("), Html & Log())
        Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, Modifica)
        Assert.True(Clic(Html, {"azione=passamodalitavisualizza&"}) <> "" AndAlso Html.Contains(".sortable("), Html & Log())
    End Sub
End Class
