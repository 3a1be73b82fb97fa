' Registers a commercial complaint against a delivery note or an invoice line, stores its label
' images and attachments, and returns the created complaint. The request is validated on the main
' database and checked against the caller's linked companies, and it may switch the Login to
' another company before any work on the company database. Lookups use connAzienda outside any
' transaction. Inserts run on connRoot under one transaction, and attachment storage also uses a
' transaction on the archive database. Both transactions are committed only after the notification
' is built, and any exception rolls back whichever of them is still open and turns into an HTTP
' status and error text in the GetResult.
Imports System.Collections.Generic
Imports System.Net
Imports System.Xml.XPath
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Configuration
Imports System.IO

Imports PWKernel.FunzioniPianificazione.Operazioni2000
Imports PWKernel.FunzioniPianificazione
Imports PWKernel
Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.Shared
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.ActivityReport
Imports WebService.Log
Imports WebService.Utility
Imports WebService.POSAnalytics
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniAnagrafiche
Imports PWReport.PWReportModule
Imports System.Reflection.Emit
Imports PWReport
Imports TelnoVan
Imports System.Web
Imports PWPasswordManager
Imports WebService.Resources
Imports PWKernel.FunzioniReclami
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Collections.Concurrent
Imports System.Drawing
Imports TelnoVanWS.ComplaintPortal.ComplaintInfo
Imports System.Drawing.Imaging
Imports System.Globalization.CultureInfo
Imports PWKernel.FunzioniFattureVendita
Imports GestioneOrdiniProduzione

Partial Public Class PegasoMobile
    Implements IPegasoMobile
    Implements IActivityReport
    Implements ICommercialComplaintsAPI
    Implements IHumanResourcesAPI


