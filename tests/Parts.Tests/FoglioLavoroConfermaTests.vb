' 006 production order confirm (page 2 confermaordineproduzione) with STAMPAFOGLIOLAVOROCONFERMAORDINE on: the work sheet is printed,
' archived with the order and queued on the printer of the user's print configuration (entered on 014's configuration window).
Public Class FoglioLavoroConfermaTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniJobsTests

    Sub New()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'STAMPAFOGLIOLAVOROCONFERMAORDINE', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='STAMPAFOGLIOLAVOROCONFERMAORDINE'")
        Sql("DELETE FROM dt_arch_xstampa WHERE STAMPANTE='PRT-FL27'") : Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-FL27'")
        Sql("DELETE FROM dt_arch WHERE TIPO='FOGLIODILAVORO' AND RIFERIMENTO IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE='990027')")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub ConfirmedOrderArchivesAndQueuesItsWorkSheet()
        Dim L = Login()
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda)) ' the company's archive, as the session reads it
        ' The user's configuration: production order sheets (type 3 of the window's list), printed (auto-print 1) on PRT-FL27.
        Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&azione=aggiungiconfig&confermato=true&tipologia=3&stampante=PRT-FL27&formato=FL27&copie=1&utente=pwnet&autostampa=1", L)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM pw_config_xstampa WHERE STAMPANTE='PRT-FL27' AND UTENTE='pwnet'")) = 1, Log())
        Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=990027&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405", L)
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz WHERE NUMEROORDINE='990027'"))
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "confermaordineproduzione&chiaveordine=" & K, L)
        Dim Doc = CInt(Sql("SELECT COALESCE(MAX(CODICE), 0) FROM dt_arch WHERE TIPO='FOGLIODILAVORO' AND RIFERIMENTO=?", CStr(K)))
        Assert.True(Doc > 0, Right(Html, 300) & Log())
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_arch_xstampa WHERE STAMPANTE='PRT-FL27' AND CODICEDOC=?", Doc)))
        Dim Archivio = New PWKernel.FunzioniDocumentale(L)
        Try
            Using D = UglyToad.PdfPig.PdfDocument.Open(Archivio.RecuperaFileFromPWArchivio(Doc)) ' the archived sheet names its order
                Assert.Contains("990027", String.Join(" ", D.GetPages().Select(Function(p) p.Text)))
            End Using
        Finally
            File.Delete(Path.Combine(L.PWArchivioPath, Archivio.ProprietaDocumento(Doc).File.Replace("\", "/")))
        End Try
    End Sub
End Class
