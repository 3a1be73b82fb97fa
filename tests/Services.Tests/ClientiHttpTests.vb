' 004's HTTP clients as a program that references 004_TelnoVanWS calls them, against the started site on the shipped seed:
' the mobile session's token, device and user for the permits, complaints and tickets; the site's WSAUTH_SPOOLER for the spooler
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.Spooler
Imports TelnoVanWS.SupportPortal

Public Class ClientiHttpTests
    <Fact>
    Public Sub PermitSearchByTextReturnsTheMatchingPermit()
        ' TCHD2 has TCHD1 as RESPONSABILE, and both have APPROVAZIONEPERMESSI 1.
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TCHD1', 'Anna', 'Verdi', '', 1, '01'), ('TCHD2', 'Luca', 'Bianchi', 'TCHD1', 1, '01')")
        ' This links user pwnet to TCHD2, the employee the permits are created for.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TCHD2')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('TCHG', 'Ferie', 1, 2, '01')")
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, SQUADRA, DITTA) VALUES ('TCHD2', 'TCHQ', '01')")
        ' The same device id goes both into MobileToken and into the client, so the token and the
        ' pw-device header agree.
        Dim Client As New HumanResourcesClient(Base, MobileToken("t-chp1"), "t-chp1", "pwnet")
        ' Three permits are made 7, 14 and 21 days ahead, each lasting one day, so they never
        ' overlap. Their notes are "Ferie X 1" to "Ferie X 3".
        For i = 1 To 3
            Dim Giorno = Date.Today.AddDays(7 * i)
            Dim R = Client.CreatePermit(New PermitCreate With {.Employee = "TCHD2", .Justificative = "TCHG", .StartDate = Giorno, .EndDate = Giorno.AddDays(1), .Note = "Ferie X " & i})
            ' If replaces a Nothing errorDescription with an empty list, so String.Join always
            ' gets a list.
            Assert.False(R.error, String.Join(" ", If(R.errorDescription, New List(Of String))))
        Next
        ' The three notes differ only in the final digit, so getting back only "Ferie X 2" shows
        ' the search matched the whole text.
        Dim Trovati = Client.GetPermits("Ferie X 2", PermitInfoType.AllMine).result
        Assert.Equal({"Ferie X 2"}, Trovati.Select(Function(P) P.Note))
    End Sub

    ''' <summary>
    ''' Reclami sets up customer TCHK linked to pwnet, a defect category, a reason, a complaint type
    ''' whose MOTIVI lists that reason, and a delivery note with one row of TCHA1. It then files two
    ''' complaints and returns the client used to file them.
    ''' </summary>
    Private Shared Function Reclami() As PortalComplaintClient
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TCHK')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TCHK', 'CLIENTE', 'Cliente reclami', '01')")
        Sql("INSERT INTO an_reclami_catdifetti (CODICE, DESCRIZIONE, DITTA) VALUES ('TCHC', 'Estetico', '01')")
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, INCLUDIVOCISPESA, CASISTICAOBB, DITTA) VALUES ('TCHM', 'Graffio', 'TCHC', 0, 0, '01')")
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, DITTA) VALUES (990861, 'Reso cliente', 'TCHM', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TCHB/1', 20261210, 2026, 'TCHK', 'TCHK', '01')")
        ' The delivery note key is read back as MAX(CHIAVE) for its number, which is the newest
        ' such row. It fills the row's ? parameter and each complaint's DeliveryNoteKey.
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT = 'TCHB/1'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'TCHB/1', 20261210, 'TCHA1', 'Pannello', 'PZ', 4, 'TCHK', 'TCHK', 1, '01')", D)
        Dim Client As New PortalComplaintClient(Base, MobileToken("t-chr1"), "t-chr1", "pwnet")
        For Each Nota In {"Graffio", "Ammaccatura"}
            ' Type is passed as the text form of the type row's CHIAVE, 990861.
            Dim Reclamo As New ComplaintCreate With {.Product = "TCHA1", .Company = "01", .DeliveryNoteKey = D, .Quantity = 1, .Category = "TCHC", .Reason = "TCHM", .Type = "990861", .Note = Nota}
            ' Each complaint gets one label image and one photo. The photo text carries the note,
            ' for example "foto: Ammaccatura", which ComplaintAttachmentIsReadBack expects to read
            ' back.
            Reclamo.LabelImageFiles.Add(New ComplaintCreateAttachment With {.FileName = "etichetta.jpg", .Base64Data = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("etichetta"))})
            Reclamo.Files.Add(New ComplaintCreateAttachment With {.FileName = "foto.jpg", .Base64Data = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("foto: " & Nota))})
            Dim R = Client.CreateComplaint(Reclamo)
            Assert.False(R.error, String.Join(" ", If(R.errorDescription, New List(Of String))))
        Next
        Return Client
    End Function

    <Fact>
    Public Sub ComplaintSearchByNumberReturnsThatComplaint()
        Dim Client = Reclami()
        ' The complaint's note is found in SEGNALAZIONECLIENTE, so this query picks out the
        ' "Graffio" complaint's number.
        Dim Numero = CStr(Sql("SELECT NUMERORECLAMO FROM dt_reclami WHERE ELEMENTO = 'TCHK' AND SEGNALAZIONECLIENTE = 'Graffio'"))
        ' The state list is empty and the other filters are "" and False, so only the number
        ' narrows the search.
        Dim Trovati = Client.GetComplaints(Numero, New List(Of ComplaintState), "", False).result
        Assert.Equal({Numero}, Trovati.Select(Function(C) C.Number))
    End Sub

    <Fact>
    Public Sub ComplaintAttachmentIsReadBack()
        Dim Client = Reclami()
        ' This picks the "Ammaccatura" complaint's attachment whose archived document has the type
        ' set under GestioneReclami/TIPODOCPORTALE. The read-back below expects the photo's text,
        ' not the label's.
        Dim K = CInt(Sql("SELECT a.CHIAVE FROM dt_reclami_all a JOIN dt_reclami c ON c.CHIAVE = a.CHIAVERECLAMO JOIN dt_arch d ON d.CODICE = a.CODICEDOCUMENTO WHERE c.ELEMENTO = 'TCHK' AND c.SEGNALAZIONECLIENTE = 'Ammaccatura' AND d.TIPO = (SELECT VALORE FROM pw_accessi_fun WHERE PROGRAMMA = 'GestioneReclami' AND FUNZIONE = 'TIPODOCPORTALE')"))
        Using Lettore As New IO.StreamReader(Client.GetAttachment(K).Stream)
            Assert.Equal("foto: Ammaccatura", Lettore.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub UnknownComplaintIsNotFound()
        Dim Client As New PortalComplaintClient(Base, MobileToken("t-chr2"), "t-chr2", "pwnet")
        ' The same unknown key is checked twice: through the client as errorDescription "Not
        ' found", and through a raw request as HTTP 404.
        Assert.Equal({"Not found"}, Client.GetComplaint(999999).errorDescription)
        ' The raw call uses its own device, t-chr3; its pw-device and pw-user headers repeat the
        ' values the token was made for.
        Assert.Equal(HttpStatusCode.NotFound, Send("GET", "PegasoMobile.svc/complaints/999999", Nothing, "Authorization", "Bearer " & MobileToken("t-chr3"), "pw-device", "t-chr3", "pw-user", "pwnet").Status)
    End Sub

    <Fact>
    Public Sub TicketSearchByTextReturnsTheMatchingTicket()
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TCHE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TCHE', 'CLIENTE', 'Cliente assistenza', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TCHA', 'Assistenza', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TCHT', 'Guasto', '01')")
        ' This enables topic TCHA with type TCHT for tickets.
        Sql("INSERT INTO dt_ticket_imp (ARGOMENTO, TIPO, ATTIVO, FUNZIONE, GRUPPO, UTENTE, DITTA) VALUES ('TCHA', 'TCHT', 1, 4, '', '', '01')")
        ' The A_TCHA numbering is a fixed prefix TC of length 2, then a 5-digit counter named
        ' TCHN.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, TABELLA, DATABASE, RICERCACODICE, RICERCADESCRIZIONE, CONDIZIONE, STATO, ELEMENTI, LUNGHEZZAFISSA, SIGLA) VALUES " &
            "('01', 'TICKET', 'A_TCHA', 1, 'Prefisso', 'V', 2, 'TC', '', '', '', '', '', '', '', '', ''), ('01', 'TICKET', 'A_TCHA', 2, 'Numero', 'N', 5, 'TCHN', '', '', '', '', '', '', '', 'true', '')")
        Dim Client As New PortalSupportClient(Base, MobileToken("t-cht1"), "t-cht1", "pwnet")
        For Each Oggetto In {"Stampante ferma", "Monitor spento"}
            Dim R = Client.CreateTicket(New SupportCreate With {.Company = "01", .Entity = "TCHE", .Argument = "TCHA", .Type = "TCHT", .Subject = Oggetto, .Description = "non funziona"})
            Assert.False(R.error, String.Join(" ", If(R.errorDescription, New List(Of String))))
        Next
        ' Only the first subject contains "Stampante"; the empty state list adds no filter.
        Dim Trovati = Client.GetTickets("Stampante", New List(Of SupportState)).result
        Assert.Equal({"Stampante ferma"}, Trovati.Select(Function(T) T.Subject))
    End Sub

    ''' <summary>A print agent: a program whose own config file is the site's web.config (its WSAUTH_SPOOLER).</summary>
    Public Class AgenteStampa
        Inherits MarshalByRefObject
        ''' <summary>
        ''' The agent is created in another AppDomain and reached through a proxy, because it
        ''' inherits MarshalByRefObject. Its methods therefore run there, and SpoolerClient reads
        ''' that domain's config file. Coda keeps only the document keys, and a failed reply becomes
        ''' an exception carrying the error descriptions.
        ''' </summary>
        Public Function Coda(Sito As String, Nome As String) As Integer()
            Dim R = New SpoolerClient(Sito, "01").GetPrintingQueue(Nome, 5)
            If R.error Then Throw New Exception(String.Join(" ", R.errorDescription))
            Return R.result.Select(Function(D) D.Key).ToArray()
        End Function

        ' A queued document's name and text as the agent receives it to print; "rifiutato" when the spooler refuses it.
        Public Function Documento(Sito As String, Id As Integer) As String
            ' Nome starts as Nothing and is read after the call, so GetPrintingDocument fills it
            ' with the document's name.
            Dim Nome As String = Nothing
            Try
                Using Lettore As New IO.StreamReader(New SpoolerClient(Sito, "01").GetPrintingDocument(Id, Nome))
                    Return Nome & ": " & Lettore.ReadToEnd()
                End Using
            Catch ex As Net.Http.HttpRequestException
                Return "rifiutato"
            End Try
        End Function
        Public Sub Rimuovi(Sito As String, Id As Integer)
            ' Call is needed to invoke a method on a New expression as a statement.
            Call New SpoolerClient(Sito, "01").RemovePrintingDocument(Id)
        End Sub
    End Class

    <Fact>
    Public Sub SpoolerWithTheSiteCredentialsListsAQueuedDocument()
        ' Cartella is the test assembly's folder. Radice walks up through parent folders until it
        ' reaches the one holding PWNET.sln, where the site's web.config path starts.
        Dim Cartella = IO.Path.GetDirectoryName(GetType(ClientiHttpTests).Assembly.Location), Radice = Cartella
        While Not IO.File.Exists(IO.Path.Combine(Radice, "PWNET.sln")) : Radice = IO.Path.GetDirectoryName(Radice) : End While
        ' The temp file is the document itself, and its path is stored in PERCORSODOCUMENTO.
        Dim F = IO.Path.GetTempFileName()
        IO.File.WriteAllText(F, "documento da stampare")
        ' This printer row places queue TCHQ in company 01.
        Sql("INSERT INTO an_stampanti (DESCRIZIONE, CODASTAMPA, DITTA) VALUES ('tch', 'TCHQ', '01')")
        Sql("INSERT INTO dt_arch_xstampa (PERCORSODOCUMENTO, STAMPANTE, CODASTAMPA, DITTA, PARAMETRISTAMPA) VALUES (?, 'P1', 'TCHQ', '01', '')", F)
        ' K is the newest row of queue TCHQ, the document just queued.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_arch_xstampa WHERE CODASTAMPA = 'TCHQ'"))
        ' ApplicationBase is the test folder, so the new domain can load this assembly. Its
        ' configuration file is the site's web.config, which supplies the spooler credentials.
        Dim Dominio = AppDomain.CreateDomain("AgenteStampa", Nothing, New AppDomainSetup With {.ApplicationBase = Cartella, .ConfigurationFile = IO.Path.Combine(Radice, "017_PWNET", "src", "web.config")})
        Try
            Dim Agente = CType(Dominio.CreateInstanceAndUnwrap(GetType(AgenteStampa).Assembly.FullName, GetType(AgenteStampa).FullName), AgenteStampa)
            ' The queue must list exactly this one key.
            Assert.Equal({K}, Agente.Coda(Base, "TCHQ"))
        Finally
            ' The domain is unloaded and the temp file deleted even when the assertion fails.
            AppDomain.Unload(Dominio)
            IO.File.Delete(F)
        End Try
    End Sub

    ' The agent prints a queued document, removes it from the queue, and is refused it when it asks for it again.
    <Fact>
    Public Sub SpoolerRefusesADocumentNoLongerQueued()
        Dim Cartella = IO.Path.GetDirectoryName(GetType(ClientiHttpTests).Assembly.Location), Radice = Cartella
        While Not IO.File.Exists(IO.Path.Combine(Radice, "PWNET.sln")) : Radice = IO.Path.GetDirectoryName(Radice) : End While
        Dim F = IO.Path.GetTempFileName()
        IO.File.WriteAllText(F, "documento da stampare")
        Sql("INSERT INTO dt_arch_xstampa (PERCORSODOCUMENTO, STAMPANTE, CODASTAMPA, DITTA, PARAMETRISTAMPA) VALUES (?, 'P1', 'TCHQ', '01', '')", F)
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_arch_xstampa WHERE CODASTAMPA = 'TCHQ'"))
        Dim Dominio = AppDomain.CreateDomain("AgenteStampa", Nothing, New AppDomainSetup With {.ApplicationBase = Cartella, .ConfigurationFile = IO.Path.Combine(Radice, "017_PWNET", "src", "web.config")})
        Try
            Dim Agente = CType(Dominio.CreateInstanceAndUnwrap(GetType(AgenteStampa).Assembly.FullName, GetType(AgenteStampa).FullName), AgenteStampa)
            ' The expected name is the temp file's name without folders, so the spooler reports
            ' the file name of PERCORSODOCUMENTO followed by the file's text.
            Assert.Equal(IO.Path.GetFileName(F) & ": documento da stampare", Agente.Documento(Base, K))
            Agente.Rimuovi(Base, K)
            ' Once the document is removed, fetching the same key raises HttpRequestException,
            ' which Documento turns into "rifiutato".
            Assert.Equal("rifiutato", Agente.Documento(Base, K))
        Finally
            AppDomain.Unload(Dominio)
            IO.File.Delete(F)
        End Try
    End Sub
End Class
