' 001 the invoice's header window offers the document's reason (credit-note reasons, an_motiv_notecr) in its search popup, and the
' card's withholding window (rows view "ritenute") offers the withholding-tax codes (an_ritacconto) and sets the chosen one on the rows.
Public Class FattureMotivazioneRitenutaTests
    ''' <summary>
    ''' Query prefix shared by the requests; each request appends its page number and action.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Deletes invoice rows before their heads, finding them through the join on CHIAVEFATTURA, so
    ''' no row is left without its head. It then deletes each fixture by the code Fattura inserts.
    ''' It runs at the start of Fattura and in each Finally, so a run that failed halfway does not
    ''' make the next run's plain INSERTs collide.
    ''' </summary>
    Private Shared Sub Pulisci()
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA LIKE 'TSTM/%'") : Sql("DELETE FROM dt_fatven_head WHERE NUMEROFATTURA LIKE 'TSTM/%'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTM/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTM/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTM'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FM'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FM'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FM'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FM'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-DM1'") : Sql("DELETE FROM an_assogiva WHERE CODICE='M22'") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTMB'")
        Sql("DELETE FROM pw_confcodici WHERE CODICE='NFM'") : Sql("DELETE FROM pw_contatori WHERE CODICE='CNTFTM'")
        Sql("DELETE FROM an_motiv_notecr WHERE CODICE='RESOM'") : Sql("DELETE FROM an_ritacconto WHERE CODICE='RAM20'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
    End Sub

    ' The sales setup, a delivery note row of 3 x 10 and the invoice the kernel makes from it; returns the invoice's key.
    Private Shared Function Fattura(L As StrutturaLogin) As Integer
        ' Cleaning comes first because every insert below is a plain INSERT on a fixed code.
        Pulisci()
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, DITTA) VALUES ('FM', 'Fattura motivi', 'V', 'FM', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FM', 'VM', 'Vendite motivi', '1', '01')")
        ' These two rows tie causale FM to the numbering NFM and to the invoice document type FTM.
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, DITTA) VALUES (0, 'FM', '', 'NFM', '01')") : Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, DITTA) VALUES (0, 'FM', 'FTM', '01')")
        ' Numbering NFM has two parts in ORDINE order: the fixed text TSTM/ and the counter
        ' CNTFTM, which Pulisci also deletes.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFM', 1, 'Fatture motivi', 'V', 5, 'TSTM/', ''), ('01', 'DOC', 'NFM', 2, 'Fatture motivi', 'NY', 4, 'CNTFTM', '')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DM1', 'Vite motivi', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('M22', 'Iva 22 motivi', 22, '', '', '01')") : Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('TSTMB', 'Bonifico motivi', '01')")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, DITTA) VALUES ('CLTSTM', 'Cliente Motivi Srl', 'Cliente Motivi Srl', 'CLIENTE', 'CLTSTM', 82, '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, DITTA) VALUES ('DDTM/1', 20240310, 2024, 'CLTSTM', 'CLTSTM', 'FM', 'EUR', '01')")
        ' MAX(CHIAVE) takes the header just inserted, since Pulisci removed any older DDTM/1.
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTM/1'"))
        ' One row of 3 pieces at 10 with CAMBIO 1, bound to the header key Kd through the ?
        ' parameter.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, DITTA) VALUES (?, 'DDTM/1', 20240310, 'ART-DM1', 'Vite motivi', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FM', 'M22', '01')", Kd)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
        ' Three connections: C and A each get a transaction, while R is passed without one.
        Using C As New OdbcConnection(L.DBString), A As New OdbcConnection(L.DBString), R As New OdbcConnection(L.DBString)
            C.Open() : A.Open() : R.Open()
            Dim T = C.BeginTransaction, TA = A.BeginTransaction
            ' Builds the invoice from delivery note Kd with the number TSTM/0001 given explicitly.
            ' It also passes date 20240315, customer CLTSTM, currency EUR, payment TSTMB and
            ' exchange 1. A key above 0 means the invoice was made.
            Dim Kf = New PWKernel.FunzioniFattureVendita(L).CreaFatturaDaDDTVendita(C, T, A, TA, R, Kd, False, "TSTM/0001", 20240315, "FM", "FM", "", "CLTSTM", "CLTSTM", 0, "CLTSTM", 0, "EUR", "TSTMB", "", "", "", "", "", "", False, 0, 0, 0, "", "", "", 0D, 0, 0, 0, 0, 1D, 0, "", "", "", "", False, 0)
            ' TA commits before T, and only for a key above 0. Otherwise neither commits, and
            ' disposing the connections discards the open transactions.
            If Kf > 0 Then TA.Commit() : T.Commit()
            Assert.True(Kf > 0, Log())
            ' Returning inside the Using still disposes all three connections.
            Return Kf
        End Using
    End Function

    <Fact>
    Public Sub HeaderWindowReasonPopupListsTheReasonAndTheHeaderKeepsIt()
        Try
            Dim L = Login(), K = Fattura(L)
            ' Inserted after Fattura because Fattura's Pulisci deletes RESOM.
            Sql("INSERT INTO an_motiv_notecr (CODICE, DESCRIZIONE, DITTA) VALUES ('RESOM', 'Reso merce difettosa', '01')")
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=modificatestata&chiavefattura=" & K, L)
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaMotivazioneDoc_ButtonSearch", "app=PopupRicerca"), L)
            Assert.True(Popup.Contains("Reso merce difettosa"), Popup & Log())
            ' The reason's row fills the field, which the window's Conferma posts.
            Assert.Contains("_RicercaMotivazioneDoc_Hidden&#39;).value=&#39;RESOM&#39;", Popup)
            ' The hidden field is posted with RESOM directly rather than through the popup row, so
            ' this step tests only the window's save.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaMotivazioneDoc_Hidden", "RESOM"}}), L)
            Assert.True(CStr(Sql("SELECT MOTIVAZIONEDOC FROM dt_fatven_head WHERE CHIAVE=?", K)) = "RESOM", Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub WithholdingWindowSetsTheChosenCodeOnTheTickedRows()
        Try
            Dim L = Login(), K = Fattura(L)
            ' Also inserted after Fattura, whose Pulisci deletes RAM20.
            Sql("INSERT INTO an_ritacconto (CODICE, DESCRIZIONE, PERCENTUALE, PERCENTUALEIMPO, CONTOCOGE, CAUSALEPAG, DITTA) VALUES ('RAM20', 'Ritenuta 20 motivi', 20, 100, '', 'A', '01')")
            ' The invoice comes from a single delivery-note row, and MAX(CHIAVE) picks the newest
            ' of its rows.
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K))
            ' The window that the rows view's "set withholding" button opens for the ticked row.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=settaritenuta&chiavefattura=" & K & "&chiavifatt=" & Kr, L)
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "FindCodRitenuta_ButtonSearch", "app=PopupRicerca"), L)
            Assert.True(Popup.Contains("Ritenuta 20 motivi"), Popup & Log())
            ' ButtonBlue is the window's confirming button. The chosen code is posted straight
            ' into its hidden field.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_FindCodRitenuta_Hidden", "RAM20"}}), L)
            Assert.True(CStr(Sql("SELECT CODRITENUTA FROM dt_fatven_rows WHERE CHIAVE=?", Kr)) = "RAM20", Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class
