' Builds sales invoices and credit notes from posted form data and checks whether they can be
' created. The ControllaDati functions return an empty string when a check passes and an error key
' when it fails. CreaFatturaDaAllestimento writes the invoice header inside an ODBC transaction
' and commits it. Only after the commit does it archive the generated PDF, queue it for printing
' and place it in the transit area. CreaNotaAccreditoDaResoComm hands the whole credit note
' creation to the library. Both creation methods end by opening the new document, or go back to
' the transit area with an error key.
Imports System.Data.Odbc
Imports GestioneFattureVendita.My.Resources
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniContratti
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniStampe

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    '----------------------------------------------
    '---- Controlli per le fatture da emettere ----
    '----------------------------------------------
    Private Function ControllaDatiTrasformaRigheFatturaInTransito() As String

        ' Only the first mismatch is reported. The function returns from inside the Try, and the
        ' Finally block still closes the connection.
        Dim TestoErrore As String = ""
        Dim Cn As New OdbcConnection
        Try
            '---- Verifico la possibilità di cumulare le righe ----
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then
                Cn.ConnectionString = Login.DBAziendaString
                Cn.Open()

                Dim TipoCausalePrec As String = ""
                Dim ListaRigheFattVend As ArrayList = Nothing
                ' With azione "creafatturadaddt" the in-transit lines come from the DDT key.
                ' Otherwise they are taken by intestatario. A non-numeric chiaveddt makes CInt
                ' throw, which leads to the er_ key in the Catch.
                If If(Request("azione"), "").Trim = "creafatturadaddt" Then
                    ListaRigheFattVend = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransitoDaChiaveDDt(Cn, CInt(If(Request("chiaveddt"), "").Trim), "", False,
                                                                                                                 FunzioniCommenti.ModalitaRestituzioneNota.Tutte, "")
                Else
                    ListaRigheFattVend = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(Request("intestatario"), "", False,
                                                                                                     FunzioniCommenti.ModalitaRestituzioneNota.Tutte, "")
                End If

                ' All lines must share one TIPOCAUSALE. While the reference type is still blank it
                ' takes each line's type in turn, so leading blank types are skipped. For example,
                ' types A, A, B fail on the third line. Types "", A, A pass. Types A, "" fail,
                ' because the blank type differs from A.
                For Each RigaFattInTransito As FunzioniFattureVendita.RigaFatturaInTransito In ListaRigheFattVend
                    Dim TipoCausaleCorr As String = Utility.GetCodeValue(Cn, "an_causaliven", RigaFattInTransito.CausaleVendita, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
                    If If(TipoCausalePrec, "").Trim = "" Then TipoCausalePrec = TipoCausaleCorr
                    If TipoCausalePrec <> TipoCausaleCorr Then
                        TestoErrore = "at_causalinoncumulabili"
                        Return TestoErrore
                    End If
                Next

                Cn.Close()
            End If

            ' Reached only when no mismatch was found, or when the check was skipped.
            TestoErrore = ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            TestoErrore = "er_ControllaDatiTrasformaRigheFatturaInTransito"
        Finally
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
        End Try

        ' Holds either "" or the er_ key set in the Catch.
        Return TestoErrore
    End Function

    ''' <summary>
    ''' Reads the in-transit lines for the billing customer (cliefatt). An empty list yields
    ''' "righefatturaintransito"; a non-empty list passes with "".
    ''' </summary>
    Private Function ControllaDatiConfermaFatturaVuota() As String
        Try
            Dim ListaRigheFattVend As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(Request("cliefatt"), "", False, FunzioniCommenti.ModalitaRestituzioneNota.Tutte, "")
            If ListaRigheFattVend.Count = 0 Then Return "righefatturaintransito"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaFatturaVuota"
        End Try
    End Function

    Private Function ControllaDatiCreaNCDaResoVuota() As String
        Try
            Dim cFunzioniResiComm As New FunzioniResiComm(Login)

            ' A missing or non-numeric chiavereso makes CInt throw, so the caller gets the er_ key
            ' rather than "fatturavuota".
            Dim ListaRigheReso As ArrayList = cFunzioniResiComm.RecuperaRigheReso(CInt(If(Request("chiavereso"), "").Trim))
            If ListaRigheReso Is Nothing OrElse ListaRigheReso Is DBNull.Value OrElse ListaRigheReso.Count <= 0 Then Return "fatturavuota"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCreaNCDaResoVuota"
        End Try
    End Function

    ''' <summary>
    ''' Adds a yes/no window to this control. Answering yes re-posts the current form with an extra
    ''' fatturavuota=true flag.
    ''' </summary>
    Private Sub GeneraWindowConfermaFatturaVuota()
        Try
            '---- Creo la window di conferma della fattura vuota ----
            Dim WindowConferma As New WebWindow.QuestionWindow(Login, "windowconfermafatturavuota")

            WindowConferma.Width = 300
            WindowConferma.Height = 100

            ' If the Language dictionary lacks a key, the key itself is shown, so the window never
            ' has an empty title or question.
            If Language.ContainsKey("confermafatturavuota") Then
                WindowConferma.Title = Language("confermafatturavuota")
            Else
                WindowConferma.Title = "confermafatturavuota"
            End If

            If Language.ContainsKey("domandaconfermafatturavuota") Then
                ' The text is appended with &= to any message the window already holds, rather
                ' than replacing it.
                WindowConferma.Message &= Language("domandaconfermafatturavuota")
            Else
                WindowConferma.Message &= "domandaconfermafatturavuota"
            End If

            Dim StringaPerAction As String = ""
            ' Every posted form field is rebuilt as &key=value. Keys are percent-escaped with
            ' Uri.EscapeDataString, and values pass through Utility.ValidateString with
            ' MatchType.Nessuno. For example, fields a=1 and b=x become "&a=1&b=x", and the yes
            ' action then posts "&a=1&b=x&fatturavuota=true".
            For Each Chiave As String In Request.Form.AllKeys
                StringaPerAction &= "&" & Uri.EscapeDataString(If(Chiave, "")) & "=" & Utility.ValidateString(If(Request(Chiave), ""), TelnoVan.TelnoVan.MatchType.Nessuno)
            Next
            ' The target container name goes inside single quotes in the script, so it is escaped
            ' with JavaScriptStringEncode.
            WindowConferma.ActionOnYes = "AjaxExecute('" & StringaPerAction & "&fatturavuota=true','" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST');"

            Me.Controls.Add(WindowConferma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the invoice header from an allestimento. Writes go through Cn and its transaction.
    ''' Lookups and print configurations are read through the separate CnRubrica, so those reads are
    ''' outside the transaction.
    ''' </summary>
    Private Sub CreaFatturaDaAllestimento()
        Dim Cn As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Dim CnRubrica As New OdbcConnection
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Tr = Cn.BeginTransaction()
            CnRubrica.ConnectionString = Login.DBAziendaString
            CnRubrica.Open()

            '---- Recupera l'intestatario della fattura ----
            Dim AnaEle As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(CnRubrica, Request("intestatario"), FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
            ' A blank customer code aborts the whole method. The error text carries the requested
            ' intestatario, and the transaction is rolled back in the Catch.
            If If(AnaEle.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))

            '---- Gestptr ----
            Dim GestPtr As Integer = 0

            '---- Condizione di fornitura ----
            Dim CondizioneFornitura As Boolean = False
            ' When DISTINTABASEELOS is true, the same flag is passed twice to the header creation
            ' call below.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then CondizioneFornitura = True

            '---- Indirizzo intestatario fattura ----
            Dim IndirFattura As Integer = 0
            ' Request values are assigned to Integer and enum variables by implicit conversion.
            ' Blank fields keep 0, and non-numeric text throws into the Catch.
            If If(Request("indirizzocliefatt"), "").Trim <> "" Then IndirFattura = Request("indirizzocliefatt")

            '---- Riferimento esterno ----
            Dim RiferimentoDestinazione As String = Request("rifcliesped") & ""

            '---- Indirizzo spedizione/merce cliente ----
            Dim IndirDestinazione As Integer = 0
            If If(Request("indirizzocliesped"), "").Trim <> "" Then IndirDestinazione = Request("indirizzocliesped")

            '---- Esenzione iva cliente ----
            Dim IvaEsente As Integer = 0
            ' Unlike the fields around it, this value is not trimmed, so a whitespace-only value
            ' reaches Integer.Parse and throws.
            If (Request("esenzioneiva") & "") <> "" Then IvaEsente = Integer.Parse(Request("esenzioneiva") & "")

            '---- Referente riferimento ----
            Dim ContattoRifFatturazione As Integer = 0
            If If(Request("contattoriffatturazione"), "").Trim <> "" Then ContattoRifFatturazione = Request("contattoriffatturazione")
            Dim ContattoRifSpedizione As Integer = 0
            If If(Request("contattorifspedizione"), "").Trim <> "" Then ContattoRifSpedizione = Request("contattorifspedizione")
            Dim ScontoPagamento As Decimal = 0
            ' Commas are turned into dots before parsing with FormatoDecimali, so "12,5" and
            ' "12.5" both reach the parser as "12.5".
            If If(Request("scontopagamento"), "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = 0
            If If(Request("tiposcontopagamento"), "").Trim <> "" Then TipoScontoPagamento = Request("tiposcontopagamento")
            Dim ContattoRifIntestatario As Integer = 0
            If If(Request("contattorifintestatario"), "").Trim <> "" Then ContattoRifIntestatario = Request("contattorifintestatario")
            Dim IndirIntestatario As Integer = 0
            If If(Request("indirizzointestatario"), "").Trim <> "" Then IndirIntestatario = Request("indirizzointestatario")

            '---- Recupera la causale di vendita ----
            Dim Causale As String = Request("causale") & ""
            Dim CausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(CnRubrica, Causale)
            ' An unknown causale yields a blank code and aborts creation before anything is
            ' written.
            If If(CausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita")
            Dim FiltroCausale As String = Causale
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then FiltroCausale = ""

            '---- Sblocco il record ----
            Dim FunzioniAllestimenti As New FunzioniAllestimentiVendita(Login)
            ' The allestimento record must be unlocked for this session. If the unlock fails,
            ' nothing is created and the transaction is rolled back.
            If Not FunzioniAllestimenti.SbloccaRecordAllestimentoVendita(False, Login.SessionID) Then Throw New Exception("er_FunzioniAllestimentiVendita")

            'Se la fattura andrà in prefatturazione
            Dim Prefatturazione As Boolean = False
            If If(Request("prefattura"), "").Trim <> "" Then Prefatturazione = Boolean.Parse(Request("prefattura"))

            'Se è un'ft da emettere
            Dim FtDaEmettere As Boolean = False
            If If(Request("ftdaemettere"), "").Trim <> "" Then FtDaEmettere = Boolean.Parse(Request("ftdaemettere"))

            Dim RaggruppaRighe As FunzioniFattureVendita.RaggrupaRighe = FunzioniFattureVendita.RaggrupaRighe.NessunoRaggruppaggio
            ' Row grouping from the request is honoured only when the company parameter
            ' DDTASSOCIATE is true. Otherwise it stays NessunoRaggruppaggio. The integer is stored
            ' directly as the enum value.
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                If If(Request("raggrupparighe"), "").Trim <> "" Then RaggruppaRighe = Integer.Parse(If(Request("raggrupparighe"), "").Trim)
            End If

            Dim Cambio As Decimal = 0
            If If(Request("cambio"), "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            Dim DataFatturaDaEmettere As Int32 = 0
            ' The due-invoice date is kept only if Utility.IsDate accepts the trimmed text.
            ' Anything else leaves it at 0.
            If Utility.IsDate(If(Request("dtfattdaemettere"), "").Trim) Then DataFatturaDaEmettere = If(Request("dtfattdaemettere"), "").Trim

            ' Returns the new invoice key. Any value of zero or less is treated as failure and
            ' triggers the rollback.
            Dim ChiaveFattura As Integer = FunzioniFattureVendita.CreaTestataFatturaVenditaDaAllestimento(Cn, Tr, CnRubrica, If(Request("chiaveallestimento"), "").Trim, Request("numerofattura"), CInt(Request("datafattura")), Request("intestatario"), Request("cliefatt"), IndirFattura, RiferimentoDestinazione, IndirDestinazione, CausaleVen.Codice, Request("modalitapagamento") & "", If(Request("valuta"), "").Trim, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", IvaEsente, ContattoRifFatturazione, ContattoRifSpedizione, Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, TipoScontoPagamento, ContattoRifIntestatario, IndirIntestatario, If(Request("bancacliente"), "").Trim, True, True, If(Request("datadecorrenza"), "").Trim, CondizioneFornitura, CondizioneFornitura, Prefatturazione, RaggruppaRighe, "", Cambio, If(Request("riffattele"), "").Trim, FtDaEmettere, DataFatturaDaEmettere)
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaVenditaDaAllestimento")

            '---- Se tutto è andato bene, effettuo il commit della transazione eseguita ----
            If Tr IsNot Nothing Then
                Tr.Commit()
                ' Clearing Tr after the commit means the Catch no longer rolls back. A failure
                ' while archiving or printing then leaves the invoice saved, but the user is still
                ' sent to the transit area with the error key.
                Tr = Nothing

                '---- Recupero le configurazioni di stampa automatica ----
                Dim StampaInInvio As Boolean = False
                ' Print configurations are matched on invoice type, causale, customer nation and
                ' code, and the current user. A PDF is generated only if at least one
                ' configuration matches.
                Dim ListaStampeAutomatiche As ArrayList = FunzioniStampe.RecuperaConfigurazioni(CnRubrica, FunzioniStampe.Tipologia.Fattura, CausaleVen.Codice, "", AnaEle.Nazione, AnaEle.Codice, Login.Utente, "", "")
                If ListaStampeAutomatiche IsNot Nothing AndAlso ListaStampeAutomatiche.Count > 0 Then
                    Dim Documento As String = GeneraPdfFattura(ChiaveFattura, True, ListaParametri, False)
                    If If(Documento, "").Trim <> "" Then

                        '---- Archivio il documento ----
                        Dim IndiceDocumento As Integer = 0
                        Dim DocumentoArchiviato As Boolean = False
                        For Each ConfigurazioneStampa As FunzioniStampe.ConfigurazioneStampa In ListaStampeAutomatiche
                            ' Archives the decrypted PDF once, at the first configuration whose
                            ' AutoStampa is ABILITATA_INV, IN_INVIO or ABILITATA. Later
                            ' configurations reuse the same IndiceDocumento.
                            If Not DocumentoArchiviato AndAlso (Not (ConfigurazioneStampa.AutoStampa <> FunzioniStampe.EnumAutoStampa.ABILITATA_INV AndAlso ConfigurazioneStampa.AutoStampa <> FunzioniStampe.EnumAutoStampa.IN_INVIO) OrElse ConfigurazioneStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.ABILITATA) Then
                                IndiceDocumento = FunzioniFattureVendita.ArchiviaDocFatturaVendita(ChiaveFattura, Utility.DecryptData(Documento), False, False, "")
                                If IndiceDocumento <= 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita_" & ChiaveFattura)
                                DocumentoArchiviato = True
                            End If
                            ' IN_INVIO and ABILITATA mark the document for sending. Both of these
                            ' modes also archive, so IndiceDocumento is already positive when it
                            ' is used at the end.
                            If ConfigurazioneStampa.AutoStampa = EnumAutoStampa.IN_INVIO OrElse ConfigurazioneStampa.AutoStampa = EnumAutoStampa.ABILITATA Then
                                StampaInInvio = True
                            End If
                            ' ABILITATA_INV and IN_INVIO queue the archived document by its index.
                            ' NONABILITATA queues the decrypted content directly with index 0.
                            ' ABILITATA only archives and marks for sending, without queueing
                            ' anything.
                            If ConfigurazioneStampa.AutoStampa = EnumAutoStampa.ABILITATA_INV OrElse ConfigurazioneStampa.AutoStampa = EnumAutoStampa.IN_INVIO Then
                                If Not FunzioniStampe.InserisciDocumentoDaStampare("", ConfigurazioneStampa.Stampante, "", IndiceDocumento, Tipologia.Fattura, 1, 0, ConfigurazioneStampa.Chiave, 0, 0, ConfigurazioneStampa.CodaStampa, ConfigurazioneStampa.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveFattura)
                            ElseIf ConfigurazioneStampa.AutoStampa = EnumAutoStampa.NONABILITATA AndAlso Not FunzioniStampe.InserisciDocumentoDaStampare(Utility.DecryptData(Documento), ConfigurazioneStampa.Stampante, "", 0, Tipologia.Fattura, 1, 0, ConfigurazioneStampa.Chiave, 0, 0, ConfigurazioneStampa.CodaStampa, ConfigurazioneStampa.IncrementaEtich, "") Then
                                Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveFattura)
                            End If
                        Next

                        '---- Se la stampa era in invio, aggiungo il documento in Area di transito ----
                        If StampaInInvio Then
                            ' Places the archived document in the transit area once, however many
                            ' configurations asked for sending.
                            If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(IndiceDocumento) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                        End If
                    End If
                End If
            End If

            ' Both connections are closed before the navigation window is built. The Finally block
            ' closes them only if they are still open.
            Cn.Close()
            CnRubrica.Close()

            '---- Invio la richiesta di passaggio alla nuova fattura ----
            GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back only if the failure happened before the commit.
            If Tr IsNot Nothing Then Tr.Rollback()
            VaiAreaTransitoRigheFattura("er_CreaTestataFatturaVenditaDaAllestimento")
        Finally
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
            If CnRubrica.State <> ConnectionState.Closed Then CnRubrica.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Creates a credit note from a return (reso). No connection or transaction is opened here,
    ''' because the library call receives only the parsed values.
    ''' </summary>
    Private Sub CreaNotaAccreditoDaResoComm()
        Try
            '---- Gestptr ----
            Dim GestPtr As Integer = 0

            '---- Condizione di fornitura ----
            Dim CondizioneFornitura As Boolean = False
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then CondizioneFornitura = True

            '---- Indirizzo intestatario fattura ----
            Dim IndirFattura As Integer = 0
            ' The same request parsing as in CreaFatturaDaAllestimento. Blank fields give 0, and
            ' non-numeric text throws into the Catch.
            If If(Request("indirizzocliefatt"), "").Trim <> "" Then IndirFattura = Request("indirizzocliefatt")

            '---- Riferimento esterno ----
            Dim RiferimentoDestinazione As String = Request("rifcliesped") & ""

            '---- Indirizzo spedizione/merce cliente ----
            Dim IndirDestinazione As Integer = 0
            If If(Request("indirizzocliesped"), "").Trim <> "" Then IndirDestinazione = Request("indirizzocliesped")

            '---- Esenzione iva cliente ----
            Dim IvaEsente As Integer = 0
            If (Request("esenzioneiva") & "") <> "" Then IvaEsente = Integer.Parse(Request("esenzioneiva") & "")

            '---- Referente riferimento ----
            Dim ContattoRifFatturazione As Integer = 0
            If If(Request("contattoriffatturazione"), "").Trim <> "" Then ContattoRifFatturazione = Request("contattoriffatturazione")
            Dim ContattoRifSpedizione As Integer = 0
            If If(Request("contattorifspedizione"), "").Trim <> "" Then ContattoRifSpedizione = Request("contattorifspedizione")
            Dim ScontoPagamento As Decimal = 0
            If If(Request("scontopagamento"), "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = 0
            If If(Request("tiposcontopagamento"), "").Trim <> "" Then TipoScontoPagamento = Request("tiposcontopagamento")
            Dim ContattoRifIntestatario As Integer = 0
            If If(Request("contattorifintestatario"), "").Trim <> "" Then ContattoRifIntestatario = Request("contattorifintestatario")
            Dim IndirIntestatario As Integer = 0
            If If(Request("indirizzointestatario"), "").Trim <> "" Then IndirIntestatario = Request("indirizzointestatario")

            '---- Recupera la causale di vendita ----
            Dim Causale As String = Request("causale") & ""

            '--- Sblocco il record ----
            Dim cFunzioniResiComm As New FunzioniResiComm(Login)
            ' A failed unlock of the return record stops creation before the credit note is built.
            If Not cFunzioniResiComm.SbloccaRecordReso(False, Login.SessionID) Then Throw New Exception("er_SbloccaRecordReso")

            'Se la fattura andrà in prefatturazione
            Dim Prefatturazione As Boolean = False
            If If(Request("prefattura"), "").Trim <> "" Then Prefatturazione = Boolean.Parse(Request("prefattura"))

            'Se diventerà un'ft da emettere
            Dim FtDaEmettere As Boolean = False
            If If(Request("ftdaemettere"), "").Trim <> "" Then FtDaEmettere = Boolean.Parse(Request("ftdaemettere"))

            Dim RaggruppaRighe As FunzioniFattureVendita.RaggrupaRighe = FunzioniFattureVendita.RaggrupaRighe.NessunoRaggruppaggio
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                If If(Request("raggrupparighe"), "").Trim <> "" Then RaggruppaRighe = Integer.Parse(If(Request("raggrupparighe"), "").Trim)
            End If

            Dim DataDDtRiferimento As Integer = 0
            ' A present but non-numeric date throws, which leads to the
            ' er_CreaNotaAccreditoDaResoComm key.
            If If(Request("dataddtriferimento"), "").Trim <> "" Then DataDDtRiferimento = Integer.Parse(Request("dataddtriferimento"))

            Dim Cambio As Decimal = 0
            If If(Request("cambio"), "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            Dim DataFatturaDaEmettere As Int32 = 0
            If Utility.IsDate(If(Request("dtfattdaemettere"), "").Trim) Then DataFatturaDaEmettere = If(Request("dtfattdaemettere"), "").Trim

            ' Here datadecorrenza goes through CInt, so it must be numeric, unlike the header call
            ' above, which passes the trimmed text. Invoice and DDT references, the DDT date and
            ' the reason text are passed on as posted.
            Dim ChiaveFattura As Integer = FunzioniFattureVendita.CreaNotaAccreditoDaResoComm(CInt(If(Request("chiavereso"), "").Trim), Request("numerofattura"), CInt(Request("datafattura")), Request("intestatario"), Request("cliefatt"), IndirFattura, RiferimentoDestinazione, IndirDestinazione, Causale, Request("modalitapagamento") & "", If(Request("valuta"), "").Trim, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", IvaEsente, ContattoRifFatturazione, ContattoRifSpedizione, Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, TipoScontoPagamento, ContattoRifIntestatario, IndirIntestatario, If(Request("bancacliente"), "").Trim, True, True, CInt(If(Request("datadecorrenza"), "").Trim), CondizioneFornitura, CondizioneFornitura, Prefatturazione, RaggruppaRighe, "", If(Request("riferimentifatture"), "").Trim, If(Request("riferimentiddt"), "").Trim, DataDDtRiferimento, If(Request("motivazionedoc"), "").Trim, Cambio, If(Request("riffattele"), "").Trim, FtDaEmettere, DataFatturaDaEmettere)
            ' The error text includes the return key, so the log shows which reso failed.
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaNotaAccreditoDaResoComm_Kreso_" & If(Request("chiavereso"), "").Trim)

            '---- Invio la richiesta di passaggio alla nuova nota ----
            GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure, including a failed unlock or bad request data, leads to the transit
            ' area with the same error key.
            VaiAreaTransitoRigheFattura("er_CreaNotaAccreditoDaResoComm")
        End Try
    End Sub

End Class
