' Builds the invoice-header window of a sales-invoice user control. It reads the request and works
' out the customer codes, sales causale, payment mode, date and document number for the action
' named in "azione". Depending on that action, customer codes come straight from request fields,
' from the "_"-separated "combinazione" field, or from a registry lookup of the element's billing
' customer. The causale is then checked against the database and a number is drawn from the
' document counter. The values go to GeneraWindowDatiTestata_Tabella, which fills the window, and
' both ODBC connections are closed in Finally whatever the outcome.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici.KeyboardManager
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports WebWindow
Imports PWReport

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Opens two ODBC connections, the company one from Login.DBAziendaString and the other from
    ''' Login.DBString, and keeps both open for the whole build because both are handed to
    ''' GeneraWindowDatiTestata_Tabella. A failed lookup is raised as an exception whose message is
    ''' an "er_" key followed by the missing code. The Catch only logs it, so in that case the
    ''' window is never added to the control.
    ''' </summary>
    Private Sub GeneraWindowDatiTestata()

        Dim DBAzienda As New Odbc.OdbcConnection
        Dim Db As New Odbc.OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString

            DBAzienda.Open()

            Db.ConnectionString = Login.DBString

            Db.Open()

            Dim Testata As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita

            Dim CodiceCliEfatt As String = ""
            Dim CodiceIntestatario As String = ""
            ' Every request value is read through the same null-to-empty-then-trim pattern, so a
            ' missing parameter behaves like a blank one in all later comparisons.
            Dim ModalitàPag As String = If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim())

            ' NumFattura can be replaced by calcolaNumDoc further down, while NumFattOriginale
            ' below reads the same parameter and keeps the number as it was received.
            Dim NumFattura As String = If((Request("numerofattura") Is Nothing), "", (Request("numerofattura")).Trim())
            Dim AutoAssignNumDoc As Boolean = False

            ' Dates are held as integers in yyyyMMdd form, matching the DateTime.Now formatting
            ' used further down; 0 stands for no valid date supplied.
            Dim DataFattura As Integer = 0
            If Utility.IsDate(If((Request("datafattura") Is Nothing), "", (Request("datafattura")).Trim())) Then
                ' The request string is converted implicitly to Integer, and only after
                ' Utility.IsDate has accepted it.
                DataFattura = Request("datafattura")
            End If
            Dim CodiceIntestatarioOriginale As String = If((Request("intestatario") Is Nothing), "", (Request("intestatario")).Trim())
            Dim Causale As String = If((Request("causale") Is Nothing), "", (Request("causale")).Trim())

            Dim NumFattOriginale As String = If((Request("numerofattura") Is Nothing), "", (Request("numerofattura")).Trim())
            Dim DataFattOriginale As Integer = 0
            If Utility.IsDate(If((Request("olddatafattura") Is Nothing), "", (Request("olddatafattura")).Trim())) Then
                DataFattOriginale = Request("olddatafattura")
            End If
            Dim CausaleOriginale As String = If((Request("oldcausale") Is Nothing), "", (Request("oldcausale")).Trim())
            Dim TipoConferma As String = If((Request("tipoconferma") Is Nothing), "", (Request("tipoconferma")).Trim())

            ' For centralised billing, the original holder comes from "cliefattelemento". A single
            ' confirmation reads "combinazione" with segment 0 as element code, 1 as causale and 3
            ' as payment mode, so "E_C_X_P" gives element E, causale C and payment P.
            If (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "fatturazionecentralizzata" Then
                CodiceIntestatarioOriginale = Request("cliefattelemento")
                If TipoConferma = "singola" Then
                    ' Split("_") is indexed without a count check, so a "combinazione" with fewer
                    ' segments than the index used throws IndexOutOfRangeException and ends in the
                    ' Catch.
                    CodiceCliEfatt = Request("combinazione").Split("_")(0)
                    Causale = Request("combinazione").Split("_")(1)
                    If (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "fatturazionecentralizzata" Then
                        ModalitàPag = Request("combinazione").Split("_")(3)
                    ElseIf (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "fatturazionedimassa" Then
                        ModalitàPag = Request("combinazione").Split("_")(2)
                    End If
                    ' When no billing element was passed, the billing customer is taken from the
                    ' element's registry record instead.
                    If (If((Request("cliefattelemento") Is Nothing), "", (Request("cliefattelemento")).Trim()) = "") Then
                        Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceCliEfatt, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                        ' An empty Codice is how the lookup reports that no record was found, so
                        ' the code fails with an error key carrying the code it searched for.
                        If (AnagraficaElementi.Codice = "") Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceCliEfatt)
                        End If

                        CodiceIntestatarioOriginale = AnagraficaElementi.ClienteFatturazione

                        ' For a consortium element that has a parent, the parent's billing
                        ' customer replaces the element's own, and the parent must also exist.
                        If (If((Request("tipoelemento") Is Nothing), "", (Request("tipoelemento")).Trim()) = "consorzio") AndAlso (AnagraficaElementi.Consorzio.Trim <> "") Then
                            Dim AnagraficaElementiPadre As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, AnagraficaElementi.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                            If (AnagraficaElementiPadre.Codice = "") Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & AnagraficaElementi.Consorzio)
                            End If

                            CodiceIntestatarioOriginale = AnagraficaElementiPadre.ClienteFatturazione
                        End If
                    End If
                End If
            ElseIf (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "fatturazionedimassa" Then
                ' For mass billing, "combinazione" holds customer at 0, causale at 1, payment
                ' modes separated by ";" at 2, and an optional holder at 3. For example,
                ' "K_C_P1;P2_I" gives CodiceCliEfatt K, Causale C, ModalitàPag P1 and
                ' CodiceIntestatario I.
                If Request("combinazione").Split("_").Count > 3 Then
                    CodiceIntestatario = Request("combinazione").Split("_")(3)
                End If
                ' If segment 3 is absent or blank, the holder falls back to the "cliefatt" request
                ' value when that is not blank.
                If (If(CodiceIntestatario Is Nothing, "", CodiceIntestatario).Trim = "") AndAlso (If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim()) <> "") Then
                    CodiceIntestatario = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                End If
                CodiceCliEfatt = Request("combinazione").Split("_")(0)
                ' Here the original holder is simply the combinazione customer, with no registry
                ' lookup.
                CodiceIntestatarioOriginale = CodiceCliEfatt
                Causale = Request("combinazione").Split("_")(1)
                ' A payment mode sent explicitly in the request wins over the one in
                ' "combinazione"; otherwise only the first of the ";"-separated modes is kept.
                If (If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim()) <> "") Then
                    ModalitàPag = If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim())
                Else
                    ModalitàPag = Request("combinazione").Split("_")(2)
                    If ModalitàPag.Contains(";") Then
                        ModalitàPag = ModalitàPag.ToString.Split(";")(0)
                    End If
                End If

            ElseIf (If(Request("azione") Is Nothing, "", Request("azione"))) = "trasformarighefatturaintransito" OrElse _
                   (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaddt" Then

                ' When intestatario, cliefatt and rifcliesped are all supplied, they are used as
                ' given and no registry lookup is made.
                If (If((Request("intestatario") Is Nothing), "", (Request("intestatario")).Trim()) <> "" AndAlso If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim()) <> "" AndAlso If((Request("rifcliesped") Is Nothing), "", (Request("rifcliesped")).Trim()) <> "") Then
                    CodiceIntestatarioOriginale = If((Request("intestatario") Is Nothing), "", (Request("intestatario")).Trim())
                    CodiceCliEfatt = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                    CodiceIntestatario = If((Request("rifcliesped") Is Nothing), "", (Request("rifcliesped")).Trim())
                Else

                    ' Otherwise the holder comes from "intestatario", falling back to "cliefatt".
                    ' Both the original holder and the billing customer are then set to that
                    ' element's billing customer.
                    CodiceIntestatario = Request("intestatario")
                    If If(CodiceIntestatario Is Nothing, "", CodiceIntestatario).Trim = "" AndAlso (If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())) <> "" Then
                        CodiceIntestatario = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                    End If
                    Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                    If (AnagraficaElementi.Codice = "") Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario)
                    End If

                    CodiceIntestatarioOriginale = AnagraficaElementi.ClienteFatturazione
                    CodiceCliEfatt = AnagraficaElementi.ClienteFatturazione

                End If
                ' Causale and payment mode are taken from the request for both DDT and transit-row
                ' invoices; the causale is not trimmed here.
                Causale = If((Request("causale") Is Nothing), "", Request("causale"))
                ModalitàPag = If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim())

            ElseIf (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaallestimento" Then
                ' Invoices from fitting-out resolve the holder the same way: "intestatario", then
                ' "cliefatt", then the registry's billing customer.
                CodiceIntestatario = Request("intestatario")
                If If(CodiceIntestatario Is Nothing, "", CodiceIntestatario).Trim = "" AndAlso (If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())) <> "" Then
                    CodiceIntestatario = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                End If
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                If (AnagraficaElementi.Codice = "") Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario)
                End If

                CodiceIntestatarioOriginale = AnagraficaElementi.ClienteFatturazione
                CodiceCliEfatt = AnagraficaElementi.ClienteFatturazione
                ' The causale is taken first from the request, then from the
                ' CAUSALEFATTDIRETTEDEFAULT parameter if it is set and not blank. If neither is
                ' present it stays blank, and the customer default is picked further down.
                If (If((Request("causale") Is Nothing), "", (Request("causale")).Trim())) <> "" Then
                    Causale = If((Request("causale") Is Nothing), "", (Request("causale")).Trim())
                ElseIf ListaParametri.ContainsKey("CAUSALEFATTDIRETTEDEFAULT") AndAlso (If(ListaParametri("CAUSALEFATTDIRETTEDEFAULT") Is Nothing, "", ListaParametri("CAUSALEFATTDIRETTEDEFAULT")).Trim()) <> "" Then
                    Causale = ListaParametri("CAUSALEFATTDIRETTEDEFAULT")
                End If
                ModalitàPag = If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim())

            ElseIf ((If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creanotaaccreditodaresocommerciale") OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim()) = "creanotacdareclamo") Then
                CodiceIntestatario = Request("intestatario")
                If If(CodiceIntestatario Is Nothing, "", CodiceIntestatario).Trim = "" AndAlso (If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())) <> "" Then
                    CodiceIntestatario = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                End If
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                If (AnagraficaElementi.Codice = "") Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario)
                End If

                CodiceIntestatarioOriginale = AnagraficaElementi.ClienteFatturazione
                CodiceCliEfatt = AnagraficaElementi.ClienteFatturazione
                Causale = If((Request("causale") Is Nothing), "", Request("causale"))
                ModalitàPag = If((Request("modalitapagamento") Is Nothing), "", (Request("modalitapagamento")).Trim())

            ElseIf (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturaaccontodaordinevendita" Then
                ' Causale already holds the request value read at the start, so the
                ' down-payment-order causale type is used only when none was sent.
                If (If(Causale Is Nothing, "", Causale).Trim = "") Then
                    ' Ordine Vendita
                    Causale = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBAzienda, FunzioniAnagrafiche.TipoCausaleVendita.OrdineAcconto)
                End If

                CodiceIntestatario = Request("intestatario")
                If If(CodiceIntestatario Is Nothing, "", CodiceIntestatario).Trim = "" AndAlso (If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())) <> "" Then
                    CodiceIntestatario = If((Request("cliefatt") Is Nothing), "", (Request("cliefatt")).Trim())
                End If
                ' The holder is resolved through the registry as in the other creation actions,
                ' and its billing customer is used for both codes.
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                If (AnagraficaElementi.Codice = "") Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario)
                End If

                CodiceIntestatarioOriginale = AnagraficaElementi.ClienteFatturazione
                CodiceCliEfatt = AnagraficaElementi.ClienteFatturazione
            End If

            ' Editing loads the existing header by "chiavefattura" and fills only the values the
            ' request left blank, so request values take precedence. The billing customer,
            ' however, is always taken from the stored header.
            If (If((Request("azione") Is Nothing), "", Request("azione")) = "modificatestata") Then
                Testata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, Request("chiavefattura"))

                If (NumFattura = "") Then
                    NumFattura = Testata.NumeroFattura
                End If

                If Not (Utility.IsDate(DataFattura)) Then
                    DataFattura = Testata.DataFattura
                End If

                If (CodiceIntestatarioOriginale = "") Then
                    CodiceIntestatarioOriginale = Testata.IntestatarioOriginale
                End If

                If (Causale.Trim() = "") Then
                    Causale = Testata.Causale
                End If
                CodiceCliEfatt = Testata.ClienteFatturazione
                ' The first four characters of a yyyyMMdd value are the year. A valid request date
                ' is reassigned when its year differs from the current DataFattura.
                If (Utility.IsDate(If(Request("datafattura") Is Nothing, "", Request("datafattura")))) AndAlso (If(Request("datafattura") Is Nothing, "", Request("datafattura")).ToString.Substring(0, 4) <> DataFattura.ToString.Substring(0, 4)) Then
                    DataFattura = Request("datafattura")
                End If
                If (NumFattOriginale = "") Then
                    NumFattOriginale = Testata.NumeroFattura
                End If
                ' The original number, date and causale also fall back to the stored header, for
                ' use by calcolaNumDoc.
                If Not (Utility.IsDate(DataFattOriginale)) AndAlso Utility.IsDate(Testata.DataFattura) Then
                    DataFattOriginale = Testata.DataFattura
                End If
                If (CausaleOriginale = "") Then
                    CausaleOriginale = Testata.Causale
                End If

            ElseIf (If(Request("azione") Is Nothing, "", Request("azione")) = "trasformarighefatturaintransito") OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaddt" OrElse TipoConferma = "singola" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaallestimento" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creanotaaccreditodaresocommerciale" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturaaccontodaordinevendita" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creanotacdareclamo" Then
                ' If DATAFATTDATAOGGIINS parses as True, the date is forced to today and
                ' AutoAssignNumDoc is switched on. Boolean.Parse throws FormatException for any
                ' text other than True/False, which ends in the Catch.
                If ListaParametri.ContainsKey("DATAFATTDATAOGGIINS") AndAlso (If(ListaParametri("DATAFATTDATAOGGIINS") Is Nothing, "", ListaParametri("DATAFATTDATAOGGIINS")).Trim()) <> "" AndAlso Boolean.Parse(ListaParametri("DATAFATTDATAOGGIINS")) Then
                    DataFattura = CInt(DateTime.Now.ToString("yyyyMMdd"))
                    AutoAssignNumDoc = True
                Else
                    ' Otherwise a valid request date is kept, and a missing or invalid one becomes
                    ' today's date.
                    If Utility.IsDate(If(Request("datafattura") Is Nothing, "", Request("datafattura"))) Then
                        DataFattura = Request("datafattura")
                    Else
                        DataFattura = CInt(DateTime.Now.ToString("yyyyMMdd"))
                    End If
                End If
            ElseIf TipoConferma = "multipla" Then
            End If

            ' MovimentiMagDaAggiornare starts as Nothing and is passed through calcolaNumDoc to
            ' GeneraWindowDatiTestata_Tabella.
            Dim MovimentiMagDaAggiornare As ArrayList = Nothing

            ' A still-blank causale is replaced by the default for the original holder, chosen by
            ' its code and nation. That holder must exist in the registry.
            If Causale = "" Then
                Dim AnagraficaCliente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, CodiceIntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
                If (If(AnagraficaCliente.Codice Is Nothing, "", AnagraficaCliente.Codice).Trim() = "") Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatarioOriginale)
                End If

                Causale = FunzioniAnagrafiche.RecuperaCausaleVenditaDefault(DBAzienda, AnagraficaCliente.Codice, AnagraficaCliente.Nazione)
            End If

            ' Whatever its source, the final causale must exist as a sales causale, or the build
            ' stops with an error.
            Dim ParCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBAzienda, Causale)

            If If(ParCausale.Codice Is Nothing, "", ParCausale.Codice).Trim() = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
            End If

            ' With no original causale, an empty CausaleVendita is kept so that its TipoCausale
            ' can still be passed to calcolaNumDoc.
            Dim ParCausaleOriginale As New PWKernel.FunzioniAnagrafiche.CausaleVendita
            If (CausaleOriginale <> "") Then
                ParCausaleOriginale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBAzienda, CausaleOriginale)

                If (If(ParCausaleOriginale.Codice Is Nothing, "", ParCausaleOriginale.Codice).Trim = "") Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & CausaleOriginale)
                End If
            End If
            Dim PrefatturaBollaAutomatica As Boolean = False
            ' The prefattura flag is parsed only when present, and an unparsable value throws into
            ' the Catch. When true, the number is drawn from the PREFAT document type instead of
            ' FATVEN.
            If (If(Request("prefattura") Is Nothing, "", Request("prefattura")).Trim <> "") Then
                PrefatturaBollaAutomatica = Boolean.Parse(Request("prefattura"))
            End If
            ' Multiple confirmations skip numbering and keep the number read from the request.
            If (TipoConferma <> "multipla") Then
                Dim TipoDocDocType As String = "FATVEN"
                If PrefatturaBollaAutomatica Then TipoDocDocType = "PREFAT"

                ' The call receives the current causale, date and original number, date and
                ' causale; its result replaces NumFattura.
                NumFattura = FunzioniPegasoWeb.calcolaNumDoc(DBAzienda, Nothing, TipoDocDocType, FunzioniAnagrafiche.TipoCausale.Vendita, ParCausale.TipoCausale, ParCausale.Codice, DataFattura, NumFattOriginale, DataFattOriginale, ParCausaleOriginale.TipoCausale, CausaleOriginale, MovimentiMagDaAggiornare, True, False)
            End If

            ' When the counter yields no number, only the message window is added. None of the
            ' form, scripts or key handlers below are created.
            If NumFattura = "" AndAlso TipoConferma <> "multipla" Then
                ' Contatore in uso
                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_contatorebloccato", Request, "", "", "", "", "", ""))
            Else

                ' The id "windowtestata" must match the one used by the keyboard manager and by
                ' the close script below. "container2" is the client target taken from the
                ' request.
                Dim WindowPath As New WebWindow.WebWindow(Me.Login, "windowtestata", True, Request("container2"))

                ' The Select uses the untrimmed "azione". Editing, and any value not listed, fall
                ' into Case Else and get the edit-invoice title.
                Select Case If((Request("azione") Is Nothing), "", (Request("azione")))
                    Case "trasformarighefatturaintransito"
                        WindowPath.Title = Language.Translate("trasformarighefatturaintransito", "")
                    Case "creafatturadaddt"
                        WindowPath.Title = Language.Translate("creafattura", "")
                    Case "fatturazionecentralizzata"
                        WindowPath.Title = Language.Translate("fatturazionecentralizzata", "")
                    Case "fatturazionedimassa"
                        WindowPath.Title = Language.Translate("fatturazionedimassa", "")
                    Case "creafatturadaallestimento"
                        WindowPath.Title = Language.Translate("creafatturadaallestimento", "")
                    Case "creanotaaccreditodaresocommerciale"
                        WindowPath.Title = Language.Translate("creanotaaccreditodaresocommerciale", "")
                    Case "creafatturaaccontodaordinevendita"
                        WindowPath.Title = Language.Translate("creaaccontodaordine", "")
                    Case "creanotacdareclamo"
                        WindowPath.Title = Language.Translate("creanotacdareclamo", "")
                    Case Else
                        WindowPath.Title = Language.Translate("modificafattura", "")
                End Select

                ' Centralised billing gets a shorter window; every other action uses the taller
                ' layout.
                If (If(Request("azione") Is Nothing, "", Request("azione"))) = "fatturazionecentralizzata" Then
                    WindowPath.Height = 375
                Else
                    WindowPath.Height = 595
                End If

                WindowPath.Width = 1050

                ' Everything resolved above is handed over here. AutoAssignNumDoc is true only
                ' when DATAFATTDATAOGGIINS forced today's date.
                GeneraWindowDatiTestata_Tabella(DBAzienda, Db, WindowPath, Testata, NumFattura, DataFattura, AutoAssignNumDoc, CodiceIntestatarioOriginale, CodiceCliEfatt, CodiceIntestatario, Causale, ModalitàPag, TipoConferma, _
                                                ParCausale, MovimentiMagDaAggiornare)

                ' For the listed creation actions, closing the window posts an
                ' "sbloccacontatorefattura" request carrying the computed number. Both the URL and
                ' the target are JavaScript-string encoded so that they fit inside the single
                ' quotes of the AjaxExecute call.
                If (If(Request("azione") Is Nothing, "", Request("azione")) = "trasformarighefatturaintransito" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaddt") OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creafatturadaallestimento" OrElse (If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creanotaaccreditodaresocommerciale" OrElse ((If((Request("azione") Is Nothing), "", (Request("azione")).Trim())) = "creanotacdareclamo") Then
                    Dim UrlSblocco As String = "app=" & Request("app")
                    UrlSblocco &= "&page=" & Request("page")
                    UrlSblocco &= "&azione=sbloccacontatorefattura"
                    UrlSblocco &= "&numerofattura=" & NumFattura
                    GeneraUrl(UrlSblocco, True, False, False)

                    ' This is an assignment, not an append, so it must come before the key-list
                    ' deactivation added next or that script would be overwritten.
                    WindowPath.OnCloseWindow = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(UrlSblocco) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                End If

                ' The deactivation ids must stay the same as those given to the two
                ' KeyboardManager instances below.
                WindowPath.OnCloseWindow &= "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');"

                ' Se FTDaEmettere non è selezionato, disattivo "DataFattDaEmettere" (richiesta solo per le fatture da emettere).
                Dim Script As New HtmlGenericControl("SCRIPT")
                ' The script addresses client controls by the Me.ClientID prefix, so the checkbox
                ' and date-field ids built in the window table must keep these names.
                Script.InnerHtml = "EnableDisableSelData('" & Me.ClientID & "','FindDataFattDaEmettere',$('" & Me.ClientID & "_CheckFtDaEmettere').checked)"
                Me.Controls.Add(Script)
                Me.Controls.Add(WindowPath)

                Dim ActionKey As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
                ' Pressing Enter in the "windowtestata" scope triggers the confirm button, whose
                ' client id is also built from Me.ClientID.
                ActionKey.EnterKey = Me.ClientID & "_ButtonConferma"
                Dim KeyMapping As New ControlliGrafici.KeyboardManager(Login, ActionKey, "windowtestata")
                Me.Controls.Add(KeyMapping)

                ' The function-key manager is bound to "toolwindowtestata" with an empty function
                ' button list.
                Dim FunctionKey As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowtestata")
                Me.Controls.Add(FunctionKey)

                ' Two empty DIVs with the fixed ids Container4 and Container5 are added after the
                ' window.
                Dim DivContainer As New HtmlGenericControl("DIV")
                DivContainer.ID = "Container4"
                Me.Controls.Add(DivContainer)

                DivContainer = New HtmlGenericControl("DIV")
                DivContainer.ID = "Container5"
                Me.Controls.Add(DivContainer)
            End If

            ' On success the connections are closed here. Finally repeats the check so that they
            ' are closed on the exception path too.
            Db.Close()
            DBAzienda.Close()
        Catch Err As Exception
            ' Every failure, including the "er_" lookup errors raised above, is only logged with
            ' the current user and not rethrown.
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
            If Db.State <> ConnectionState.Closed Then
                Db.Close()
            End If
        End Try
    End Sub

End Class
