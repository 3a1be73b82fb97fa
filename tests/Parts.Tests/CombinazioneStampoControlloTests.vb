' 006 a press-mould-compound combination assigned to an order (page 2) whose mould is a tooling with a check plan on each change of
' combination: the assignment books the check to be done on the mould.
Public Class CombinazioneStampoControlloTests
    Implements IDisposable
    ''' <summary>
    ''' Its Dispose runs after this class's own deletions.
    ''' </summary>
    Private ReadOnly Base As New ParametriMacchineTests

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The booked check, the check plan and the tooling are deleted in that order, each before
        ' the row it refers to.
        Sql("DELETE FROM dt_attr_comandaeff WHERE CODICEPRODOTTO='STM-PM1'") : Sql("DELETE FROM an_prod_attr_pcm WHERE CODICEPRODOTTO='STM-PM1'") : Sql("DELETE FROM an_prod_attr WHERE CODICEPRODOTTO='STM-PM1'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub ChangeOfCombinationBooksTheMouldCheck()
        Sql("INSERT INTO an_prod_attr (CODICEPRODOTTO, DESCRIZIONE, DITTA) VALUES ('STM-PM1', 'Stampo prova', '01')")
        ' TIPOCICLO is the enum's change-of-combination value, the cycle the assignment must
        ' trigger.
        Sql("INSERT INTO an_prod_attr_pcm (CODICEPRODOTTO, DESCRIZIONE, TIPOCONTRMANUTEN, TIPOCICLO, DITTA) VALUES ('STM-PM1', 'Pulizia al cambio', 0, ?, '01')", CInt(PWKernel.FunzioniAttrezzature.TipoCicloContrManutenAttrezzatura.Cambio_Combinazione_Pressa_Stampo))
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, "app=GestioneOrdiniProduzione&page=7&azione=inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        ' The combination just inserted on page 7; 0 if none was written.
        Dim C = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_stamppresmesc WHERE STAMPO='STM-PM1' AND PRESSA='PRESSA1'"))
        Dim O = OrdiniTests.NuovoOrdine("990092")
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=inseriscicombinazione&azione2=inseriscicombinazione&chiavecombinazione=" & C & "&stampo=STM-PM1&chiavedettaglio=1&risposta1=true&risposta2=true&risposta3=false&chiaveordine=" & O)
        ' Exactly one assignment row with that mould must exist for the order.
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prstme WHERE CHIAVEORDINE=? AND STAMPO='STM-PM1'", O)) = 1, Right(Html, 300) & Log())
        ' The booked check carries the plan's description.
        Assert.Equal("Pulizia al cambio", CStr(Sql("SELECT DESCRIZIONE FROM dt_attr_comandaeff WHERE CODICEPRODOTTO='STM-PM1'")))
    End Sub
End Class
