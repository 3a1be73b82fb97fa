' Further jobs of the 003 services over HTTP: the complaint list and configuration, a project's dependency at its closing,
' the end of a MES detection (production deposit), the web customer's order list, an HR permit created and approved; each test makes and removes its own rows
Public Class ServiziAltriTests
    ''' <summary>
    ''' Each test passes its own device name, and the Finally block deletes that device's
    ''' pw_accessi_mobile row.
    ''' </summary>
    Private Shared Function Mobile(Dev As String) As String()
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    <Fact>
    Public Sub ComplaintListAndConfiguration()
        ' Element type 1 makes TSACE pwnet's element, which is the ELEMENTO of the complaint
        ' inserted below.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSACE')")
        ' MOTIVI on the type lists its reason codes. Here that is the single code TSAM, which
        ' configuration returns as reasons ["TSAM"].
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, DITTA) VALUES (990801, 'Reso merce', 'TSAM', '01')")
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, DITTA) VALUES ('TSAM', 'Pezzo difettoso', 'TSAC', '01')")
        ' STATORECLAMO 0 matches the statuses=0 filter, and the number RCTSA1 starts with the
        ' query text RCTSA.
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, DATARECLAMO, TIPOLOGIARECLAMO, MOTIVO, ELEMENTO, STATORECLAMO, QUANTITARECLAMO, DITTAORIGINE, DITTA, DATACREAZIONE, USERCREAZIONE) VALUES ('RCTSA1', 20261214, 990801, 'TSAM', 'TSACE', 0, 1, '01', '01', 20261214, 'pwnet')")
        Try
            Dim H = Mobile("t-sa1")
            Dim R = Send("GET", "PegasoMobile.svc/complaints/?query=RCTSA&statuses=0", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("RCTSA1", JsonValue(R.Body, "number"))
            ' the type is read by its key (CHIAVE), the reason by its code
            Assert.Contains("""type"":{""code"":""990801"",""value"":""Reso merce""}", R.Body)
            Assert.Contains("""reason"":{""code"":""TSAM"",""value"":""Pezzo difettoso""}", R.Body)
            R = Send("GET", "PegasoMobile.svc/complaints/configuration", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' Configuration arrives as JSON text inside a JSON string, so its quotes appear
            ' escaped as \" in the body searched here.
            Assert.Contains("\""code\"":\""990801\"",\""description\"":\""Reso merce\"",\""reasons\"":[\""TSAM\""]", R.Body)
        Finally
            Sql("DELETE FROM dt_reclami WHERE NUMERORECLAMO = 'RCTSA1'")
            Sql("DELETE FROM an_reclami_motivi WHERE CODICE = 'TSAM'")
            Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE = 990801")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSACE'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sa1'")
        End Try
    End Sub

    <Fact>
    Public Sub ProjectClosedResolvesItsDependency()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSAPA', 'Argomento progetti', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSAPT', 'Tipo progetti', '01')")
        ' Both tickets are inserted in one statement: TSAP1 is in progress (INC), and TSAP2 is new
        ' (NUO) with no assigned or involved users.
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TSAP1', 'INC', 'TSAPA', 'TSAPT', 'Progetto origine', NOW(), 'pwnet', 'pwnet', 'pwnet'), ('01', 'TSAP2', 'NUO', 'TSAPA', 'TSAPT', 'Progetto dipendente', NOW(), 'pwnet', '', '')")
        Dim K1 = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TSAP1'"))
        Dim K2 = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TSAP2'"))
        ' TSAP2 ends after TSAP1 ends (FineFine), blocking
        Sql("INSERT INTO dt_ticket_dipe (TICKET, TICKETDIPENDENTE, TIPODIPENDENZA, NONBLOCCANTE, GENERANOTIFICA, DITTA) VALUES (?, ?, 4, 0, 0, '01')", K1, K2)
        Try
            ' RISOLTA is checked as 0 before the call, so the later 1 can only come from closing
            ' K1.
            Assert.Equal(0, CInt(Sql("SELECT RISOLTA FROM vl_ticket_dipe WHERE TICKET = ?", K1)))
            Dim R = Send("POST", "PegasoMobile.svc/changeProjectStatus", "{""key"":" & K1 & ",""statusCode"":""CHI"",""comment"":""Consegnato""}", Mobile("t-sa2"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("CHI", Sql("SELECT STATOTICKET FROM dt_ticket WHERE CHIAVE = ?", K1))
            Assert.Equal(1, CInt(Sql("SELECT RISOLTA FROM vl_ticket_dipe WHERE TICKET = ?", K1)))
        Finally
            Sql("DELETE FROM dt_ticket_dipe WHERE TICKET = ?", K1)
            ' Activity and scheduling rows are cleared for both tickets before the tickets
            ' themselves are deleted.
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET IN (?, ?)", K1, K2)
            Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET IN (?, ?)", K1, K2)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE IN (?, ?)", K1, K2)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSAPA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSAPT'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sa2'")
        End Try
    End Sub

    <Fact>
    Public Sub ProductionDetectionEndedLoadsTheWarehouse()
        ' Operator user tsapo is linked (type 1) to entity TSAOE, which is authorised on work
        ' centre TSAOI. That centre is assigned phase TSAOF on line TSAOL.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tsapo', 'tsapo', 'Operatore', 'Linea')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('tsapo', '01', 1, 'TSAOE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSAOE', 'DIPENDENTE', 'Operatore linea', '01')")
        Sql("INSERT INTO an_prz_impianti_daut (CODICECENTRODILAVORO, CODICEDIPENDENTE, DITTA) VALUES ('TSAOI', 'TSAOE', '01')")
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, FASEASSEGNATA, LINEAPRODUZIONE, DITTA) VALUES ('TSAOI', 'Banco avvitatura', 'TSAOF', 'TSAOL', '01')")
        ' The phase has STOCCAGGIO 1, and the test expects ending a detection on it to deposit
        ' into the warehouse.
        Sql("INSERT INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIO, DITTA) VALUES ('TSAOF', 'Avvitatura', 1, '01')")
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('TSAOL', 'Linea motori', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSAOP', 'Motore', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('TSAMG', 'Magazzino produzione', '01')")
        ' the reason of production deposits (behaviour 18) is the seed's
        Sql("INSERT INTO dt_ordprz (NUMEROORDINE, ANNO, CODICEPRODOTTO, DESCPROD, MAGAZZINO, UM, QUANTITA, LINEAPRODUZIONE, STATOORDINE, DATAORDINE, DATACREAZIONE, DITTA) VALUES ('TSAO1', 2026, 'TSAOP', 'Motore', 'TSAMG', 'PZ', 10, 'TSAOL', 'L', 20261214, NOW(), '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE = 'TSAO1'"))
        ' The phase has produced 3 of 10 pieces and names TSAMG as its deposit warehouse
        ' (MAGAZZINOVERSAMENTO), the warehouse checked at the end.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, QUANTITAPRODOTTA, LINEAPRODUZIONE, CENTRODILAVOROPREVISTO, SEQUENZA, STATOFASE, ISTRUZIONI, MAGAZZINOVERSAMENTO, DITTA) VALUES (?, 'TSAOF', 'TSAOP', 'PZ', 10, 3, 'TSAOL', 'TSAOI', 10, 'I', 'PRG:11;OK:12;KO:13', 'TSAMG', '01')", K)
        ' INSERT…SELECT takes the key of the phase just inserted as CHIAVEFASE. Both placeholders
        ' bind K, in order, leaving an open detection row for TSAOE on TSAOI.
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CHIAVEFASE, CENTRODILAVORO, CODICEDIPENDENTE, DATAORAINIZIO, DITTA) SELECT ?, MAX(CHIAVE), 'TSAOI', 'TSAOE', NOW(), '01' FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K, K)
        Try
            ' These calls send only pw-user, with no Authorization header.
            Dim H = {"pw-user", "tsapo"}
            Dim S = Send("POST", "ProductionOrder.svc/StartDetection", "{""OrderKey"":" & K & ",""ProductionPhase"":""TSAOF"",""SerialNumber"":""TSASN1""}", H)
            Assert.Equal("false", JsonValue(S.Body, "error"))
            ' The detection key is the "result" of StartDetection. DiscardProduct false ends the
            ' detection with the piece kept.
            Dim R = Send("POST", "ProductionOrder.svc/EndDetection", "{""OrderKey"":" & K & ",""ProductionPhase"":""TSAOF"",""SerialNumber"":""TSASN1"",""DetectionKey"":" & JsonValue(S.Body, "result") & ",""DiscardProduct"":false,""DiscardNote"":""""}", H)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' Ending one detection must write a single VERSPROD movement of quantity 1 for the
            ' order's product into TSAMG.
            Assert.Equal(1D, CDec(Sql("SELECT QUANTITA FROM dt_maga_mov WHERE CHIAVEORDINE = ? AND PRODOTTO = 'TSAOP' AND CAUSALE = 'VERSPROD' AND MAGAZZINO = 'TSAMG'", K)))
        Finally
            Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TSAOP'")
            Sql("DELETE FROM dt_ordprz_vers WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_sn WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_ril WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_prog WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSAOP'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSAMG'")
            Sql("DELETE FROM an_prz_linee WHERE CODICE = 'TSAOL'")
            Sql("DELETE FROM an_prz_fasi WHERE CODICE = 'TSAOF'")
            Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TSAOI'")
            Sql("DELETE FROM an_prz_impianti_daut WHERE CODICECENTRODILAVORO = 'TSAOI'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSAOE'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'tsapo'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tsapo'")
        End Try
    End Sub

    <Fact>
    Public Sub ECommerceClientOrderList()
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, PREFISSONAZIONE2, DITTA) VALUES ('985', 'Nazione web', 'ZV', '01')")
        ' The test data pairs ClientCode 98701 with customer E000098701, and 987 with E000000987:
        ' an E followed by the number padded with zeros to nine digits.
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('E000098701', 'CLIENTE', 'Cliente web', 'E000098701', '01')")
        ' IDESTERNO is the value the list returns as DocumentID.
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, IDESTERNO, DITTA) VALUES ('TSAOV1', 20261214, 'E000098701', 'E000098701', 'W98701', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE = 'TSAOV1'"))
        Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, QUANTITA, PREZZO, PROMOZIONE, DITTA) VALUES (?, 'TSAOA', 'Casco', 2, 35, '0', '01')", K)
        Try
            ' the shop's keys: the UTC timestamp AES-encrypted with the first 16 characters of ECOMMERCE_PASSWORD and ECOMMERCE_SHAREDSECRET (web.config)
            Dim Ts = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture)
            ' Crypt uses the first 16 ASCII characters as an AES-128 key in ECB mode with default
            ' PKCS7 padding. The 24-byte timestamp pads to 32 bytes, giving 44 Base64 characters.
            Dim Crypt = Function(Pwd As String)
                            Using A = Security.Cryptography.Aes.Create()
                                A.Key = Text.Encoding.ASCII.GetBytes(Pwd.Substring(0, 16)) : A.Mode = Security.Cryptography.CipherMode.ECB
                                Dim B = Text.Encoding.ASCII.GetBytes(Ts)
                                Return Convert.ToBase64String(A.CreateEncryptor().TransformFinalBlock(B, 0, B.Length))
                            End Using
                        End Function
            ' Only the first 16 characters of each string become a key, so the rest of each string
            ' has no effect.
            Dim R = Send("GET", "eCommerce.svc/GetClientOrderList?ClientCode=98701", Nothing, "Crypt1", Crypt("ecommerce-pw-0123456789"), "Crypt2", Crypt("ecommerce-secret-0123456789"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("TSAOV1", JsonValue(R.Body, "OrdNumber"))
            Assert.Equal("W98701", JsonValue(R.Body, "DocumentID"))
            Assert.Equal("TSAOA", JsonValue(R.Body, "ProdCode"))
            ' The price of 35 is serialised with six decimals.
            Assert.Equal("35.000000", JsonValue(R.Body, "Price"))
        Finally
            Sql("DELETE FROM dt_ordven_rows WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordven_head WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_enti WHERE CODICE = 'E000098701'")
            Sql("DELETE FROM an_nazioni WHERE CODICE = '985'")
        End Try
    End Sub
    <Fact>
    Public Sub ECommerceClientOrderListLeavesOutLongerClientCodes()
        ' web customer 987 asks its orders: 98701's order, shipped to 98701's address 98701_1, is not among them
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('E000000987', 'CLIENTE', 'Cliente 987', 'E000000987', '01'), ('E000098701', 'CLIENTE', 'Cliente 98701', 'E000098701', '01')")
        ' Address 98701 belongs to customer E000098701, with CODAS400 98701_1.
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, NAZIONE, CODAS400, NOTA, PRENOTAZIONESPEDIZIONE, PWINDATE, DITTA) VALUES (98701, 'E000098701', 'Casa', 'Via Po', '82', '98701_1', '', '0', '2026-12-14', '01')")
        ' TSAOV3 is shipped to address 98701. If the service matched 987 as a prefix of that
        ' address's codes, the order would wrongly join customer 987's list.
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, INDIRIZZOALTERNATIVO, DITTA) VALUES ('TSAOV2', 20261214, 'E000000987', 'E000000987', '', '01'), ('TSAOV3', 20261214, 'E000098701', 'E000098701', '98701', '01')")
        Try
            ' These shop headers come from CommercioTests.ShopHeaders instead of the inline Crypt
            ' built in the test above.
            Dim R = Send("GET", "eCommerce.svc/GetClientOrderList?ClientCode=987", Nothing, CommercioTests.ShopHeaders())
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Contains("TSAOV2", R.Body)
            Assert.DoesNotContain("TSAOV3", R.Body)
        Finally
            Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE IN ('TSAOV2', 'TSAOV3')")
            Sql("DELETE FROM an_enti_indi WHERE CODICE = '98701'")
            Sql("DELETE FROM an_enti WHERE CODICE IN ('E000000987', 'E000098701')")
        End Try
    End Sub
    <Fact>
    Public Sub ECommerceClientOrderListLeavesOutOtherCompaniesOrders()
        ' web customer 986's address 986_1 is named by an order of company 02: company 01's list leaves it out
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('E000000986', 'CLIENTE', 'Cliente 986', 'E000000986', '01')")
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, NAZIONE, CODAS400, NOTA, PRENOTAZIONESPEDIZIONE, PWINDATE, DITTA) VALUES (98601, 'E000000986', 'Casa', 'Via Po', '82', '986_1', '', '0', '2026-12-14', '01')")
        ' Both orders name the same customer and address. Only the company differs: TSAOV4 is 01
        ' and TSAOV5 is 02.
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, INDIRIZZOALTERNATIVO, DITTA) VALUES ('TSAOV4', 20261214, 'E000000986', 'E000000986', '98601', '01'), ('TSAOV5', 20261214, 'E000000986', 'E000000986', '98601', '02')")
        Try
            Dim R = Send("GET", "eCommerce.svc/GetClientOrderList?ClientCode=986", Nothing, CommercioTests.ShopHeaders())
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Contains("TSAOV4", R.Body)
            Assert.DoesNotContain("TSAOV5", R.Body)
        Finally
            Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE IN ('TSAOV4', 'TSAOV5')")
            Sql("DELETE FROM an_enti_indi WHERE CODICE = '98601'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'E000000986'")
        End Try
    End Sub
    <Fact>
    Public Sub PermitCreatedAndApprovedWritesAbsences()
        ' pwnet is the manager (TSAD3) of TSAD4, who works the TSAT shift (08-17, break 12-13) in team TSAQ
        Dim D1 = Date.Today.AddDays(7), D2 = Date.Today.AddDays(8)
        ' TSAD3 may approve permits (APPROVAZIONEPERMESSI 1) and is TSAD4's manager
        ' (RESPONSABILE).
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSAD3', 'Anna', 'Verdi', '', 1, '01'), ('TSAD4', 'Luca', 'Bianchi', 'TSAD3', 0, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSAD3')")
        ' The justification TSAG requires approval (RICHIESTAAPPROVAZIONE 1).
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('TSAG', 'Ferie', 1, 2, '01')")
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, SQUADRA, DITTA) VALUES ('TSAD4', 'TSAQ', '01')")
        Sql("INSERT INTO an_turni (CODICE, DESCRIZIONE, ORAINIZIOTURNO, ORAFINETURNO, ORAINIZIOPAUSA, ORAFINEPAUSA, DITTA) VALUES ('TSAT', 'Giornata', '08:00', '17:00', '12:00', '13:00', '01')")
        ' The calendar assigns the shift to team TSAQ on both days, with no single employee.
        ' GIORNO is the day as a yyyyMMdd integer, and ANNO is its year.
        Sql("INSERT INTO an_turni_calend (ANNO, GIORNO, CODICETURNO, SQUADRA, DIPENDENTE, DITTA) VALUES (?, ?, 'TSAT', 'TSAQ', '', '01'), (?, ?, 'TSAT', 'TSAQ', '', '01')", D1.Year, CInt(D1.ToString("yyyyMMdd")), D2.Year, CInt(D2.ToString("yyyyMMdd")))
        Try
            Dim H = Mobile("t-sa5")
            Dim R = Send("POST", "PegasoMobile.svc/HR/permits", "{""employee"":""TSAD4"",""justificative"":""TSAG"",""startDate"":""" & D1.ToString("yyyy-MM-dd") & """,""endDate"":""" & D2.ToString("yyyy-MM-dd") & """,""note"":""Ferie""}", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The permit must be routed to TSAD3, the employee's RESPONSABILE.
            Assert.Equal("TSAD3", JsonValue(R.Body, "personInCharge"))
            Dim K = JsonValue(R.Body, "key")
            ' the employee releases it (his own PATCH .../approval, PermessiRapportiniTests; here pwnet is the manager)
            Sql("UPDATE dt_giustif_rich SET STATOAPPROVAZIONE = 2 WHERE CHIAVE = ?", CInt(K))
            ' The approval is sent from pwnet's device, and pwnet is linked to manager TSAD3.
            R = Send("PUT", "PegasoMobile.svc/HR/permits/" & K & "/approval", "{""approved"":true,""note"":""Buone ferie""}", H)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' each shift day becomes two absences around the break, approved
            Assert.Equal(4, CInt(Sql("SELECT COUNT(*) FROM dt_giustif WHERE DIPENDENTE = 'TSAD4' AND GIUSTIFICATIVO = 'TSAG' AND APPROVATO = 4")))
            ' Each day gives 08:00–12:00 plus 13:00–17:00, which is 480 minutes, so two days give
            ' 960.
            Assert.Equal(960, CInt(Sql("SELECT SUM(VALIDITAMM) FROM dt_giustif WHERE DIPENDENTE = 'TSAD4'")))
            ' The absences carry TSAD3 as their RESPONSABILE.
            Assert.Equal("TSAD3", Sql("SELECT MAX(RESPONSABILE) FROM dt_giustif WHERE DIPENDENTE = 'TSAD4'"))
        Finally
            ' Absences and requests are removed before the shift, team, justification and employee
            ' rows they refer to.
            Sql("DELETE FROM dt_giustif WHERE DIPENDENTE = 'TSAD4'")
            Sql("DELETE FROM dt_giustif_rich WHERE DIPENDENTE = 'TSAD4'")
            Sql("DELETE FROM an_turni_calend WHERE CODICETURNO = 'TSAT'")
            Sql("DELETE FROM an_turni WHERE CODICE = 'TSAT'")
            Sql("DELETE FROM an_hr_dip_coac WHERE CODDIPENDENTE = 'TSAD4'")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSAG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSAD3'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TSAD3', 'TSAD4')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sa5'")
        End Try
    End Sub
End Class
