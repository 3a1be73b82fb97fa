' 006 label window of a deposit (from the desktop's labels of deposits) with a per-package label configuration, for a product
' whose packaging names no packaging group: the window lists the deposit's label row, the whole quantity on one label.
Public Class EtichetteVersamentoImballoSenzaGruppoTests

    ''' <summary>
    ''' The same reflection call as above: T's private Shared method Nome, run with Valori.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Ordini(Q As String) As String
        Return Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Q, Nothing, True)
    End Function

    <Fact>
    Public Sub DepositLabelWindowListsAPackagingWithoutGroup()
        Dim Base As New OrdiniVersamentiTests
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneEtichette', 'ETICHDASTAMP')")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'ABILITASTAMPAETICHVERS', 'true')")
        ' Packaging 990191 is PRD-OP1's default, in mode P, with an empty packaging group, which
        ' is the case this test needs.
        Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, PREDEFINITO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (990191, 'PRD-OP1', '', 'true', 'P', '', '01')")
        Try
            ' A label configuration of tipologia 2 on printer PRT-VIC with modcopie=2; Finally
            ' removes it by that printer, together with its archive rows.
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&azione=aggiungiconfig&confermato=true&tipologia=2&stampante=PRT-VIC&copie=1&formato=ETICHETTAORDINE&modcopie=2")
            ' Order 990191 goes through the same recording of 40 and deposit of 40 as the desktop
            ' test, so V is its only new deposit.
            Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990191"))
            Dim R = CInt(Da(Of OrdiniVersamentiTests)("Rilevazione", K, Da(Of OrdiniVersamentiTests)("Fase", K, "FSTK"), 40, 0))
            Da(Of OrdiniVersamentiTests)("Versa", K, R, 40, 0)
            Dim V = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R))
            Dim Desktop = Schermo(New GestioneOrdiniProduzione.Desktop, "app=GestioneOrdiniProduzione&page=1&azione=caricatabella&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Ordini(Clic(Desktop, {"azione=stampaetichette&", "modalitastampaetich=versamenti&"}))
            Dim Lista = Ordini(Clic(Finestra, {"azione=stampaetichette&", "findnumeroordine="}, New Dictionary(Of String, String) From {{"_TextFindNumeroOrdine", "990191"}}))
            Dim Etichette = Ordini(Clic(Lista, {"azione=stampaetichetta&", "kversamento=" & V & "&"}))
            ' Quantity boxes are named TextQuantitaEtich_ followed by the deposit key and an
            ' underscore, so a match for V shows the deposit's label row was drawn without a
            ' packaging group.
            Assert.True(Etichette.Contains("TextQuantitaEtich_" & V & "_"), Lista & Etichette & Log())
        Finally
            ' Archive rows go first because their subquery finds the configurations of PRT-VIC,
            ' which the next line deletes.
            Sql("DELETE FROM dt_arch_xstampa WHERE KCONFETICH IN (SELECT CHIAVE FROM pw_config_xstampa WHERE STAMPANTE='PRT-VIC')")
            Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-VIC'")
            Sql("DELETE FROM an_prod_imb WHERE CHIAVE=990191")
            Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='GestioneEtichette' AND MODULO='ETICHDASTAMP'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='ABILITASTAMPAETICHVERS'")
            Base.Dispose()
        End Try
    End Sub
End Class
