' PegasoMobile.svc complaints over HTTP on the shipped seed: a customer's complaint with a label photo and a file is filed,
' both under the shipped portal document types (GestioneReclami TIPODOCETICHPORTALE, TIPODOCPORTALE), and the customer reads them back.
Public Class ReclamoAllegatiPortaleTests
    <Fact>
    Public Sub ComplaintWithPhotosIsFiledAndReadBack()
        ' Element type 1 links pwnet to customer TRAPK. The attachment lookup below expects the
        ' filed complaint under ELEMENTO TRAPK.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TRAPK')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TRAPK', 'CLIENTE', 'Cliente reclami', '01')")
        Sql("INSERT INTO an_reclami_catdifetti (CODICE, DESCRIZIONE, DITTA) VALUES ('TRAPC', 'Estetico', '01')")
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, INCLUDIVOCISPESA, CASISTICAOBB, DITTA) VALUES ('TRAPM', 'Graffio', 'TRAPC', 0, 0, '01')")
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, DITTA) VALUES (990851, 'Reso cliente', 'TRAPM', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TRAPB/1', 20261210, 2026, 'TRAPK', 'TRAPK', '01')")
        ' MAX(CHIAVE) reads back the key the database gave the delivery note head. That key then
        ' binds CHIAVEDDT on the row insert and fills deliveryNoteKey in the complaint body.
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT = 'TRAPB/1'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'TRAPB/1', 20261210, 'TRAPA1', 'Pannello', 'PZ', 4, 'TRAPK', 'TRAPK', 1, '01')", D)
        Dim H = {"Authorization", "Bearer " & MobileToken("t-rap1"), "pw-device", "t-rap1", "pw-user", "pwnet"}
        ' labels and files each carry one attachment whose Base64 content is plain ASCII text. The
        ' bytes returned later can therefore be compared as strings with "etichetta" and "foto del
        ' graffio".
        Dim R = Send("POST", "PegasoMobile.svc/complaints/", "{""product"":""TRAPA1"",""company"":""01"",""deliveryNoteKey"":" & D & ",""invoiceKey"":0,""orderKey"":0,""quantity"":1,""category"":""TRAPC"",""reason"":""TRAPM"",""type"":""990851""," &
                     """subReason"":"""",""installation"":"""",""note"":""Graffio"",""labels"":[{""fileName"":""etichetta.jpg"",""base64Data"":""" & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("etichetta")) & """}]," &
                     """files"":[{""fileName"":""foto.jpg"",""base64Data"":""" & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("foto del graffio")) & """}],""masterComplaint"":""0"",""masterComplaintIndx"":"""",""customerClaimNumber"":""""}", H)
        Assert.True(R.Status = HttpStatusCode.OK, R.Body)
        ' Each attachment is found through the document type held in pw_accessi_fun for
        ' GestioneReclami: the label under TIPODOCETICHPORTALE and the file under TIPODOCPORTALE.
        ' If an attachment is filed under the other type, its lookup returns nothing and
        ' Assert.NotNull fails.
        For Each Allegato In {"etichetta", "foto del graffio"}
            Dim K = Sql("SELECT a.CHIAVE FROM dt_reclami_all a JOIN dt_reclami c ON c.CHIAVE = a.CHIAVERECLAMO JOIN dt_arch d ON d.CODICE = a.CODICEDOCUMENTO WHERE c.ELEMENTO = 'TRAPK' AND d.TIPO = (SELECT VALORE FROM pw_accessi_fun WHERE PROGRAMMA = 'GestioneReclami' AND FUNZIONE = ?)",
                        If(Allegato = "etichetta", "TIPODOCETICHPORTALE", "TIPODOCPORTALE"))
            Assert.NotNull(K)
            ' The attachment is fetched from complaints/{key}/pdf using the dt_reclami_all key
            ' found above, and the response content must equal the text that was encoded.
            Using C As New HttpClient(), Req As New HttpRequestMessage(HttpMethod.Get, Base & "PegasoMobile.svc/complaints/" & CStr(K) & "/pdf")
                ' H holds header names and values in turn, so stepping by 2 adds each name with
                ' the value after it. TryAddWithoutValidation adds the Bearer value exactly as
                ' given.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Dim Risposta = C.SendAsync(Req).Result
                Assert.Equal(Allegato, Risposta.Content.ReadAsStringAsync().Result)
            End Using
        Next
    End Sub
End Class
