' 001's words from its dictionary: the invoice card's attachment names its edit and delete in words, and the block window a customer's
' automatic block draws on a new pro-forma is titled and worded (not its keys).
Partial Public Class FattureFinestreTests
    <Fact>
    Public Sub AttachmentActionsAreNamedInWords()
        Try
            Dim L = Prepara(), K = Fattura(L, "0069")
            ' Creates an archive document for the attachment to point to. DOCW-9 is its number,
            ' and the Finally deletes it by that number.
            Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, TIPOPERCORSO, PERCORSO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('GEN', 'DOCW-9', 20240310, NOW(), 'RELATIVO', 'docw9.pdf', 'pwnet', 'application/pdf', 'Contratto parole', '01')")
            ' Links the invoice to the archive row through the newest dt_arch CODICE for DOCW-9.
            Sql("INSERT INTO dt_fatven_all (CHIAVEFATTURA, CODICEDOCUMENTO, DESCRIZIONE, TIPODOCUMENTO, DITTA) VALUES (?, ?, 'Contratto parole', 'GEN', '01')", K, CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE NUMERO='DOCW-9'")))
            ' Grants both functions: one to see the attachments tab, the other to edit and delete
            ' attachments.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZATAB_ALLEGATI', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIALLEGATI', 'true')")
            Dim Html = SchedaTab(L, K, "allegati")
            ' Each key is checked with a closing quote after it. This rules out the key standing
            ' alone as a quoted value, while still letting it appear inside a longer link.
            Assert.True(Html.Contains("Modifica allegato") AndAlso Html.Contains("Elimina allegato") AndAlso Not Html.Contains("modificaallegato""") AndAlso Not Html.Contains("eliminaallegato"""), Html & Log())
        Finally
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIALLEGATI', 'VISUALIZZATAB_ALLEGATI')")
            Sql("DELETE FROM dt_arch WHERE NUMERO='DOCW-9'")
            PulisciScheda()
        End Try
    End Sub
End Class

Partial Public Class ProformaFlussoTests
    <Fact>
    Public Sub CustomerBlockWindowIsWorded()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            ' The list and block rows share code 97602 and customer CLTSTA, and the Finally
            ' deletes them by that code.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, NOTE, DITTA) VALUES (97602, 'CLIENTE', 'CLTSTA', '', '01')")
            ' BLKFATPRO gets the automatic block as its integer value, and NOTABLK gets the note
            ' the window must quote.
            Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, BLKFATPRO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97602, 'CLIENTE', 'CLTSTA', ?, 'Fido superato', '', '', '01')", CInt(TipoBloccoMov.Bloccato_Automatico))
            Dim Html = Operazioni(L, Testata("PFA-0604"))
            ' The window must carry the title and the worded message with the note appended, and
            ' must not show the key ba_elemento.
            Assert.True(Html.Contains("Segnalazione") AndAlso Html.Contains("Cliente con blocco automatico: Fido superato") AndAlso Not Html.Contains("ba_elemento"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97602") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97602")
        End Try
    End Sub
End Class
