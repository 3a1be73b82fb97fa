' 006 page 12 (order hours): the filter row's site popup (an_prz_sedi) lists the user's site, and a recording made at that
' site shows the site's description in the list.
Public Class OreCommesseSedeTests
    ''' <summary>
    ''' The site's description is checked twice: once in the hours list and once in the site popup
    ''' opened from that same list.
    ''' </summary>
    <Fact>
    Public Sub SitePopupListsTheSiteAndTheListNamesIt()
        Sql("INSERT INTO an_prz_sedi (CODICE, DESCRIZIONE, DITTA) VALUES ('SNTST', 'Sede nord prova', '01')")
        ' INSERT IGNORE keeps an existing RSTST department. Its TIPO 2 matches the list request's
        ' tipireparto=2 filter.
        Sql("INSERT IGNORE INTO an_prz_reparti (CODICE, DESCRIZIONE, TIPO, DITTA) VALUES ('RSTST', 'Reparto sede prova', 2, '01')")
        ' One 4.5-hour recording (08:00 to 12:30) at site SNTST, dated 20240320, the single day
        ' the list request filters on.
        Sql("INSERT INTO dt_ordprz_ril (CODICECOMMESSA, CODICEDIPENDENTE, REPARTO, CENTRODILAVORO, SEDE, DATAORAINIZIO, DATAORAFINE, TOTALEORE, STATO, DITTA) VALUES ('CSTST-1', 'D1', 'RSTST', '', 'SNTST', '2024-03-20 08:00:00', '2024-03-20 12:30:00', 4.5, '', '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneOreCommesse, "app=GestioneOrdiniProduzione&page=12&azione=caricatabella&tipireparto=2&cercadatada=20240320&cercadataa=20240320&cercacodicecommessa=CSTST-1&container2=C2&container3=C3")
            Assert.True(Html.Contains("Sede nord prova"), Right(Html, 800) & Log())
            ' The popup request comes from the list page's own site search button rather than
            ' being written out by hand.
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaCercaSede_ButtonSearch", "app=PopupRicerca"))
            Assert.True(Popup.Contains("Sede nord prova"), Popup & Log())
        Finally
            ' The recording is deleted before the department and site it names.
            Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA='CSTST-1'") : Sql("DELETE FROM an_prz_reparti WHERE CODICE='RSTST'") : Sql("DELETE FROM an_prz_sedi WHERE CODICE='SNTST'")
        End Try
    End Sub
End Class
