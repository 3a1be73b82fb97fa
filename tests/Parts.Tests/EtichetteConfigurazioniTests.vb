' 014 label print configurations (pw_config_xstampa): page 7's printer redirection edit window, page 6's list naming the purchase
' causale, and page 6's print of a product's configuration.
Public Class EtichetteConfigurazioniTests
    ' Page 7's edit of a printer redirection (its menu's modificaconfigstamp) opens the window on the stored printers.
    <Fact>
    Public Sub PrinterRedirectionEditWindowShowsItsPrinters()
        Sql("INSERT INTO pw_config_xstampa_prt (CHIAVE, UTENTE, STAMPANTEORI, STAMPANTE, DITTA, STATO) VALUES (99141, 'pwnet', 'PRT-ORI14', 'PRT-DST14', '01', '')")
        Try
            Dim Html = Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&azione=modificaconfigstamp&chiave=99141")
            Assert.True(Html.Contains("PRT-ORI14") AndAlso Html.Contains("PRT-DST14"), Html & Log())
        Finally
            Sql("DELETE FROM pw_config_xstampa_prt WHERE CHIAVE=99141")
        End Try
    End Sub

    ' Page 6's list names the purchase causale of a configuration for supplier notes (type 1) with its description.
    <Fact>
    Public Sub ConfigurationListNamesThePurchaseCausale()
        Sql("INSERT INTO an_causaliacq (CODICE, DESCRIZIONE, DITTA) VALUES ('CA14', 'Acquisto merce', '01')")
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99142, 'CA14', 1, 'FA14', 'PRT-A14', 1, '01', '')")
        Try
            Dim Lista = Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, "app=GestioneEtichette&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3")
            Assert.True(Lista.Contains("CA14 - Acquisto merce"), Lista & Log())
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE=99142") : Sql("DELETE FROM an_causaliacq WHERE CODICE='CA14'")
        End Try
    End Sub

    ' Page 6 opened from a product lists its generic configurations with a print menu; the print window of a configuration that
    ' asks for no element confirms, and the product's label is written.
    <Fact>
    Public Sub ProductConfigurationPrintWritesTheLabel()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-S14', 'Perno', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_formatifoglio (CODICE, DESCRIZIONE, DITTA) VALUES ('FS14', 'Etichetta 100x50', '01')")
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, PRODOTTO, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99143, '', 0, 'ART-S14', 'FS14', 'PRT-S14', 1, '01', '')")
        Try
            Dim Lista = Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, "app=GestioneEtichette&page=6&azione=caricatabella&origine=GestioneProdotti&cercaprodotto=ART-S14&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Schermo(New GestioneEtichette.OperazioniEtichette, Clic(Lista, {"azione=stampaetichetta_esterna&"}))
            Dim Conferma = Clic(Finestra, "ButtonConferma", "", New Dictionary(Of String, String) From {{"_TextQuantita_99143", "5"}, {"_TextQuantitaEtich_99143", "1"}})
            Schermo(New GestioneEtichette.OperazioniEtichette, Conferma)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label WHERE CODICEPRODOTTO='ART-S14'")) > 0, Conferma & Log())
        Finally
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='ART-S14'") : Sql("DELETE FROM dt_lotti_head WHERE CODICEPRODOTTO='ART-S14'") : Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE=99143")
            Sql("DELETE FROM an_formatifoglio WHERE CODICE='FS14'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-S14'")
        End Try
    End Sub
End Class
