' 001 pro-forma card's attachments tab (page 9, its window on page 10): an image attachment's edit saves the typed description
' (the window's checks know the pro-forma's own action names).
Public Class ProformaAllegatiTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Private Shared Function Invia(L As StrutturaLogin, Post As String) As String
        Return Schermo(If(Post.Contains("page=9&"), CType(New GestioneFattureVendita.SchedaFatturaProforma, Control), New GestioneFattureVendita.OperazioniFattureProforma), Post, L)
    End Function

    ' Pro-forma K's card in edit mode on its attachments tab, as its tab bar loads it and the tab's table script fills it.
    Private Shared Function TabAllegati(L As StrutturaLogin, K As Integer) As String
        Dim Html = Invia(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
        Html = Invia(L, Clic(Html, {"azione=passamodalitamodifica&"}))
        Html = Invia(L, Clic(Html, {"tab=allegati"}))
        Return Invia(L, Clic(Invia(L, Clic(Html, {"azione=caricatabella&"})), {"azione=caricatabellaallegati"}))
    End Function

    <Fact>
    Public Sub AttachmentsTabEditsAnImageAttachment()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZATAB_ALLEGATI', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIALLEGATI', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0901"))
            Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, TIPOPERCORSO, PERCORSO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('IMMAGINE', 'IMGP-9', 20240310, NOW(), 'RELATIVO', 'imgp9.png', 'pwnet', 'image/png', 'Foto cantiere', '01')")
            Dim Doc = CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE NUMERO='IMGP-9'"))
            Sql("INSERT INTO dt_fatpro_all (CHIAVEFATTURA, CODICEDOCUMENTO, DESCRIZIONE, DITTA) VALUES (?, ?, 'Foto cantiere', '01')", K, Doc)
            Dim Html = TabAllegati(L, K)
            ' The image's edit window: its Conferma saves the description (no file is uploaded on an edit).
            Dim Finestra = Invia(L, Clic(Html, "TextCell", "azione=modificaallegatoproforma"))
            Dim Post = Clic(Finestra, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_descrizione", "Foto collaudo"}})
            Dim Dopo = Invia(L, Post)
            Assert.True(CStr(Sql("SELECT DESCRIZIONE FROM dt_arch WHERE CODICE=?", Doc)) = "Foto collaudo", Finestra & vbLf & Post & vbLf & Dopo & Log())
        Finally
            Sql("DELETE FROM dt_arch WHERE NUMERO='IMGP-9'") : Sql("DELETE a FROM dt_fatpro_all a JOIN dt_fatpro_head h ON h.CHIAVE=a.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'")
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'VISUALIZZATAB_ALLEGATI', 'GESTISCIALLEGATI')")
        End Try
    End Sub
End Class
