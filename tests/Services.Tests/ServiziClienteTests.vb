' The 003 services as a client reaches them over HTTP: a project assigned and a user involved, the owner's permit edit,
' a discarded MES piece, a picking list's sites, a marketplace supplier invoice, a numbered complaint, the seed user's password change;
' each test makes and removes its own rows
Public Class ServiziClienteTests
    ''' <summary>
    ''' The bearer token and pw-device name the same device, Dev, and the user is pwnet. Each test
    ''' uses its own device, so its cleanup deletes only its own pw_accessi_mobile rows.
    ''' </summary>
    Private Shared Function Mobile(Dev As String) As String()
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    ''' <summary>
    ''' This inserts a topic, a type, user tscla and a ticket with the given number. The ticket
    ''' starts in state INC, and pwnet is its entering, assigned and only involved user. The fixed
    ''' codes must be removed again through TogliProgetto.
    ''' </summary>
    Private Shared Function Progetto(Numero As String) As Integer
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLA', 'Argomento clienti', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLT', 'Tipo clienti', '01')")
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tscla', 'tscla', 'Carla', 'Neri')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', ?, 'INC', 'TSCLA', 'TSCLT', 'Progetto clienti', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet')", Numero)
        ' Parameters fill the ? marks in order. MAX(CHIAVE) returns the newest ticket with this
        ' number.
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = ?", Numero))
    End Function

    ''' <summary>
    ''' Activities and schedules go first because they point to the ticket by CHIAVETICKET. The
    ''' shared master codes and the device's access rows follow.
    ''' </summary>
    Private Shared Sub TogliProgetto(K As Integer, Dev As String)
        Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
        Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET = ?", K)
        Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
        Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSCLA'")
        Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSCLT'")
        Sql("DELETE FROM an_utenti WHERE CODICE = 'tscla'")
        Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = ?", Dev)
    End Sub

    <Fact>
    Public Sub ProjectAssignedToAnotherUser()
        Dim K = Progetto("TSCLP1")
        Try
            ' The key goes into the JSON as a bare number. The assigned user is tscla, created by
            ' Progetto.
            Dim R = Send("POST", "PegasoMobile.svc/assignProject", "{""key"":" & K & ",""assignedUser"":""tscla""}", Mobile("t-cl1"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("tscla", Sql("SELECT UTENTEASSEGNATO FROM dt_ticket WHERE CHIAVE = ?", K))
            ' Assignment moves the ticket from INC, set by Progetto, to ASS.
            Assert.Equal("ASS", Sql("SELECT STATOTICKET FROM dt_ticket WHERE CHIAVE = ?", K))
        Finally
            TogliProgetto(K, "t-cl1")
        End Try
    End Sub

    <Fact>
    Public Sub UserInvolvedInProject()
        Dim K = Progetto("TSCLP2")
        Try
            Dim R = Send("POST", "PegasoMobile.svc/involveUser", "{""key"":" & K & ",""involvedUser"":""tscla""}", Mobile("t-cl2"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' Contains is used because UTENTICOINVOLTI already held pwnet before tscla was added.
            Assert.Contains("tscla", CStr(Sql("SELECT UTENTICOINVOLTI FROM dt_ticket WHERE CHIAVE = ?", K)))
            ' The activity note names the new user as NOME and COGNOME from an_utenti: Carla Neri.
            Assert.Equal("Nuovi utenti coinvolti:<br/>- Carla Neri", Sql("SELECT MAX(NOTA) FROM dt_ticket_att WHERE CHIAVETICKET = ?", K))
        Finally
            TogliProgetto(K, "t-cl2")
        End Try
    End Sub

    <Fact>
    Public Sub OwnerEditsWaitingPermitNotReleased()
        ' pwnet is the employee TSCLD1; his request waits (1), then is released (2) to his manager TSCLD2
        Dim Giorno = Date.Today.AddDays(10).ToString("yyyy-MM-dd")
        ' TSCLD2 approves permits. TSCLD1, the employee pwnet is linked to, reports to TSCLD2.
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSCLD2', 'Anna', 'Verdi', '', 1, '01'), ('TSCLD1', 'Luca', 'Bianchi', 'TSCLD2', 0, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSCLD1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, DITTA) VALUES ('TSCLG', 'Permesso', 1, '01')")
        ' The two parameters fill DATAINIZIO and DATAFINE with 08:00 and 10:00 of that day, and
        ' state 1 is waiting.
        Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DITTA) VALUES (990951, 'TSCLD1', 20261214, 'TSCLG', ?, ?, 'Visita medica', 'TSCLD2', 1, '01')", Giorno & " 08:00:00", Giorno & " 10:00:00")
        Try
            Dim H = Mobile("t-cl3")
            ' The edit moves the permit to 09:00–11:00 and changes the note. The same body is
            ' reused for the second attempt with only the note replaced.
            Dim Modifica = "{""justificative"":""TSCLG"",""startDate"":""" & Giorno & "T09:00:00Z"",""endDate"":""" & Giorno & "T11:00:00Z"",""note"":""Visita spostata""}"
            Dim R = Send("PUT", "PegasoMobile.svc/HR/permits/990951", Modifica, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Visita spostata", Sql("SELECT NOTA FROM dt_giustif_rich WHERE CHIAVE = 990951"))
            ' State 2 (released) is written straight to the table, between the two edits.
            Sql("UPDATE dt_giustif_rich SET STATOAPPROVAZIONE = 2 WHERE CHIAVE = 990951")
            R = Send("PUT", "PegasoMobile.svc/HR/permits/990951", Modifica.Replace("Visita spostata", "Di nuovo"), H)
            ' Once released, the owner's edit is refused, and the note keeps the first edit's
            ' text.
            Assert.Equal(HttpStatusCode.Forbidden, R.Status)
            Assert.Equal("Visita spostata", Sql("SELECT NOTA FROM dt_giustif_rich WHERE CHIAVE = 990951"))
        Finally
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE = 990951")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSCLG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSCLD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TSCLD1', 'TSCLD2')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-cl3'")
        End Try
    End Sub

    <Fact>
    Public Sub DiscardedPieceLeavesStockUnchanged()
        ' The operator tsclo is linked (type 1) to entity TSCLE, which is authorized on work
        ' center TSCLI. TSCLI is assigned phase TSCLF on line TSCLL.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tsclo', 'tsclo', 'Operatore', 'Linea')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('tsclo', '01', 1, 'TSCLE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSCLE', 'DIPENDENTE', 'Operatore linea', '01')")
        Sql("INSERT INTO an_prz_impianti_daut (CODICECENTRODILAVORO, CODICEDIPENDENTE, DITTA) VALUES ('TSCLI', 'TSCLE', '01')")
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, FASEASSEGNATA, LINEAPRODUZIONE, DITTA) VALUES ('TSCLI', 'Banco collaudo', 'TSCLF', 'TSCLL', '01')")
        Sql("INSERT INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIO, DITTA) VALUES ('TSCLF', 'Collaudo', 1, '01')")
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLL', 'Linea pompe', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSCLP', 'Pompa', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLM', 'Magazzino prodotti finiti', '01')")
        ' The order is for 10 pieces of TSCLP into warehouse TSCLM, in state 'L'.
        Sql("INSERT INTO dt_ordprz (NUMEROORDINE, ANNO, CODICEPRODOTTO, DESCPROD, MAGAZZINO, UM, QUANTITA, LINEAPRODUZIONE, STATOORDINE, DATAORDINE, DATACREAZIONE, DITTA) VALUES ('TSCLO1', 2026, 'TSCLP', 'Pompa', 'TSCLM', 'PZ', 10, 'TSCLL', 'L', 20261214, NOW(), '01')")
        ' K is the newest order with number TSCLO1 and keys every later insert and delete.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE = 'TSCLO1'"))
        ' the last phase deposits into the finished goods warehouse
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, QUANTITAPRODOTTA, LINEAPRODUZIONE, CENTRODILAVOROPREVISTO, MAGAZZINOVERSAMENTO, SEQUENZA, STATOFASE, ISTRUZIONI, DITTA) VALUES (?, 'TSCLF', 'TSCLP', 'PZ', 10, 3, 'TSCLL', 'TSCLI', 'TSCLM', 10, 'I', 'PRG:11;OK:12;KO:13', '01')", K)
        ' The detection is opened on the order's phase. MAX(CHIAVE) picks the one phase inserted
        ' above, and K fills both parameters.
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CHIAVEFASE, CENTRODILAVORO, CODICEDIPENDENTE, DATAORAINIZIO, DITTA) SELECT ?, MAX(CHIAVE), 'TSCLI', 'TSCLE', NOW(), '01' FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K, K)
        Try
            ' Only pw-user is sent; there is no Authorization header.
            Dim H = {"pw-user", "tsclo"}
            ' StartDetection must answer error "false". Its result is the detection key passed to
            ' EndDetection.
            Dim S = Send("POST", "ProductionOrder.svc/StartDetection", "{""OrderKey"":" & K & ",""ProductionPhase"":""TSCLF"",""SerialNumber"":""TSCLSN1""}", H)
            Assert.Equal("false", JsonValue(S.Body, "error"))
            ' The detection key from the start reply is put into the JSON unquoted. DiscardProduct
            ' true sends the piece to discard with a note.
            Dim R = Send("POST", "ProductionOrder.svc/EndDetection", "{""OrderKey"":" & K & ",""ProductionPhase"":""TSCLF"",""SerialNumber"":""TSCLSN1"",""DetectionKey"":" & JsonValue(S.Body, "result") & ",""DiscardProduct"":true,""DiscardNote"":""Perdita in collaudo""}", H)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' A discarded piece writes no stock movement. The order's QUANTITAVERSATA stays 0
            ' (COALESCE covers NULL), while dt_ordprz_vers records 1 unrecovered piece.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_maga_mov WHERE PRODOTTO = 'TSCLP'")))
            Assert.Equal(0D, CDec(Sql("SELECT COALESCE(QUANTITAVERSATA, 0) FROM dt_ordprz WHERE CHIAVE = ?", K)))
            Assert.Equal(1D, CDec(Sql("SELECT SUM(QUANTITANONRECUPERATA) FROM dt_ordprz_vers WHERE CHIAVEORDINE = ?", K)))
        Finally
            Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TSCLP'")
            Sql("DELETE FROM dt_ordprz_dif WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_vers WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_sn WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_ril WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_prog WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSCLP'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSCLM'")
            Sql("DELETE FROM an_prz_linee WHERE CODICE = 'TSCLL'")
            Sql("DELETE FROM an_prz_fasi WHERE CODICE = 'TSCLF'")
            Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TSCLI'")
            Sql("DELETE FROM an_prz_impianti_daut WHERE CODICECENTRODILAVORO = 'TSCLI'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSCLE'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'tsclo'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tsclo'")
        End Try
    End Sub

    <Fact>
    Public Sub PickingListKeepsItsSites()
        ' Company, UserCode and Language go as headers next to the warehouse credentials on both
        ' calls.
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSCLW', 'Prodotto da spostare', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TSCLN', 'Magazzino spedizioni', '1', 'false', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLU1', 'Scaffale', '01'), ('TSCLU2', 'Baia di carico', '01')")
        ' There are 7 pieces on hand at TSCLU1, enough for the 5 the row moves.
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DATAULTIMAMOVIMENTAZIONEINGRESSO, DITTA) VALUES ('TSCLN', 'TSCLU1', 'TSCLW', 7, 20260101, '01')")
        ' The preset's default origin site is TSCLU1, the same site the row names as its origin.
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, UBICAZIONEORIGINEDEFAULT, CODICECONTATORE, DITTA) VALUES ('TSCLC', 'Liste spedizioni', 'TSCLN', 'TSCLN', 'TSCLU1', 'TSCLC', '01')")
        Try
            ' The row moves 5 pieces from TSCLU1 to TSCLU2 within TSCLN and has no withdrawals
            ' yet.
            Dim Lista = "{""Number"":""TSCLL"",""ListDate"":""20261214"",""Description"":""Lista spedizioni"",""Type"":0,""OriginWarehouse"":""TSCLN"",""DestinationWarehouse"":""TSCLN"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TSCLC"",""Origin"":0," &
                """RowsList"":[{""ProductCode"":""TSCLW"",""UnitOfMeasure"":""NR"",""Quantity"":5,""OriginWarehouse"":""TSCLN"",""DestinationWarehouse"":""TSCLN"",""OriginSiteCode"":""TSCLU1"",""DestinationSiteCode"":""TSCLU2"",""LotKey"":0,""WithdrawalsList"":[]}]}"
            ' The whole reply body of CreatePickingList must be the text true.
            Assert.Equal("true", Send("POST", "Warehouse.svc/CreatePickingList", Lista, H).Body)
            ' CInt reads the one list stored under configuration TSCLC.
            Dim K = CInt(Sql("SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSCLC'"))
            Dim D = Send("GET", "Warehouse.svc/GetPickingListDetails?ListKey=" & K, Nothing, H)
            Assert.Equal(HttpStatusCode.OK, D.Status)
            ' The details must return the two sites the row was created with.
            Assert.Equal("TSCLU1", JsonValue(D.Body, "OriginSiteCode"))
            Assert.Equal("TSCLU2", JsonValue(D.Body, "DestinationSiteCode"))
        Finally
            Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSCLC')")
            Sql("DELETE FROM dt_maga_list WHERE CODICELISTACONF = 'TSCLC'")
            Sql("DELETE FROM dt_maga_list_preset WHERE CODICE = 'TSCLC'")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'TSCLC'")
            Sql("DELETE FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TSCLW'")
            Sql("DELETE FROM an_maga_ubi WHERE CODICE LIKE 'TSCLU%'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSCLN'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSCLW'")
        End Try
    End Sub

    <Fact>
    Public Sub SupplierInvoiceStored()
        ' the supplier's nation and currency, the marketplace's cost center: master data of the try
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, ISO3166, CODICEVALUTA, DITTA) VALUES ('987', 'Nazione fornitori', 'ZF', 'ZFE', '01')")
        ' CODICEMKT MK-TSCL is the CostCenter named on the invoice row.
        Sql("INSERT INTO an_coan_ccost (CODICE, DESCRIZIONE, CODICEMKT, DITTA) VALUES ('TSCLCC', 'Marketing', 'MK-TSCL', '01')")
        ' The supplier's Nation ZF and Currency ZFE match the ISO3166 and CODICEVALUTA of nation
        ' 987.
        Dim Inv = "{""DocumentID"":""TSCLMK1"",""Number"":""F-2026-7"",""Date"":20261214,""Causal"":"""",""Currency"":""ZFE"",""ExpenseDate"":20261214,""ExpertDate"":20261214,""ActivityName"":""Fiera"",""PaymentDueDate"":20270114,""Document"":""""," &
            """Bank"":{""BankName"":""Banca fornitori"",""IBAN"":""ZF00TSCL0001"",""SwiftCode"":""ZFBKZFXX""}," &
            """Supplier"":{""BusinessName"":""Allestimenti Fiera"",""VATCode"":""ZF1234567"",""FiscalCode"":"""",""PersonType"":""G"",""Nation"":""ZF"",""Currency"":""ZFE"",""Address"":{""Address"":""Via del porto"",""Number"":""3"",""City"":""Porto"",""Province"":"""",""Nation"":""ZF"",""Zip"":""1000""}}," &
            """Rows"":[{""ProductCode"":""S0115"",""ProductDesc"":""Stand"",""RowType"":1,""UnitOfMeasure"":""NR"",""Quantity"":1,""Price"":800,""CreditNote"":0,""FreeSample"":false,""VATCode"":""999"",""CostCenter"":""MK-TSCL"",""CostCenterDescription"":"""",""CostItem"":""MKT"",""Notes"":[]}]}"
        Try
            ' Only the mktplatform credentials are sent.
            Dim R = Send("POST", "MktPlatform.svc/SendInvoice", Inv, "Authorization", Basic("mktplatform", "mktplatform-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' The invoice is queued with AZIONE 0 and an empty STATO, and its JSON carries the
            ' supplier's name.
            Assert.Contains("Allestimenti Fiera", CStr(Sql("SELECT JSON FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = 'TSCLMK1' AND AZIONE = 0 AND STATO = ''")))
        Finally
            Sql("DELETE FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = 'TSCLMK1'")
            ' The request log has no document column, so its rows are found by the document id
            ' inside the JSON.
            Sql("DELETE FROM ws_request_mk WHERE JSON LIKE '%TSCLMK1%'")
            Sql("DELETE FROM an_coan_ccost WHERE CODICE = 'TSCLCC'")
            Sql("DELETE FROM an_nazioni WHERE CODICE = '987'")
        End Try
    End Sub

    <Fact>
    Public Sub ComplaintNumbered()
        ' pwnet files for its customer TSCLK a complaint on a delivery note row, with a label photo
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSCLK')")
        ' Customer TSCLK is the element pwnet is linked to and the holder of the delivery note.
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSCLK', 'CLIENTE', 'Cliente reclami', '01')")
        Sql("INSERT INTO an_reclami_catdifetti (CODICE, DESCRIZIONE, DITTA) VALUES ('TSCLRC', 'Estetico', '01')")
        ' Reason TSCLRM belongs to category TSCLRC. Type 990821 lists it in MOTIVI, and the
        ' complaint posts all three.
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, INCLUDIVOCISPESA, CASISTICAOBB, DITTA) VALUES ('TSCLRM', 'Graffio', 'TSCLRC', 0, 0, '01')")
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, DITTA) VALUES (990821, 'Reso cliente', 'TSCLRM', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSCLB/1', 20261210, 2026, 'TSCLK', 'TSCLK', '01')")
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT = 'TSCLB/1'"))
        ' The row carries TSCLA1, the product the complaint names, for customer TSCLK.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'TSCLB/1', 20261210, 'TSCLA1', 'Pannello', 'PZ', 4, 'TSCLK', 'TSCLK', 1, '01')", D)
        ' The year is read before the request, because the counter row is looked up by year.
        Dim Anno = Date.Today.Year
        Try
            ' The label photo is the base64 of ASCII "etichetta".
            Dim Foto = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("etichetta"))
            Dim R = Send("POST", "PegasoMobile.svc/complaints/", "{""product"":""TSCLA1"",""company"":""01"",""deliveryNoteKey"":" & D & ",""invoiceKey"":0,""orderKey"":0,""quantity"":1,""category"":""TSCLRC"",""reason"":""TSCLRM"",""type"":""990821""," &
                         """subReason"":"""",""installation"":"""",""note"":""Graffio sul lato"",""labels"":[{""fileName"":""etichetta.jpg"",""base64Data"":""" & Foto & """}],""files"":[],""masterComplaint"":""0"",""masterComplaintIndx"":"""",""customerClaimNumber"":""""}", Mobile("t-cl6"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' RC/00001 and counter 1 hold only if no CNTRECL row existed before the test. The
            ' cleanup deletes every CNTRECL row.
            Assert.Equal("RC/00001", Sql("SELECT NUMERORECLAMO FROM dt_reclami WHERE ELEMENTO = 'TSCLK'"))
            Assert.Equal(1, CInt(Sql("SELECT NUMERO FROM pw_contatori WHERE CODICE = 'CNTRECL' AND ANNO = ?", Anno)))
            ' The label is stored as an archive document of type ETICHPORTALE, reached through
            ' dt_reclami_all.
            Assert.Equal("ETICHPORTALE", Sql("SELECT a.TIPO FROM dt_reclami_all r JOIN dt_arch a ON a.CODICE = r.CODICEDOCUMENTO JOIN dt_reclami c ON c.CHIAVE = r.CHIAVERECLAMO WHERE c.ELEMENTO = 'TSCLK'"))
        Finally
            ' Attachments, note heads and archive documents are removed while dt_reclami still
            ' exists, since their subqueries read it.
            For Each T In {"dt_reclami_all", "dt_reclami_note_head"}
                Sql("DELETE FROM " & T & " WHERE CHIAVERECLAMO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSCLK')")
            Next
            Sql("DELETE FROM dt_arch WHERE TIPORIFERIMENTO = 'RECL' AND RIFERIMENTO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSCLK')")
            Sql("DELETE FROM dt_reclami WHERE ELEMENTO = 'TSCLK'")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'CNTRECL'")
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = ?", D)
            Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE = ?", D)
            Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE = 990821")
            Sql("DELETE FROM an_reclami_motivi WHERE CODICE = 'TSCLRM'")
            Sql("DELETE FROM an_reclami_catdifetti WHERE CODICE = 'TSCLRC'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSCLK'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSCLK'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-cl6'")
        End Try
    End Sub

    <Fact>
    Public Sub SeedUserChangesPassword()
        ' pwnet's stored password and its date are saved so the Finally block can restore them.
        Dim Pwd = Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'pwnet'"), Data = Sql("SELECT DATAPASSWORD FROM an_utenti WHERE CODICE = 'pwnet'")
        ' Every history row with an ID above this one was written by the change, and the cleanup
        ' deletes those.
        Dim Storia = CInt(Sql("SELECT MAX(ID) FROM an_utenti_pwhist"))
        Try
            ' The old password is pwnet. The change is sent under xauth with pw-user pwnet.
            Dim R = Send("POST", "Access.svc/changePassword", "{""username"":""pwnet"",""oldPassword"":""pwnet"",""newPassword"":""Nuova-Parola-26"",""token"":""""}", "Authorization", Basic("xauth", "xauth-pw"), "pw-user", "pwnet")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' Logging in with the new password through device t-cl8 shows the change took effect.
            Assert.Equal(HttpStatusCode.OK, Send("POST", "Access.svc/login", "{""username"":""pwnet"",""password"":""Nuova-Parola-26""}", "Authorization", Basic("basic", "basic-pw"), "pw-device", "t-cl8").Status)
        Finally
            ' The saved values are written back, so later tests can still log in as pwnet.
            Sql("UPDATE an_utenti SET PASSWORD = ?, DATAPASSWORD = ? WHERE CODICE = 'pwnet'", Pwd, Data)
            Sql("DELETE FROM an_utenti_pwhist WHERE ID > ?", Storia)
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-cl8'")
        End Try
    End Sub
End Class
