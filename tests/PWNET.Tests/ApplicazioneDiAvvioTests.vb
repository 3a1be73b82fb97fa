' The start application read for the demo user (pw_accessi PROGRAMMA/PAGINA) opens in the first tab after the login.
Public Class ApplicazioneDiAvvioTests
    <Fact>
    Public Sub StartApplicationOpensInTheFirstTab()
        Sito.Esegui("INSERT INTO an_utenti (CODICE,UTENTE,NOME,COGNOME,PASSWORD,DATAPASSWORD,LINGUA,GIORNIVALIDITAPASSWORD,CULTUREINFO,GRUPPOAZIENDE) VALUES ('utentedemo','utentedemo','Demo','PWNET',?,20240101,'IT',0,'it-IT','GRP01')", Sito.Hash)
        ' The next key is MAX(CHIAVE)+1, or 1 on an empty table, so the row never collides; PAGINA
        ' 2 is the page the link below must carry.
        Sito.Esegui("INSERT INTO pw_accessi (CHIAVE,UTENTE,AZIENDA,GRUPPO,PROGRAMMA,TIMEOUT,PAGINA,PREDEFINITO,STATO) SELECT COALESCE(MAX(CHIAVE),0)+1,'utentedemo','01','AMMINISTRAZIONE','GestioneFattureVendita',500,2,1,'' FROM pw_accessi")
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            ' The login reply holds the caricaapplicazioni URL, taken up to the next quote.
            Dim Url = Regex.Match(S.Ajax("app=login&container=PWNETPopUpContainer&user=utentedemo&pass=pwnet&company=&group="), "HomePage\.aspx\?pwazione=caricaapplicazioni[^']*").Value
            ' The (amp;)? groups accept the ampersands whether or not they are HTML-encoded; group
            ' 1 captures the login id.
            Dim M = Regex.Match(S.Leggi(Url), "default\.aspx\?idlogin=(\d+)&(amp;)?app=GestioneFattureVendita&(amp;)?page=2""")
            Assert.True(M.Success, Url)
            Assert.Equal("GestioneFattureVendita/Righe da fatturare", Sito.Valore("SELECT CONCAT(APPLICAZIONE,'/',TITOLOTAB) FROM pw_user_session WHERE CHIAVELOGIN=? AND TAB=0", M.Groups(1).Value))
        Finally
            ' Runs even when an assertion fails.
            Sito.Elimina("utentedemo")
        End Try
    End Sub
End Class
