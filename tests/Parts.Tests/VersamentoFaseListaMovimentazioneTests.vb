' 006 jobs on what the seed ships: the transit warehouse of production, the default causali of the phase deposits (restore from
' production, 65; deposit, 18) and the movement-list configuration of a production order's pick (CONFLISTPRELORDPROD).
Public Class VersamentoFaseListaMovimentazioneTests
    Private Shared Function Da(Tipo As Type, Nome As String, ParamArray Valori As Object()) As Object
        Return Tipo.GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The storage phase's deposit of 10 pieces, as its window posts it: they are deposited on the phase and into its warehouse (MAGT1).
    <Fact>
    Public Sub PhaseDepositIsRecorded()
        Using New OrdiniSchedaModificaTests
            Dim K = CInt(CType(Da(GetType(OrdiniSchedaModificaTests), "OrdineRilevato", "990067", 0), Integer())(0))
            Dim F = CInt(Da(GetType(OrdiniVersamentiTests), "Fase", K, "FSTK"))
            Dim Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", "app=GestioneOrdiniProduzione&page=2&azione=inseriscimovimentaquantita&chiaveordine=" & K & "&chiavefase=" & F & "&quantita=10"))
            Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordprz_vers WHERE CHIAVEORDINE=?", K)) = 10D, Html & Log())
            Assert.Equal(10D, CDec(Da(GetType(OrdiniVersamentiTests), "Giacenza", "QUANTITA")))
        End Using
    End Sub

    ' The card's movement-list button, confirmed, makes the order's pick list from the seed's configuration: into the transit
    ' warehouse, with a row for the component.
    <Fact>
    Public Sub MovementListIsCreated()
        Using New OrdiniSchedaModificaTests
            Dim K = CInt(CType(Da(GetType(OrdiniSchedaModificaTests), "OrdineRilevato", "990068", 0), Integer())(0))
            Da(GetType(OrdiniVersamentiTests), "Componente", K)
            Dim Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Scheda", "app=GestioneOrdiniProduzione&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K))
            Dim Conferma = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"azione=crealistemovimentazione&"}), Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Conferma, "WindowQuestion_Ok"), Nothing, True)
            Try
                Assert.True(Sql("SELECT MAX(MAGAZZINODESTINAZIONE) FROM dt_maga_list WHERE CODICELISTACONF='PRELORDPROD'") & "" = "TRANSITO", Conferma & Html & Log())
                Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_maga_list_rows WHERE CODICEPRODOTTO='CMP-OJ1' AND CHIAVELISTA IN (SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF='PRELORDPROD')")))
            Finally
                Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF='PRELORDPROD')") : Sql("DELETE FROM dt_maga_list WHERE CODICELISTACONF='PRELORDPROD'")
            End Try
        End Using
    End Sub
End Class
