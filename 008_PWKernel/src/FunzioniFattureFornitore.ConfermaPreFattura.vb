' Confirms a supplier pre-invoice inside the caller's ODBC transaction. It classifies the supplier
' as local, Cee or ExtraCee and resolves the accounting causale. It then loops until it gets a
' protocol number that the uniqueness checks accept, rewrites the invoice header and clears its
' PREFATTURA flag. When a notification key is given, it also links the electronic-invoice
' notification, replaces the due dates read from the XML, archives the XML and its attachments
' through a second connection to the archive database, and marks the notification registered. The
' remaining functions read headers not yet linked to a notification and take or release locks on
' dt_fatfor_head; each wrapper opens its own connection and delegates to an overload that works on
' a supplied connection.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureFornitore


#Region " Dichiarazione strutture pubbliche "
#End Region


#Region " Funzioni pubbliche "

    ''' <summary>
    ''' Funzione richiamata per eseguire le operazioni di conferma prefattura
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBdataRead"></param>
    ''' <param name="ObjFatFor"></param>
    ''' <param name="DataNuovaFattura"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConfermaPreFattura(ByRef DBdata As OdbcConnection, _
                                       ByRef DBdataTran As OdbcTransaction, _
                                       ByRef DBdataRead As OdbcConnection, _
                                       ByVal ObjFatFor As TestataFatturaFornitore, _
                                       ByVal DataNuovaFattura As Integer, ByVal KNotif As Integer, _
                                       ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String)) As Boolean
        ' Separate connection to the archive database, used only for document-store writes. It
        ' gets its own transaction below, so archived files commit independently of DBdataTran,
        ' which this function never commits or rolls back itself.
        Dim DBPost As New OdbcConnection
        ' Stays Nothing unless KNotif > 0 and the notification is found; only then is a
        ' transaction started on DBPost.
        Dim TranPost As OdbcTransaction = Nothing
        Try

            DBPost.ConnectionString = Login.DBArchivioString
            DBPost.Open()

            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzPegasoWEB As New FunzioniPegasoWeb(Login)
            Dim FunzElem As New FunzioniElementi(Login)
            Dim funzContab As New FunzioniContabilita(Login)
            ' Module parameters decide both which date numbers the protocol and whether the
            ' accounting-side uniqueness check runs.
            Dim ParametriModulo As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", , True)
            Dim DataRegistrazioneConfermaPrefattura As Integer = 0
            Dim CampoDataProtocollo As String = ""
            ' NUMPROTOCOLLO empty or "datafattura" uses the new invoice date with field DATADOC,
            ' and "dataregistrazione" uses the header's registration date with field
            ' DATAREGISTRAZIONE. A missing key or any other value falls to the Else, which behaves
            ' like the first branch.
            If ParametriModulo.ContainsKey("NUMPROTOCOLLO") AndAlso (ParametriModulo("NUMPROTOCOLLO") = "" OrElse ParametriModulo("NUMPROTOCOLLO") = "datafattura") Then
                DataRegistrazioneConfermaPrefattura = DataNuovaFattura
                CampoDataProtocollo = "DATADOC"
            ElseIf ParametriModulo.ContainsKey("NUMPROTOCOLLO") AndAlso ParametriModulo("NUMPROTOCOLLO") = "dataregistrazione" Then
                DataRegistrazioneConfermaPrefattura = ObjFatFor.DataRegistrazione
                CampoDataProtocollo = "DATAREGISTRAZIONE"
            Else
                DataRegistrazioneConfermaPrefattura = DataNuovaFattura
                CampoDataProtocollo = "DATADOC"
            End If
            Dim CausaleContabile As String = ""
            Dim tipoElemento As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            Dim Paese As New FunzioniAnagrafiche.Nazione
            Dim AnagEle As FunzioniElementi.AnagraficaElementi = FunzElem.PrelevaAnagraficaElementi(DBdataRead, ObjFatFor.CodiceElemento)
            ' A blank Codice is treated as a failed lookup and aborts the whole confirmation
            ' before anything is written.
            If AnagEle.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjFatFor.CodiceElemento)
            ' Same nation as the company gives Locale; otherwise the nation record is read and
            ' Paese.UE picks Cee or ExtraCee. The result feeds the causale lookup below.
            If AnagEle.Nazione = Login.NazioneAzienda Then
                tipoElemento = FunzioniAnagrafiche.LocaEst.Locale
            Else
                Paese = FunzAnagrafiche.RecuperaNazione(DBdataRead, AnagEle.Nazione)
                ' A nation Codice of zero or less means the nation could not be resolved.
                If Paese.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & AnagEle.Nazione)
                If Paese.UE = True Then
                    tipoElemento = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    tipoElemento = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If
            Dim CausaleAcq As FunzioniAnagrafiche.CausaleAcquisto = FunzAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, ObjFatFor.Causale.Trim)
            If CausaleAcq.Codice.Trim = "" Then Throw New Exception("RecuperaCausaleAcquisto_" & ObjFatFor.Causale)
            ' With no CausaleFiscale on the purchase causale, the accounting causale is derived
            ' from configuration using the causale type, supplier code and the classification
            ' above; otherwise the fiscal causale is used as is.
            If CausaleAcq.CausaleFiscale.Trim = "" Then
                CausaleContabile = FunzAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, CausaleAcq.TipoCausale, AnagEle.Codice.Trim, tipoElemento, FunzioniAnagraficheCoge.StatoPresenzaFattEle.No, False)
            Else
                CausaleContabile = CausaleAcq.CausaleFiscale.Trim
            End If
            If CausaleContabile.Trim = "" Then Throw New Exception("er_causalecont")

            ' The accounting causale record supplies both the code written on the header and
            ' CodContatoreNumProto, the counter used for uniqueness checks and header update.
            Dim causComContab As FunzioniAnagrafiche.CausaleContabile = FunzAnagrafiche.RecuperaCausaleContabile(DBdataRead, CausaleContabile.Trim)
            If causComContab.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CausaleContabile.Trim)

            '' 23/04/2019 fare qua la elaborazione per recuperare il numero di protocollo
            Dim ContatoreFattDaAggiornare As ArrayList = Nothing
            ' ContatoreFattDaAggiornare is passed both to the number calculation and to
            ' SettaContatoreProtocolloFattura, so the same counter entries travel between the two
            ' calls.
            Dim MiopNumProto As String = ""
            Dim ValoreProtoUnivoco As Boolean = False
            ' Each pass asks for the next protocol in the caller's transaction and checks it. On a
            ' clash it writes the rejected number to the counter before asking again. The loop
            ' ends only when a number passes or a step throws.
            While ValoreProtoUnivoco = False
                ''recupero il numero di protocollo
                MiopNumProto = FunzPegasoWEB.calcolaNumProtoDaCausCont(DBdata, DBdataTran, AnagEle, FunzioniAnagrafiche.TipoCausale.Acquisto, _
                                           CInt(CausaleAcq.TipoCausale).ToString, causComContab.Codice, DataRegistrazioneConfermaPrefattura.ToString, "", 0, "", "", "", ContatoreFattDaAggiornare, True, False)
                '' se dovesse dare come protocollo vuoto allora tutto fallisce
                If MiopNumProto.Trim = "" Then Throw New Exception("er_RecuperaProssimoContatoreProtocolloFatFor_" & ObjFatFor.Protocollo)

                '' per altri controlli meglio fare qua che a monte
                ValoreProtoUnivoco = ControllaProtocolloFatturaUnivoco(DBdata, DBdataTran, MiopNumProto, causComContab.CodContatoreNumProto, CInt(DataRegistrazioneConfermaPrefattura.ToString.Substring(0, 4)), 0, ParametriModulo)
                ' The second check runs only if the first passed and MODCONTABILITA, trimmed,
                ' equals PEGASOWEB. It also uses CampoDataProtocollo. The year for both checks is
                ' the first four digits of the protocol date.
                If ValoreProtoUnivoco Then
                    If ParametriModulo.ContainsKey("MODCONTABILITA") AndAlso If(ParametriModulo("MODCONTABILITA"), "").Trim = "PEGASOWEB" Then
                        ValoreProtoUnivoco = funzContab.ControllaProtocolloUnivoco(DBdata, DBdataTran, MiopNumProto, causComContab.CodContatoreNumProto, CInt(DataRegistrazioneConfermaPrefattura.ToString.Substring(0, 4)), CampoDataProtocollo, 0)
                    End If
                End If
                If ValoreProtoUnivoco = False Then
                    ' Failing to update the counter after a clash aborts; otherwise the next pass
                    ' would start from the same counter state.
                    If SettaContatoreProtocolloFattura(DBdata, DBdataTran, MiopNumProto, CInt(DataRegistrazioneConfermaPrefattura.ToString.Substring(0, 4)), ContatoreFattDaAggiornare) = False Then
                        Throw New Exception("er_SettaContatoreProtocolloFattura_" & ObjFatFor.Protocollo)
                    End If
                End If
            End While

            ' The chosen protocol date goes into the invoice-date slot, together with the new
            ' protocol, the resolved causale code and its counter. Other header fields are taken
            ' from ObjFatFor and module parameters, with False as the last argument, unlike the
            ' rewrite further down.
            If ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBdataRead, ObjFatFor.Chiave, _
                                               ObjFatFor.Numero, DataRegistrazioneConfermaPrefattura, MiopNumProto, _
                                               ObjFatFor.Valuta, ObjFatFor.Cambio, ObjFatFor.DataRegistrazione, _
                                               ObjFatFor.ModalitaPagamento, ObjFatFor.EsenzioneIva, ObjFatFor.BolloVirtuale, _
                                               ObjFatFor.Cig, ObjFatFor.Cup, ObjFatFor.IdSdi, ObjFatFor.BancaAppPag, _
                                               ObjFatFor.BancaFornitore, ObjFatFor.DataCompetenza, causComContab.Codice.Trim, ObjFatFor.BancaAppForz, _
                                               causComContab.CodContatoreNumProto.Trim, ParametriModulo, _
                                               ObjFatFor.FattDaRice, ObjFatFor.Riferimenti, ObjFatFor.DataFattDaRice, False) = False Then
                Throw New Exception("ER_ModificaTestataFatturaFornitore_" & ObjFatFor.Chiave)
            End If

            ' The PREFATTURA flag is cleared by key. The update must touch exactly one row; zero
            ' or several rows abort.
            Dim condizioneSql As New Specialized.StringCollection
            condizioneSql.Add("CHIAVE=" & ObjFatFor.Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatfor_head", 0, "PREFATTURA", condizioneSql) <> 1 Then Throw New Exception("er_SetFlagPREFATTURA_0_" & ObjFatFor.Chiave)

            ''aggiorno i contatori delle fatture
            If SettaContatoreProtocolloFattura(DBdata, DBdataTran, MiopNumProto, CInt(DataRegistrazioneConfermaPrefattura.ToString.Substring(0, 4)), ContatoreFattDaAggiornare) = False Then
                Throw New Exception("er_SettaContatoreProtocolloFattura_" & ObjFatFor.Protocollo)
            End If
            '' qui sotto collego la fattura
            If KNotif > 0 Then
                Dim FunzDocumentale As New FunzioniDocumentale(Login)
                '' RECUPERO TESTATA FATTURA;
                ObjFatFor = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave)
                If ObjFatFor.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ObjFatFor.Chiave)
                Dim NotificaSuppl As NotificaFattEleSuppl = RecuperaNotificaSuppl(DBdata, DBdataTran, KNotif)
                ' If the notification is not found, the linking, due dates and archiving are all
                ' skipped and the function still returns True.
                If NotificaSuppl.Chiave > 0 Then
                    ' The archive transaction opens here and is committed only after the
                    ' notification is marked registered.
                    TranPost = DBPost.BeginTransaction
                    If LegaFatturaNotifica(DBdata, DBdataTran, ObjFatFor.Chiave, NotificaSuppl.Chiave) = False Then
                        Throw New Exception("er_LegaFatturaNotifica_KFatt_" & ObjFatFor.Chiave & "_KNot_" & NotificaSuppl.Chiave)
                    End If
                    If NotificaSuppl.KTicketCostAppr > 0 Then
                        If AggiornaKTicketCostApprFattura(DBdata, DBdataTran, ObjFatFor.Chiave, NotificaSuppl.KTicketCostAppr) = False Then
                            Throw New Exception("er_AggiornaKTicketCostApprFattura_" & ObjFatFor.Chiave)
                        End If
                    End If
                    ' Nothing means failure; an empty list keeps the existing due dates untouched.
                    Dim ListaScadenze As ArrayList = RecuperaListaScadenzeDaXML(DBdata, DBdataTran, NotificaSuppl.Chiave, ObjFatFor.Chiave)
                    If ListaScadenze Is Nothing Then Throw New Exception("er_RecuperaListaScadenzeDaXML_" & NotificaSuppl.Chiave)
                    If ListaScadenze.Count > 0 Then
                        '' cancello le scadenze vecchie
                        If EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave) = False Then Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & ObjFatFor.Chiave)
                        Dim DataScadenza As Integer = 0
                        For Each objScad As ScadenzaFatturaFornitore In ListaScadenze
                            DataScadenza = objScad.DataScadenza
                            ' An unreadable due date falls back to the invoice date.
                            If Utility.IsDate(DataScadenza.ToString) = False Then DataScadenza = ObjFatFor.Data
                            ' For the two credit-note causale types, positive amounts are negated
                            ' and others kept. For example, 100 is inserted as -100, and -100
                            ' stays -100.
                            If CausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                                If objScad.Importo > 0 Then
                                    If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave, objScad.Tipopagamento, -objScad.Importo, DataScadenza, objScad.TipoRata, objScad.Ordine, , objScad.Segno) <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & ObjFatFor.Chiave)
                                Else
                                    If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave, objScad.Tipopagamento, objScad.Importo, DataScadenza, objScad.TipoRata, objScad.Ordine, , objScad.Segno) <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & ObjFatFor.Chiave)
                                End If
                            Else
                                If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave, objScad.Tipopagamento, objScad.Importo, DataScadenza, objScad.TipoRata, objScad.Ordine, , objScad.Segno) <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & ObjFatFor.Chiave)
                            End If
                        Next
                    End If

                    '' recupero XML fattura; lo archivio nel documentale e ci collego la fattura;
                    Dim KDocFatt As Integer = NotificaSuppl.KDocXml
                    ' The document type comes from the causale and is required for both the XML
                    ' and the attachments.
                    Dim TipoDocFattureElettroniche As String = FunzDocumentale.RecuperaTipoDoc_DaCausale(DBdataRead, "FATFOR", FunzioniAnagrafiche.TipoCausale.Acquisto, , ObjFatFor.Causale)
                    If TipoDocFattureElettroniche Is Nothing OrElse TipoDocFattureElettroniche = "" Then
                        Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_" & ObjFatFor.Causale)
                    End If
                    Dim NumeroFatt As String = NotificaSuppl.NumeroFattura
                    Dim DataFattura As Integer = NotificaSuppl.DataFattura
                    Dim KUnDocu As Integer = ObjFatFor.Chiave
                    Dim TipoUnDocu As String = "FATTURAFORNITORE"
                    Dim ElementoFatt As String = ObjFatFor.CodiceElemento
                    ' The MIME marker tells the document store which kind of XML it is: "xml:pa"
                    ' for a PubblicaAmministrazione notification, "xml:pr" otherwise.
                    Dim MimeFatt As String = "xml:pr"
                    If NotificaSuppl.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                        MimeFatt = "xml:pa"
                    End If
                    ' The XML is saved only when it has not been archived yet and its file exists.
                    ' If the file is missing, KDocFatt keeps the notification's non-positive
                    ' value, which is still passed to AggiornaDocNotifica below.
                    If NotificaSuppl.KDocXml <= 0 Then
                        If System.IO.File.Exists(NotificaSuppl.XmlFilePath) Then
                            Dim DesFat As String = "XML Fattura Elettronica"
                            KDocFatt = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBPost, TranPost, NotificaSuppl.NomeDocXml, NotificaSuppl.XmlFilePath, _
                                                              KUnDocu, DesFat, TipoDocFattureElettroniche, NumeroFatt, TipoUnDocu, _
                                                              CStr(KUnDocu), "", 0, MimeFatt, DataFattura, , , ElementoFatt, 0)
                            If KDocFatt <= 0 Then Throw New Exception("er_SalvaFile_" & NotificaSuppl.XmlFilePath)
                            ' Search filters tie the document to the supplier, causale, new
                            ' protocol, receipt date, currency and amount.
                            If FunzDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDocFatt, ElementoFatt, , , , , , , , , , , ObjFatFor.Causale.Trim, MiopNumProto, NotificaSuppl.DataRicezione, _
                              NotificaSuppl.Divisa.Trim, NotificaSuppl.Importo) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")
                            ' The XML becomes an attachment row. The header is rewritten with the
                            ' SdI id from the notification, using ListaParametriFatFor and True as
                            ' the last argument, and is then flagged as printed.
                            If ObjFatFor.Chiave > 0 Then
                                If InserisciRigaAllegato(DBdata, DBdataTran, ObjFatFor.Chiave, KDocFatt, DesFat, TipoDocFattureElettroniche) <= 0 Then Throw New Exception("er_InserisciRigaAllegato_" & ObjFatFor.Chiave)
                                If ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBdataRead, ObjFatFor.Chiave, ObjFatFor.Numero, ObjFatFor.Data, ObjFatFor.Protocollo, ObjFatFor.Valuta, ObjFatFor.Cambio, ObjFatFor.DataRegistrazione, ObjFatFor.ModalitaPagamento, ObjFatFor.EsenzioneIva, ObjFatFor.BolloVirtuale, ObjFatFor.Cig, ObjFatFor.Cup, NotificaSuppl.IdSdI.Trim, ObjFatFor.BancaAppPag, ObjFatFor.BancaFornitore, ObjFatFor.DataCompetenza, ObjFatFor.CausCont, ObjFatFor.BancaAppForz, ObjFatFor.CodContatoreProto, ListaParametriFatFor, ObjFatFor.FattDaRice, ObjFatFor.Riferimenti, ObjFatFor.DataFattDaRice, True) = False Then Throw New Exception("er_ModificaTestataFatturaFornitore_" & ObjFatFor.Chiave)
                                If SettaFlagStampatoTestataFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave, True) = False Then Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore_" & ObjFatFor.Chiave)
                            End If
                        End If
                    End If
                    '' recupero gli allegati della notifica e li archivio
                    Dim ListaAllegatiNotifica As ArrayList = RecuperaListaAllegatiNotifica(DBdataRead, NotificaSuppl.Chiave)
                    If ListaAllegatiNotifica Is Nothing Then Throw New Exception("er_RecuperaListaAllegatiNotifica_" & NotificaSuppl.Chiave)
                    If ListaAllegatiNotifica.Count > 0 Then
                        ' Counts only attachments actually archived. For example, if the first
                        ' attachment has no file, the next one becomes "Allegato 1 per fattura …".
                        Dim Aa As Integer = 1 ' 0=xml; gli aggiunti partono da 1
                        For Each objAll As AllegatoNotifica In ListaAllegatiNotifica
                            '' se l'allegato è stato caricato per errore; o non ha path; non lo considero
                            If If(objAll.Path, "").Trim = "" OrElse System.IO.File.Exists(If(objAll.Path, "").Trim) = False Then Continue For
                            Dim Descrizione As String = ""
                            If If(objAll.Descrizione, "").Trim <> "" Then
                                Descrizione = If(objAll.Descrizione, "").Trim
                            Else
                                Descrizione = "Allegato " & Aa & " per fattura " & NotificaSuppl.NumeroFattura
                            End If
                            ' Each attachment is stored under the same invoice, document type,
                            ' number and date as the XML, with its own MIME in lower case.
                            Dim KDocAll As Integer = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBPost, TranPost, objAll.NomeFile, objAll.Path, _
                                                              KUnDocu, Descrizione, TipoDocFattureElettroniche, NumeroFatt, TipoUnDocu, _
                                                              CStr(KUnDocu), "", 0, objAll.Mime.ToLower(), DataFattura, , , ElementoFatt, 0)
                            ' The error text carries the XML path, not the attachment's.
                            If KDocAll <= 0 Then Throw New Exception("er_SalvaFile_" & NotificaSuppl.XmlFilePath)
                            If FunzDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDocAll, ElementoFatt, , , , , , , , , , , ObjFatFor.Causale.Trim, MiopNumProto, NotificaSuppl.DataRicezione, _
                              NotificaSuppl.Divisa.Trim, NotificaSuppl.Importo) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")
                            If InserisciRigaAllegato(DBdata, DBdataTran, ObjFatFor.Chiave, KDocAll, Descrizione, TipoDocFattureElettroniche) <= 0 Then Throw New Exception("er_InserisciRigaAllegato_" & ObjFatFor.Chiave)
                            ' The archive key is written back to the notification attachment so it
                            ' is linked to its stored document.
                            If AggiornaAllegatoNotifica(DBdata, DBdataTran, objAll.Chiave, KDocAll) = False Then Throw New Exception("er_AggiornaAllegatoNotifica_" & objAll.Chiave)
                            Aa += 1
                        Next
                    End If
                    '' 20/07/2022 in FunzioniFatturazionePostNum trovato bug che nella ModificaTestataFattura; probabilmente non veniva passato KDocNotifica e veniva passato 0 nella UPDATE; aggiungo in questo punto e lo metto in ModificaTestataFattura (stessa data 20/07)
                    If AggiornaDocNotifica(DBdata, DBdataTran, NotificaSuppl.Chiave, KDocFatt, 0, 0) = False Then Throw New Exception("er_AggiornaDocNotifica_" & NotificaSuppl.Chiave & "_" & KDocFatt & "_" & 0 & "_" & 0)
                    ' The notification is marked Registrata while still inside the caller's
                    ' transaction.
                    If AggiornaStatoFatturaElettronica(DBdata, DBdataTran, NotificaSuppl.Chiave, StatoFattura.Registrata) = False Then Throw New Exception("er_AggiornaStatoFatturaElettronica_" & NotificaSuppl.Chiave)
                    ' The archive writes are committed before the accounting check. If that check
                    ' fails, the archived documents stay while the function returns False.
                    TranPost.Commit()
                    If ControllaErroriContabilita(DBdataRead, DBdata, DBdataTran, ObjFatFor, NotificaSuppl) = False Then Throw New Exception("er_ControllaErroriContabilita_" & ObjFatFor.Chiave)

                End If
            End If

            DBPost.Close()

            Return True

        Catch ex As Exception
            ' Every failure is logged and turned into False; undoing DBdataTran is left to the
            ' caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            ' Closes the archive connection on every path, including failures.
            If DBPost.State <> ConnectionState.Closed Then DBPost.Close()

        End Try
    End Function

    ''' <summary>
    ''' Opens a company-database connection with no transaction and returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaTestateSenzaNotifica() As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim lista As ArrayList = RecuperaListaTestateSenzaNotifica(DBData)
            DBData.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, so the command runs outside any transaction.
    ''' </summary>
    Public Function RecuperaListaTestateSenzaNotifica(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaTestateSenzaNotifica(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects headers of the current company (or with no company) that have a blank state, no
    ''' linked notification and an invoice date in the last three months.
    ''' </summary>
    Public Function RecuperaListaTestateSenzaNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim sSQL As String = "SELECT * FROM  dt_fatfor_head " & _
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            ' Rows where CHIAVENOTIFICA is NULL do not satisfy "= 0" in SQL and are left out.
            sSQL &= " AND CHIAVENOTIFICA = 0"
            Dim DataMinima As DateTime = DateTime.Now
            DataMinima = DataMinima.AddMonths(-3)
            ' The month three months back is formatted as yyyyMM and "01" is appended, so the
            ' limit is the first day of that month compared as an eight-digit number.
            sSQL = sSQL & " AND DATAFATTURA >= " & DataMinima.ToString("yyyyMM") & "01"
            Dim DBComando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBComando = New OdbcCommand(sSQL, DBData)
            Else
                DBComando = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' The single ? is bound positionally; a null Azienda is sent as an empty string, which
            ' the WHERE also accepts.
            DBComando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim ODBCDataAdapt As New OdbcDataAdapter(DBComando)
            Dim data As New DataTable
            ODBCDataAdapt.Fill(data)
            Dim Enumeratore As IEnumerator = data.Rows.GetEnumerator()
            Dim listaTorna As New ArrayList

            While Enumeratore.MoveNext()
                ' Each row is converted while the enumerator is positioned on it.
                listaTorna.Add(RiempiStrutturaTestataFatturaFornitore(Enumeratore))
            End While
            Return listaTorna
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the lock in its own transaction, committed on success and rolled back on failure.
    ''' </summary>
    Public Function BloccaRecordFattura(ByVal ChiaveFattura As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If BloccaRecordFattura(DBData, DBDataTran, ChiaveFattura) = False Then Throw New Exception("er_BloccaRecordFattura")
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function BloccaRecordFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                        ByVal ChiaveFattura As Integer) As Boolean
        ' LOCK DELLA TESTATA DEL DOCUMENTO
        Try
            Dim lstKey As New Specialized.StringCollection
            lstKey.Add("CHIAVE=" & ChiaveFattura)
            ' A lock is requested only when the record is not already reported as locked. An
            ' existing lock also returns True without taking a new one.
            Dim recLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, lstKey, "dt_fatfor_head", True)
            If recLock.isLock = False Then
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_fatfor_head", lstKey, True, , "GestioneFattureFornitore", True) = False Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The literal "SessionID" default means "use the current login's session".
    ''' </summary>
    Public Function SbloccaRecordFattura(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If SbloccaRecordFattura(DBData, DBDataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordFattura")
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    Public Function SbloccaRecordFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim lstKey As New Specialized.StringCollection
            ' With SbloccaInteroLogin, every lock whose USERINUSE starts with the login ID is
            ' released. Otherwise only the given or current session's exact value is released.
            ' Quotes are doubled to keep the SQL literal intact.
            If SbloccaInteroLogin Then
                lstKey.Add("USERINUSE LIKE'" & Replace(Login.IDLogin, "'", "''") & "%'")
            Else
                If SessionID = "SessionID" Then
                    lstKey.Add("USERINUSE='" & Replace(Login.SessionID, "'", "''") & "'")
                Else
                    lstKey.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Restricts the release to locks taken by this module.
            lstKey.Add("PRGINUSE='GestioneFattureFornitore'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_fatfor_head", lstKey, False, , "GestioneFattureFornitore", True) = False Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the overload in its own transaction and passes RecordLock through by reference. On
    ''' failure it rolls back and returns Nothing, which is the default value of ModalitaScheda.
    ''' </summary>
    Public Function ImpostaModalitaFattura(ByVal ChiaveFattura As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim Esito As TelnoVan.TelnoVan.ModalitaScheda
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Esito = ImpostaModalitaFattura(DBData, DBDataTran, ChiaveFattura, RecordLock, ModalitaDaImpostare)
            DBDataTran.Commit()
            DBData.Close()
            Return Esito

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
