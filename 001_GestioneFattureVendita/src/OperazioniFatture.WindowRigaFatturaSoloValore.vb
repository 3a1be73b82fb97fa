' Builds the value-only invoice line window in one pass. It first reloads the line and its
' customer records, then resolves the omaggio flag, the three accounting codes, the price and ten
' discounts, the commissions and the VAT code, and only then renders a two-column table. The left
' column holds description, VAT, accounts, note, references, commissions and job order; the right
' column holds price, discounts and the line total. Midway it assembles App, a query fragment that
' reads every field back in the browser, and each interactive control posts App with its own flag:
' ricalcolaconticont and ricalcolaiva from the product picker and the omaggio box,
' ricalcolatabellaconto from the accounts button, confermato=ricalcolaprov from the commission
' button and confermato=true from the confirm button. Those flags decide, on the re-render, which
' values are recomputed and which are carried over, and each failed lookup throws an er_ key that
' the catch logs.
Imports System.Data.Odbc
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniRepartoMobile
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAgenda
Imports PWKernel.FunzioniCorrispettivi
Imports PWKernel.FunzioniPreferenze
Imports WebWindow.WebWindow
Imports PWKernel.FunzioniMessaggi
Imports PWKernel.FunzioniWFLavori
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniDocumenti
Imports Siberix.ReportWriter
Imports ReportConfig
Imports PWKernel.FunzioniWFCommerciale
Imports PWKernel.FunzioniInventario
Imports PWKernel.FunzioniCalcoloAttivita
Imports PWKernel.FunzioniPianoConti
Imports PWKernel.FunzioniPartiteRate
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniListini
Imports System.Drawing.Color
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Builds the value-only invoice line window. It has three modes chosen by azione: editing a
    ''' transit line, editing or viewing a saved line, or inserting a free line on the invoice given
    ''' by chiavefattura. Every field posted back by App takes precedence over the stored line, so
    ''' recalculation postbacks keep what the user typed.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaSoloValore_Tabella(ByRef DBData As OdbcConnection, ByRef RigaInTransito As RigaFatturaInTransito, ByRef RigaFattura As RigaFattura, ByRef Window As WebWindow.WebWindow)
        Try
            ' RiportaNotaSuFattura starts as a detached label. It is replaced by the caption label
            ' only when the note row is built for inseriscirigalibera.
            Dim RiportaNotaSuFattura As New Label
            ' TestataFatturaAssociata starts as an empty header object. Its Causale,
            ' ClienteFatturazione, EsenzioneIva and DataFattura feed the account calculation, the
            ' VAT lookups and the job-order filter further down.
            Dim TestataFatturaAssociata As New TestataFatturaVendita
            Dim InfoProd As New Prodotto
            Dim RecuperoAnagraficaTest As New AnagraficaElementi
            Dim AnagraficaElementi As New AnagraficaElementi
            ' ButtonReset stays Nothing until the accounts section creates it as the
            ' show-all-accounts button.
            Dim ButtonReset As HtmlInputButton = Nothing
            ' The three accounting codes start empty. Whatever they hold when the account block
            ' below finishes is what the account, cost-centre and cost-item pickers show, and a
            ' code that is still empty leaves its picker blank.
            Dim ContoCodice As String = ""
            Dim VoceCodice As String = ""
            Dim CentroDiCostoCodice As String = ""


            ' The header is built from the line objects as passed in, before they are reloaded
            ' below.
            GeneraWindowRigaFattura_Tabella_Intestazione(Window, RigaInTransito, RigaFattura)

            ' The focus target is the text part of the product picker, which this method builds
            ' only when a new line of group or unspecified type is opened.
            Window.AttivaFocus = Me.ClientID & "_RicercaProdotto_Text"
            ' Every branch below must leave RecuperoAnagraficaTest with a non-blank Codice, or it
            ' throws before any control is built. The holder code then feeds both CalcolaContiCont
            ' and the fallback for AnagraficaElementi.
            If Request("azione") & "" = "modificarigaintransito" Then
                ' RigaInTransito is ByRef, so the caller also sees the reloaded line. A Chiave of
                ' 0 or below means the line was not found.
                RigaInTransito = FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(DBData, Request("chiaveriga"), True, ModalitaRestituzioneNota.LimitatoAllUltima)
                If RigaInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito")
                ' RecuperoAnagraficaTest is always the invoice holder and drives the account
                ' calculation. AnagraficaElementi is the shipping customer when one is set,
                ' otherwise the holder, and drives the commission calculation.
                RecuperoAnagraficaTest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, RigaInTransito.CodiceIntestatario, ModalitaRecuperoindirizzi.SedeLegale, False, True, False, False, False)
                ' A holder whose Codice is blank after trimming counts as not found, and the build
                ' stops with er_PrelevaAnagraficaElementi.
                If (RecuperoAnagraficaTest.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                If Not (RigaInTransito.ClienteSpedizione & "").Trim = "" Then
                    AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (RigaInTransito.ClienteSpedizione & "").Trim, ModalitaRecuperoindirizzi.SedeLegale, False, False, False, False, False)
                    ' The error key has the shipping code appended, so the log shows which
                    ' customer could not be loaded.
                    If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RigaInTransito.ClienteSpedizione & "").Trim)
                Else
                    AnagraficaElementi = RecuperoAnagraficaTest
                End If

            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                ' RigaFattura is ByRef and is replaced for the caller as well. A Chiave of 0 or
                ' below means not found.
                RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Request("chiaveriga"), True, ModalitaRestituzioneNota.LimitatoAllUltima)
                If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                ' The saved-line branch loads the holder and the shipping customer in the same way
                ' as the transit branch, reading the codes from RigaFattura instead.
                RecuperoAnagraficaTest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, RigaFattura.CodiceIntestatario, ModalitaRecuperoindirizzi.SedeLegale, False, True, False, False, False)
                If (RecuperoAnagraficaTest.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                If Not (RigaFattura.ClienteSpedizione & "").Trim = "" Then
                    AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (RigaFattura.ClienteSpedizione & "").Trim, ModalitaRecuperoindirizzi.SedeLegale, False, False, False, False, False)
                    If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RigaFattura.ClienteSpedizione & "").Trim)
                Else
                    AnagraficaElementi = RecuperoAnagraficaTest
                End If
                ' Only the saved-line branch loads the invoice header. In transit mode
                ' TestataFatturaAssociata stays a freshly created object, and its fields keep
                ' their defaults wherever they are used further down.
                TestataFatturaAssociata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, RigaFattura.ChiaveFattura)
                If TestataFatturaAssociata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & RigaFattura.ChiaveFattura)
            Else
                ' In insert mode no line exists yet, so everything starts from the invoice named
                ' by chiavefattura. A key that finds no header (Chiave 0 or below) stops the
                ' build.
                TestataFatturaAssociata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Request("chiavefattura"))
                If TestataFatturaAssociata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
                ' A new line takes the holder from IntestatarioOriginale of the invoice header.
                RecuperoAnagraficaTest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaAssociata.IntestatarioOriginale, ModalitaRecuperoindirizzi.SedeLegale, False, True, False, False, False)
                If (RecuperoAnagraficaTest.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                ' With no RifClieSped there is no shipping customer, so commissions are worked out
                ' for the holder.
                If Not (TestataFatturaAssociata.RifClieSped & "").Trim = "" Then
                    Dim ClieSped As String = ""
                    ' RifClieSped can hold several comma-separated codes. Only a single code is
                    ' taken as the shipping customer. For example, "C1" uses C1, while "C1,C2"
                    ' falls back to the invoice holder.
                    If (TestataFatturaAssociata.RifClieSped & "").Trim.Split(",").Count = 1 Then
                        ClieSped = (TestataFatturaAssociata.RifClieSped & "").Trim.Split(",")(0)
                        AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (ClieSped & "").Trim, ModalitaRecuperoindirizzi.SedeLegale, False, False, False, False, False)
                        If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (ClieSped & "").Trim)
                    Else
                        AnagraficaElementi = RecuperoAnagraficaTest
                    End If

                Else
                    AnagraficaElementi = RecuperoAnagraficaTest
                End If
            End If

            '**************************************************
            'Inizio controllo omaggio
            Dim CheckOmaggio As Boolean = False
            ' A posted checkomaggio wins over the stored flag, so the checkbox state survives
            ' recalculation postbacks. Boolean.Parse accepts only "true" or "false" (any case),
            ' which is what the checked property in App produces.
            If Not (Request("checkomaggio") & "").Trim = "" Then
                CheckOmaggio = Boolean.Parse(Request("checkomaggio"))
            Else
                ' When nothing is posted, edits take the stored Omaggio flag and a new line starts
                ' unticked, since CheckOmaggio was initialised to False.
                If Request("azione") & "" = "modificarigaintransito" Then
                    CheckOmaggio = RigaInTransito.Omaggio
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    CheckOmaggio = RigaFattura.Omaggio
                End If
            End If

            '**************************************************
            'Inizio valorizzazione dei conti
            Dim ValutaTestata As String = ""

            ' When ricalcolaconticont is "true", account, cost centre and cost item are recomputed
            ' from product, warehouse, causale and the omaggio flag. The product picker change and
            ' the omaggio checkbox send that flag. Otherwise each field takes the posted value
            ' first and the stored one second, so a user's manual choice survives other postbacks.
            If Request("azione") & "" = "modificarigaintransito" Then
                ' Only the exact lower-case text "true" starts the recalculation. Any other value,
                ' including an absent flag, takes the carry-over path below.
                If (Request("ricalcolaconticont") & "").Trim = "true" Then
                    ' A transit line passes its own CausaleVendita, because no invoice header is
                    ' loaded in this mode.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, TipoCausale.Vendita, Request("tiporiga"), ContoCodice, CentroDiCostoCodice, VoceCodice, (Request("prodotto") & "").Trim, RigaInTransito.Magazzino, RigaInTransito.CausaleVendita, CheckOmaggio, False, RecuperoAnagraficaTest.Codice) Then Throw New Exception("er_CalcolaContiCont_modificarigaintransito")
                Else
                    'Centro di costo
                    If Not (Request("centrodicosto") & "").Trim = "" Then
                        ' Cost centre: a non-blank posted code wins, then the stored one; if both
                        ' are blank it stays empty. The cost item and the account follow the same
                        ' three steps.
                        CentroDiCostoCodice = (Request("centrodicosto") & "").Trim
                    ElseIf Not (RigaInTransito.CentroDiCosto & "").Trim = "" Then
                        CentroDiCostoCodice = (RigaInTransito.CentroDiCosto & "").Trim
                    End If
                    'Voce 
                    If Not (Request("vocedicosto") & "").Trim = "" Then
                        VoceCodice = (Request("vocedicosto") & "").Trim
                    ElseIf Not (RigaInTransito.VoceDiCosto & "").Trim = "" Then
                        VoceCodice = (RigaInTransito.VoceDiCosto & "").Trim
                    End If

                    'Conto
                    If Not (Request("contostandard") & "").Trim = "" Then
                        ContoCodice = (Request("contostandard") & "").Trim
                    ElseIf Not (RigaInTransito.ContoStandard & "").Trim = "" Then
                        ContoCodice = (RigaInTransito.ContoStandard & "").Trim
                    End If

                End If

            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                ' Saved and detail lines use the same recalculation switch. The warehouse comes
                ' from the stored line, while the product comes from the posted prodotto value.
                If (Request("ricalcolaconticont") & "").Trim = "true" Then
                    ' A saved line passes the header Causale of the invoice it belongs to.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, TipoCausale.Vendita, Request("tiporiga"), ContoCodice, CentroDiCostoCodice, VoceCodice, (Request("prodotto") & "").Trim, RigaFattura.Magazzino, TestataFatturaAssociata.Causale, CheckOmaggio, False, RecuperoAnagraficaTest.Codice) Then Throw New Exception("er_CalcolaContiCont_modificarigaintransito")

                Else
                    'Centro di costo
                    If Not (Request("centrodicosto") & "").Trim = "" Then
                        CentroDiCostoCodice = (Request("centrodicosto") & "").Trim
                    ElseIf Not (RigaFattura.CentroDiCosto & "").Trim = "" Then
                        CentroDiCostoCodice = (RigaFattura.CentroDiCosto & "").Trim
                    End If
                    'Voce
                    If Not (Request("vocedicosto") & "").Trim = "" Then
                        VoceCodice = (Request("vocedicosto") & "").Trim
                    ElseIf Not (RigaFattura.VoceDiCosto & "").Trim = "" Then
                        VoceCodice = (RigaFattura.VoceDiCosto & "").Trim
                    End If
                    'Conto
                    If Not (Request("contostandard") & "").Trim = "" Then
                        ContoCodice = (Request("contostandard") & "").Trim
                    ElseIf Not (RigaFattura.ContoProdotto & "").Trim = "" Then
                        ' A saved line falls back to ContoProdotto, while a transit line falls
                        ' back to ContoStandard.
                        ContoCodice = (RigaFattura.ContoProdotto & "").Trim
                    End If
                End If


            Else
                ValutaTestata = TestataFatturaAssociata.Valuta
                ' The commission recalculation postback keeps exactly what the user picked in the
                ' three pickers. An empty field is cleared rather than recomputed, so the
                ' recalculation never overwrites the accounts.
                If (Request("confermato") & "").Trim = "ricalcolaprov" Then
                    'Centro di costo
                    If Not (Request("centrodicosto") & "").Trim = "" Then
                        ' A new line has no stored codes, so the posted value is the only source
                        ' and nothing else is consulted.
                        CentroDiCostoCodice = (Request("centrodicosto") & "").Trim
                    Else
                        CentroDiCostoCodice = ""
                    End If
                    'Voce
                    If Not (Request("vocedicosto") & "").Trim = "" Then
                        VoceCodice = (Request("vocedicosto") & "").Trim
                    Else
                        VoceCodice = ""
                    End If
                    'Conto
                    If Not (Request("contostandard") & "").Trim = "" Then
                        ContoCodice = (Request("contostandard") & "").Trim
                    Else
                        ContoCodice = ""
                    End If

                Else
                    ' For group lines the accounts are computed only once a product has been
                    ' chosen. For every other line type the computation runs even with an empty
                    ' product.
                    If (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.Gruppo Then
                        ' A group line waits for its product. Until one is picked, the three codes
                        ' stay empty and the account pickers start blank.
                        If Not (Request("prodotto") & "").Trim = "" Then
                            If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, TipoCausale.Vendita, Request("tiporiga"), ContoCodice, CentroDiCostoCodice, VoceCodice, (Request("prodotto") & "").Trim, (Request("magazzino") & "").Trim, TestataFatturaAssociata.Causale, CheckOmaggio, False, RecuperoAnagraficaTest.Codice) Then Throw New Exception("er_CalcolaContiCont_InsRigaFAtturaSoloValore")
                        End If
                    Else
                        ' Outside ricalcolaprov, a non-group new line recomputes the three codes
                        ' on every render from the posted product and magazzino values. A code
                        ' picked by hand on such a line is therefore recomputed on the next
                        ' postback, unless that postback is the commission recalculation.
                        If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, TipoCausale.Vendita, Request("tiporiga"), ContoCodice, CentroDiCostoCodice, VoceCodice, (Request("prodotto") & "").Trim, (Request("magazzino") & "").Trim, TestataFatturaAssociata.Causale, CheckOmaggio, False, RecuperoAnagraficaTest.Codice) Then Throw New Exception("er_CalcolaContiCont_InsRigaFAtturaSoloValore")
                    End If
                End If
            End If

            '**************************************************
            Dim Prezzo As Decimal = 0
            ' A posted price wins, then the stored line's price; a new line with nothing posted
            ' starts at 0. CDec reads the text with the current culture.
            If Not (Request("prezzo") & "") = "" Then
                ' Prezzo is kept unrounded here. It is rounded to NumeroDecimaliValori only when
                ' placed in the price box, and the server-side line total is computed from the
                ' unrounded value.
                Prezzo = CDec(Request("prezzo"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Prezzo = RigaInTransito.Prezzo
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Prezzo = RigaFattura.Prezzo
            End If

            '**************************************************

            Dim Sconto1 As Decimal = 0
            If Not (Request("sconto1") & "") = "" Then
                ' Each of the nine list discounts and ScontoNC follows the price's order: posted
                ' text read with CDec in the current culture, then the stored line's value, and 0
                ' for a new line with nothing posted.
                Sconto1 = CDec(Request("sconto1"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto1 = RigaInTransito.Sconto1
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto1 = RigaFattura.Sconto1
            End If
            '**************************************************

            Dim Sconto2 As Decimal = 0
            If Not (Request("sconto2") & "") = "" Then
                Sconto2 = CDec(Request("sconto2"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto2 = RigaInTransito.Sconto2
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto2 = RigaFattura.Sconto2
            End If
            '**************************************************

            Dim Sconto3 As Decimal = 0
            If Not (Request("sconto3") & "") = "" Then
                Sconto3 = CDec(Request("sconto3"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto3 = RigaInTransito.Sconto3
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto3 = RigaFattura.Sconto3
            End If
            '**************************************************

            Dim Sconto4 As Decimal = 0
            If Not (Request("sconto4") & "") = "" Then
                Sconto4 = CDec(Request("sconto4"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto4 = RigaInTransito.Sconto4
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto4 = RigaFattura.Sconto4
            End If
            '**************************************************

            Dim Sconto5 As Decimal = 0
            If Not (Request("sconto5") & "") = "" Then
                Sconto5 = CDec(Request("sconto5"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto5 = RigaInTransito.Sconto5
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto5 = RigaFattura.Sconto5
            End If
            '**************************************************

            Dim Sconto6 As Decimal = 0
            If Not (Request("sconto6") & "") = "" Then
                Sconto6 = CDec(Request("sconto6"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto6 = RigaInTransito.Sconto6
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto6 = RigaFattura.Sconto6
            End If
            '**************************************************

            Dim Sconto7 As Decimal = 0
            If Not (Request("sconto7") & "") = "" Then
                Sconto7 = CDec(Request("sconto7"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto7 = RigaInTransito.Sconto7
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto7 = RigaFattura.Sconto7
            End If
            '**************************************************

            Dim Sconto8 As Decimal = 0
            If Not (Request("sconto8") & "") = "" Then
                Sconto8 = CDec(Request("sconto8"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto8 = RigaInTransito.Sconto8
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto8 = RigaFattura.Sconto8
            End If
            '**************************************************

            Dim Sconto9 As Decimal = 0
            If Not (Request("sconto9") & "") = "" Then
                Sconto9 = CDec(Request("sconto9"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                Sconto9 = RigaInTransito.Sconto9
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                Sconto9 = RigaFattura.Sconto9
            End If
            '**************************************************

            Dim ScontoNC As Decimal = 0
            If Not (Request("scontonc") & "") = "" Then
                ' ScontoNC is resolved like the other discounts but is left out of both
                ' CalcolaPrezzoScontatoListino and CalcolaProvvigioni. On the server it is only
                ' displayed; in the browser its box is one of those handed to CalcolaValoreRiga.
                ScontoNC = CDec(Request("scontonc"))
            ElseIf Request("azione") & "" = "modificarigaintransito" Then
                ScontoNC = RigaInTransito.ScontoNC
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                ScontoNC = RigaFattura.ScontoNC
            End If
            '**************************************************

            Dim PrezzoRiga As Decimal = FunzioniListini.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)


            ' The commission codes start empty and the percentages start at 0. They are filled
            ' either by CalcolaProvvigioni or, for each enabled kind, from the posted and stored
            ' values; the commission rows further down display whatever they hold.
            Dim CapoZonaProvv As String = ""
            Dim ProvvigioneCapoZona As Decimal = 0
            Dim AgenteProvv As String = ""
            Dim ProvvigioneAgente As Decimal = 0
            Dim NegozioCodiceProvv As String = ""
            Dim ProvvigioneNegozio As Decimal = 0
            ' RitornoFunzione holds the success flag of CalcolaProvvigioni. A False result aborts
            ' the build with er_CalcolaProvvigioni.
            Dim RitornoFunzione As Boolean
            ' Without VISUALIZZAPROVVIGIONI all commission values stay empty or 0. App then does
            ' not send them either.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZAPROVVIGIONI")) Then
                ' AndAlso binds tighter than OrElse, so commissions are recomputed on the
                ' recalculate button (ricalcolaprov), on a quantity change (cambioqt), or on the
                ' first opening of a new free line (inseriscirigalibera with no confermato yet).
                ' In every other case they are read from the request or from the stored line.
                If (Request("confermato") & "").Trim = "ricalcolaprov" OrElse (Request("confermato") & "").Trim = "cambioqt" OrElse (Request("azione") & "").Trim = "inseriscirigalibera" AndAlso (Request("confermato") & "").Trim = "" Then
                    ' Commissions are computed for AnagraficaElementi, so a line with a shipping
                    ' customer gets that customer's agents and shop rather than the holder's.
                    RitornoFunzione = FunzioniListini.CalcolaProvvigioni(DBData, Nothing, 0, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, AnagraficaElementi.Codice, CapoZonaProvv, ProvvigioneCapoZona, AgenteProvv, ProvvigioneAgente, NegozioCodiceProvv, ProvvigioneNegozio)
                    If Not RitornoFunzione Then Throw New Exception("er_CalcolaProvvigioni")
                Else
                    ' Outside a recalculation, each commission kind is carried over only when its
                    ' ABILITAPROVVIGIONE flag is on. A disabled kind keeps an empty code and 0,
                    ' even if the line stored values for it.
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONECAPOZONA")) Then
                        If Not (Request("capozona") & "") = "" Then
                            ' A posted regional-manager code wins over the stored one. The code
                            ' test does not trim, while the percentage test below does.
                            CapoZonaProvv = Request("capozona")
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            CapoZonaProvv = RigaInTransito.Capozona
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            CapoZonaProvv = RigaFattura.Capozona
                        End If
                        If Not (Request("provvigionecapozona") & "").Trim = "" Then
                            ' Commas are turned into dots before parsing with FormatoDecimali, so
                            ' a value typed with a comma decimal separator reads the same as one
                            ' typed with a dot.
                            ProvvigioneCapoZona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            ProvvigioneCapoZona = RigaInTransito.ProvvigioneCapozona
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            ProvvigioneCapoZona = RigaFattura.ProvvigioneCapozona
                        End If
                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONEAGENTE")) Then
                        If Not (Request("agente") & "") = "" Then
                            ' The agent code and percentage follow the same posted-then-stored
                            ' order as the regional manager. The percentage is parsed with commas
                            ' turned into dots.
                            AgenteProvv = Request("agente")
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            AgenteProvv = RigaInTransito.Agente
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            AgenteProvv = RigaFattura.Agente
                        End If
                        If Not (Request("provvigioneagente") & "").Trim = "" Then
                            ProvvigioneAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            ProvvigioneAgente = RigaInTransito.ProvvigioneAgente
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            ProvvigioneAgente = RigaFattura.ProvvigioneAgente
                        End If
                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONENEGOZIO")) Then
                        If Not (Request("negozio") & "") = "" Then
                            ' The shop code and percentage follow the same order. A new line with
                            ' nothing posted keeps an empty code and 0.
                            NegozioCodiceProvv = Request("negozio")
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            NegozioCodiceProvv = RigaInTransito.Negozio
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            NegozioCodiceProvv = RigaFattura.Negozio
                        End If
                        If Not (Request("provvigionenegozio") & "").Trim = "" Then
                            ProvvigioneNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") & "" = "modificarigaintransito" Then
                            ProvvigioneNegozio = RigaInTransito.ProvvigioneNegozio
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            ProvvigioneNegozio = RigaFattura.ProvvigioneNegozio
                        End If
                    End If
                End If

            End If
            ' The line type defaults to product. A posted tiporiga replaces it and must convert to
            ' the enum, otherwise the conversion throws.
            Dim RicercaRigaPredefinita As New TipoRigaCicloAttivo
            ' Prodotto is the line type used when no tiporiga is posted, and it selects the first
            ' branch of the VAT lookup below.
            RicercaRigaPredefinita = TipoRigaCicloAttivo.Prodotto
            If (Request("tiporiga") & "").Trim <> "" Then
                RicercaRigaPredefinita = Request("tiporiga")
            End If

            ' AssoggettamentoFiscaleRiga stays empty unless ricalcolaiva is posted or a new line
            ' needs a default VAT code. In those two cases its Codice is what the VAT picker
            ' shows.
            Dim AssoggettamentoFiscaleRiga As New AssoggettamentoFiscale
            '**************************************
            'Inizio impostazione campi predefiniti

            If (Request("ricalcolaiva") & "").Trim = "true" Then
                ' This header is separate from TestataFatturaAssociata. It is loaded from
                ' chiavefattura only so that the VAT lookup can use its billing customer.
                Dim TestataFatturaVendita As New TestataFatturaVendita
                Dim ProdottoControl As String = ""
                ' When chiavefattura is posted, the VAT lookup uses the billing customer of that
                ' invoice. Without it, the posted cliente is used instead.
                If Not (Request("chiavefattura") & "").Trim = "" Then
                    TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Request("chiavefattura"))
                    If TestataFatturaVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
                End If

                '**************************************************
                ProdottoControl = ""
                ' Saved and transit lines take the product from the stored line, not from the
                ' request, for the VAT lookup.
                If Request("azione") & "" = "modificarigaintransito" Then
                    ProdottoControl = RigaInTransito.Prodotto
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    ProdottoControl = RigaFattura.Prodotto
                Else
                    ' A new line takes the posted product code. For group and untyped lines this
                    ' is the product picker's hidden value that App sends.
                    ProdottoControl = (Request("prodotto") & "").Trim
                End If

                ' A product line passes the code as product, a group line passes it as group, and
                ' any other type passes neither, giving the customer-level default.
                Select Case RicercaRigaPredefinita
                    Case TipoRigaCicloAttivo.Prodotto
                        If Not (ProdottoControl & "").Trim = "" Then
                            If Not (Request("chiavefattura") & "") = "" Then
                                AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaVendita.ClienteFatturazione, ProdottoControl & "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                            Else
                                AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), ProdottoControl, "", 0, CheckOmaggio, TipoCausale.Vendita)
                            End If
                        Else
                            If Not (Request("chiavefattura") & "") = "" Then
                                AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaVendita.ClienteFatturazione, "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                            Else
                                AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                            End If
                        End If
                    Case TipoRigaCicloAttivo.Gruppo
                        If Not (Request("chiavefattura") & "") = "" Then
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaVendita.ClienteFatturazione, "", ProdottoControl, 0, CheckOmaggio, TipoCausale.Vendita)
                        Else
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", ProdottoControl, 0, CheckOmaggio, TipoCausale.Vendita)
                        End If
                    Case Else
                        If Not (Request("chiavefattura") & "") = "" Then
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaVendita.ClienteFatturazione, "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                        Else
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                        End If
                End Select

            End If
            'Fine impostazione campi predefiniti
            '************************************

            Dim App As String = ""

            ' App is a query-string fragment that gets pasted inside a single-quoted JavaScript
            ' string in the onclick handlers. Parts known on the server are UrlEncoded here. Parts
            ' written as '+encodeURIComponent(...)+' close the literal so the browser reads the
            ' current field value at click time. Any new parameter must follow one of these two
            ' patterns, or it will break the quoting of every handler built from App.
            App = "app=" & System.Web.HttpUtility.UrlEncode(Request("app") & "")
            ' app, page and azione are known on the server and are sent back as they arrived.
            ' Every postback therefore returns to this window in the same mode, and azione keeps
            ' choosing the same branches above.
            App = App & "&page=" & System.Web.HttpUtility.UrlEncode(Request("page") & "")
            App = App & "&azione=" & System.Web.HttpUtility.UrlEncode(Request("azione") & "")
            ' chiaveriga ends up inside a quoted JavaScript literal, not a URL-encoded segment, so
            ' it goes through ValidateString before being embedded.
            App = App & "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaveriga"), MatchType.Contains) & "')+'"
            ' The job-order code is read from the TextCommessa picker, which is built near the end
            ' under the same GESTIONECOMMESSA test.
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa.Item("GESTIONECOMMESSA")) Then
                App = App & "&commessa='+encodeURIComponent($('" & Me.ClientID & "_TextCommessa_Hidden').value)+'"
            End If
            'Il prodotto deve essere sempre reperito perè il 
            'Sul change lo leggiamo dal ricerca prodotto visto che deve essere disabilitato
            'Mentre in tutti i casi sia a livello di inserimento che di modifica lo preleviamo da text prodotto
            'che è nascosto se la riga è predefinita
            'e visibile nel caso in cui sia libera
            If Request("azione") & "" = "inseriscirigalibera" Then
                ' New lines read the product according to their type. Group and untyped lines use
                ' the product picker's hidden code, and free-classification lines use the
                ' TextProdotto box; any other type sends no prodotto part at all.
                If (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.Gruppo OrElse (Request("tiporiga") & "").Trim = "" Then
                    App = App & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                ElseIf (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera Then
                    App = App & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                End If

            ElseIf Not (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.Gruppo Then
                ' Edits of any non-group line read the TextProdotto description box, which is
                ' built for every non-group line that is being edited.
                App = App & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
            Else
                ' A group line being edited has no editable product, so its stored code is written
                ' into App already URL-encoded on the server, and CalcolaContiCont keeps receiving
                ' it.
                If Request("azione") & "" = "modificarigaintransito" Then
                    App = App & "&prodotto=" & System.Web.HttpUtility.UrlEncode(RigaInTransito.Prodotto & "")
                Else
                    App = App & "&prodotto=" & System.Web.HttpUtility.UrlEncode(RigaFattura.Prodotto & "")
                End If
            End If
            ' The three account pickers are always rendered, even when display:none hides them, so
            ' these parts always find their _Hidden fields.
            App = App & "&contostandard='+ encodeURIComponent($('" & Me.ClientID & "_RicercaContoStandard_Hidden').value)+'"
            App = App & "&centrodicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCentroDiCosto_Hidden').value)+'"
            App = App & "&vocedicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaVoceDiCosto_Hidden').value)+'"
            ' Price and discount boxes are sent as raw text. The server reads them with CDec, so
            ' the decimal separator the user types has to suit the server culture.
            App = App & "&prezzo='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaPrezzo').value)+'"
            App = App & "&sconto1='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto1').value)+'"
            App = App & "&sconto2='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto2').value)+'"
            App = App & "&sconto3='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto3').value)+'"
            App = App & "&sconto4='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto4').value)+'"
            App = App & "&sconto5='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto5').value)+'"
            App = App & "&sconto6='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto6').value)+'"
            App = App & "&sconto7='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto7').value)+'"
            App = App & "&sconto8='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto8').value)+'"
            App = App & "&sconto9='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto9').value)+'"
            App = App & "&scontonc='+encodeURIComponent($('" & Me.ClientID & "_TextModificaScontoNC').value)+'"
            ' checked is added without encodeURIComponent because it is always true or false, the
            ' two words Boolean.Parse reads for checkomaggio on the server.
            App = App & "&checkomaggio='+$('" & Me.ClientID & "_CheckOmaggio').checked+'"
            ' The VAT code comes from the RicercaIva picker's hidden field. On a non-recalculation
            ' postback it outranks the stored code.
            App = App & "&iva='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIva_Hidden').value)+'"

            ' Commission parts are appended under the same VISUALIZZAPROVVIGIONI and per-kind
            ' flags that create the matching pickers and boxes, so App names only elements that
            ' are on the page.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZAPROVVIGIONI")) Then
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONECAPOZONA")) Then
                    App = App & "&capozona='+encodeURIComponent($('" & Me.ClientID & "_RicercaCapozona_Hidden').value)+'"
                    App = App & "&provvigionecapozona='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneCapozona').value)+'"
                End If
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONEAGENTE")) Then
                    App = App & "&agente='+encodeURIComponent($('" & Me.ClientID & "_RicercaAgente_Hidden').value)+'"
                    App = App & "&provvigioneagente='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneAgente').value)+'"
                End If
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONENEGOZIO")) Then
                    App = App & "&negozio='+encodeURIComponent($('" & Me.ClientID & "_RicercaNegozio_Hidden').value)+'"
                    App = App & "&provvigionenegozio='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneNegozio').value)+'"
                End If
            End If
            ' References come from TextRiferimenti, the id used in this window. The descriptive
            ' window uses TextModificaRiferimenti instead.
            App = App & "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextRiferimenti').value)+'"
            ' The date is sent as a year padded to four digits, then month and day padded to two
            ' each, giving the eight-digit form checked by IsDate above.
            App = App & "&datariferimenti='+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Giorno').value, 2)+'"
            ' The note and its report flag are added only for inseriscirigalibera, the one action
            ' for which the note row is rendered.
            If (Request("azione") & "").Trim = "inseriscirigalibera" Then
                ' The note is encoded twice, with encodeURIComponent and then escape. ASP.NET
                ' removes one layer when reading the request, and the UrlDecode where the note box
                ' is filled removes the other.
                App = App & "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
                ' The checked state passes through encodeURIComponent and arrives as the text true
                ' or false, which Boolean.Parse reads.
                App = App & "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
            End If
            If Request("azione") & "" = "modificarigaintransito" Then
                'sto modificando una linea in transito e quindi devo impostare le note aggiuntive e dell'articolo
                GeneraUrl(App, True, True, False)
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                GeneraUrl(App, True, False, True)
            Else
                GeneraUrl(App, True, False, True)
            End If


            ' The outer table has one row with two cells: the left one (75%) holds the line
            ' information and the right one (18%) holds the values column.
            Dim Table As New Table
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 2
            Table.CellSpacing = 0

            Dim TableRow As New TableRow
            'Tabella contatore
            Dim TableCell As New TableCell
            TableCell.Width = Unit.Percentage(75)
            TableCell.VerticalAlign = VerticalAlign.Top

            ' TableInfoContatore is the left-column stack. Each section below is added to it as a
            ' row of its own.
            Dim TableInfoContatore As New Table
            TableInfoContatore.CellPadding = 0
            TableInfoContatore.CellSpacing = 0
            TableInfoContatore.Width = Unit.Percentage(100)
            '**************************************

            Dim RowInfoTestata As New TableRow
            RowInfoTestata.CssClass = "HeaderRow"
            Dim CellInfoTestata As New TableCell
            ' The caption spans two columns, while each section row below uses a single cell.
            CellInfoTestata.ColumnSpan = 2
            If Language.ContainsKey("inforiga") Then
                CellInfoTestata.Text = Language.Item("inforiga")
            Else
                CellInfoTestata.Text = "inforiga"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            '**************************************
            'Tabella prodotto

            RowInfoTestata = New TableRow
            ' The product section cell takes 65% of its row and holds a nested table with the
            ' product row and the VAT row.
            CellInfoTestata = New TableCell
            CellInfoTestata.Width = Unit.Percentage(65)
            CellInfoTestata.VerticalAlign = VerticalAlign.Top

            Dim TableInfoProdotto As New Table
            TableInfoProdotto.CellPadding = 0
            TableInfoProdotto.CellSpacing = 0
            TableInfoProdotto.Width = Unit.Percentage(100)
            '**************************************
            Dim RowProdotto As New TableRow
            Dim CellProdotto As New TableCell
            CellProdotto.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("prodotto") Then
                CellProdotto.Text = Language.Item("prodotto")
            Else
                CellProdotto.Text = "prodotto"
            End If
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            ' Group lines show product and description as fixed text. All other types get the
            ' TextProdotto box that App reads on postback.
            If Request("azione") & "" = "modificarigaintransito" Then
                ' For a group line, code and description are placed as fixed text in the cell next
                ' to the caption. No TextProdotto box is built, so App sends the stored code
                ' instead.
                If RigaInTransito.TipoRiga = TipoRigaCicloAttivo.Gruppo Then
                    CellProdotto.Text &= RigaInTransito.Prodotto & " - " & RigaInTransito.DescrizioneProdotto
                Else
                    ' Other transit lines get the editable description box, filled with the stored
                    ' description. Its id TextProdotto is what App reads.
                    Dim TextProdottoLibero As New TextBox
                    With TextProdottoLibero
                        .Width = Unit.Percentage(98)
                        .MaxLength = 255
                        .CssClass = "InputRed"
                        .ID = "TextProdotto"
                        .Text = RigaInTransito.DescrizioneProdotto
                        CellProdotto.Controls.Add(TextProdottoLibero)
                    End With

                End If
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Gruppo Then
                    CellProdotto.Text &= RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto
                Else
                    Dim TextProdottoLibero As New TextBox
                    With TextProdottoLibero
                        .Width = Unit.Percentage(98)
                        .MaxLength = 255
                        .CssClass = "InputRed"
                        .ID = "TextProdotto"
                        .Text = RigaFattura.DescrizioneProdotto
                        CellProdotto.Controls.Add(TextProdottoLibero)
                    End With
                End If
            Else
                ' A new line's control depends on the posted tiporiga: group or unspecified gets
                ' the product picker, and anything else gets a free description box.
                If (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.Gruppo OrElse (Request("tiporiga") & "").Trim = "" Then
                    ' Only new group or untyped lines get the product picker. Its change disables
                    ' the window keys while the request runs, then reloads the window with
                    ' accounts and VAT recomputed.
                    Dim RicercaProdotto As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaProdotto", "an_vocidispesa", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                    ' The picker searches an_vocidispesa and opens its search window 1200 wide and
                    ' 500 high, with the suggestion list capped by NumeroRigheAutocompletamento.
                    With RicercaProdotto
                        .Width = Unit.Percentage(98)
                        .HighLight = True
                        .HeightWindow = 500
                        .WidthWindow = 1200
                        .LimiteDiRigheContainerOpzioni = Me.NumeroRigheAutocompletamento

                        ' A posted product is put back into the picker, so the choice survives the
                        ' recalculation postback that picking it triggers.
                        If Not (Request("prodotto") & "").Trim = "" Then
                            .Value = Request("prodotto")
                        End If
                        ' container2 is JavaScriptStringEncoded because it is placed inside a
                        ' quoted JavaScript argument.
                        .OnChangeValue = "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & App & "&ricalcolaconticont=true&ricalcolaiva=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');"
                    End With

                    CellProdotto.Controls.Add(RicercaProdotto)
                Else
                    Dim TextProdottoLibero As New TextBox
                    With TextProdottoLibero
                        .Width = Unit.Percentage(98)
                        .MaxLength = 255
                        .CssClass = "InputRed"
                        .ID = "TextProdotto"
                        ' A free line keeps its typed description across postbacks through the
                        ' posted prodotto value.
                        If Not (Request("prodotto") & "").Trim = "" Then
                            .Text = Request("prodotto")
                        End If
                        CellProdotto.Controls.Add(TextProdottoLibero)
                    End With
                End If
            End If

            RowProdotto.Cells.Add(CellProdotto)
            'Omaggio
            CellProdotto = New TableCell
            ' The omaggio checkbox sits in a right-aligned cell after the product, and its caption
            ' goes in the next cell.
            CellProdotto.HorizontalAlign = HorizontalAlign.Right

            Dim CheckOmaggioHtml As New HtmlInputCheckBox
            CheckOmaggioHtml.ID = "CheckOmaggio"
            ' The box is ticked from CheckOmaggio, so after a postback it shows the posted state
            ' rather than the stored flag.
            CheckOmaggioHtml.Checked = CheckOmaggio
            ' The omaggio click also recomputes accounts and VAT, because both calculations take
            ' CheckOmaggio.
            Dim UrlStringCheck As String = App & "&ricalcolaiva=true&ricalcolaconticont=true"
            CheckOmaggioHtml.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & UrlStringCheck & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
            CellProdotto.Controls.Add(CheckOmaggioHtml)

            RowProdotto.Cells.Add(CellProdotto)

            CellProdotto = New TableCell

            If Language.ContainsKey("omaggio") Then
                CellProdotto.Text &= Language.Item("omaggio")
            Else
                CellProdotto.Text &= "omaggio"
            End If

            RowProdotto.Cells.Add(CellProdotto)
            TableInfoProdotto.Rows.Add(RowProdotto)

            '**************************************
            'Codice iva

            RowProdotto = New TableRow
            ' The VAT row uses the same 10% caption width as the other rows.
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(10)
            CellProdotto.Attributes.Add("Style", "padding-left:5px")

            If Language.ContainsKey("iva") Then
                CellProdotto.Text = Language.Item("iva")
            Else
                CellProdotto.Text = "iva"
            End If

            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(70)
            ' The VAT picker searches an_assogiva, shows DESCRIZIONE beside the code and sorts by
            ' it. One typed character starts the suggestions.
            Dim RicercaIva As New PopUpRicerca.PopupRicerca(Login, "RicercaIva", "an_assogiva", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            With RicercaIva
                .LimiteDiRigheContainerOpzioni = Me.NumeroRigheAutocompletamento
                .Width = Unit.Percentage(25)
                .NumeroMinimoCaratteriXAutocompletamentoValue = 1
                .DescriptionField = "DESCRIZIONE"
                ' Only VAT codes of the current company with an empty STATO are offered.
                .Filter = "DITTA='" & Me.Login.Azienda & "' AND STATO =''"
                .orderBy = "DESCRIZIONE"
                .HighLight = True
                ' VAT code precedence: a posted code wins unless a recalculation was requested. On
                ' recalculation, the assignment computed above is used. Otherwise the stored code
                ' is used for edits, and a fresh lookup is made for new lines.
                If Not (Request("iva") & "").Trim = "" AndAlso Not (Request("ricalcolaiva") & "").Trim = "true" Then
                    .Value = Request("iva")
                Else
                    If Not (Request("ricalcolaiva") & "").Trim = "true" Then
                        ' Edits without a recalculation show the stored CodiceIva, exactly as
                        ' saved.
                        If Request("azione") & "" = "modificarigaintransito" Then
                            .Value = RigaInTransito.CodiceIva
                        ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                            .Value = RigaFattura.CodiceIva
                        ElseIf Request("azione") & "" = "inseriscirigalibera" Then
                            ' ProdottoControl here is a fresh local variable. Only a group line
                            ' passes the posted product as the group argument; any other type is
                            ' looked up with no group.
                            Dim ProdottoControl As String = ""
                            If (Request("tiporiga") & "").Trim = TipoRigaCicloAttivo.Gruppo Then
                                ProdottoControl = (Request("prodotto") & "").Trim
                            End If
                            ' New free lines pass the header EsenzioneIva, while the recalculation
                            ' lookup above always passes 0.
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaAssociata.ClienteFatturazione, "", ProdottoControl, TestataFatturaAssociata.EsenzioneIva, CheckOmaggio, TipoCausale.Vendita)
                            .Value = AssoggettamentoFiscaleRiga.Codice
                        Else
                            ' Without a known action the lookup runs with no customer, product or
                            ' group, giving the fallback assignment for the omaggio flag alone.
                            AssoggettamentoFiscaleRiga = FunzioniListini.RecuperaAssoggettamentoIva(DBData, "", "", "", 0, CheckOmaggio, TipoCausale.Vendita)
                            .Value = AssoggettamentoFiscaleRiga.Codice
                        End If
                    Else
                        ' On a recalculation, the code is the Codice of the lookup made before App
                        ' was built, whichever customer and product branch that lookup took.
                        .Value = AssoggettamentoFiscaleRiga.Codice
                    End If


                End If
            End With
            CellProdotto.Controls.Add(RicercaIva)


            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            CellProdotto.VerticalAlign = VerticalAlign.Bottom

            ' This cell and the next one are empty and bottom-aligned; at 5% and 15% they pad the
            ' VAT row.
            CellProdotto.Width = Unit.Percentage(5)

            RowProdotto.Cells.Add(CellProdotto)
            '**************************************
            'Codice iva descrizione

            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(15)
            CellProdotto.VerticalAlign = VerticalAlign.Bottom

            RowProdotto.Cells.Add(CellProdotto)


            TableInfoProdotto.Rows.Add(RowProdotto)

            CellInfoTestata.Controls.Add(TableInfoProdotto)

            RowInfoTestata.Cells.Add(CellInfoTestata)

            ' The product section row joins the left stack. RowInfoTestata and CellInfoTestata are
            ' then reset for the accounts section.
            TableInfoContatore.Rows.Add(RowInfoTestata)
            '*******************************************

            'Fine tabella prodotto 
            '**************************************

            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell


            '**************************************
            'Tabella conti/centro/voce di costo

            TableInfoProdotto = New Table
            ' The accounts section reuses TableInfoProdotto for a new nested table with two rows:
            ' the account first, then cost centre and cost item.
            TableInfoProdotto.CellPadding = 0
            TableInfoProdotto.CellSpacing = 0
            TableInfoProdotto.Width = Unit.Percentage(100)
            '**************************************
            RowProdotto = New TableRow
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(10)
            ' The empty Then branch means the label cell is shown only when ABILITACONTOSTANDARD
            ' is true. The label cell is removed with Visible = False. The picker cell below is
            ' only hidden with display:none, so its _RicercaContoStandard_Hidden field is still
            ' rendered and App can read it on every postback.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri.Item("ABILITACONTOSTANDARD")) Then
            Else
                CellProdotto.Visible = False
            End If
            CellProdotto.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("contostandard") Then
                CellProdotto.ToolTip = Language.Item("contostandard")
            Else
                CellProdotto.ToolTip = "contostandard"
            End If
            ' The cell shows the short contostd caption and uses the longer contostandard caption
            ' as its tooltip. The cost-centre caption works the same way with cdicosto and
            ' centrodicosto.
            If Language.ContainsKey("contostd") Then
                CellProdotto.Text = Language.Item("contostd")
            Else
                CellProdotto.Text = "contostd"
            End If
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri.Item("ABILITACONTOSTANDARD")) Then
            Else
                CellProdotto.Attributes.Add("style", "display:none;")
            End If
            ' The picker cell spans three columns, so the account picker and its button fill the
            ' width of the cost-centre and cost-item row below.
            CellProdotto.ColumnSpan = 3
            ' The account picker normally searches an_contige. It switches to vl_conti_coge when
            ' the user asks for all accounts (the button below sends ricalcolatabellaconto=true),
            ' or when the current ContoCodice is not found in an_contige, so a code outside that
            ' table can still be shown.
            Dim NomeTabella As String = "an_contige"
            If Not (Request("ricalcolatabellaconto") & "").Trim = "" AndAlso (Request("ricalcolatabellaconto") & "").Trim = "true" Then
                NomeTabella = "vl_conti_coge"
            Else
                If Not (ContoCodice & "").Trim = "" Then
                    ' An empty result from the lookup means ContoCodice is not a row of
                    ' an_contige.
                    Dim Conto As String = Utility.GetCodeValue(DBData, "an_contige", (ContoCodice & "").Trim, "CODICE", "CODICE", True, Nothing, "", -1) & ""
                    If (Conto & "").Trim = "" Then
                        NomeTabella = "vl_conti_coge"
                    End If
                End If
            End If


            Dim RicercaContoStandard As New PopUpRicerca.PopupRicerca(Login, "RicercaContoStandard", NomeTabella, Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            With RicercaContoStandard
                ' The picker uses CODICE as its code field and DESCRIZIONE as its description,
                ' like the cost-centre and cost-item pickers.
                .ClassiAggiuntive = "left"
                .CodeField = "CODICE"
                .DescriptionField = "DESCRIZIONE"
                .Width = Unit.Percentage(90)
                ' An empty ContoCodice leaves the picker blank instead of setting an empty value
                ' on it.
                If Not (ContoCodice & "").Trim = "" Then
                    .Value = ContoCodice
                End If

            End With
            CellProdotto.Controls.Add(RicercaContoStandard)

            ButtonReset = New HtmlInputButton
            ' The button uses the ButtonRefresh class and the visualizzatutticonti caption as its
            ' tooltip. It sits in the same cell as the account picker, so it is hidden together
            ' with the picker.
            ButtonReset.Attributes.Add("class", "ButtonRefresh")
            If Language.ContainsKey("visualizzatutticonti") Then
                ButtonReset.Attributes.Add("title", Language.Item("visualizzatutticonti"))
            Else
                ButtonReset.Attributes.Add("title", "visualizzatutticonti")
            End If
            ' Reloads the window with ricalcolatabellaconto=true, so the account picker switches
            ' to vl_conti_coge.
            ButtonReset.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & App & "&ricalcolatabellaconto=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
            CellProdotto.Controls.Add(ButtonReset)


            RowProdotto.Cells.Add(CellProdotto)

            TableInfoProdotto.Rows.Add(RowProdotto)

            RowProdotto = New TableRow
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(10)
            CellProdotto.Attributes.Add("Style", "padding-left:5px")
            ' With ABILITAVOCE_CENTRODICOSTO off, both caption cells of this row are dropped with
            ' Visible = False and both picker cells are hidden with display:none.
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellProdotto.Visible = False
            End If
            If Language.ContainsKey("centrodicosto") Then
                CellProdotto.ToolTip = Language.Item("centrodicosto")
            Else
                CellProdotto.ToolTip = "centrodicosto"
            End If
            If Language.ContainsKey("cdicosto") Then
                CellProdotto.Text = Language.Item("cdicosto")
            Else
                CellProdotto.Text = "cdicosto"
            End If
            CellProdotto.VerticalAlign = VerticalAlign.Bottom
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                ' The cost-centre picker is hidden with display:none rather than Visible = False,
                ' so _RicercaCentroDiCosto_Hidden still exists for App to read.
                CellProdotto.Attributes.Add("style", "display:none")
            End If
            CellProdotto.Width = Unit.Percentage(40)
            ' The cost-centre picker searches an_coan_ccost. Its id RicercaCentroDiCosto matches
            ' the centrodicosto part of App.
            Dim RicercaCentroDiCosto As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCentroDiCosto", "an_coan_ccost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)

            With RicercaCentroDiCosto
                .CodeField = "CODICE"
                .DescriptionField = "DESCRIZIONE"

                .Width = Unit.Percentage(90)
                If Not (CentroDiCostoCodice & "").Trim = "" Then
                    .Value = CentroDiCostoCodice
                End If
            End With
            CellProdotto.Controls.Add(RicercaCentroDiCosto)
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(20)
            If Language.ContainsKey("vocedicosto") Then
                CellProdotto.Text = Language.Item("vocedicosto")
            Else
                CellProdotto.Text = "vocedicosto"
            End If
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellProdotto.Visible = False
            End If
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell

            CellProdotto.Width = Unit.Percentage(30)
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                ' The cost-item picker is hidden with display:none for the same reason: App reads
                ' _RicercaVoceDiCosto_Hidden on every postback.
                CellProdotto.Attributes.Add("style", "display:none")
            End If
            ' The cost-item picker searches an_coan_vcost with FiltraDitta set to False. Its id
            ' RicercaVoceDiCosto matches the vocedicosto part of App.
            Dim RicercaVoceCentroDiCosto As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaVoceDiCosto", "an_coan_vcost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)

            With RicercaVoceCentroDiCosto
                .CodeField = "CODICE"
                .DescriptionField = "DESCRIZIONE"
                .Width = Unit.Percentage(90)
                .FiltraDitta = False
                If Not (VoceCodice & "").Trim = "" Then
                    .Value = VoceCodice
                End If
            End With

            CellProdotto.Controls.Add(RicercaVoceCentroDiCosto)
            RowProdotto.Cells.Add(CellProdotto)
            TableInfoProdotto.Rows.Add(RowProdotto)
            ' The accounts table goes into the left stack as its own row.
            CellInfoTestata.Controls.Add(TableInfoProdotto)
            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)
            '**************************************
            'Tabella Gestione note
            Dim NotaRiga As New Nota
            ' A Chiave of -1 marks "no note". Only the first note of the line is used.
            NotaRiga.Chiave = -1
            If Request("azione") & "" = "modificarigaintransito" Then
                If RigaInTransito.ListaNote.Count > 0 Then
                    For Each Nota As Nota In RigaInTransito.ListaNote
                        NotaRiga = Nota
                        Exit For
                    Next
                End If

            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                If RigaFattura.ListaNote.Count > 0 Then
                    For Each Nota As Nota In RigaFattura.ListaNote
                        NotaRiga = Nota
                        Exit For
                    Next
                End If
            End If

            ' The note box and its "report on invoice" checkbox exist only when inserting a free
            ' line, matching the nota parameters App sends only in that mode.
            If (Request("azione") & "").Trim = "inseriscirigalibera" Then
                RowInfoTestata = New TableRow
                CellInfoTestata = New TableCell

                TableInfoProdotto = New Table
                TableInfoProdotto.CellPadding = 0
                TableInfoProdotto.CellSpacing = 0
                TableInfoProdotto.Width = Unit.Percentage(100)

                RowProdotto = New TableRow
                CellProdotto = New TableCell
                CellProdotto.Width = Unit.Percentage(10)
                CellProdotto.Attributes.Add("Style", "padding-left:5px")
                CellProdotto.VerticalAlign = VerticalAlign.Top
                If Language.ContainsKey("nota") Then
                    CellProdotto.Text = Language.Item("nota")
                Else
                    CellProdotto.Text = "nota"
                End If
                RowProdotto.Cells.Add(CellProdotto)

                CellProdotto = New TableCell
                CellProdotto.Width = Unit.Percentage(70)
                CellProdotto.VerticalAlign = VerticalAlign.Top
                Dim TextNota As New TextBox
                ' The id TextModificaNota matches the nota part of App and the element tested by
                ' the onkeyup script below.
                TextNota.ID = "TextModificaNota"
                TextNota.MaxLength = 8000
                TextNota.CssClass = "InputWhite"
                TextNota.Width = Unit.Percentage(98)
                TextNota.TextMode = TextBoxMode.MultiLine
                TextNota.Rows = 3
                Utility.AssegnaAttributiTextNota(TextNota)
                If Not (Request("nota") & "").Trim = "" Then
                    TextNota.Text = System.Web.HttpUtility.UrlDecode(Request("nota"))
                Else
                    ' Otherwise the stored first note fills the box, but only when its Chiave is
                    ' above 0.
                    If NotaRiga.Chiave > 0 Then
                        TextNota.Text = NotaRiga.Nota
                    End If
                End If

                ' Ticks the "report on invoice" box while the note has text and clears it when the
                ' note is emptied.
                TextNota.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                CellProdotto.Controls.Add(TextNota)
                RowProdotto.Cells.Add(CellProdotto)
                CellProdotto = New TableCell
                CellProdotto.Width = Unit.Percentage(20)
                CellProdotto.VerticalAlign = VerticalAlign.Top

                RiportaNotaSuFattura = New Label
                RiportaNotaSuFattura.Text = " "

                If Language.ContainsKey("riportasufattura") Then
                    RiportaNotaSuFattura.Text &= Language.Item("riportasufattura")
                Else
                    RiportaNotaSuFattura.Text &= "riportasufattura"
                End If
                RiportaNotaSuFattura.Text &= " "
                CellProdotto.Controls.Add(RiportaNotaSuFattura)
                Dim RiportaNotaSuBuonoConsegna As New HtmlInputCheckBox
                ' The id CheckModificaRiportaNotaSuFattura is the element App reads and the note's
                ' onkeyup script ticks.
                RiportaNotaSuBuonoConsegna.ID = "CheckModificaRiportaNotaSuFattura"
                If Not (Request("riportanotasufattura") & "").Trim = "" Then
                    ' A posted flag wins; App sends it as the text true or false.
                    RiportaNotaSuBuonoConsegna.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If NotaRiga.Chiave > 0 Then
                        ' The stored note keeps the flag as text in CampiCodice; Boolean.Parse
                        ' needs "true" or "false" there.
                        RiportaNotaSuBuonoConsegna.Checked = Boolean.Parse(NotaRiga.CampiCodice.Item("RIPORTASUFATTURA"))
                    End If
                End If
                CellProdotto.Controls.Add(RiportaNotaSuBuonoConsegna)
                RowProdotto.Cells.Add(CellProdotto)
                TableInfoProdotto.Rows.Add(RowProdotto)
                CellInfoTestata.Controls.Add(TableInfoProdotto)
                RowInfoTestata.Cells.Add(CellInfoTestata)
                TableInfoContatore.Rows.Add(RowInfoTestata)
            End If

            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell

            TableInfoProdotto = New Table
            TableInfoProdotto.CellPadding = 0
            TableInfoProdotto.CellSpacing = 0
            TableInfoProdotto.Width = Unit.Percentage(100)

            RowProdotto = New TableRow
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(10)
            CellProdotto.Attributes.Add("Style", "padding-left:5px")
            CellProdotto.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("riferimenti") Then
                CellProdotto.Text = Language.Item("riferimenti")
            Else
                CellProdotto.Text = "riferimenti"
            End If
            RowProdotto.Cells.Add(CellProdotto)

            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(70)
            Dim TextRiferimenti As New TextBox
            ' The id TextRiferimenti is what the riferimenti part of App reads.
            TextRiferimenti.ID = "TextRiferimenti"
            TextRiferimenti.CssClass = "InputWhite"
            TextRiferimenti.Width = Unit.Percentage(98)
            TextRiferimenti.TextMode = TextBoxMode.MultiLine
            TextRiferimenti.Rows = 2
            ' MaxLength 255 applies to what the browser lets the user type. Stored references go
            ' through ValidateString with MatchType.Text before they are displayed.
            TextRiferimenti.MaxLength = 255
            ' References precedence: posted value, then the transit line, then the saved line.
            If Not (Request("riferimenti") & "").Trim = "" Then
                TextRiferimenti.Text = Request("riferimenti")

            ElseIf RigaInTransito.Chiave > 0 Then
                ' Unlike most fields, references and the date choose their source by which line
                ' has a Chiave above 0, not by azione.
                TextRiferimenti.Text = Utility.ValidateString(RigaInTransito.Riferimenti, MatchType.Text)
            ElseIf RigaFattura.Chiave > 0 Then
                TextRiferimenti.Text = Utility.ValidateString(RigaFattura.Riferimenti, MatchType.Text)
            End If
            ' A prefilled references box is taken out of the tab order, so tabbing skips data that
            ' is already there.
            If Not (TextRiferimenti.Text & "").Trim = "" Then
                TextRiferimenti.TabIndex = -1
            End If
            CellProdotto.Controls.Add(TextRiferimenti)
            RowProdotto.Cells.Add(CellProdotto)
            CellProdotto = New TableCell
            CellProdotto.Width = Unit.Percentage(20)
            CellProdotto.VerticalAlign = VerticalAlign.Top

            ' The id SelDataRiferimenti is the prefix of the _Anno, _Mese and _Giorno selects that
            ' App reads.
            Dim SelezionaDatariferimenti As New SelezionaData.SelezionaData(Me.Login, "SelDataRiferimenti", Me.ClientID & "_Container5", False)
            SelezionaDatariferimenti.Width = Unit.Percentage(90)

            ' Date precedence: posted value, then the transit line, then the saved line. Each is
            ' accepted only if it passes IsDate.
            If Utility.IsDate(Request("datariferimenti") & "") Then
                SelezionaDatariferimenti.Parse(Request("datariferimenti"))
            ElseIf RigaInTransito.Chiave > 0 AndAlso Utility.IsDate(RigaInTransito.DataRiferimenti) Then
                ' A stored date is used only when IsDate accepts it. Otherwise the picker starts
                ' empty and stays in the tab order.
                SelezionaDatariferimenti.Parse(RigaInTransito.DataRiferimenti)
            ElseIf RigaFattura.Chiave > 0 AndAlso Utility.IsDate(RigaFattura.DataRiferimenti) Then
                SelezionaDatariferimenti.Parse(RigaFattura.DataRiferimenti)
            End If
            ' A Year above 0 means a date was parsed; the picker then leaves the tab order.
            If SelezionaDatariferimenti.Year > 0 Then
                SelezionaDatariferimenti.TabIndex = -1
            End If

            CellProdotto.Controls.Add(SelezionaDatariferimenti)


            RowProdotto.Cells.Add(CellProdotto)

            TableInfoProdotto.Rows.Add(RowProdotto)
            CellInfoTestata.Controls.Add(TableInfoProdotto)
            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)


            'Fine tabella Gestione note
            '**************************************


            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            ' This row is added to the left stack even when commissions are hidden; in that case
            ' it holds an empty padded cell.
            CellInfoTestata.Attributes.Add("style", "padding:5px")

            'Inizio tabella provvigioni
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZAPROVVIGIONI")) Then
                ' The commission table has a caption row spanning three columns, then one row for
                ' each enabled kind with caption (20%), picker (60%) and percentage box (20%).
                TableInfoProdotto = New Table
                TableInfoProdotto.Width = Unit.Percentage(100)
                TableInfoProdotto.CssClass = "CoolGridSmall"
                TableInfoProdotto.CellPadding = 0
                TableInfoProdotto.CellSpacing = 0

                RowProdotto = New TableRow
                RowProdotto.CssClass = "HeaderRow"
                CellProdotto = New TableCell
                CellProdotto.ColumnSpan = 3
                If Language.ContainsKey("provvigioni") Then
                    CellProdotto.Text = Language.Item("provvigioni")
                Else
                    CellProdotto.Text = "provvigioni"
                End If
                CellProdotto.CssClass = "CellaBordataInferiore"
                RowProdotto.Cells.Add(CellProdotto)
                TableInfoProdotto.Rows.Add(RowProdotto)

                If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONECAPOZONA")) Then
                    RowProdotto = New TableRow
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigionecapozona") Then
                        CellProdotto.Text = Language.Item("provvigionecapozona")
                    Else
                        CellProdotto.Text = "provvigionecapozona"
                    End If
                    RowProdotto.Cells.Add(CellProdotto)
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(60)
                    ' The regional-manager picker searches an_enti. Its id RicercaCapozona matches
                    ' the capozona part of App.
                    Dim RicercaCapozona As New PopUpRicerca.PopupRicerca(Login, "RicercaCapozona", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    With RicercaCapozona
                        .Width = Unit.Percentage(95)
                        ' Regional managers are picked from agents, the same as the agent picker.
                        .Filter = "TIPO='AGENTE'"
                        .DescriptionField = "RAGIONE"
                        If Not (CapoZonaProvv & "").Trim = "" Then
                            .Value = CapoZonaProvv
                        End If


                        ' Without GESTISCIPROVVIGIONI the commission pickers are disabled and the
                        ' percentage boxes are read-only, so commissions can only come from the
                        ' calculation.
                        If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                            .Enable = False
                        End If

                    End With
                    CellProdotto.Controls.Add(RicercaCapozona)
                    RowProdotto.Cells.Add(CellProdotto)
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    Dim TextProvvigione As New TextBox
                    ' The id TextProvvigioneCapozona matches provvigionecapozona in App, and
                    ' CheckTextBoxValue limits typing to decimals.
                    TextProvvigione.ID = "TextProvvigioneCapozona"
                    TextProvvigione.CssClass = "InputWhiteRight"
                    TextProvvigione.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextProvvigione.Width = Unit.Pixel(80)
                    ' Boxes are filled only for values above 0. With VISUALIZZASOLOAUTORIZZATI,
                    ' the regional manager's value is shown only to the user linked to that same
                    ' code. An empty box posts back empty, so edits fall back to the stored value
                    ' and new lines keep 0.
                    If ProvvigioneCapoZona > 0 Then
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI")) Then
                            If CapoZonaProvv = Login.ElementoCollegato Then
                                ' The percentage is rounded to NumeroDecimaliSconti, the same
                                ' precision as the discounts. For example, 3.456 with 2 decimals
                                ' shows 3.46.
                                TextProvvigione.Text = Math.Round(ProvvigioneCapoZona, NumeroDecimaliSconti)
                            End If
                        Else
                            TextProvvigione.Text = Math.Round(ProvvigioneCapoZona, NumeroDecimaliSconti)
                        End If
                    End If

                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                        ' A read-only box still holds the computed value, and App still posts it
                        ' back.
                        TextProvvigione.ReadOnly = True
                    End If
                    CellProdotto.Controls.Add(TextProvvigione)
                    Dim LabelPercentualeProvvigione As New Label
                    LabelPercentualeProvvigione.Text = " %"

                    CellProdotto.Controls.Add(LabelPercentualeProvvigione)

                    RowProdotto.Cells.Add(CellProdotto)
                    TableInfoProdotto.Rows.Add(RowProdotto)
                End If

                If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONEAGENTE")) Then
                    RowProdotto = New TableRow
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigioneagente") Then
                        CellProdotto.Text = Language.Item("provvigioneagente")
                    Else
                        CellProdotto.Text = "provvigioneagente"
                    End If
                    RowProdotto.Cells.Add(CellProdotto)
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(60)
                    ' The agent picker searches an_enti with the same TIPO='AGENTE' filter. Its id
                    ' matches the agente part of App.
                    Dim RicercaAgente As New PopUpRicerca.PopupRicerca(Login, "RicercaAgente", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    With RicercaAgente
                        .Width = Unit.Percentage(95)
                        .Filter = "TIPO='AGENTE'"
                        .DescriptionField = "RAGIONE"
                        If Not (AgenteProvv & "").Trim = "" Then
                            .Value = AgenteProvv
                        End If
                        If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                            .Enable = False
                        End If
                    End With
                    CellProdotto.Controls.Add(RicercaAgente)
                    RowProdotto.Cells.Add(CellProdotto)

                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    Dim TextProvvigione As New TextBox
                    TextProvvigione.ID = "TextProvvigioneAgente"
                    TextProvvigione.CssClass = "InputWhiteRight"
                    TextProvvigione.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextProvvigione.Width = Unit.Pixel(80)
                    If ProvvigioneAgente > 0 Then
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI")) Then
                            ' With VISUALIZZASOLOAUTORIZZATI the agent percentage is shown only
                            ' when the agent is the logged-in user's linked element.
                            If AgenteProvv = Login.ElementoCollegato Then
                                TextProvvigione.Text = Math.Round(ProvvigioneAgente, NumeroDecimaliSconti)
                            End If
                        Else
                            TextProvvigione.Text = Math.Round(ProvvigioneAgente, NumeroDecimaliSconti)
                        End If

                    End If
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                        TextProvvigione.ReadOnly = True
                    End If
                    CellProdotto.Controls.Add(TextProvvigione)
                    Dim LabelPercentualeProvvigione As New Label
                    LabelPercentualeProvvigione.Text = " %"

                    CellProdotto.Controls.Add(LabelPercentualeProvvigione)

                    RowProdotto.Cells.Add(CellProdotto)

                    TableInfoProdotto.Rows.Add(RowProdotto)
                End If

                If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONENEGOZIO")) Then
                    RowProdotto = New TableRow
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigionenegozio") Then
                        CellProdotto.Text = Language.Item("provvigionenegozio")
                    Else
                        CellProdotto.Text = "provvigionenegozio"
                    End If
                    RowProdotto.Cells.Add(CellProdotto)
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(60)
                    ' The shop picker searches an_enti. Its id RicercaNegozio matches the negozio
                    ' part of App.
                    Dim RicercaNegozio As New PopUpRicerca.PopupRicerca(Login, "RicercaNegozio", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    With RicercaNegozio
                        .Width = Unit.Percentage(95)
                        ' Shops are customers whose category is NEGOZIO or AZIENDA.
                        .Filter = "TIPO='CLIENTE' AND (CATEGORIAAPPARTENENZA='NEGOZIO' OR CATEGORIAAPPARTENENZA='AZIENDA')"
                        .DescriptionField = "RAGIONE"
                        If Not (NegozioCodiceProvv & "").Trim = "" Then
                            .Value = NegozioCodiceProvv
                        End If
                        If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                            .Enable = False
                        End If
                    End With
                    CellProdotto.Controls.Add(RicercaNegozio)
                    RowProdotto.Cells.Add(CellProdotto)

                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.Width = Unit.Percentage(20)
                    Dim TextProvvigione As New TextBox
                    ' The id TextProvvigioneNegozio matches provvigionenegozio in App.
                    TextProvvigione.ID = "TextProvvigioneNegozio"
                    TextProvvigione.CssClass = "InputWhiteRight"
                    TextProvvigione.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextProvvigione.Width = Unit.Pixel(80)
                    If ProvvigioneNegozio > 0 Then
                        ' With VISUALIZZASOLOAUTORIZZATI the shop percentage is never filled in.
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI")) Then
                        Else
                            TextProvvigione.Text = Math.Round(ProvvigioneNegozio, NumeroDecimaliSconti)
                        End If
                    End If
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) Then
                        TextProvvigione.ReadOnly = True
                    End If
                    CellProdotto.Controls.Add(TextProvvigione)
                    Dim LabelPercentualeProvvigione As New Label
                    LabelPercentualeProvvigione.Text = " %"

                    CellProdotto.Controls.Add(LabelPercentualeProvvigione)


                    RowProdotto.Cells.Add(CellProdotto)

                    TableInfoProdotto.Rows.Add(RowProdotto)
                End If

                ' The warning and recalculate-button row is built only when at least one of the
                ' three commission kinds is enabled. Otherwise SincronizzaSconti would have no
                ' elements to show.
                If (Not ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") OrElse Not Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONECAPOZONA"))) AndAlso _
                     (Not ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") OrElse Not Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONEAGENTE"))) AndAlso _
                         (Not ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") OrElse Not Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONENEGOZIO"))) Then
                Else

                    RowProdotto = New TableRow
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    CellProdotto.ColumnSpan = 2
                    Dim LabelProvvigioni As New Label
                    ' The label id LabelProvvigioni is the element that SincronizzaSconti reveals.
                    LabelProvvigioni.ID = "LabelProvvigioni"
                    LabelProvvigioni.CssClass = "RedCell"
                    If Language.ContainsKey("at_modlistinoricalprovvigioni") Then
                        LabelProvvigioni.Text = Language.Item("at_modlistinoricalprovvigioni")
                    Else
                        LabelProvvigioni.Text = "at_modlistinoricalprovvigioni"
                    End If
                    ' Both the label and the button start hidden; only the script in
                    ' SincronizzaSconti makes them visible.
                    LabelProvvigioni.Attributes.Add("style", "display:none")
                    CellProdotto.Controls.Add(LabelProvvigioni)
                    RowProdotto.Cells.Add(CellProdotto)
                    CellProdotto = New TableCell
                    CellProdotto.CssClass = "CellaBordataInferiore"
                    Dim ButtonProvvigioni As New HtmlInputButton
                    ' The button id ButtonProvvigioni is revealed by the same script, next to the
                    ' label.
                    ButtonProvvigioni.ID = "ButtonProvvigioni"
                    ButtonProvvigioni.Attributes.Add("class", "ButtonLoading")

                    If Language.ContainsKey("ricalcolaprovv") Then
                        ButtonProvvigioni.Attributes.Add("title", Language.Item("ricalcolaprovv"))
                    Else
                        ButtonProvvigioni.Attributes.Add("title", "ricalcolaprovv")
                    End If
                    ' Posts confermato=ricalcolaprov, which recomputes commissions and keeps the
                    ' accounts exactly as chosen.
                    ButtonProvvigioni.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & App & "&confermato=ricalcolaprov','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
                    ButtonProvvigioni.Attributes.Add("style", "display:none")
                    CellProdotto.Controls.Add(ButtonProvvigioni)


                    RowProdotto.Cells.Add(CellProdotto)

                    TableInfoProdotto.Rows.Add(RowProdotto)
                End If

                CellInfoTestata.Controls.Add(TableInfoProdotto)
            End If
            'Fine tabella provvigioni
            '**************************************
            RowInfoTestata.Cells.Add(CellInfoTestata)
            ' The commission row closes the left stack; the job-order row, if any, comes after it.
            TableInfoContatore.Rows.Add(RowInfoTestata)


            ' SincronizzaSconti is a script string attached to the onchange of the price box and
            ' of every discount box, ScontoNC included.
            Dim SincronizzaSconti As String
            ' CalcolaValoreRiga recomputes the line total on the client into CellPrezzoFinale
            ' whenever price or any discount changes, using NumeroDecimaliValori decimals.
            SincronizzaSconti = "CalcolaValoreRiga('" & Me.ClientID & "_TextModificaPrezzo','" & Me.ClientID & "_TextModificaSconto1','" & Me.ClientID & "_TextModificaSconto2','" & Me.ClientID & "_TextModificaSconto3','" & Me.ClientID & "_TextModificaSconto4','" & Me.ClientID & "_TextModificaSconto5','" & Me.ClientID & "_TextModificaSconto6','" & Me.ClientID & "_TextModificaSconto7','" & Me.ClientID & "_TextModificaSconto8','" & Me.ClientID & "_TextModificaSconto9','" & Me.ClientID & "_TextModificaScontoNC','" & Me.ClientID & "_CellPrezzoFinale'," & NumeroDecimaliValori & ",0,null,null,null);"
            ' For product lines with commissions visible, a price or discount change also reveals
            ' the warning label and the recalculate button. Commissions were worked out on the old
            ' values.
            If CDbl(Request("tiporiga")) = TipoRigaCicloAttivo.Prodotto Then
                ' The reveal is added only under VISUALIZZAPROVVIGIONI, the flag under which
                ' LabelProvvigioni and ButtonProvvigioni are built.
                If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZAPROVVIGIONI")) Then
                    SincronizzaSconti &= "$('" & Me.ClientID & "_LabelProvvigioni').style.display='';$('" & Me.ClientID & "_ButtonProvvigioni').style.display='';"
                    ' With BLOCCACONFERMASENONALLINEA the confirm button is also hidden after such
                    ' a change, so the user must run the ricalcolaprov postback first. That
                    ' postback rebuilds the window with the button visible again.
                    If ListaFunzioni.ContainsKey("BLOCCACONFERMASENONALLINEA") AndAlso Boolean.Parse(ListaFunzioni.Item("BLOCCACONFERMASENONALLINEA")) Then
                        SincronizzaSconti &= "$('" & Me.ClientID & "_ButtonConferma').style.display='none';"
                    End If
                End If
            End If

            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa.Item("GESTIONECOMMESSA")) Then
                ' The job-order row spans both columns and holds a caption, the picker and a 25%
                ' padding cell, the same layout as the descriptive window.
                RowInfoTestata = New TableRow
                CellInfoTestata = New TableCell
                CellInfoTestata.ColumnSpan = 2

                TableInfoProdotto = New Table
                RowProdotto = New TableRow
                CellProdotto = New TableCell
                CellProdotto.Width = Unit.Percentage(10)
                CellProdotto.Text = If(Language.ContainsKey("commessa"), Language.Item("commessa"), "commessa")
                RowProdotto.Cells.Add(CellProdotto)
                CellProdotto = New TableCell
                ' The picker id TextCommessa produces the _TextCommessa_Hidden field that App
                ' reads.
                Dim RicercaCommessa As New PopUpRicerca.PopupRicerca(Login, "TextCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ' Offers job orders still open (DATACHIUSURA 0) or closing on or after the invoice
                ' date.
                RicercaCommessa.Filter = "(DATACHIUSURA = 0 OR DATACHIUSURA >= " & TestataFatturaAssociata.DataFattura & ")"
                ' With FILTROCOMMESSAPERCLIENTE, only job orders with no customer or with the
                ' billing customer of this invoice are offered.
                If Login.ParametriAziendali.ContainsKey("FILTROCOMMESSAPERCLIENTE") AndAlso Boolean.Parse(Login.ParametriAziendali.Item("FILTROCOMMESSAPERCLIENTE")) Then
                    RicercaCommessa.Filter &= " AND (CODICEELEMENTO = '' OR CODICEELEMENTO = '" & TestataFatturaAssociata.ClienteFatturazione & "')"
                End If
                RicercaCommessa.Width = Unit.Percentage(99)
                ' A posted job order comes first, trimmed. Otherwise the stored one is used, here
                ' for dettaglioriga as well as for the two edit actions.
                If Not (Request("commessa") & "").Trim = "" Then
                    RicercaCommessa.Value = (Request("commessa") & "").Trim
                ElseIf RigaFattura.Commessa <> "" OrElse RigaInTransito.Commessa <> "" Then
                    If Request("azione") & "" = "modificarigaintransito" Then
                        RicercaCommessa.Value = RigaInTransito.Commessa
                    ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                        RicercaCommessa.Value = RigaFattura.Commessa
                    End If
                End If
                CellProdotto.Controls.Add(RicercaCommessa)
                RowProdotto.Cells.Add(CellProdotto)
                CellProdotto = New TableCell
                CellProdotto.Width = Unit.Percentage(25)
                RowProdotto.Cells.Add(CellProdotto)
                TableInfoProdotto.Rows.Add(RowProdotto)
                CellInfoTestata.Controls.Add(TableInfoProdotto)
                RowInfoTestata.Cells.Add(CellInfoTestata)
                TableInfoContatore.Rows.Add(RowInfoTestata)
            End If

            ' The finished left stack goes into the 75% cell of the outer row.
            TableCell.Controls.Add(TableInfoContatore)
            TableRow.Cells.Add(TableCell)
            'Fine tabella contatore
            '**************************************
            'Inizia la sezione valori
            TableCell = New TableCell
            ' The right column is a second table in CoolGridSmall style: a header row, the price,
            ' nine discount rows, the NC discount and the total.
            TableInfoContatore = New Table
            TableInfoContatore.CssClass = "CoolGridSmall"
            TableInfoContatore.CellPadding = 0
            TableInfoContatore.CellSpacing = 0
            TableInfoContatore.Width = Unit.Percentage(100)

            RowInfoTestata = New TableRow
            RowInfoTestata.CssClass = "HeaderRow"
            CellInfoTestata = New TableCell
            If Language.ContainsKey("valori") Then
                CellInfoTestata.Text &= Language.Item("valori")
            Else
                CellInfoTestata.Text &= "valori"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)
            CellInfoTestata = New TableCell
            If Language.ContainsKey("suriga") Then
                CellInfoTestata.Text &= Language.Item("suriga")
            Else
                CellInfoTestata.Text &= "suriga"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'prezzo unitario
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            CellInfoTestata.Width = Unit.Percentage(20)
            ' The price caption is the fixed text "Pr." rather than a Language key.
            CellInfoTestata.Text = "Pr."
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            CellInfoTestata.Width = Unit.Percentage(40)
            ' The currency label shows the stored line's Valuta for edits and stays empty for a
            ' new line.
            Dim LabelValutaPrezzoRiga As New Label
            LabelValutaPrezzoRiga.Width = Unit.Pixel(25)
            If Request("azione") & "" = "modificarigaintransito" Then
                LabelValutaPrezzoRiga.Text = RigaInTransito.Valuta
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                LabelValutaPrezzoRiga.Text = RigaFattura.Valuta
            End If
            CellInfoTestata.Controls.Add(LabelValutaPrezzoRiga)

            Dim TextPrezzo As New TextBox
            ' The id TextModificaPrezzo is read by App and is the first box passed to
            ' CalcolaValoreRiga.
            TextPrezzo.ID = "TextModificaPrezzo"
            TextPrezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' onchange runs SincronizzaSconti once the edited box loses focus. It refreshes the
            ' total and, for product lines with commissions visible, reveals the commission
            ' warning.
            TextPrezzo.Attributes.Add("onchange", SincronizzaSconti)
            TextPrezzo.CssClass = "InputRedRight"
            TextPrezzo.Width = Unit.Pixel(80)
            ' The price is always shown, even when 0, rounded to NumeroDecimaliValori.
            TextPrezzo.Text = Math.Round(Prezzo, NumeroDecimaliValori)


            ' For example, a Prezzo of 12.345 with NumeroDecimaliValori = 2 shows 12.34, because
            ' Math.Round on Decimal rounds half to even. The separator follows the current
            ' culture.
            CellInfoTestata.Controls.Add(TextPrezzo)


            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 1
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc1") Then
                CellInfoTestata.Text &= Language.Item("sc1")
            Else
                CellInfoTestata.Text &= "sc1"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            ' The percent label is 25 pixels wide, like the currency label in the price row, so
            ' the boxes line up.
            Dim LabelPercentuale As New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto1 As New TextBox
            ' The discount boxes are named TextModificaSconto1 to 9 plus TextModificaScontoNC. App
            ' sends each of them, and CalcolaValoreRiga receives them in that order.
            TextSconto1.ID = "TextModificaSconto1"
            TextSconto1.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto1.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto1.CssClass = "InputWhiteRight"
            TextSconto1.Width = Unit.Pixel(80)
            ' Zero discounts leave the box empty, so only applied discounts show; non-zero ones
            ' are rounded to NumeroDecimaliSconti.
            If Decimal.Parse(Sconto1) > 0 Then
                ' For example, a Sconto1 of 10.456 with NumeroDecimaliSconti = 2 shows 10.46,
                ' while 0 leaves the box blank; a blank box posts back empty and falls back to the
                ' stored value.
                TextSconto1.Text = Math.Round(Sconto1, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto1)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)


            'sconto 2
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc2") Then
                CellInfoTestata.Text &= Language.Item("sc2")
            Else
                CellInfoTestata.Text &= "sc2"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            ' Discounts 2 to 9 and NC repeat the first discount's layout, script hooks and display
            ' rule.
            Dim TextSconto2 As New TextBox
            TextSconto2.ID = "TextModificaSconto2"
            TextSconto2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto2.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto2.CssClass = "InputWhiteRight"
            TextSconto2.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto2) > 0 Then
                TextSconto2.Text = Math.Round(Sconto2, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto2)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 3
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc3") Then
                CellInfoTestata.Text &= Language.Item("sc3")
            Else
                CellInfoTestata.Text &= "sc3"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto3 As New TextBox
            TextSconto3.ID = "TextModificaSconto3"
            TextSconto3.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto3.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto3.CssClass = "InputWhiteRight"
            TextSconto3.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto3) > 0 Then
                TextSconto3.Text = Math.Round(Sconto3, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto3)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 4
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc4") Then
                CellInfoTestata.Text &= Language.Item("sc4")
            Else
                CellInfoTestata.Text &= "sc4"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto4 As New TextBox
            TextSconto4.ID = "TextModificaSconto4"
            TextSconto4.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto4.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto4.CssClass = "InputWhiteRight"
            TextSconto4.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto4) > 0 Then
                TextSconto4.Text = Math.Round(Sconto4, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto4)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 5
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc5") Then
                CellInfoTestata.Text &= Language.Item("sc5")
            Else
                CellInfoTestata.Text &= "sc5"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto5 As New TextBox
            TextSconto5.ID = "TextModificaSconto5"
            TextSconto5.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto5.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto5.CssClass = "InputWhiteRight"
            TextSconto5.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto5) > 0 Then
                TextSconto5.Text = Math.Round(Sconto5, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto5)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 6
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc6") Then
                CellInfoTestata.Text &= Language.Item("sc6")
            Else
                CellInfoTestata.Text &= "sc6"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto6 As New TextBox
            TextSconto6.ID = "TextModificaSconto6"
            TextSconto6.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto6.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto6.CssClass = "InputWhiteRight"
            TextSconto6.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto6) > 0 Then
                TextSconto6.Text = Math.Round(Sconto6, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto6)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'sconto 7
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc7") Then
                CellInfoTestata.Text &= Language.Item("sc7")
            Else
                CellInfoTestata.Text &= "sc7"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto7 As New TextBox
            TextSconto7.ID = "TextModificaSconto7"
            TextSconto7.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto7.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto7.CssClass = "InputWhiteRight"
            TextSconto7.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto7) > 0 Then
                TextSconto7.Text = Math.Round(Sconto7, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto7)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'Sconto 8
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc8") Then
                CellInfoTestata.Text &= Language.Item("sc8")
            Else
                CellInfoTestata.Text &= "sc8"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto8 As New TextBox
            TextSconto8.ID = "TextModificaSconto8"
            TextSconto8.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto8.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto8.CssClass = "InputWhiteRight"
            TextSconto8.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto8) > 0 Then
                TextSconto8.Text = Math.Round(Sconto8, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto8)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'Sconto 9
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc9") Then
                CellInfoTestata.Text &= Language.Item("sc9")
            Else
                CellInfoTestata.Text &= "sc9"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextSconto9 As New TextBox
            TextSconto9.ID = "TextModificaSconto9"
            TextSconto9.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextSconto9.Attributes.Add("onchange", SincronizzaSconti)
            TextSconto9.CssClass = "InputWhiteRight"
            TextSconto9.Width = Unit.Pixel(80)
            If Decimal.Parse(Sconto9) > 0 Then
                TextSconto9.Text = Math.Round(Sconto9, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextSconto9)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'Sconto NC
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            ' The NC discount caption has BlueCell added, which sets it apart from the nine list
            ' discounts.
            CellInfoTestata.CssClass = "CellaBordataInferiore BlueCell"
            If Language.ContainsKey("scnc") Then
                CellInfoTestata.Text &= Language.Item("scnc")
            Else
                CellInfoTestata.Text &= "scnc"
            End If
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            LabelPercentuale = New Label
            LabelPercentuale.Width = Unit.Pixel(25)
            LabelPercentuale.Text = " % "
            CellInfoTestata.Controls.Add(LabelPercentuale)

            Dim TextScontoNC As New TextBox
            TextScontoNC.ID = "TextModificaScontoNC"
            TextScontoNC.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextScontoNC.Attributes.Add("onchange", SincronizzaSconti)
            TextScontoNC.CssClass = "InputWhiteRight"
            TextScontoNC.Width = Unit.Pixel(80)
            If Decimal.Parse(ScontoNC) > 0 Then
                TextScontoNC.Text = Math.Round(ScontoNC, NumeroDecimaliSconti)
            End If
            CellInfoTestata.Controls.Add(TextScontoNC)

            RowInfoTestata.Cells.Add(CellInfoTestata)
            TableInfoContatore.Rows.Add(RowInfoTestata)

            'Totale importo Riga
            RowInfoTestata = New TableRow
            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            CellInfoTestata.Text = "Tot"
            RowInfoTestata.Cells.Add(CellInfoTestata)

            CellInfoTestata = New TableCell
            CellInfoTestata.CssClass = "CellaBordataInferiore"
            CellInfoTestata.HorizontalAlign = HorizontalAlign.Right
            ' CellPrezzoFinale is the last id passed to CalcolaValoreRiga, which writes the
            ' client-side total into it.
            CellInfoTestata.ID = "CellPrezzoFinale"

            ' PrezzoRiga comes from CalcolaPrezzoScontatoListino on the price and discounts 1 to 9
            ' only; ScontoNC does not enter it.
            CellInfoTestata.Text = 0
            ' Initial server-side total, later replaced by the client script. With
            ' NumeroDecimaliValori = 2, a PrezzoRiga of 1234.5 formats as "1,234.50" under an
            ' English culture.
            CellInfoTestata.Text = PrezzoRiga.ToString("N" & NumeroDecimaliValori)
            RowInfoTestata.Cells.Add(CellInfoTestata)

            TableInfoContatore.Rows.Add(RowInfoTestata)
            '******************************************
            TableCell.Controls.Add(TableInfoContatore)
            ' The right column takes 18% of the outer row.
            TableCell.Width = Unit.Percentage(18)
            TableRow.Cells.Add(TableCell)

            ' The single outer row is added before the optional confirm row.
            Table.Rows.Add(TableRow)
            ' The detail view never offers confirmation.
            If Not (Request("azione") & "").Trim = "dettaglioriga" Then
                Dim ModalitàRecord As ModalitaScheda
                ' RecordLock is a new lock object handed to ImpostaModalitaFattureVendita. Only
                ' the returned mode is used.
                Dim RecordLock As New TelnoVan.TelnoVan.RecordLock
                If Not (Request("chiavefattura") & "") = "" Then
                    ' For a saved invoice the confirm button appears only when
                    ' ImpostaModalitaFattureVendita returns Modifica for that invoice.
                    ModalitàRecord = FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), RecordLock, "")
                    If ModalitàRecord = ModalitaScheda.Modifica Then
                        ' The confirm row spans both outer columns and aligns the button to the
                        ' right.
                        TableRow = New TableRow
                        TableCell = New TableCell
                        TableCell.ColumnSpan = 2
                        TableCell.HorizontalAlign = HorizontalAlign.Right
                        Dim ButtonConferma As New HtmlInputButton
                        ButtonConferma.ID = "ButtonConferma"
                        ButtonConferma.Attributes.Add("class", "ButtonBlue")
                        ' ButtonConferma is also the element SincronizzaSconti hides under
                        ' BLOCCACONFERMASENONALLINEA, until a ricalcolaprov postback rebuilds the
                        ' window.
                        ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & App & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            ButtonConferma.Value = Language.Item("conferma")
                        Else
                            ButtonConferma.Value = "conferma"
                        End If
                        TableCell.Controls.Add(ButtonConferma)
                        TableRow.Cells.Add(TableCell)
                        Table.Rows.Add(TableRow)
                    End If

                Else
                    ModalitàRecord = FunzioniFattureVendita.ImpostaModalitaFattureVendita(0, RecordLock, "")
                    ' Without an invoice key only transit lines get a confirm button; a new line
                    ' posted without chiavefattura gets none.
                    If Request("azione") & "" = "modificarigaintransito" Then
                        ' The transit-line button is built like the saved-invoice one and posts
                        ' App with confermato=true.
                        TableRow = New TableRow
                        TableCell = New TableCell
                        TableCell.ColumnSpan = 2
                        TableCell.HorizontalAlign = HorizontalAlign.Right
                        Dim ButtonConferma As New HtmlInputButton
                        ButtonConferma.ID = "ButtonConferma"
                        ButtonConferma.Attributes.Add("class", "ButtonBlue")
                        ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & App & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            ButtonConferma.Value = Language.Item("conferma")
                        Else
                            ButtonConferma.Value = "conferma"
                        End If
                        TableCell.Controls.Add(ButtonConferma)
                        TableRow.Cells.Add(TableCell)
                        Table.Rows.Add(TableRow)
                    End If

                End If
            End If
            ' The table is attached only after every step has succeeded, so any exception leaves
            ' the window without it.
            Window.Controls.Add(Table)
            'Fine tabella sconti
            '********************************************
        Catch EX As Exception
            ' Every failure, including the er_ codes thrown above for missing records, is logged
            ' with the current user and not rethrown. The caller gets a window without the line
            ' table.
            Utility.LogRecord(EX, Login.Utente)
        End Try
    End Sub


End Class
