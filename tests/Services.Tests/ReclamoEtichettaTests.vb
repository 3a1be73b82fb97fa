' 003 PegasoMobile complaint label (GET complaints/{key}/label, layout EtichReclamo) on the shipped seed: the label goes to the
' company's main warehouse (MAGAZZINOPRINCIPALE) and prints its address.
Public Class ReclamoEtichettaTests
    ''' <summary>
    ''' Mobile builds the name/value header pairs for a bearer call as user pwnet from device Dev.
    ''' The same device name keys the pw_accessi_mobile row removed at the end.
    ''' </summary>
    Private Shared Function Mobile(Dev As String) As String()
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    <Fact>
    Public Sub ComplaintLabelPrintsWithTheMainWarehouseAddress()
        ' pwnet's customer TSREK, its sales order shipped with delivery note TSREB/1 (product TSREA1), and the complaint setup
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSREK')")
        ' The customer is its own billing customer (CLIENTEFATTURAZIONE), the same code the order
        ' and delivery note carry.
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, RAGIONESOCIALE, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSREK', 'CLIENTE', 'Cliente etichette', 'Cliente etichette', 'TSREK', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSREA1', 'Pannello reso', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_reclami_catdifetti (CODICE, DESCRIZIONE, DITTA) VALUES ('TSRERC', 'Estetico', '01')")
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, INCLUDIVOCISPESA, CASISTICAOBB, DITTA) VALUES ('TSRERM', 'Graffio', 'TSRERC', 0, 0, '01')")
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, DITTA) VALUES (990827, 'Reso cliente', 'TSRERM', '01')")
        ' The sales order is created before the delivery note so that its key O can be stored on
        ' the note row as CHIAVEORDINE and sent as the complaint's orderKey.
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSREO/1', 20261201, 'TSREK', 'TSREK', '01')")
        Dim O = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE = 'TSREO/1'"))
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSREB/1', 20261210, 2026, 'TSREK', 'TSREK', '01')")
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT = 'TSREB/1'"))
        ' The two placeholders bind in order: D to CHIAVEDDT and O to CHIAVEORDINE. The row
        ' delivers 4 pieces of TSREA1, of which the complaint claims 2.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, CHIAVEORDINE, DITTA) VALUES (?, 'TSREB/1', 20261210, 'TSREA1', 'Pannello reso', 'PZ', 4, 'TSREK', 'TSREK', 1, ?, '01')", D, O)
        Try
            Dim Foto = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("etichetta"))
            Dim R = Send("POST", "PegasoMobile.svc/complaints/", "{""product"":""TSREA1"",""company"":""01"",""deliveryNoteKey"":" & D & ",""invoiceKey"":0,""orderKey"":" & O & ",""quantity"":2,""category"":""TSRERC"",""reason"":""TSRERM"",""type"":""990827""," &
                         """subReason"":"""",""installation"":"""",""note"":""Graffio"",""labels"":[{""fileName"":""etichetta.jpg"",""base64Data"":""" & Foto & """}],""files"":[],""masterComplaint"":""0"",""masterComplaintIndx"":"""",""customerClaimNumber"":""""}", Mobile("t-re7"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The complaint key is read back through the customer code, because the creation
            ' response is not parsed for it here.
            Dim K = CInt(Sql("SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSREK'"))
            Sql("UPDATE dt_reclami SET VISETICHCLIE = 1 WHERE CHIAVE = ?", K) ' the label enabled for the customer (FunzioniReclami.ImpostaVisEtichClie)
            ' The q value "2:1" is passed through Uri.EscapeDataString, so its colon travels as
            ' %3A.
            Dim Req As New HttpRequestMessage(HttpMethod.Get, Base & "PegasoMobile.svc/complaints/" & K & "/label?q=" & Uri.EscapeDataString("2:1"))
            Dim H = Mobile("t-re7")
            For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
            ' The timeout is raised to 120 seconds, above HttpClient's 100-second default, to
            ' allow for rendering the PDF. The response is disposed together with the client.
            Using C As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}, Risposta = C.SendAsync(Req).Result
                Dim Pdf = Risposta.Content.ReadAsByteArrayAsync().Result
                ' On a failed status the body bytes are decoded as UTF-8 and shown next to the
                ' status code, so a server error message appears in the assertion.
                Assert.True(Risposta.StatusCode = HttpStatusCode.OK, Risposta.StatusCode & " " & Text.Encoding.UTF8.GetString(Pdf))
                Using Doc = UglyToad.PdfPig.PdfDocument.Open(Pdf)
                    ' PdfPig words from every page are joined with single spaces, so a multi-word
                    ' address line matches only if its words come out adjacent and in reading
                    ' order.
                    Dim Testo = String.Join(" ", Doc.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
                    Assert.True(Testo.Contains("VIA ROMA 1") AndAlso Testo.Contains("MILANO 20100 (MI) ITALIA"), Testo) ' the arrival address: the seeded warehouse's, with its country
                End Using
            End Using
        Finally
            ' Attachments and note heads point to the complaint through CHIAVERECLAMO. They are
            ' removed while dt_reclami still exists, because the subquery finds the keys through
            ' it.
            For Each T In {"dt_reclami_all", "dt_reclami_note_head"}
                Sql("DELETE FROM " & T & " WHERE CHIAVERECLAMO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSREK')")
            Next
            ' Archived documents tied to these complaints (TIPORIFERIMENTO RECL) must also go
            ' before dt_reclami, for the same subquery reason.
            Sql("DELETE FROM dt_arch WHERE TIPORIFERIMENTO = 'RECL' AND RIFERIMENTO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSREK')")
            Sql("DELETE FROM dt_reclami WHERE ELEMENTO = 'TSREK'")
            ' The whole CNTRECL counter row is deleted, not only the part this test used.
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'CNTRECL'")
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO = 'TSREA1'")
            ' Delivery note rows go before their head, and the order head goes after the note rows
            ' that name it in CHIAVEORDINE.
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = ?", D) : Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE = ?", D) : Sql("DELETE FROM dt_ordven_head WHERE CHIAVE = ?", O)
            Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE = 990827") : Sql("DELETE FROM an_reclami_motivi WHERE CODICE = 'TSRERM'") : Sql("DELETE FROM an_reclami_catdifetti WHERE CODICE = 'TSRERC'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSREA1'") : Sql("DELETE FROM an_enti WHERE CODICE = 'TSREK'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSREK'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-re7'")
        End Try
    End Sub
End Class
