' 001 checks: a staged delivery note row once invoiced is marked as invoiced; a job-order detail row is read with its values.
Public Class FattureControlliTests
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Deletes every row the test adds, each by its own code (CLTSTH, DDTH/1, FH, ART-DH1, 977,
    ''' H22, NFH, CNTFTH, TSTHB). Invoice rows are found through a join on their heads, so they are
    ''' removed before those heads.
    ''' </summary>
    Private Shared Sub Pulisci()
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTH'") : Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO='CLTSTH'") : Sql("DELETE FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTH'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTH/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTH/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTH'") : Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTH'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FH'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FH'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FH'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FH'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-DH1'") : Sql("DELETE FROM an_nazioni WHERE CODICE='977'") : Sql("DELETE FROM an_assogiva WHERE CODICE='H22'") : Sql("DELETE FROM pw_confcodici WHERE CODICE='NFH'") : Sql("DELETE FROM pw_contatori WHERE CODICE='CNTFTH'") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTHB'")
    End Sub

    ' Staged delivery note rows made into an invoice by the screen (page 3 trasformarighefatturaintransito): the note row is then invoiced ('C').
    <Fact>
    Public Sub StagedDeliveryNoteRowIsMarkedInvoiced()
        Try
            ' This also runs first, so rows left by a run that stopped before its Finally do not
            ' turn the inserts below into duplicates.
            Pulisci()
            ' The causale FH's chain: a sales causale of kind V, an accounting causale on VAT
            ' register VH, invoices (FATVEN) numbered by NFH and filed under document type FTH.
            Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FH', 'Fattura controlli', 'V', 'FH', 'TD01', '01')")
            Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FH', 'VH', 'Vendite controlli', '1', '01')")
            Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, DITTA) VALUES (0, 'FH', '', 'NFH', '01')")
            ' NFH builds a number from two parts in ORDINE order: the fixed text FTH/ and a
            ' four-character part of type NY tied to counter CNTFTH. With 0101 typed for the
            ' counter, the number is FTH/0101, which the check after the Conferma looks for.
            Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFH', 1, 'Fatture controlli', 'V', 4, 'FTH/', ''), ('01', 'DOC', 'NFH', 2, 'Fatture controlli', 'NY', 4, 'CNTFTH', '')")
            Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, DITTA) VALUES (0, 'FH', 'FTH', '01')")
            Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DH1', 'Vite controlli', 'PZ', '01', NOW())")
            Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('H22', 'Iva 22 controlli', 22, '', '', '01')")
            Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSTHB', 'Bonifico controlli', 'MP05', '01')")
            Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, PREFISSONAZIONE2, UE, PWDATA) VALUES ('977', 'Italia controlli', 'EUR', 'IT', 'IT', 'IT', 1, NOW())")
            Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, PARTITAIVA, DITTA) VALUES ('CLTSTH', 'Cliente Controlli Srl', 'Cliente Controlli Srl', 'CLIENTE', 'CLTSTH', 977, '01234567897', '01')")
            Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'CLTSTH', 'Sede', 'Via Milano', '5', '10100', 'Torino', 'TO', '977', 'S', '', '01')")
            Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('DDTH/1', 20240310, 2024, 'CLTSTH', 'CLTSTH', 'FH', 'EUR', 'N', '01')")
            ' MAX picks the head just inserted, since Pulisci leaves no other DDTH/1.
            Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTH/1'"))
            ' A single row of 3 x 10 at exchange rate 1, not yet invoiced (N), on causale FH with
            ' VAT H22.
            Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'DDTH/1', 20240310, 'ART-DH1', 'Vite controlli', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FH', 'H22', 'CLTSTH', 'CLTSTH', 'N', 1, '01')", Kd)
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE CHIAVEDDT=?", Kd))
            ' The company's nation and VAT are set to the test's own 977 and H22.
            Dim L = Login() : L.NazioneAzienda = "977" : L.IVAAzienda = "H22"
            ' Stages row Kr for customer CLTSTH, causale FH and currency EUR, with
            ' confermatomese=true already set.
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTH&cliefatt=CLTSTH&causale=FH&valuta=EUR&chiavirigheddt=" & Kr, L)
            ' The staging window's Conferma, with the number's counter typed in.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTH&cliefatt=CLTSTH&causale=FH&valuta=EUR", L)
            ' _concod2 carries 0101 for the number's counter part, and the payment mode is TSTHB.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0101"}, {"_RicercaModalitaPagamento_Hidden", "TSTHB"}}), L)
            ' MAX gives DBNull, not Nothing, when no invoice has that number, hence IsDBNull.
            Assert.True(Not IsDBNull(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTH/0101'")), Html & Log())
            ' The row staged as N must now read C.
            Assert.Equal("C", CStr(Sql("SELECT AVANZAMENTOFATTURAZIONE FROM dt_ddtven_rows WHERE CHIAVE=?", Kr)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub JobOrderDetailRowIsReadAndDeleted()
        ' Inserted before the Try, so if the insert fails there is nothing to delete.
        Sql("INSERT INTO dt_commes_detail (CODICECOMMESSA, CHIAVERIGACOMMESSA, CHIAVEPADRE, CODICEPRODOTTO, DITTA) VALUES ('CMTSTH', 0, 0, 'ART-DH1', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_commes_detail WHERE CODICECOMMESSA='CMTSTH'"))
        Try
            ' EliminaDettaglioRigaCommessa must return True for row K, called with False as its
            ' second argument; Log() explains a failure.
            Assert.True(New PWKernel.FunzioniCommessa(Login()).EliminaDettaglioRigaCommessa(K, False), Log())
            ' After the call, no row with key K remains.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_commes_detail WHERE CHIAVE=?", K)))
        Finally
            ' Deleted by job-order code, so the row goes even when the call above left it.
            Sql("DELETE FROM dt_commes_detail WHERE CODICECOMMESSA='CMTSTH'")
        End Try
    End Sub
End Class