#Region " Gestione Reclami "
    ''' <summary>
    ''' Returns a GetResult holding a one-item list with the new complaint, or Nothing plus an error
    ''' description; no exception leaves the method, because the Catch turns every failure into a
    ''' status code on ctx.OutgoingResponse.
    ''' </summary>
    Public Function CreateComplaint(obj As ComplaintCreate) As GetResult(Of List(Of ComplaintInfo)) Implements ICommercialComplaintsAPI.CreateComplaint
        Dim res As GetResult(Of List(Of ComplaintInfo))
        Dim connRoot As New Odbc.OdbcConnection
        Dim connAzienda As New Odbc.OdbcConnection
        Dim connArchivio As New Odbc.OdbcConnection
        ' These two transaction variables also act as flags: non-Nothing means begun and not yet
        ' committed, so the Catch rolls back only those.
        Dim transazionecoll_conn_esterna As Odbc.OdbcTransaction = Nothing
        Dim transazionecoll_conn_esterna_archivio As Odbc.OdbcTransaction = Nothing
        Dim conn As New System.Data.Odbc.OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)

            'apro una connessione verso PWNET
            conn.ConnectionString = Login.DBString
            ' The main connection serves request validation, system parameters and the final
            ' ComplaintInfo, and stays open for the whole method.
            conn.Open()

            'valido la request e restituisco il mobile access
            Dim device As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(conn, ctx, Login)

            'creo l'oggetto Utility usato in tante funzioni
            Utility = New TelnoVan.TelnoVan(Login)

            'salvo il SessionID e l'utente nella struttura Login
            Login.SessionID = Utility.ValidateString(device.Device, TelnoVan.TelnoVan.MatchType.Numeric).PadRight(20, " ").Substring(0, 20).Trim()

            ' Per-user folder where each Base64 attachment is written to disk before being
            ' registered; each file is deleted after its successful insert.
            Dim pathTemporaneo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.UTENTE,
                                                         "GENERIC", "", "", 0, "")
            'recupero parametri di sistema
            Dim parametriSistema As Dictionary(Of String, String) = Utility.GetParameters(conn, "GestioneReclami", "", True)

            'richiesta non valida
            If obj Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Generic.EX_InvalidData)

            'recupero le entita a cui è collegato il cliente
            Dim ListaEntita As Dictionary(Of String, List(Of String)) = RecuperaEntitaCollegate(conn)
            ' An empty map means the caller is linked to no company, reported as Forbidden rather
            ' than as bad data.
            If Not ListaEntita.Count > 0 Then Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Forbidden")
            ' obj.Company must be one of the map's keys; the customer list stored under the active
            ' company later decides whether the referenced document belongs to the caller.
            Dim codice As String = obj.Company

            'controllo se l'entita è valida
            If Not ListaEntita.ContainsKey(codice) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.entitaNonValida)

            'azienda diversa dalla login
            If codice <> Login.Azienda Then
                'carichiamo il nuovo login passando in input l'azienda corretta
                Dim newLogin = Utility.CaricaLoginWebConfigDaAzienda(
                    System.Configuration.ConfigurationManager.AppSettings,
                    codice
                )
                ' No configuration for the requested company fails the request instead of falling
                ' back to the original company.
                If newLogin Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", codice)

                'impostiamo i parametri utente nel nuovo login
                newLogin.Gruppo = Me.Login.Gruppo
                ' User, group and language carry over from the authenticated login, while
                ' connection data comes from the new one; the license flag is set directly rather
                ' than rechecked.
                newLogin.Utente = Me.Login.Utente
                newLogin.Lingua = Me.Login.Lingua
                newLogin.validLicense = True

                ' From here on every use of Login, including the connection strings and the helper
                ' objects below, refers to the selected company.
                Me.Login = newLogin
            End If

            'apro una connessione verso PWAZIENDE
            connAzienda.ConnectionString = Login.DBAziendaString
            ' Both connections point at the same company database: connAzienda serves reads
            ' outside the transaction, connRoot carries the transaction that holds every insert.
            connRoot.ConnectionString = Login.DBAziendaString
            connAzienda.Open()
            connRoot.Open()

            ' Helper objects are built after any Login switch so they work on the selected
            ' company.
            Dim funWeb As PWKernel.FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            Dim funDDT As New FunzioniDDTVendita(Login)
            Dim funFattura As New FunzioniFattureVendita(Login)
            Dim funReclami As New FunzioniReclami(Login, Nothing)

            'recupera la configurazione per la creazione reclami
            Dim config As ComplaintConfiguration = RecuperaConfigurazione(conn, connRoot)
            ' At least one label image is required; this error is raised through the constructor
            ' with a Debug log level, while the checks below use NoLog.
            If obj.LabelImageFiles.Count = 0 Then
                Throw New WSDescException(HttpStatusCode.BadRequest, "", "No label file found", TelnoVan.TelnoVan.LogLevel.Debug)
            End If
            'validazioni prima della creazione

            If obj.Quantity <= 0 Then
                ' Zero and negative quantities are rejected before any document lookup.
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.qtaNonValida)
            End If


            ' A document reference is required; when both keys are positive the delivery note is
            ' used, as the branch further down shows.
            If obj.DeliveryNoteKey <= 0 AndAlso obj.InvoiceKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.ddtNonValido)
            End If

            'validazione categoria
            Dim category As TelnoVanWS.ComplaintPortal.ComplaintCategory = config.Categories.SkipWhile(Function(c) c.Code <> obj.Category).FirstOrDefault()
            ' SkipWhile discards entries until the first whose Code equals the requested one, so
            ' FirstOrDefault yields that match, or Nothing when no code matches.
            If category Is Nothing Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.categoriaNonValida)
            End If
            'validazione motivo
            Dim reason As TelnoVanWS.ComplaintPortal.ComplaintReason = config.Reasons.SkipWhile(Function(r) r.Code <> obj.Reason).FirstOrDefault()
            ' The reason must exist and must list the chosen category among its allowed
            ' categories.
            If reason Is Nothing OrElse Not reason.Categories.Contains(category.Code) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.motivoNonValido)
            End If

            'validazione tipologia
            Dim type As TelnoVanWS.ComplaintPortal.ComplaintType = config.Types.SkipWhile(Function(t) t.Code <> obj.Type).FirstOrDefault()
            ' Type codes are only checked for existence; the request's obj.Type is what gets
            ' stored.
            If type Is Nothing Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.tipologiaNonValida)
            End If

            'validazione casistica
            Dim subreason As TelnoVanWS.ComplaintPortal.ComplaintReasonCause = config.ReasonCauses.SkipWhile(Function(rc) rc.Code <> obj.SubReason).FirstOrDefault()
            ' A subreason is required only when the reason marks it mandatory, and a matched
            ' subreason must list the reason; so a non-mandatory reason with no matching subreason
            ' passes, while a subreason tied to other reasons fails.
            If (reason.SubReasonMandatory AndAlso subreason Is Nothing) OrElse (subreason IsNot Nothing AndAlso Not subreason.Reasons.Contains(reason.Code)) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.casisticaNonValida)
            End If

            'validazione installazione
            Dim installation As TelnoVanWS.ComplaintPortal.ComplaintInstallation = config.Installations.SkipWhile(Function(i) i.Code <> obj.Installation).FirstOrDefault()
            ' An empty installation is allowed; a non-empty one must equal some configured
            ' installation code.
            If obj.Installation.IsNotEmpty AndAlso config.Installations.All(Function(i) i.Code <> obj.Installation) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.installazioneNonValida)
            End If

            ' Localized labels for the login language; they name the attachments below, with fixed
            ' fallbacks when a key is missing.
            Dim dict As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, String.Concat(Login.RootPath, "\PWNET\Applications\GestioneReclami\Dictionary"), "application")

            ' The same integer date serves as the complaint date, for numbering, and, divided, for
            ' the counter update.
            Dim dataCorrente As Integer = DateTime.Today.ToInt()
            'apro il database dei reclami

            'Transazione nel db temporaneo
            transazionecoll_conn_esterna = connRoot.BeginTransaction()

            'creo l'inserimento nella tabella temporanea del reclamo
            Dim numeroReclamo As String = ""
            ' Records whether the number came from the progressive counter, since only then must
            ' the counter be advanced after the insert.
            Dim isNumeroReclamoAutomatico As Boolean = False

            'se c'e' un reclamo a monte lo assegnamo al reclamo che andiamo a creare
            'e il numero reclamo sara' basato su quello di origine
            If CDbl(obj.MasterComplaint) > 0 Then
                'recuperiamo il reclamo d'origine
                Dim masterComplaint As Reclamo = funReclami.RecuperaReclamo(connAzienda, obj.MasterComplaint)

                'se non esiste l'id trovato genera errore
                If masterComplaint.Chiave <= 0 Then
                    ' A master key that resolves to no stored complaint is a client error;
                    ' otherwise the new number is the master's number, an underscore and the
                    ' request index, defaulting to 1, so master R100 with an empty index gives
                    ' R100_1.
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.reclamoOrigineNonValido)
                Else
                    'impostiamo quindi il numero per il reclamo d'origine + l'indice
                    numeroReclamo &= masterComplaint.NumeroReclamo & "_" & If(obj.MasterComplaintIndx.IsEmpty(), "1", obj.MasterComplaintIndx)
                End If

            Else
                'numero reclamo automatico
                isNumeroReclamoAutomatico = True

                'genera il nuovo numero progressivo
                numeroReclamo = funWeb.calcolaNumDoc(connRoot, transazionecoll_conn_esterna,
                                                     "RECL",
                                                     FunzioniAnagrafiche.TipoCausale.Standard,
                                                     "", "",
                                                     dataCorrente, "", 0,
                                                     "", "",
                                                     Nothing, False, False)
            End If

            'recuperiamo la configurazione delle numerazioni atipiche per la causale
            Dim numConf As ArrayList = funWeb.recuperaConfNumDocDaCausale(connAzienda, "RECL", FunzioniAnagrafiche.TipoCausale.Standard, "", "").Values.Cast(Of Object)()(0)
            ' The first value of the dictionary returned for the RECL reason is taken as the
            ' numbering configuration; an empty one aborts even when the number is derived from a
            ' master complaint.
            If numConf.Count <= 0 Then
                Throw WSDescException.GenericError("er_recuperaConfNumDocDaCausale_RECL")
            End If


            ' Sums the quantity of the matching document rows, which caps the total quantity that
            ' may be complained.
            Dim quantitaResidua As Decimal = 0
            ' Starts as Sconosciuto; the warranty check below receives this variable.
            Dim garanzia As FunzioniReclami.GaranziaReclamo = PWKernel.FunzioniReclami.GaranziaReclamo.Sconosciuto

            ' These six values are filled by whichever branch runs and are then passed to
            ' InserisciReclamo.
            Dim codiceProdotto As String
            Dim codiceCliente As String
            Dim ddtKey As Integer
            Dim rigaDdtKey As Integer
            Dim tipoDocFattura As Integer
            Dim kdocFattura As Integer

            'utilizziamo il ddt come riferimento
            If obj.DeliveryNoteKey > 0 Then

                'NB!! in questo caso si suppone che non ci siano problemi di duplicati di criterio di ordine-prodotto tra documenti
                Dim righeDDT As ArrayList = funDDT.RecuperaRigheDDTVenditaDaOrdineProdotto(connAzienda, obj.DeliveryNoteKey, obj.OrderKey, obj.Product, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                'controllo se è stato trovato
                If righeDDT.Count <= 0 Then
                    ' No delivery-note row for this order and product means the request does not
                    ' match the document.
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.prodottoNonCombacia)
                End If

                'recupero la quantità massima
                For Each rd As PWKernel.FunzioniDDTVendita.RigaDDT In righeDDT
                    ' Rows for the same order and product are summed: rows of 10 and 5 give a
                    ' ceiling of 15.
                    quantitaResidua += rd.Quantita
                Next

                'prendo il primo DDT
                Dim rigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = righeDDT(0)

                'controllo che l'azienda concordi con i parametri trovati
                If Not ListaEntita(Login.Azienda).Contains(rigaDDT.ClienteFatturazione) Then
                    ' The first row's billing customer must appear in the active company's
                    ' customer list, otherwise the document lies outside the caller's entities.
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.documentoNonValido)
                End If


                'recuperiamo prodotto, i cliente con i parametri trovati
                codiceProdotto = rigaDDT.Prodotto
                ' Product, customer and both delivery-note keys are taken from the first matching
                ' row only.
                codiceCliente = rigaDDT.ClienteFatturazione
                ddtKey = rigaDDT.ChiaveDDT
                rigaDdtKey = rigaDDT.Chiave

                ' The invoice row linked to the delivery-note row supplies the invoice keys;
                ' non-positive keys are stored as 0.
                Dim rigaFattura As FunzioniFattureVendita.RigaFattura = funFattura.RecuperaRigaFatturaVenditaDaKRigaDDT(connAzienda, rigaDDT.Chiave, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                'se trovato recupero il tipoDocFattura e Kdoc Fattura
                tipoDocFattura = If(CDbl(rigaFattura.ChiaveFattura) > 0, rigaFattura.ChiaveFattura, 0)
                kdocFattura = If(rigaFattura.Chiave > 0, rigaFattura.Chiave, 0)

                'controlliamo le qtà massime per questo ddt
                Dim qtaGiaGestita As Decimal = funReclami.RecuperaQtaReclamataDaDDTVen(connRoot, transazionecoll_conn_esterna, obj.DeliveryNoteKey, obj.OrderKey, obj.Product, 0)

                ' With a ceiling of 15 and 12 already complained, a request for 3 passes (15 is
                ' not greater than 15) while 4 is rejected; the complained amount is read through
                ' the open transaction.
                If obj.Quantity + qtaGiaGestita > quantitaResidua Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.quantitaSuperata)
                End If

                'se trovato controllo se e in garanzia
                funReclami.VerificaSeInGaranzia(connRoot, transazionecoll_conn_esterna, rigaDDT, rigaFattura, garanzia)

            Else 'utilizziamo la fattura come riferimento

                ' All invoice lines are loaded, then filtered in the loop by product and, when
                ' OrderKey is zero or more, by order key.
                Dim righeFattura As IEnumerable(Of RigaFattura) = funFattura.RecuperaRigheFatturaVendita(connAzienda, obj.InvoiceKey, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, 1, "").Cast(Of RigaFattura)()
                Dim rigafattura1 As New RigaFattura

                'controllo se è stato trovato
                If righeFattura.Count <= 0 Then
                    ' An invoice with no lines is rejected here; one whose lines all fail the
                    ' filter is rejected after the loop.
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.prodottoNonCombacia)
                End If

                'recupero la quantità massima delle righe che mi interessano
                For Each rf As RigaFattura In righeFattura
                    If rf.Prodotto <> obj.Product Then
                        Continue For
                    End If

                    ' A negative OrderKey turns off the order filter, so every line of the product
                    ' counts toward the ceiling.
                    If obj.OrderKey >= 0 Then
                        If rf.ChiaveOrdine <> obj.OrderKey Then
                            Continue For
                        End If
                    End If

                    ' The first matching line becomes the reference row; later matches only add
                    ' their quantity.
                    If rigafattura1.Chiave <= 0 Then
                        rigafattura1 = rf
                    End If

                    quantitaResidua += rf.Quantita
                Next

                'se non trove niente
                If rigafattura1.Chiave <= 0 Then
                    ' Reached when lines exist but none matches product and order.
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.prodottoNonCombacia)
                End If

                'controllo che l'azienda concordi con i parametri trovati
                If Not ListaEntita(Login.Azienda).Contains(rigafattura1.ClienteFatturazione) Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.documentoNonValido)
                End If

                'recuperiamo prodotto, i cliente con i parametri trovati
                codiceProdotto = rigafattura1.Prodotto
                codiceCliente = rigafattura1.ClienteFatturazione
                ddtKey = rigafattura1.ChiaveDDT
                rigaDdtKey = rigafattura1.ChiaveRigaDDT

                ' Invoice keys are copied as stored, without the zero normalization used in the
                ' delivery-note branch.
                tipoDocFattura = rigafattura1.ChiaveFattura
                kdocFattura = rigafattura1.Chiave

                'controlliamo le qtà massime per questo ddt
                Dim qtaGiaGestita As Decimal = 0
                ' Complained quantities are fetched once per distinct order key among the matching
                ' lines and summed, with the same filter as the loop above; lines for orders 7, 7
                ' and 9 give two lookups.
                For Each chiaveOrdineRiga In righeFattura.Where(Function(r) r.Prodotto = obj.Product AndAlso (obj.OrderKey < 0 OrElse r.ChiaveOrdine = obj.OrderKey)).Select(Function(r) r.ChiaveOrdine).Distinct()
                    qtaGiaGestita += funReclami.RecuperaQtaReclamataDaFatVen(connRoot, transazionecoll_conn_esterna, rigafattura1.ChiaveFattura, chiaveOrdineRiga, rigafattura1.Prodotto, 0)
                Next

                ' Same ceiling rule as the delivery-note branch; the warranty check then gets an
                ' empty delivery-note row because only the invoice line is known.
                If obj.Quantity + qtaGiaGestita > quantitaResidua Then
                    Throw WSDescException.NoLog(HttpStatusCode.BadRequest, CommercialComplaints.quantitaSuperata)
                End If

                'se trovato controllo se e in garanzia
                funReclami.VerificaSeInGaranzia(connRoot, transazionecoll_conn_esterna, New PWKernel.FunzioniDDTVendita.RigaDDT, rigafattura1, garanzia)


            End If

            ' The pickup type comes from the TIPORITIRO system parameter as an integer; missing or
            ' blank keeps Sconosciuto, and a non-numeric value makes CInt throw into the Catch.
            Dim tipoRitiro As FunzioniReclami.TipoRitiroReclamo = FunzioniReclami.TipoRitiroReclamo.Sconosciuto
            If parametriSistema.ContainsKey("TIPORITIRO") AndAlso (If(parametriSistema("TIPORITIRO"), "").Trim() <> "") Then
                tipoRitiro = CInt(parametriSistema("TIPORITIRO"))
            End If

            ' Inserts the complaint header in the connRoot transaction with the validated request
            ' codes and the document data from the chosen branch; the result is the new
            ' complaint's key.
            Dim IDreclamoInserito As Integer = funReclami.InserisciReclamo(
                connRoot, transazionecoll_conn_esterna,
                numeroReclamo, dataCorrente,
                obj.Type,
                codiceCliente, codiceProdotto, obj.Quantity, obj.Note,
                ddtKey, rigaDdtKey,
                tipoDocFattura, kdocFattura,
                0, "",
                0,
                obj.Reason, obj.Category, obj.SubReason, obj.Installation,
                0,
                garanzia,
                tipoRitiro,
                "", obj.CustomerClaimNumber)

            ' A non-positive key means the insert produced no row.
            If IDreclamoInserito <= 0 Then
                Throw WSDescException.GenericError("er_InserisciReclamo_{0}", codiceProdotto)
            End If

            ' Links the complaint to its head: the master's key when given, otherwise its own key,
            ' so a standalone complaint heads itself.
            If Not funReclami.AttribuisciKregTestata(connRoot, transazionecoll_conn_esterna, IDreclamoInserito, If(CDbl(obj.MasterComplaint) > 0, obj.MasterComplaint, IDreclamoInserito)) Then
                Throw WSDescException.GenericError("er_AttribuisciKregTestata_{0}", IDreclamoInserito)
            End If

            ' Only automatically numbered complaints advance the RECL counter, passing the number,
            ' the date integer divided by 10000 (integer division drops four digits, 12345678
            ' gives 1234) and the configuration read earlier.
            If isNumeroReclamoAutomatico = True AndAlso Not funReclami.SettaContatoreNumeroReclamo(connRoot, transazionecoll_conn_esterna, numeroReclamo, dataCorrente \ 10000, numConf) Then
                Throw WSDescException.GenericError("er_SettaContatoreNumeroReclamo{0}", numeroReclamo)
            End If

            'connessione db attach
            connArchivio.ConnectionString = Login.DBArchivioString
            ' The archive transaction opens only after the header exists, since attachments are
            ' stored against IDreclamoInserito.
            connArchivio.Open()
            transazionecoll_conn_esterna_archivio = connArchivio.BeginTransaction()

            'recuperiamo il tipo di documento da registrare come allegato
            Dim tipoDocAllegati As String = ""
            ' Both attachment document types are checked before either loop, so no attachment is
            ' stored when one is missing.
            If Not parametriSistema.TryGetValue("TIPODOCPORTALE", tipoDocAllegati) OrElse tipoDocAllegati.IsEmpty Then
                Throw WSDescException.GenericError("Tipo documento non valido, parametro TIPODOCPORTALE non valido")
            End If

            Dim tipoDocEtichetta As String = ""
            If Not parametriSistema.TryGetValue("TIPODOCETICHPORTALE", tipoDocEtichetta) OrElse tipoDocEtichetta.IsEmpty Then
                Throw WSDescException.GenericError("Tipo documento etichetta non valido, parametro TIPODOCETICHPORTALE non valido")
            End If

            'scorro tutte le label img e li carico come allegati
            Dim index As Integer = 1
            ' Each label is decoded from Base64, written as Label_n, registered through both
            ' transactions with its encrypted path, then deleted; malformed Base64 makes
            ' FromBase64String throw, which rolls everything back.
            For Each label As ComplaintCreateAttachment In obj.LabelImageFiles
                ' Display names are the dictionary label plus the index, such as Etichetta 1 and
                ' Etichetta 2.
                Dim nomeLabel As String = If(dict.ContainsKey("etichetta"), dict("etichetta"), "Etichetta") & " " & index
                Dim removefilepath As String = IO.Path.Combine(pathTemporaneo, String.Format("Label_{0}", index))
                Using stream = IO.File.Create(removefilepath)
                    Dim imageBytes As Byte() = Convert.FromBase64String(label.Base64Data)
                    stream.Write(imageBytes, 0, imageBytes.Length)
                    stream.Flush()
                    stream.Close()
                End Using
                'Controllo Attachemnt 

                If Not funReclami.InserisciAllegatoReclamo(connRoot, transazionecoll_conn_esterna, connArchivio, transazionecoll_conn_esterna_archivio, _
                                                            IDreclamoInserito,
                                                            nomeLabel,
                                                            nomeLabel,
                                                            DateTime.Today.ToIntStr,
                                                            tipoDocEtichetta,
                                                            label.FileName, Utility.CryptData(removefilepath), False) Then
                    Throw WSDescException.GenericError("er_InserisciAllegatoReclamo_{0}", IDreclamoInserito)
                End If
                If File.Exists(removefilepath) Then
                    File.Delete(removefilepath)
                End If
                index += 1
            Next
            'scorro tutti gli allegati e li carico come allegati
            index = 1
            ' Same flow as the labels, with File_n temp names, Allegato n display names and the
            ' TIPODOCPORTALE type.
            For Each allegato As ComplaintCreateAttachment In obj.Files
                Dim nomeAllegato As String = If(dict.ContainsKey("allegato"), dict("allegato"), "Allegato") & " " & index
                Dim removefilepath As String = IO.Path.Combine(pathTemporaneo, String.Format("File_{0}", index))
                Using stream = IO.File.Create(removefilepath)
                    Dim fileBytes As Byte() = Convert.FromBase64String(allegato.Base64Data)
                    stream.Write(fileBytes, 0, fileBytes.Length)
                    stream.Flush()
                    stream.Close()
                End Using
                'Gestiione File

                If Not funReclami.InserisciAllegatoReclamo(connRoot, transazionecoll_conn_esterna, connArchivio, transazionecoll_conn_esterna_archivio, _
                                                            IDreclamoInserito,
                                                            nomeAllegato,
                                                            nomeAllegato,
                                                            DateTime.Today.ToIntStr,
                                                            tipoDocAllegati,
                                                            allegato.FileName, Utility.CryptData(removefilepath), False) Then
                    Throw WSDescException.GenericError("er_InserisciAllegatoReclamo_{0}", IDreclamoInserito)
                End If
                If File.Exists(removefilepath) Then
                    File.Delete(removefilepath)
                End If
                index += 1
            Next

#Region "Recupero Reclamo da difetti interni"
            ' The complaint is reread through connRoot and its transaction, where the uncommitted
            ' insert is visible.
            Dim reclamo As Reclamo = funReclami.RecuperaReclamo(connRoot, transazionecoll_conn_esterna, IDreclamoInserito)
            If reclamo.Chiave <= 0 Then
                Throw WSDescException.GenericError("er_RecuperaReclamo_{0}", IDreclamoInserito)
            End If
            ' The type definition is read through connAzienda, as this method writes no types.
            Dim tipologoia As TipologiaReclamo = funReclami.RecuperaTipologiaReclamo(connAzienda, reclamo.TipologiaReclamo, False)
            If tipologoia.Chiave <= 0 Then
                Throw WSDescException.GenericError("er_RecuperaTipologiaReclamo_" & reclamo.TipologiaReclamo)
            End If

            ' The creation notification is built inside the same transaction, so a failure here
            ' also discards the complaint and its attachments.
            If Not funReclami.CostruisciNotifica(connAzienda, connRoot, transazionecoll_conn_esterna, "creazionereclamo", reclamo, tipologoia) Then
                Throw WSDescException.GenericError("er_CostruisciNotificaReclamo_" & reclamo.Chiave)
            End If
            ' Builds the response from the reread complaint using the main and company
            ' connections, before commit.
            Dim complaint As New ComplaintInfo(reclamo, Login, Utility, connAzienda, conn, dict, True, Nothing)

            'Preparazione Aggiuntiva
            Dim complaintList As New List(Of ComplaintInfo) From {complaint}

            'Fine preparazione

#End Region


            'chiudiamo trans database attive
            transazionecoll_conn_esterna_archivio.Commit()
            ' Clearing each variable right after its commit keeps the Catch from rolling back a
            ' committed transaction; the archive transaction is committed first.
            transazionecoll_conn_esterna_archivio = Nothing
            transazionecoll_conn_esterna.Commit()
            transazionecoll_conn_esterna = Nothing


            'chiudiamo le connessioni
            connAzienda.Close()
            connRoot.Close()
            connArchivio.Close()
            conn.Close()

            'Preparazione Dati 
            res = New GetResult(Of List(Of ComplaintInfo))(complaintList, "")

        Catch ex As Exception
            ' Only transactions still open are rolled back, the company one before the archive
            ' one.
            If transazionecoll_conn_esterna IsNot Nothing Then transazionecoll_conn_esterna.Rollback()
            If transazionecoll_conn_esterna_archivio IsNot Nothing Then transazionecoll_conn_esterna_archivio.Rollback()
            Log(ex)
            ' Both the HTTP status and the returned message come from the caught exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            'Preparazione Dati
            res = New GetResult(Of List(Of ComplaintInfo))(Nothing, ex.Description())
        Finally
            ' Closes whatever an early exception left open; on success every connection is already
            ' closed and these checks do nothing.
            If connAzienda.State <> ConnectionState.Closed Then connAzienda.Close()
            If connRoot.State <> ConnectionState.Closed Then connRoot.Close
            If conn.State <> ConnectionState.Closed Then conn.Close()
            If connArchivio.State <> ConnectionState.Closed Then connArchivio.Close()
        End Try
        ' res is always assigned, either by the success path or by the Catch.
        Return res
    End Function

#End Region


End Class
