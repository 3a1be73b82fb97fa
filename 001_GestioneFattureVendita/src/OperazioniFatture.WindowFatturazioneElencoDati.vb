' Builds the invoicing grid for a user control: one block of table rows per billing customer, with
' a checkbox or warning button and a create-invoice button for each group that can be invoiced.
' The single function first loads lookup lists for shipping modes, delivery modes, payment terms
' and company banks. It then builds a customer filter query from the request and passes it to
' FunzioniFattureVendita.RecuperaElementiCausaliModPagDaFatturare, which returns a nested
' customer, causale and key map. The map is walked in either the centralised or the mass layout,
' chosen by the azione parameter, and RecuperaRigheAZeroDaFatt decides for each group whether
' earlier orders or zero-price rows block it. Row spans are patched on cells created earlier in
' the same loops, so the order of cell creation and the rowspan updates depend on each other.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports TelnoVan
Imports PWKernel
Imports ControlliGrafici

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Builds the invoicing grid: one block per customer, one per causale, then one row per payment
    ''' terms key or sub-customer. Url is extended in place with the filter parameters.
    ''' DisabilitaConferma is set True when no checkbox was produced or the list is empty. Any
    ''' exception is logged, and the method then returns Nothing instead of a table.
    ''' </summary>
    Private Function GeneraWindowFatturazione_Elenco_Dati(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal OnClickPerButtonConferma As String, ByRef Url As String, ByRef DisabilitaConferma As Boolean, ByRef FattSingolaXClieSped As Boolean, ByRef FattSingolaXModSped As Boolean, ByRef FattSingolaXModCons As Boolean, ByVal FattSingolaXScontoPag As Boolean, ByVal FattSingolaXBancaApp As Boolean, ByVal FattSingolaXBancaClie As Boolean) As Table
        Try
            ' These lookup lists are read once before the loops and then only queried with
            ' ContainsKey and Item. Each is keyed by code, and its items expose a Descrizione that
            ' becomes the text after "code - " in the detail cells.
            Dim ElencoModPagSpedizione As SortedList = FunzioniAnagrafiche.RecuperaHashModSpedizione(DBData)
            Dim ElencoModPagConsegna As SortedList = FunzioniAnagrafiche.RecuperaHashModConsegna(DBData)

            ' Items of this list also carry Sconto, which the mass branch compares with each row's
            ' discount. A payment terms code missing from this list is shown as a single space, or
            ' with an empty description in the centralised payment terms cell.
            Dim ElencoModPag As SortedList = FunzioniModalitaPagamento.RecuperaHashModPag(DBData, False)

            ' Company banks are read from the system connection DBSys, while every other lookup in
            ' this method uses DBData.
            Dim ElencoBanche As SortedList = FunzioniPegasoWeb.RecuperaHashBancheAzienda(DBSys)

            ' This caches customer bank descriptions by bank code, filled on first use in either
            ' branch. The same cache also serves the record bank shown in the red tooltips.
            Dim HashBancheCliente As New SortedList
            ' This name reads as the opposite of its use. It stays True only while no group has
            ' produced a checkbox, and it is tested once, at the end.
            Dim ConfermaAbilitata As Boolean = True

            ' This counts the columns that share the 36 extra points. Example: mass mode with no
            ' optional flags gives 4, so each cell gets 36 / 4 = 9 extra percent.
            Dim NumCampiVisualizzazione As Integer = 0
            ' The azione parameter decides the layout. "fatturazionecentralizzata" adds the group
            ' column and uses narrower detail cells.
            If ((Request("azione") & "").Trim = "fatturazionecentralizzata") Then NumCampiVisualizzazione = 5 Else NumCampiVisualizzazione = 4
            ' Each optional flag adds one column to the divisor, whatever the layout. This keeps
            ' the extra share per cell smaller as the table gets wider.
            If FattSingolaXModCons Then NumCampiVisualizzazione += 1
            If FattSingolaXModSped Then NumCampiVisualizzazione += 1
            If FattSingolaXScontoPag Then NumCampiVisualizzazione += 1
            If FattSingolaXBancaApp Then NumCampiVisualizzazione += 1
            If FattSingolaXBancaClie Then NumCampiVisualizzazione += 1
            ' The 36 points are shared among the visible optional columns. The base is 5 in
            ' centralised mode and 4 otherwise. For example, centralised mode with ModCons and
            ' ScontoPag gives 36 / 7 ≈ 5.14 extra percent per cell.
            Dim LarghezzaGlobale As Decimal = 36 / NumCampiVisualizzazione
            ' These are the base widths of a detail cell and of the discount cell, before they are
            ' split among the optional columns below.
            Dim LarghezzaElementi As Decimal = 16
            Dim LarghezzaSconto As Decimal = 8
            ' This counts the payment terms cell plus each enabled optional detail column. It
            ' starts at 1 because the payment terms cell is always present.
            Dim ElementiLarghezza As Integer = 1
            Dim ElementiLarghezzaSconto As Integer = 1
            If FattSingolaXModCons Then ElementiLarghezza += 1
            If FattSingolaXModSped Then ElementiLarghezza += 1
            If FattSingolaXBancaApp Then ElementiLarghezza += 1
            If FattSingolaXBancaClie Then ElementiLarghezza += 1
            If FattSingolaXScontoPag Then
                ElementiLarghezza += 1
                ' This must stay after every other ElementiLarghezza increment, because the
                ' discount divisor includes them all. With ModSped and ScontoPag on,
                ' ElementiLarghezza is 3, ElementiLarghezzaSconto is 1 + 3 + 1 = 5, and the
                ' discount width is 8 / 5 = 1.6.
                ElementiLarghezzaSconto += ElementiLarghezza + 1
            End If
            ' This has to run before the division below. Example: centralised mode with only
            ' ModSped gives 10 / 2 = 5, and mass mode with the same flag gives 16 / 2 = 8.
            If ((Request("azione") & "").Trim = "fatturazionecentralizzata") Then LarghezzaElementi = 10

            ' Mass mode with no flags leaves 16 / 1 = 16, so a payment terms cell is 16 + 9 = 25
            ' percent wide.
            LarghezzaElementi /= ElementiLarghezza
            ' Without ScontoPag the divisor stays 1 and the width stays 8. No discount cell is
            ' created in that case, so the value goes unused.
            LarghezzaSconto /= ElementiLarghezzaSconto


            Dim NuovaRiga As TableRow
            NuovaRiga = New TableRow

            ' These parameters are carried so the create-invoice buttons repeat the same filter.
            ' tipoelemento and elemento only apply to centralised invoicing.
            If ((Request("azione") & "").Trim = "fatturazionecentralizzata") Then
                ' These values are appended as they arrive in the request, with no encoding. The
                ' same holds for every parameter added to Url below.
                Url &= "&tipoelemento=" & Request("tipoelemento")
                Url &= "&elemento=" & Request("elemento")
            End If
            ' The date and country filters are added in both modes, so a create button posts back
            ' the same range that produced the list.
            Url &= "&datada=" & Request("datada")
            Url &= "&dataa=" & Request("dataa")
            Url &= "&dataspedda=" & Request("dataspedda")
            Url &= "&dataspeda=" & Request("dataspeda")
            Url &= "&ifstampafatture=" & Request("ifstampafatture")
            Url &= "&itaest=" & Request("itaest")
            Url &= "&nazione=" & Request("nazione")


            ' GeneraUrl runs on the accumulated Url once, before any create button reads it. Each
            ' warning URL below goes through the same call with the same three False flags.
            GeneraUrl(Url, False, False, False)


            Dim Testo As TextBox = Nothing
            Dim Label As Label = Nothing
            Dim Tabella As New Table
            ' The fixed ID and the CoolGridSmallNoHover class are the only identifiers given to
            ' the table. The 100 percent width is what the percentage cell widths above are
            ' measured against.
            Tabella.ID = "TableElementi"
            Tabella.CssClass = "CoolGridSmallNoHover"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 2

            ' CausaleSup stays empty unless a causale parameter is present in one of the two known
            ' azione branches. It is then passed to both the list lookup and the zero-price
            ' checks.
            Dim CausaleSup As String = ""
            Dim DataDa As Integer = 0
            Dim DataA As Integer = 0
            Dim DataDaSped As Integer = 0
            Dim DataASped As Integer = 0
            ' Empty parameters leave 0. A non-numeric value throws in CType, and the outer Catch
            ' logs it and returns Nothing.
            If (Request("datada") & "").Trim <> "" Then DataDa = CType(Request("datada"), Integer)
            If (Request("dataa") & "").Trim <> "" Then DataA = CType(Request("dataa"), Integer)
            If (Request("dataspedda") & "").Trim <> "" Then DataDaSped = CType(Request("dataspedda"), Integer)
            If (Request("dataspeda") & "").Trim <> "" Then DataASped = CType(Request("dataspeda"), Integer)

            'Recupera l'elenco degli elementi da fatturare
            Dim SqlElencoClienti As String = "SELECT CODICE FROM vl_enti_pfin WHERE (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            ' Any other azione keeps just the base filter on status and company.
            Select Case (Request("azione") & "").Trim
                Case "fatturazionecentralizzata"
                    ' The column name taken from tipoelemento is reduced to upper-case letters,
                    ' digits and underscore before it is spliced in. The value has its quotes
                    ' doubled.
                    If (Request("elemento") & "").Trim <> "" Then SqlElencoClienti &= " AND " & System.Text.RegularExpressions.Regex.Replace(Request("tipoelemento").ToString.ToUpper, "[^A-Z0-9_]", "") & "='" & Request("elemento").Replace("'", "''") & "'"
                    ' Only customers that are their own billing customer are listed.
                    SqlElencoClienti &= " AND TIPO='CLIENTE' AND CLIENTEFATTURAZIONE=CODICE"
                    ' The enum member is converted to its integer value for the SQL comparison, so
                    ' only customers marked as centralised are listed in this mode.
                    SqlElencoClienti &= " AND FATTCENTRALIZ=" & CType(FunzioniFattureVendita.FATTCENTRALIZ.Centralizzata, Integer)
                    ' CInt throws on a non-numeric nazione, which ends the method through the
                    ' outer Catch. If itaest is also given, both conditions are joined with AND.
                    If (Request("nazione") & "").Trim <> "" Then SqlElencoClienti &= " AND NAZIONE=" & CInt(Request("nazione"))
                    If (Request("causale") & "").Trim <> "" Then CausaleSup = Request("causale")
                    ' Each itaest value is compared with a FiltraItaEst member. An empty or
                    ' unmatched value adds no further nation condition.
                    Select Case (Request("itaest") & "").Trim
                        Case FiltraItaEst.Italia
                            SqlElencoClienti &= " AND NAZIONE=" & Login.NazioneAzienda
                        Case FiltraItaEst.Estero
                            SqlElencoClienti &= " AND NAZIONE<>" & Login.NazioneAzienda
                        Case FiltraItaEst.EsteroUE
                            ' The EU membership comes from an_nazioni.UE. The company's own nation
                            ' is excluded even if it is an EU member, so EsteroUE means foreign EU
                            ' countries only.
                            SqlElencoClienti &= " AND NAZIONE IN (SELECT CODICE FROM  an_nazioni WHERE UE=1) AND NAZIONE<>" & Login.NazioneAzienda
                        Case FiltraItaEst.EsteroNoUE
                            SqlElencoClienti &= " AND NAZIONE IN (SELECT CODICE FROM  an_nazioni WHERE UE=0) AND NAZIONE<>" & Login.NazioneAzienda
                    End Select
                Case "fatturazionedimassa"
                    SqlElencoClienti &= " AND TIPO='CLIENTE' AND CLIENTEFATTURAZIONE=CODICE"
                    ' Any modfatt other than "singola" selects customers whose FATTCENTRALIZ is
                    ' unset or NonSpecificata.
                    If (Request("modfatt") & "").Trim = "singola" Then
                        ' The modfatt value is trimmed and compared exactly, so case or spelling
                        ' variants fall into the Else branch.
                        SqlElencoClienti &= " AND FATTCENTRALIZ=" & CType(FunzioniFattureVendita.FATTCENTRALIZ.Singola, Integer)
                    Else
                        SqlElencoClienti &= " AND (FATTCENTRALIZ IS NULL OR FATTCENTRALIZ=" & CType(FunzioniFattureVendita.FATTCENTRALIZ.NonSpecificata, Integer) & ")"
                    End If
                    If (Request("nazione") & "").Trim <> "" Then SqlElencoClienti &= " AND NAZIONE=" & CInt(Request("nazione"))
                    ' The comma list becomes an IN list, so "A1,B2" becomes ('A1','B2'). Only the
                    ' whole string is trimmed, so a space after a comma stays part of the next
                    ' code.
                    If (Request("agente") & "").Trim <> "" Then SqlElencoClienti &= " AND AGENTE in ('" & (Request("agente") & "").Trim.Replace("'", "''").Replace(",", "','") & "')"
                    If (Request("causale") & "").Trim <> "" Then CausaleSup = Request("causale")
                    ' This restricts the list to a single billing customer code. Combined with
                    ' CLIENTEFATTURAZIONE=CODICE above, it matches at most that one customer.
                    If (Request("cliefatt") & "").Trim <> "" Then SqlElencoClienti &= " AND CLIENTEFATTURAZIONE='" & (Request("cliefatt") & "").Trim.Replace("'", "''") & "'"
                    Select Case (Request("itaest") & "").Trim
                        Case FiltraItaEst.Italia
                            SqlElencoClienti &= " AND NAZIONE=" & Login.NazioneAzienda
                        Case FiltraItaEst.Estero
                            SqlElencoClienti &= " AND NAZIONE<>" & Login.NazioneAzienda
                        Case FiltraItaEst.EsteroUE
                            SqlElencoClienti &= " AND NAZIONE IN (SELECT CODICE FROM  an_nazioni WHERE UE=1) AND NAZIONE<>" & Login.NazioneAzienda
                        Case FiltraItaEst.EsteroNoUE
                            SqlElencoClienti &= " AND NAZIONE IN (SELECT CODICE FROM  an_nazioni WHERE UE=0) AND NAZIONE<>" & Login.NazioneAzienda
                    End Select
            End Select

            ' This caches the consortium name per consortium code, so an_enti is read once per
            ' code across all customers.
            Dim HashDescCausali As New Hashtable

            ' Elenco is keyed by customer code, and each value is a SortedList keyed by causale
            ' code. In the mass branch, each inner key is the payment terms code followed by the
            ' optional fields, joined with ";", in this fixed order: shipping mode, delivery mode,
            ' discount, support bank, customer bank. Each value is an ArrayList of sub-customer
            ' codes. All the Split(";") parsing below depends on that field order matching the
            ' enabled flags.
            Dim Elenco As SortedList = FunzioniFattureVendita.RecuperaElementiCausaliModPagDaFatturare(DBData, SqlElencoClienti, DataDa, DataA, CausaleSup, FattSingolaXModSped, FattSingolaXModCons, DataDaSped, DataASped, FattSingolaXScontoPag, FattSingolaXBancaApp, FattSingolaXBancaClie)


            ' This receives each customer's causale map inside the loop. The other two lists are
            ' reassigned per causale and per entry, so their initial empty values are never read.
            Dim ElencoConsorziModPag As SortedList = New SortedList
            Dim ElencoConsorziSottoModPag As SortedList = New SortedList
            Dim ElencoConsorziModPagSplittato As New ArrayList

            ' Ana is reloaded for each customer. Its Codice, RagioneSociale, Consorzio and
            ' AttributiFinanziari drive the labels and the red mismatch highlighting.
            Dim Ana As FunzioniElementi.AnagraficaElementi = Nothing
            Dim ModPag As FunzioniModalitaPagamento.ModalitaPagamento = Nothing, NomeModPag As String = ""
            ' The caller's value is saved here because the ByRef parameter is overwritten for each
            ' customer. Customers without financial attributes then fall back to this saved value,
            ' not to the previous customer's.
            Dim FattSingolaXClieSpedChiamante As Boolean = FattSingolaXClieSped
            ' An empty map skips all row building, so the table ends up empty and the no-customer
            ' message row is added below.
            If Elenco.Count > 0 Then
                ' Elenco is a SortedList, so customers are emitted in key order, and the same
                ' holds for the causali and entries inside it.
                For Each Valore As DictionaryEntry In Elenco
                    ElencoConsorziModPag = CType(Valore.Value, SortedList)
                    '06042012 - per recuperare la ragione sociale dell'elemento
                    Ana = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Valore.Key, 0, False, True, False, False, False)
                    ' An empty code means the customer could not be read. The throw aborts the
                    ' whole table, and the Catch returns Nothing.
                    If (Ana.Codice & "").Trim = "" Then
                        Throw New Exception("PrelevaAnagraficaElementi_" & Valore.Key)
                    End If
                    ' Customers whose financial attributes record has Codice 0 use the value the
                    ' caller passed in. Because the parameter is ByRef, the caller sees the last
                    ' value written.
                    If Ana.AttributiFinanziari.Codice > 0 Then FattSingolaXClieSped = Ana.AttributiFinanziari.FattSingolaXClieSped Else FattSingolaXClieSped = FattSingolaXClieSpedChiamante

                    ' ModPag is empty when the record has no payment terms. Its Sconto is
                    ' compared with each row's discount in the mass branch.
                    If (Ana.AttributiFinanziari.ModalitaPagamento & "").Trim <> "" Then
                        ' The SortedList indexer returns Nothing for a code not in ElencoModPag,
                        ' so ModPag can be Nothing even when the record has a code.
                        ModPag = ElencoModPag.Item((Ana.AttributiFinanziari.ModalitaPagamento & "").Trim)
                    Else
                        ModPag = Nothing
                    End If

                    ' NomeModPag is reused as a scratch string for every label in the block:
                    ' causale, payment terms, modes, banks and sub-customer names.
                    NomeModPag = ""

                    ' This is the link to the customer's card, built per customer. It is reused by
                    ' the group label, and for the customer label opened on double click.
                    Dim SrcElenco As String = "app=GestioneElementi"
                    SrcElenco &= "&page=18"
                    ' The closing and reopening quotes assume the URL is placed inside a
                    ' single-quoted script string. The code is then URI-encoded in the browser.
                    SrcElenco &= "&codice='+ encodeURIComponent('" & Utility.ValidateString((Ana.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NazioneCap) & "') + '"
                    ' Each customer starts a new row. Its first causale reuses this row, which is
                    ' why PrimaScrittura is checked below.
                    NuovaRiga = New TableRow
                    'Clienti codificati con modalità di fatturazione centralizzata Padre
                    Dim ColGruppo As TableCell = Nothing
                    If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                        ' ConsPadre stays empty unless tipoelemento is consorzio, and it only
                        ' feeds the group label text.
                        Dim ConsPadre As String = ""

                        If (Request("tipoelemento") & "").Trim = "consorzio" Then

                            If HashDescCausali.ContainsKey((Ana.Consorzio & "").Trim) Then
                                ConsPadre = HashDescCausali.Item((Ana.Consorzio & "").Trim)
                            Else
                                ' The consortium name is read from an_enti by code. Appending ""
                                ' turns a Nothing result into an empty name, which is cached like
                                ' any other.
                                ConsPadre = Utility.GetCodeValue(DBData, "an_enti", (Ana.Consorzio & "").Trim, "CODICE", "RAGIONE", False, Nothing, "", -1) & ""
                                HashDescCausali.Add((Ana.Consorzio & "").Trim, ConsPadre)
                            End If
                        End If

                        '1) cella clienti codificati con modalità di fatturazione centralizzata Padre)
                        ColGruppo = New TableCell
                        ' With no optional flags in centralised mode, LarghezzaGlobale is 36 / 5 =
                        ' 7.2, so this group cell is 23.2 percent wide.
                        ColGruppo.Width = Unit.Percentage(16 + LarghezzaGlobale)
                        ColGruppo.VerticalAlign = VerticalAlign.Top
                        ColGruppo.CssClass = "textTruncate"
                        Label = New Label
                        Label.CssClass = "LinkCell"

                        ' The group label opens on a single click, while the customer label below
                        ' needs a double click.
                        Label.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & SrcElenco & "&modalitascheda=visualizza", ""))
                        ' For any tipoelemento other than consorzio, the group label stays empty.
                        If (Request("tipoelemento") & "").Trim = "consorzio" Then
                            Label.Text = (Ana.Consorzio & "").Trim & " - " & ConsPadre
                            ColGruppo.ToolTip = (Ana.Consorzio & "").Trim & " - " & ConsPadre
                        End If

                        ' The group cell is added before the customer cell, so in centralised mode
                        ' it is the first column of every customer block.
                        ColGruppo.Controls.Add(Label)

                        NuovaRiga.Cells.Add(ColGruppo)
                    End If


                    '2) cella clienti codificati NON con modalità di fatturazione centralizzata Figlio)
                    Dim ColCliente As New TableCell
                    If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                        ' The same 7.2 extra share gives the customer cell 25.2 percent in
                        ' centralised mode, or 25 percent in mass mode with its 9 share.
                        ColCliente.Width = Unit.Percentage(18 + LarghezzaGlobale)
                    Else
                        ColCliente.Width = Unit.Percentage(16 + LarghezzaGlobale)
                    End If

                    ColCliente.VerticalAlign = VerticalAlign.Top
                    ColCliente.CssClass = "textTruncate"

                    Label = New Label
                    Label.CssClass = "LinkCell"

                    ' The double click opens the same card that the group label opens on a single
                    ' click.
                    Label.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & SrcElenco & "&modalitascheda=visualizza", ""))


                    ' The label and the tooltip both show "code - business name", trimmed, so a
                    ' long name truncated by the textTruncate class is still readable on hover.
                    Label.Text = (Ana.Codice & "").Trim & " - " & (Ana.RagioneSociale & "").Trim

                    ColCliente.Controls.Add(Label)

                    ColCliente.ToolTip = (Ana.Codice & "").Trim & " - " & (Ana.RagioneSociale & "").Trim

                    NuovaRiga.Cells.Add(ColCliente)

                    ' This counts every row the customer block spans. It is assigned to the
                    ' customer and group cells after all causali.
                    Dim NumRigheClientePrec As Integer = 0
                    ' PrimaScrittura lets the first causale share the customer's row. Every later
                    ' causale starts its own row.
                    Dim PrimaScrittura As Boolean = True

                    ' Causali come in key order from the inner SortedList. Each causale's value is
                    ' the map of entries handled by one of the two branches below.
                    For Each CAU As DictionaryEntry In ElencoConsorziModPag
                        If (PrimaScrittura = False) Then
                            NuovaRiga = New TableRow
                        End If
                        PrimaScrittura = False

                        ElencoConsorziSottoModPag = CType(CAU.Value, SortedList)

                        '3) cella causale
                        Dim ColCausale As New TableCell
                        ColCausale.Width = Unit.Percentage(10 + LarghezzaGlobale)
                        ColCausale.VerticalAlign = VerticalAlign.Top
                        ColCausale.CssClass = "textTruncate"

                        ' The causale text is "code -description", with the description read from
                        ' an_causaliven on every causale, without caching.
                        NomeModPag = CAU.Key & " -" & Utility.GetCodeValue(DBData, "an_causaliven", CAU.Key, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)
                        ColCausale.Text = NomeModPag
                        ColCausale.ToolTip = NomeModPag
                        ' Starts at one row per entry. In the mass branch it grows at the end of
                        ' each entry by the sub-customer count minus one.
                        ColCausale.RowSpan = ElencoConsorziSottoModPag.Count

                        ' Example: two entries with 3 and 1 sub-customers give 2 + 2 + 0 = 4 rows.
                        NumRigheClientePrec += ElencoConsorziSottoModPag.Count
                        NuovaRiga.Cells.Add(ColCausale)

                        ' These are kept outside the inner loops so that later rows of a group can
                        ' extend the rowspan of cells created on the group's first row.
                        Dim ColCheck As New TableCell
                        Dim ColButton As New TableCell
                        Dim ColMerge As New TableCell
                        Dim ChkGruppo As New HtmlInputCheckBox
                        Dim BtnGruppo As New HtmlInputButton

                        ' In centralised mode the entries are regrouped by group payment terms
                        ' before rows are written. In mass mode each entry is shown as it comes.
                        If ((Request("azione") & "").Trim = "fatturazionecentralizzata") Then
                            ' Combinazione holds the group key of the previous row, so a change
                            ' marks the first row of a new group.
                            Dim Combinazione As String = ""
                            ' PrimoGiro is declared per causale, outside the group loop. Only the
                            ' causale's very first key shares the existing row, and every later
                            ' key, in any group, opens a new row.
                            Dim PrimoGiro As Boolean = True
                            Dim Combinazione_Importi As String = ""
                            Dim ElencoOrdini As New ArrayList

                            Dim ElencoTemp As SortedList

                            ' ElencoOrdini is first filled with the payment terms codes of all
                            ' entries. It is reused inside the group loop to hold each group's
                            ' keys.
                            For Each elem As DictionaryEntry In ElencoConsorziSottoModPag
                                ' Only the first field of each key is passed on to the group
                                ' lookup.
                                ElencoOrdini.Add(elem.Key.ToString.Split(";")(0))
                            Next

                            ElencoTemp = Nothing
                            ' Only the consorzio path fills ElencoTemp. A Nothing result is raised
                            ' with the consortium code.
                            If (Request("tipoelemento") & "").Trim = "consorzio" Then
                                ' The consortium code, the customer key and the collected payment
                                ' terms codes are passed in. The result maps each group payment
                                ' terms code to the entry keys billed under it.
                                ElencoTemp = FunzioniAnagrafiche.RecuperaModPagGruppoElementi_Multiple(DBData, (Ana.Consorzio & "").Trim, Valore.Key, ElencoOrdini)

                                If ElencoTemp Is Nothing Then Throw New Exception("er_RecuperaModPagGruppoElementi_Multiple_" & (Ana.Consorzio & "").Trim)
                            End If


                            ' UMP.Key is the group payment terms code, and its value is the list
                            ' of keys billed under it.
                            For Each UMP As DictionaryEntry In ElencoTemp
                                ElencoOrdini = CType(UMP.Value, ArrayList)
                                ' This flag is reset once per group, not per key. After a warning
                                ' on the group's first row, it removes the create button from
                                ' every row of the group.
                                Dim CheckModPagFattGruppo As Boolean = False
                                Dim ModSpedKey As String = ""
                                Dim ModConsKey As String = ""
                                Dim ScontoKey As Decimal = 0
                                Dim BancaAppKey As String = ""
                                Dim BancaClieKey As String = ""
                                ' ContaElem starts at 1 because field 0 of every key is the
                                ' payment terms code.
                                Dim ContaElem As Integer = 1
                                For Each SottoValoreKey As String In ElencoOrdini
                                    If (PrimoGiro = False) Then
                                        NuovaRiga = New TableRow
                                    End If
                                    PrimoGiro = False
                                    ' The per-key values are cleared on each pass, so a field
                                    ' missing from one key does not inherit the previous key's
                                    ' value.
                                    ModSpedKey = ""
                                    ModConsKey = ""
                                    ScontoKey = 0
                                    BancaAppKey = ""
                                    BancaClieKey = ""
                                    ContaElem = 1

                                    If FattSingolaXModSped Then
                                        ' If a key has fewer fields than the enabled flags
                                        ' require, the index throws, and the outer Catch returns
                                        ' Nothing for the whole table.
                                        ModSpedKey = SottoValoreKey.ToString.Split(";")(ContaElem)
                                        ContaElem += 1
                                    End If

                                    If FattSingolaXModCons Then
                                        ModConsKey = SottoValoreKey.ToString.Split(";")(ContaElem)
                                        ContaElem += 1
                                    End If

                                    If FattSingolaXScontoPag Then
                                        ' The dot is turned into a comma before parsing, so the
                                        ' result is only right where the current culture uses a
                                        ' comma as the decimal separator. For example, "2.50"
                                        ' becomes "2,50", which parses as 2.5.
                                        ScontoKey = Decimal.Parse(SottoValoreKey.ToString.Split(";")(ContaElem).Replace(".", ","))
                                        ContaElem += 1
                                    End If

                                    If FattSingolaXBancaApp Then
                                        BancaAppKey = SottoValoreKey.ToString.Split(";")(ContaElem)
                                        ContaElem += 1
                                    End If
                                    If FattSingolaXBancaClie Then
                                        BancaClieKey = SottoValoreKey.ToString.Split(";")(ContaElem)
                                        ContaElem += 1
                                    End If

                                    ' Within one UMP entry, CombinazioneNew is constant. The first
                                    ' key starts the group and each later key is appended with
                                    ' ":". Keys "A;x" then "B;y" give "A;x:B;y", a rowspan of 2.
                                    Dim CombinazioneNew As String = Valore.Key & "_" & CAU.Key & "_" & UMP.Key

                                    ' True on the first key of each group payment terms code. The
                                    ' continuation branch extends the rowspan of the check and
                                    ' merge cells created on that first row.
                                    If Combinazione <> CombinazioneNew Then
                                        Combinazione_Importi = SottoValoreKey
                                    Else
                                        Combinazione_Importi &= ":" & SottoValoreKey

                                        'impostazione RowSpan dopo aver effettuato tutte le iterazioni Cicliche
                                        ColMerge.RowSpan = Combinazione_Importi.Split(":").Count
                                        ColMerge.VerticalAlign = VerticalAlign.Middle

                                        'impostazione RowSpan dopo aver effettuato tutte le iterazioni Cicliche
                                        ColCheck.RowSpan = Combinazione_Importi.Split(":").Count
                                        ColCheck.VerticalAlign = VerticalAlign.Middle

                                        ' This keeps the checkbox's elementi attribute in step
                                        ' with the keys collected so far. It is written once more
                                        ' after the group loop with the final list.
                                        ChkGruppo.Attributes("elementi") = Valore.Key & "_" & CAU.Key & "_" & Combinazione_Importi & "_" & UMP.Key
                                    End If

                                    ' This is computed before later keys are appended, so each
                                    ' row's create button carries only the keys collected up to
                                    ' that row. The group checkbox receives the full list at the
                                    ' end of the loop.
                                    Dim CombinazioneStandard As String = Valore.Key & "_" & CAU.Key & "_" & Combinazione_Importi & "_" & UMP.Key
                                    Dim ColImporti As New TableCell
                                    ' With no flags in centralised mode, this is 10 / 1 + 7.2 =
                                    ' 17.2 percent.
                                    ColImporti.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                    ColImporti.VerticalAlign = VerticalAlign.Top
                                    ColImporti.CssClass = "textTruncate"
                                    ' A code missing from ElencoModPag is shown without a
                                    ' description.
                                    NomeModPag = SottoValoreKey.Split(";")(0) & " - " & If(ElencoModPag.ContainsKey(SottoValoreKey.Split(";")(0)), ElencoModPag.Item(SottoValoreKey.Split(";")(0)).Descrizione, "")
                                    ColImporti.Text = NomeModPag
                                    ColImporti.ToolTip = NomeModPag

                                    ' The payment terms cell is always the first detail cell of a
                                    ' row. Optional cells follow in the same order in which the
                                    ' key fields are parsed.
                                    NuovaRiga.Cells.Add(ColImporti)

                                    '4 use) cella modalità spedizione
                                    If FattSingolaXModSped Then
                                        ColImporti = New TableCell
                                        ColImporti.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                        ColImporti.VerticalAlign = VerticalAlign.Top
                                        ColImporti.CssClass = "textTruncate"

                                        ' NomeModPag is not cleared first. An empty or unknown
                                        ' code ends up as a single space.
                                        If (ModSpedKey & "").Trim <> "" Then
                                            NomeModPag = ModSpedKey & " - "
                                        End If

                                        ' An unknown code replaces the whole text with a single
                                        ' space, even when the "code - " prefix was just written.
                                        If ElencoModPagSpedizione.ContainsKey((ModSpedKey & "").Trim) Then
                                            NomeModPag &= ElencoModPagSpedizione.Item((ModSpedKey & "").Trim).Descrizione
                                        Else
                                            NomeModPag = " "
                                        End If

                                        ColImporti.Text = NomeModPag
                                        ColImporti.ToolTip = NomeModPag

                                        NuovaRiga.Cells.Add(ColImporti)
                                    End If

                                    '4 use) cella mod consegna
                                    If FattSingolaXModCons Then
                                        ' The delivery mode cell follows the same rule as the
                                        ' shipping mode cell: a known code shows "code -
                                        ' description", and anything else shows a single space.
                                        ColImporti = New TableCell
                                        ColImporti.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                        ColImporti.VerticalAlign = VerticalAlign.Top
                                        ColImporti.CssClass = "textTruncate"
                                        If (ModConsKey & "").Trim <> "" Then
                                            NomeModPag = ModConsKey & " - "
                                        End If
                                        If ElencoModPagConsegna.ContainsKey((ModConsKey & "").Trim) Then
                                            NomeModPag &= ElencoModPagConsegna.Item((ModConsKey & "").Trim).Descrizione
                                        Else
                                            NomeModPag = " "
                                        End If
                                        ColImporti.Text = NomeModPag
                                        ColImporti.ToolTip = NomeModPag

                                        NuovaRiga.Cells.Add(ColImporti)
                                    End If

                                    '5 )cella sconto pagamanto
                                    If FattSingolaXScontoPag Then
                                        ColImporti = New TableCell
                                        ' With ModSped and ScontoPag on in centralised mode, this
                                        ' is 8 / 5 + 36 / 7, about 1.6 + 5.14 = 6.74 percent.
                                        ColImporti.Width = Unit.Percentage(LarghezzaSconto + LarghezzaGlobale)
                                        ColImporti.VerticalAlign = VerticalAlign.Top
                                        ColImporti.CssClass = "textTruncate"

                                        ' A zero discount is shown as a blank cell.
                                        If ScontoKey <> 0 Then
                                            ' The N2 format follows the current culture, so the
                                            ' separator shown matches the one the parse above
                                            ' relies on.
                                            ColImporti.Text = ScontoKey.ToString("N2") & " %"
                                            ColImporti.ToolTip = ScontoKey.ToString("N2") & " %"
                                        Else
                                            ColImporti.Text = " "
                                            ColImporti.ToolTip = " "
                                        End If

                                        NuovaRiga.Cells.Add(ColImporti)
                                    End If

                                    '5) cella banca appoggio
                                    If FattSingolaXBancaApp Then
                                        ColImporti = New TableCell
                                        ColImporti.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                        ColImporti.VerticalAlign = VerticalAlign.Top
                                        ColImporti.CssClass = "textTruncate"

                                        If (BancaAppKey & "").Trim <> "" Then
                                            NomeModPag = BancaAppKey & " - "
                                        End If
                                        ' Support bank codes are looked up among the company banks
                                        ' loaded from DBSys, not among customer banks.
                                        If ElencoBanche.ContainsKey((BancaAppKey & "").Trim) Then
                                            NomeModPag &= ElencoBanche.Item((BancaAppKey & "").Trim).Descrizione
                                        Else
                                            NomeModPag = " "
                                        End If
                                        ColImporti.Text = NomeModPag
                                        ColImporti.ToolTip = NomeModPag

                                        NuovaRiga.Cells.Add(ColImporti)
                                    End If

                                    If FattSingolaXBancaClie Then
                                        ColImporti = New TableCell
                                        ColImporti.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                        ColImporti.VerticalAlign = VerticalAlign.Top
                                        ColImporti.CssClass = "textTruncate"

                                        ' Unlike the other optional cells, this one is cleared
                                        ' first, so an empty customer bank key gives an empty cell
                                        ' rather than a space.
                                        NomeModPag = ""

                                        If (BancaClieKey & "").Trim <> "" Then
                                            NomeModPag = BancaClieKey & " - "
                                            ' Customer bank descriptions are cached across all
                                            ' customers. A missing description is stored as an
                                            ' empty string.
                                            If Not HashBancheCliente.ContainsKey((BancaClieKey & "").Trim) Then
                                                ' The lookup reads DESCRIZIONE from an_banche by
                                                ' code. The True flag differs from the False used
                                                ' for the causale and consortium lookups.
                                                HashBancheCliente.Add((BancaClieKey & "").Trim, Utility.GetCodeValue(DBData, "an_banche", (BancaClieKey & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                                            End If
                                            NomeModPag &= HashBancheCliente.Item((BancaClieKey & "").Trim)
                                        End If

                                        ColImporti.Text = NomeModPag
                                        ColImporti.ToolTip = NomeModPag

                                        NuovaRiga.Cells.Add(ColImporti)
                                    End If

                                    '4) cella modalità di pagemnto fatturazione centralizzata
                                    If Combinazione <> CombinazioneNew Then
                                        ColMerge = New TableCell
                                        ' With no flags in centralised mode, this group payment
                                        ' terms cell is 12 + 7.2 = 19.2 percent.
                                        ColMerge.Width = Unit.Percentage(12 + LarghezzaGlobale)
                                        ColMerge.VerticalAlign = VerticalAlign.Top
                                        ColMerge.CssClass = "textTruncate"
                                        ' UMP.Key is the code returned by the group lookup, not
                                        ' the key's own first field, so the merged cell can differ
                                        ' from the per-row payment terms cells.
                                        NomeModPag = UMP.Key & " - "
                                        If ElencoModPag.ContainsKey(UMP.Key) Then
                                            NomeModPag &= ElencoModPag.Item(UMP.Key).Descrizione
                                        Else
                                            NomeModPag = " "
                                        End If
                                        ColMerge.Text = NomeModPag
                                        ColMerge.ToolTip = NomeModPag
                                        NuovaRiga.Cells.Add(ColMerge)
                                    End If

                                    If Combinazione <> CombinazioneNew Then
                                        ' The check cell has a fixed 5 percent width and is built
                                        ' only on a group's first row, just like the merge cell.
                                        ColCheck = New TableCell
                                        ColCheck.Width = Unit.Percentage(5)
                                        ColCheck.VerticalAlign = VerticalAlign.Top
                                        ColCheck.HorizontalAlign = HorizontalAlign.Center

                                        ' Both lists start empty for each group. They only get
                                        ' filled when the prefattura condition below lets the
                                        ' zero-price check run.
                                        Dim ElencoOrdCliePrecedente As New ArrayList
                                        Dim RigheAZeroGruppo As New ArrayList

                                        ' Zero-price rows are only checked when prefattura is
                                        ' empty or "0". Otherwise both lists stay empty and the
                                        ' group gets a checkbox.
                                        If ((Request("prefattura") & "").Trim = "") OrElse (((Request("prefattura") & "").Trim <> "") AndAlso (Request("prefattura") & "").Trim = "0") Then
                                            ' The two lists are read right after the call, so the
                                            ' call reports its findings through them. Only the
                                            ' first row's CombinazioneStandard, holding a single
                                            ' key, is passed in.
                                            FunzioniFattureVendita.RecuperaRigheAZeroDaFatt(DBData, ElencoOrdCliePrecedente, RigheAZeroGruppo, CombinazioneStandard, DataDa, DataA, CausaleSup, DataDaSped, DataASped, "", "centralizzata", FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag)
                                        End If

                                        ' Earlier orders or zero-priced rows replace the checkbox
                                        ' with a warning button. They also suppress the create
                                        ' button on every row of this UMP group.
                                        If ElencoOrdCliePrecedente.Count > 0 OrElse RigheAZeroGruppo.Count > 0 Then
                                            CheckModPagFattGruppo = True
                                            ' A fresh checkbox that is never placed on the page
                                            ' replaces the reference. The elementi updates later
                                            ' in this group then leave every earlier group's
                                            ' checkbox untouched.
                                            ChkGruppo = New HtmlInputCheckBox
                                            Dim AlertGruppo As New HtmlInputButton
                                            ' The warning button's ID is built from the same key
                                            ' as the checkbox it replaces, so each group has at
                                            ' most one of the two.
                                            AlertGruppo.ID = "Alert_" & CombinazioneStandard
                                            AlertGruppo.Attributes.Add("class", "ButtonError")

                                            ' Each translated label falls back to its own key when
                                            ' Language has no entry. The create button and the
                                            ' empty message use the same pattern.
                                            If Language.ContainsKey("attenzionerigheaprezzozero") Then AlertGruppo.Attributes.Add("title", Language.Item("attenzionerigheaprezzozero")) Else AlertGruppo.Attributes.Add("title", "attenzionerigheaprezzozero")
                                            ' The warning URL is rebuilt from scratch instead of
                                            ' extending Url. It carries azione=creawindowcheckval,
                                            ' the originating azione and this group's combination.
                                            Dim SrcAlert As String = "app=" & Request("app")
                                            SrcAlert &= "&page=" & Request("page")
                                            SrcAlert &= "&azione=creawindowcheckval"
                                            SrcAlert &= "&azioneprovenienza=" & (Request("azione") & "").Trim
                                            SrcAlert &= "&datada=" & Request("datada")
                                            SrcAlert &= "&dataa=" & Request("dataa")
                                            SrcAlert &= "&dataspedda=" & Request("dataspedda")
                                            SrcAlert &= "&dataspeda=" & Request("dataspeda")
                                            SrcAlert &= "&nazione=" & Request("nazione")
                                            SrcAlert &= "&causale=" & (Request("causale") & "").Trim
                                            SrcAlert &= "&agente=" & (Request("agente") & "").Trim
                                            SrcAlert &= "&cliefatt=" & (Request("cliefatt") & "").Trim
                                            SrcAlert &= "&itaest=" & Request("itaest")
                                            SrcAlert &= "&ifstampafatture=" & Request("ifstampafatture")
                                            SrcAlert &= "&combinazione=" & CombinazioneStandard
                                            SrcAlert &= "&tipoelemento=" & Request("tipoelemento")
                                            SrcAlert &= "&elemento=" & Request("elemento")

                                            ' This is the same GeneraUrl call applied to Url
                                            ' above, so both kinds of button post URLs processed
                                            ' the same way.
                                            GeneraUrl(SrcAlert, False, False, False)

                                            ' The URL and container are JavaScript-string encoded
                                            ' because they go into a single-quoted script
                                            ' argument.
                                            AlertGruppo.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');" & _
                                                              "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(SrcAlert) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowfatturazione_elenco')")


                                            ' The warning button takes the checkbox's place in the
                                            ' check cell, so this group cannot be chosen for bulk
                                            ' confirmation.
                                            ColCheck.Controls.Add(AlertGruppo)
                                        Else
                                            ' A checkbox was created, so the flag at the end no
                                            ' longer forces DisabilitaConferma to True. In that
                                            ' case the caller's own value is left untouched.
                                            ConfermaAbilitata = False
                                            ChkGruppo = New HtmlInputCheckBox
                                            ' The ID keeps the first row's key for good, while the
                                            ' elementi attribute is rewritten as more keys join
                                            ' the group.
                                            ChkGruppo.ID = "CheckCreaFattura_" & CombinazioneStandard
                                            ChkGruppo.Checked = True
                                            ChkGruppo.Attributes.Add("elementi", CombinazioneStandard)
                                            ' Every checkbox is tagged with group "elementi". The
                                            ' caller's OnClickPerButtonConferma script runs on
                                            ' each toggle.
                                            ChkGruppo.Attributes.Add("group", "elementi")
                                            ChkGruppo.Attributes.Add("onclick", OnClickPerButtonConferma)
                                            ColCheck.Controls.Add(ChkGruppo)
                                        End If

                                        ' The check cell is added after the merge cell, so on a
                                        ' group's first row these two cells come after the
                                        ' optional detail cells.
                                        NuovaRiga.Cells.Add(ColCheck)
                                    End If

                                    ' A button cell is created for every row, even inside a group,
                                    ' so each key can still be invoiced on its own.
                                    ColButton = New TableCell
                                    ColButton.Width = Unit.Percentage(3)
                                    ColButton.VerticalAlign = VerticalAlign.Top
                                    ColButton.HorizontalAlign = HorizontalAlign.Center

                                    If Not CheckModPagFattGruppo Then
                                        BtnGruppo = New HtmlInputButton
                                        ' The button ID and its combination both use
                                        ' CombinazioneStandard as it stands on this row.
                                        BtnGruppo.ID = "ButtonCreaFattura_" & CombinazioneStandard
                                        If Language.ContainsKey("creafattura") Then BtnGruppo.Attributes.Add("title", Language.Item("creafattura")) Else BtnGruppo.Attributes.Add("title", "creafattura")

                                        BtnGruppo.Attributes.Add("class", "ButtonAccept")
                                        ' The create button reuses the filter URL built above and
                                        ' adds the group key plus a single confirmation.
                                        Dim SrcAlert As String = "&combinazione=" & CombinazioneStandard
                                        SrcAlert &= "&confermato=windowdati"
                                        SrcAlert &= "&tipoconferma=singola"

                                        BtnGruppo.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');" & _
                                                                "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url & SrcAlert) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowfatturazione_elenco')")

                                        ColButton.Controls.Add(BtnGruppo)
                                    Else
                                        ColButton.Text = " "
                                    End If
                                    NuovaRiga.Cells.Add(ColButton)

                                    ' The row is added only after all its cells, so a row reused
                                    ' from an outer level still shows its customer and causale
                                    ' cells first.
                                    Tabella.Rows.Add(NuovaRiga)

                                    ' Saving the key here makes the next key of the same group
                                    ' take the continuation branch.
                                    Combinazione = CombinazioneNew
                                Next

                                'assegnazione rowspan per ultima colonna per accorpare eventuali importi accorpati
                                If Combinazione <> "" Then
                                    ColCheck.RowSpan = Combinazione_Importi.Split(":").Count
                                    ChkGruppo.Attributes("elementi") = Valore.Key & "_" & CAU.Key & "_" & Combinazione_Importi & "_" & UMP.Key
                                End If
                            Next


                        ElseIf (Request("azione") & "").Trim = "fatturazionedimassa" Then

                            ' The first entry shares the row that already holds the customer and
                            ' causale cells.
                            Dim StessoOrdine As Boolean = True
                            Dim ModSpedKey As String = ""
                            Dim ModConsKey As String = ""
                            Dim ScontoKey As Decimal = 0
                            Dim BancaAppKey As String = ""
                            Dim BancaClieKey As String = ""
                            ' These are declared once for the mass branch and reset for each entry
                            ' below. The field parsing mirrors the centralised branch.
                            Dim ContaElem As Integer = 1

                            ' Each entry key is the payment terms code plus the optional fields.
                            ' Its value lists the sub-customers invoiced under that combination.
                            For Each CAU_ As DictionaryEntry In ElencoConsorziSottoModPag
                                If (StessoOrdine = False) Then
                                    NuovaRiga = New TableRow
                                End If
                                StessoOrdine = False


                                ' The sub-customer list sets the rowspan of every entry-level cell
                                ' and the number of rows this entry produces.
                                ElencoConsorziModPagSplittato = CType(CAU_.Value, ArrayList)
                                ModSpedKey = ""
                                ModConsKey = ""
                                ScontoKey = 0
                                BancaAppKey = ""
                                BancaClieKey = ""
                                ContaElem = 1

                                If FattSingolaXModSped Then
                                    ' The same fixed field order applies as in the centralised
                                    ' branch. A key with too few fields throws and ends the
                                    ' method.
                                    ModSpedKey = CAU_.Key.ToString.Split(";")(ContaElem)
                                    ContaElem += 1
                                End If

                                If FattSingolaXModCons Then
                                    ModConsKey = CAU_.Key.ToString.Split(";")(ContaElem)
                                    ContaElem += 1
                                End If

                                If FattSingolaXScontoPag Then
                                    ' Same culture rule as the centralised branch: "2.50" becomes
                                    ' "2,50" before Decimal.Parse.
                                    ScontoKey = Decimal.Parse(CAU_.Key.ToString.Split(";")(ContaElem).Replace(".", ","))
                                    ContaElem += 1
                                End If

                                If FattSingolaXBancaApp Then
                                    BancaAppKey = CAU_.Key.ToString.Split(";")(ContaElem)
                                    ContaElem += 1
                                End If
                                If FattSingolaXBancaClie Then
                                    BancaClieKey = CAU_.Key.ToString.Split(";")(ContaElem)
                                    ContaElem += 1
                                End If

                                Dim ColModPag As New TableCell
                                ' In mass mode with no flags, this cell is 16 + 9 = 25 percent.
                                ColModPag.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                ColModPag.VerticalAlign = VerticalAlign.Top
                                ColModPag.CssClass = "textTruncate"
                                NomeModPag = CAU_.Key.ToString.Split(";")(0) & " - "

                                ' An unknown payment terms code replaces the whole text with a
                                ' single space, so the prefix written just before is lost.
                                If ElencoModPag.ContainsKey(CAU_.Key.ToString.Split(";")(0)) Then
                                    NomeModPag &= ElencoModPag.Item(CAU_.Key.ToString.Split(";")(0)).Descrizione
                                Else
                                    NomeModPag = " "
                                End If

                                ColModPag.Text = NomeModPag
                                ColModPag.ToolTip = NomeModPag
                                ' Every entry-level cell spans all sub-customer rows of the entry,
                                ' so only the first sub-customer row carries these cells.
                                ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count

                                ' Terms that differ from the customer record are shown in red. The
                                ' tooltip adds the record's code and description after "Anag:".
                                If (CAU_.Key.ToString.Split(";")(0) & "").Trim <> (Ana.AttributiFinanziari.ModalitaPagamento & "").Trim Then
                                    ColModPag.CssClass &= " RedRow"
                                    ' The tooltip keeps the row's own text and adds the record's
                                    ' code. It then adds the record's description only when that
                                    ' code is in ElencoModPag.
                                    ColModPag.ToolTip &= Environment.NewLine & "Anag:" & (Ana.AttributiFinanziari.ModalitaPagamento & "").Trim & " - "
                                    If ElencoModPag.ContainsKey((Ana.AttributiFinanziari.ModalitaPagamento & "").Trim) Then
                                        ColModPag.ToolTip &= ElencoModPag.Item((Ana.AttributiFinanziari.ModalitaPagamento & "").Trim).Descrizione
                                    End If
                                End If

                                NuovaRiga.Cells.Add(ColModPag)

                                If FattSingolaXModSped Then
                                    ColModPag = New TableCell
                                    ColModPag.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                    ColModPag.VerticalAlign = VerticalAlign.Top
                                    ColModPag.CssClass = "textTruncate"

                                    ' NomeModPag is not cleared before this test, so an empty
                                    ' shipping mode key keeps the previous text until the lookup
                                    ' below replaces it with a space.
                                    If (ModSpedKey & "").Trim <> "" Then
                                        NomeModPag = ModSpedKey & " - "
                                    End If
                                    If ElencoModPagSpedizione.ContainsKey((ModSpedKey & "").Trim) Then
                                        NomeModPag &= ElencoModPagSpedizione.Item((ModSpedKey & "").Trim).Descrizione
                                    Else
                                        NomeModPag = " "
                                    End If
                                    ColModPag.Text = NomeModPag
                                    ColModPag.ToolTip = NomeModPag

                                    ' This spans the sub-customer rows like the payment terms
                                    ' cell.
                                    ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count
                                    NuovaRiga.Cells.Add(ColModPag)
                                End If

                                '4 use) cella mod consegna
                                If FattSingolaXModCons Then
                                    ColModPag = New TableCell
                                    ColModPag.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                    ColModPag.VerticalAlign = VerticalAlign.Top
                                    ColModPag.CssClass = "textTruncate"
                                    If (ModConsKey & "").Trim <> "" Then
                                        ' The delivery mode text follows the shipping mode rule: a
                                        ' known code shows "code - description", and anything else
                                        ' shows a single space.
                                        NomeModPag = ModConsKey & " - "
                                    End If
                                    If ElencoModPagConsegna.ContainsKey((ModConsKey & "").Trim) Then
                                        NomeModPag &= ElencoModPagConsegna.Item((ModConsKey & "").Trim).Descrizione
                                    Else
                                        NomeModPag = " "
                                    End If
                                    ColModPag.Text = NomeModPag
                                    ColModPag.ToolTip = NomeModPag

                                    'controllo per vedere se la modalita' consegna deve essere editabile rispetto a quella dell'anagrafica
                                    '************************
                                    If (ModConsKey & "").Trim <> (Ana.AttributiFinanziari.ModalitaConsegna & "").Trim Then
                                        ColModPag.CssClass &= " RedRow"
                                        ' An empty record delivery mode adds no "Anag:" code. A
                                        ' record code missing from the lookup list replaces the
                                        ' whole tooltip with a single space.
                                        If (Ana.AttributiFinanziari.ModalitaConsegna & "").Trim <> "" Then
                                            ColModPag.ToolTip &= Environment.NewLine & "Anag:" & (Ana.AttributiFinanziari.ModalitaConsegna & "").Trim & " - "
                                        End If
                                        If ElencoModPagConsegna.ContainsKey((Ana.AttributiFinanziari.ModalitaConsegna & "").Trim) Then
                                            ColModPag.ToolTip &= ElencoModPagConsegna.Item((Ana.AttributiFinanziari.ModalitaConsegna & "").Trim).Descrizione
                                        Else
                                            ColModPag.ToolTip = " "
                                        End If
                                    End If
                                    '************************

                                    ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count
                                    NuovaRiga.Cells.Add(ColModPag)
                                End If

                                If FattSingolaXScontoPag Then
                                    ColModPag = New TableCell
                                    ColModPag.Width = Unit.Percentage(LarghezzaSconto + LarghezzaGlobale)
                                    ColModPag.VerticalAlign = VerticalAlign.Top
                                    ColModPag.CssClass = "textTruncate"

                                    ' A zero discount shows a space, yet the comparison below can
                                    ' still mark it red when the customer's terms carry a
                                    ' discount.
                                    If ScontoKey <> 0 Then
                                        ColModPag.Text = ScontoKey.ToString("N2") & " %"
                                        ColModPag.ToolTip = ScontoKey.ToString("N2") & " %"
                                    Else
                                        ColModPag.Text = " "
                                        ColModPag.ToolTip = " "
                                    End If

                                    ' Red when the row discount differs from the discount of the
                                    ' customer's own payment terms.
                                    If CDbl(ScontoKey) <> (CStr(ModPag.Sconto) & "").Trim Then
                                        ColModPag.CssClass &= " RedRow"
                                        ' The record discount is shown in N2 format after "Anag:",
                                        ' so the tooltip holds both the row value and the record
                                        ' value.
                                        ColModPag.ToolTip &= Environment.NewLine & "Anag:" & ModPag.Sconto.ToString("N2")
                                    End If

                                    ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count
                                    NuovaRiga.Cells.Add(ColModPag)
                                End If

                                If FattSingolaXBancaApp Then
                                    ColModPag = New TableCell
                                    ColModPag.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                    ColModPag.VerticalAlign = VerticalAlign.Top
                                    ColModPag.CssClass = "textTruncate"

                                    If (BancaAppKey & "").Trim <> "" Then
                                        NomeModPag = BancaAppKey & " - "
                                    End If
                                    If ElencoBanche.ContainsKey((BancaAppKey & "").Trim) Then
                                        NomeModPag &= ElencoBanche.Item((BancaAppKey & "").Trim).Descrizione
                                    Else
                                        NomeModPag = " "
                                    End If
                                    ColModPag.Text = NomeModPag
                                    ColModPag.ToolTip = NomeModPag

                                    ' Red when the support bank differs from the one in the
                                    ' customer record.
                                    If (BancaAppKey & "").Trim <> (Ana.AttributiFinanziari.BancaAppPag & "").Trim Then
                                        ColModPag.CssClass &= " RedRow"
                                        ColModPag.ToolTip &= Environment.NewLine & "Anag:" & (Ana.AttributiFinanziari.BancaAppPag & "").Trim & " - "
                                        ' When the record has no support bank, the tooltip ends
                                        ' with "Anag: - ". A record bank missing from ElencoBanche
                                        ' blanks the tooltip.
                                        If (Ana.AttributiFinanziari.BancaAppPag & "").Trim <> "" Then
                                            If ElencoBanche.ContainsKey((Ana.AttributiFinanziari.BancaAppPag & "").Trim) Then
                                                ColModPag.ToolTip &= ElencoBanche.Item((Ana.AttributiFinanziari.BancaAppPag & "").Trim).Descrizione
                                            Else
                                                ColModPag.ToolTip = " "
                                            End If
                                        End If
                                    End If

                                    ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count
                                    NuovaRiga.Cells.Add(ColModPag)
                                End If

                                If FattSingolaXBancaClie Then
                                    ColModPag = New TableCell
                                    ColModPag.Width = Unit.Percentage(LarghezzaElementi + LarghezzaGlobale)
                                    ColModPag.VerticalAlign = VerticalAlign.Top
                                    ColModPag.CssClass = "textTruncate"

                                    ' This is cleared as in the centralised branch, so an empty
                                    ' customer bank key leaves the cell empty.
                                    NomeModPag = ""

                                    If (BancaClieKey & "").Trim <> "" Then
                                        NomeModPag = BancaClieKey & " - "
                                        If Not HashBancheCliente.ContainsKey((BancaClieKey & "").Trim) Then
                                            HashBancheCliente.Add((BancaClieKey & "").Trim, Utility.GetCodeValue(DBData, "an_banche", (BancaClieKey & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                                        End If
                                        NomeModPag &= HashBancheCliente.Item((BancaClieKey & "").Trim)
                                    End If
                                    ColModPag.Text = NomeModPag
                                    ColModPag.ToolTip = NomeModPag

                                    ' Red when the customer bank differs from the record. The
                                    ' record bank's description goes through the same cache.
                                    If (BancaClieKey & "").Trim <> (Ana.AttributiFinanziari.Banca & "").Trim Then
                                        ColModPag.CssClass &= " RedRow"
                                        ' An empty record bank leaves the tooltip unchanged. Only
                                        ' the red class then marks the mismatch.
                                        If (Ana.AttributiFinanziari.Banca & "").Trim <> "" Then
                                            ColModPag.ToolTip &= Environment.NewLine & "Anag:" & (Ana.AttributiFinanziari.Banca & "").Trim & " - "
                                            If Not HashBancheCliente.ContainsKey((Ana.AttributiFinanziari.Banca & "").Trim) Then
                                                HashBancheCliente.Add((Ana.AttributiFinanziari.Banca & "").Trim, Utility.GetCodeValue(DBData, "an_banche", (Ana.AttributiFinanziari.Banca & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                                            End If
                                            ColModPag.ToolTip &= HashBancheCliente.Item((Ana.AttributiFinanziari.Banca & "").Trim)
                                        End If
                                    End If

                                    ColModPag.RowSpan = ElencoConsorziModPagSplittato.Count
                                    NuovaRiga.Cells.Add(ColModPag)
                                End If

                                ' The causale cell already counts one row per entry, so only the
                                ' extra sub-customer rows are added.
                                ColCausale.RowSpan += ElencoConsorziModPagSplittato.Count - 1
                                ' This tracks the causale's rowspan, so the customer cell spans
                                ' the same rows. Example: one causale with entries of 3 and 1
                                ' sub-customers gives 2 + 2 + 0 = 4.
                                NumRigheClientePrec += ElencoConsorziModPagSplittato.Count - 1

                                ' OrdineAttivo is True only on the first sub-customer row. A check
                                ' cell is created there, or on every row when FattSingolaXClieSped
                                ' is on.
                                Dim OrdineAttivo As Boolean = True
                                Dim CheckModPagFattGruppo As Boolean = False
                                ' Each sub-customer produces one row. The first reuses the row
                                ' holding the entry cells, and the rest start new rows.
                                For Each SottoSottoKey As String In ElencoConsorziModPagSplittato

                                    ' The warning flag is reset only where a new check cell is
                                    ' built. Rows without their own check cell inherit the flag of
                                    ' the row that has one.
                                    If FattSingolaXClieSped OrElse OrdineAttivo Then
                                        CheckModPagFattGruppo = False
                                    End If

                                    If (OrdineAttivo = False) Then
                                        NuovaRiga = New TableRow
                                    End If

                                    ' The name is read from the database for every sub-customer
                                    ' row, without caching.
                                    NomeModPag = CType(Utility.GetCodeValue(DBData, "an_enti", SottoSottoKey, "CODICE", "RAGIONE", False, Nothing, "", -1), String)
                                    SrcElenco = "app=GestioneElementi"
                                    SrcElenco &= "&page=18"
                                    ' The link to the sub-customer's card is built like the
                                    ' customer link, but the code is not trimmed first.
                                    SrcElenco &= "&codice='+ encodeURIComponent('" & Utility.ValidateString((SottoSottoKey & ""), TelnoVan.TelnoVan.MatchType.NazioneCap) & "') + '"
                                    Dim ColSottoCliente As New TableCell
                                    ' In mass mode with no flags, the sub-customer cell is 12 + 9
                                    ' = 21 percent.
                                    ColSottoCliente.Width = Unit.Percentage(12 + LarghezzaGlobale)
                                    ColSottoCliente.VerticalAlign = VerticalAlign.Top
                                    ColSottoCliente.CssClass = "textTruncate"
                                    Label = New Label
                                    Label.CssClass = "LinkCell"

                                    Label.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & SrcElenco & "&modalitascheda=visualizza", ""))

                                    Label.Text = SottoSottoKey & " - " & NomeModPag
                                    ColSottoCliente.Controls.Add(Label)
                                    ColSottoCliente.ToolTip = SottoSottoKey & " - " & NomeModPag
                                    NuovaRiga.Cells.Add(ColSottoCliente)

                                    ' Key format: customer_causale_entrykey. FattSingolaXClieSped
                                    ' appends "_" and the sub-customer code after the check cell
                                    ' is built.
                                    Dim CombinazioneSottoSottoKey As String = Valore.Key & "_" & CAU.Key & "_" & CAU_.Key

                                    ' With FattSingolaXClieSped each sub-customer gets its own
                                    ' check cell. Otherwise only the first row has one, spanning
                                    ' the whole entry.
                                    If FattSingolaXClieSped OrElse OrdineAttivo Then
                                        ColCheck = New TableCell
                                        ColCheck.Width = Unit.Percentage(5)
                                        ColCheck.VerticalAlign = VerticalAlign.Top
                                        ColCheck.HorizontalAlign = HorizontalAlign.Center

                                        Dim ElencoOrdCliePrecedente As New ArrayList
                                        Dim RigheAZeroGruppo As New ArrayList

                                        ' The prefattura test is the same as in the centralised
                                        ' branch. Any other value skips the zero-price check, so
                                        ' the checkbox is always produced.
                                        If ((Request("prefattura") & "").Trim = "") OrElse (((Request("prefattura") & "").Trim <> "") AndAlso (Request("prefattura") & "").Trim = "0") Then

                                            ' With separate invoices per shipping customer, the
                                            ' zero-price check is limited to this sub-customer.
                                            If FattSingolaXClieSped Then
                                                FunzioniFattureVendita.RecuperaRigheAZeroDaFatt(DBData, ElencoOrdCliePrecedente, RigheAZeroGruppo, CombinazioneSottoSottoKey, DataDa, DataA, CausaleSup, DataDaSped, DataASped, SottoSottoKey, "dimassa", FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag)
                                            Else
                                                FunzioniFattureVendita.RecuperaRigheAZeroDaFatt(DBData, ElencoOrdCliePrecedente, RigheAZeroGruppo, CombinazioneSottoSottoKey, DataDa, DataA, CausaleSup, DataDaSped, DataASped, "", "dimassa", FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag)
                                            End If
                                        End If

                                        ' A warning here replaces the checkbox for the whole
                                        ' entry, or only for this sub-customer when
                                        ' FattSingolaXClieSped is on.
                                        If ElencoOrdCliePrecedente.Count > 0 OrElse RigheAZeroGruppo.Count > 0 Then
                                            CheckModPagFattGruppo = True
                                            Dim Alert As New HtmlInputButton
                                            Alert.ID = "Alert_" & CombinazioneSottoSottoKey
                                            Alert.Attributes.Add("class", "ButtonError")

                                            If Language.ContainsKey("attenzionerigheaprezzozero") Then Alert.Attributes.Add("title", Language.Item("attenzionerigheaprezzozero")) Else Alert.Attributes.Add("title", "attenzionerigheaprezzozero")
                                            ' This warning URL has the same shape as the
                                            ' centralised one, but it carries no tipoelemento or
                                            ' elemento, since those apply only to centralised
                                            ' invoicing.
                                            Dim SrcAlert As String = "app=" & Request("app")
                                            SrcAlert &= "&page=" & Request("page")
                                            SrcAlert &= "&azione=creawindowcheckval"
                                            SrcAlert &= "&azioneprovenienza=" & (Request("azione") & "").Trim
                                            SrcAlert &= "&datada=" & Request("datada")
                                            SrcAlert &= "&dataa=" & Request("dataa")
                                            SrcAlert &= "&dataspedda=" & Request("dataspedda")
                                            SrcAlert &= "&dataspeda=" & Request("dataspeda")
                                            SrcAlert &= "&nazione=" & Request("nazione")
                                            SrcAlert &= "&causale=" & (Request("causale") & "").Trim
                                            SrcAlert &= "&agente=" & (Request("agente") & "").Trim
                                            SrcAlert &= "&cliefatt=" & (Request("cliefatt") & "").Trim
                                            SrcAlert &= "&itaest=" & Request("itaest")
                                            SrcAlert &= "&ifstampafatture=" & Request("ifstampafatture")
                                            SrcAlert &= "&combinazione=" & CombinazioneSottoSottoKey

                                            GeneraUrl(SrcAlert, False, False, False)

                                            Alert.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');" & _
                                                              "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(SrcAlert) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowfatturazione_elenco')")


                                            ColCheck.Controls.Add(Alert)
                                        Else

                                            ' As in the centralised branch, one checkbox anywhere
                                            ' is enough to leave the caller's DisabilitaConferma
                                            ' untouched.
                                            ConfermaAbilitata = False
                                            ChkGruppo = New HtmlInputCheckBox
                                            ChkGruppo.Checked = True
                                            'se fatturazione per cliente suddivisa per sped creo gruppi multipu
                                            If FattSingolaXClieSped Then
                                                ' The "elementi" value always ends with "_",
                                                ' followed by the sub-customer code when one invoice
                                                ' per shipping customer is made.
                                                ChkGruppo.ID = "CheckCreaFattura_" & CombinazioneSottoSottoKey & "_" & SottoSottoKey
                                                ChkGruppo.Attributes.Add("elementi", CombinazioneSottoSottoKey & "_" & SottoSottoKey)
                                            Else
                                                ChkGruppo.ID = "CheckCreaFattura_" & CombinazioneSottoSottoKey & "_"
                                                ChkGruppo.Attributes.Add("elementi", CombinazioneSottoSottoKey & "_")
                                            End If
                                            ChkGruppo.Attributes.Add("group", "elementi")
                                            ChkGruppo.Attributes.Add("onclick", OnClickPerButtonConferma)

                                            ColCheck.Controls.Add(ChkGruppo)
                                        End If

                                        ' Without per-shipping-customer invoices, one checkbox
                                        ' covers every sub-customer row of the entry.
                                        If FattSingolaXClieSped = False Then
                                            ColCheck.RowSpan = ElencoConsorziModPagSplittato.Count
                                        End If

                                        NuovaRiga.Cells.Add(ColCheck)

                                    End If

                                    ' The key is extended after the check cell is built. The
                                    ' create button below then targets this sub-customer alone,
                                    ' matching the checkbox's elementi.
                                    If FattSingolaXClieSped Then
                                        'aggiunto per mostrare gli elementi con modalità di fatturazione DA GRUPPO elemento separata dal cliente effettivo
                                        CombinazioneSottoSottoKey &= "_" & SottoSottoKey
                                    End If

                                    ColButton = New TableCell
                                    ColButton.Width = Unit.Percentage(3)
                                    ColButton.VerticalAlign = VerticalAlign.Top
                                    ColButton.HorizontalAlign = HorizontalAlign.Center
                                    ' Without FattSingolaXClieSped, the flag is only reset on the
                                    ' first row. A warning there therefore removes the create
                                    ' button from every row of the entry.
                                    If CheckModPagFattGruppo Then
                                        ColButton.Text = " "
                                    Else
                                        BtnGruppo = New HtmlInputButton
                                        ' Without FattSingolaXClieSped, every sub-customer row of
                                        ' an entry gets the same button ID and combination,
                                        ' because the key is not extended.
                                        BtnGruppo.ID = "ButtonCreaFattura_" & CombinazioneSottoSottoKey
                                        If Language.ContainsKey("creafattura") Then BtnGruppo.Attributes.Add("title", Language.Item("creafattura")) Else BtnGruppo.Attributes.Add("title", "creafattura")

                                        BtnGruppo.Attributes.Add("class", "ButtonAccept")
                                        ' As in the centralised branch, the create URL is Url plus
                                        ' the combination and a single confirmation.
                                        Dim SrcAlert As String = "&combinazione=" & CombinazioneSottoSottoKey
                                        SrcAlert &= "&confermato=windowdati"
                                        SrcAlert &= "&tipoconferma=singola"

                                        BtnGruppo.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');" & _
                                                                "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url & SrcAlert) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowfatturazione_elenco')")
                                        ColButton.Controls.Add(BtnGruppo)
                                    End If
                                    NuovaRiga.Cells.Add(ColButton)

                                    ' After the first sub-customer row, OrdineAttivo stays False,
                                    ' so later rows open new rows and skip the check cell unless
                                    ' FattSingolaXClieSped is on.
                                    OrdineAttivo = False
                                    Tabella.Rows.Add(NuovaRiga)
                                Next
                            Next

                        End If

                    Next

                    ' The customer cell spans every row written for all its causali.
                    ColCliente.RowSpan = NumRigheClientePrec
                    ' ColGruppo exists only in centralised mode, so in mass mode only the customer
                    ' cell gets the span.
                    If ColGruppo IsNot Nothing Then ColGruppo.RowSpan = NumRigheClientePrec

                Next

            End If
            ' This is True only when no group produced a checkbox. Then the confirm button is
            ' disabled, since nothing could be selected.
            If ConfermaAbilitata = True Then
                DisabilitaConferma = True
            End If

            ' No rows means no customer matched. A single message row is shown and confirmation is
            ' disabled.
            If Tabella.Rows.Count = 0 Then
                NuovaRiga = New TableRow

                Dim CellaClienti As New TableCell
                CellaClienti.Width = Unit.Percentage(100)
                CellaClienti.HorizontalAlign = HorizontalAlign.Center
                ' The message cell spans the full width. The text is the translated entry, or its
                ' key when Language has no entry.
                If Language.ContainsKey("nessunclientedisponibile") Then CellaClienti.Text = Language.Item("nessunclientedisponibile") Else CellaClienti.Text = "nessunclientedisponibile"

                NuovaRiga.Cells.Add(CellaClienti)
                Tabella.Rows.Add(NuovaRiga)
                ' Confirmation is disabled here even if the earlier flag test left it alone, so an
                ' empty table can never be confirmed.
                DisabilitaConferma = True

            End If

            ' The caller receives the table with the ByRef Url already extended and
            ' DisabilitaConferma possibly set to True.
            Return Tabella
        Catch ex As Exception
            ' The exception is logged with the current user. The caller gets Nothing, while Url
            ' and FattSingolaXClieSped may already have been changed before the failure.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

End Class
