' Renders the sales invoice held in TestataFatturaVendita as a read-only header table. The table
' covers number and date, holder, billing and shipping parties with their addresses and contacts,
' methods and carriers, banks, goods data, references, and totals in the invoice and company
' currencies. It also shows payment status and creation and change data. Codes are turned into
' descriptions with Utility.GetCodeValue and the FunzioniElementi lookups. The method reads the
' shared members Causale, Language, Login, ListaParametriPegasoWeb, ListaModuliScadenziari and
' NumeroDecimaliTotali without changing them. Some rows and blocks appear only under company
' settings or particular causale types.
Imports System.Data.Odbc
Imports PWKernel
Imports PWKernel.FunzioniDocumenti
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Siberix.ReportWriter
Imports System.Globalization
Imports TelnoVan
Imports System.Web.UI.HtmlControls
Imports ControlliWeb
Imports PWKernel.FunzioniFattureVendita
Imports GestioneFattureVendita.SchedaFatturaxlh

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl


#Region "Private Methods"

    ''' <summary>
    ''' Stampa su maschera i dati della testata Scheda fattura
    ''' </summary>
    Private Function StampaTabellaTestata_RigheDati(ByRef DBData As Odbc.OdbcConnection, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita) As System.Web.UI.WebControls.Table
        ' Builds the invoice header as a four-column table of label/value pairs from
        ' TestataFatturaVendita. DBData is the caller's connection and is never closed here.
        ' DBLocal is a separate connection on Login.DBString, used for the user name and
        ' last-change lookups. Any exception in the body is logged and the method returns Nothing,
        ' so the caller gets no table at all rather than a partial one.
        Dim DBLocal As New Odbc.OdbcConnection
        Try
            '****************************************************************************
            ' Descrizione parametri:
            'DBData --> Riferimento a DB connessione oggetto
            'ObjCausale --> Riferimento alla causale del documento
            '****************************************************************************

            DBLocal.ConnectionString = Login.DBString
            ' DBLocal is closed on the success path before returning and in the Catch. Anything
            ' thrown between these points reaches the Catch.
            DBLocal.Open()

            '********************************************
            'Lettura anagrafica intestatrio
            '********************************************
            Dim AziendaIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaVendita.IntestatarioOriginale)
            ' An empty code means the holder record was not found. Throwing here discards the
            ' whole table, not only this row.
            If Trim(AziendaIntestatario.Codice) = "" Then Throw New Exception("er_Intestatario")

            '********************************************
            'Scrittura tabella Testata
            '********************************************
            Dim TBLTestata As New Table
            ' The layout is label (10%), value (40%), label, value. Rows with fewer pairs use
            ' ColumnSpan 2, 3 or 4 so that every row fills four columns.
            TBLTestata.Width = Unit.Percentage(100)
            TBLTestata.CellPadding = 1
            TBLTestata.CellSpacing = 0

            'Riga 1
            Dim TRTestata As New TableRow
            Dim TDTestata As New TableCell

            ' Only a few cells set Width. These 10% and 40% values on the first row give the
            ' column proportions that the later rows follow.
            TDTestata.Width = Unit.Percentage(10)
            TDTestata.CssClass = "BlueCell"
            ' Every label looks up its key in Language and falls back to the key itself, so a
            ' missing translation shows the raw key instead of failing.
            If Me.Language.ContainsKey("numerofattura") Then
                TDTestata.Text += Me.Language.Item("numerofattura")
            Else
                TDTestata.Text += "numerofattura"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(40)
            ' Values from the invoice and from lookups are HTML-encoded before going into Text,
            ' which a TableCell writes out unescaped. The translated labels are inserted without
            ' encoding.
            TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.NumeroFattura)
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(10)
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("datafattura") Then
                TDTestata.Text = Me.Language.Item("datafattura")
            Else
                TDTestata.Text = "datafattura"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(40)
            ' DataFattura is a "yyyyMMdd" string shown as "dd/MM/yyyy". There is no IsDate check
            ' here, so a value in any other form makes ParseExact throw and the Catch returns
            ' Nothing.
            TDTestata.Text = Date.ParseExact(Me.TestataFatturaVendita.DataFattura, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)


            'Riga 2
            TRTestata = New TableRow

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("intestatario") Then
                TDTestata.Text = Me.Language.Item("intestatario")
            Else
                TDTestata.Text = "intestatario"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' The holder's company name comes from the record loaded at the start, not from a
            ' second lookup.
            TDTestata.Text += HttpUtility.HtmlEncode(Me.TestataFatturaVendita.IntestatarioOriginale + " - " + AziendaIntestatario.RagioneSociale)
            TRTestata.Cells.Add(TDTestata)

            ' The self-billing supplier pair appears only when the causale has a code and is of
            ' type Utente_SottosCorrentePassivo. Otherwise a single blank cell spanning 2 columns
            ' keeps the row at four columns.
            If Trim(ObjCausale.Codice) <> "" AndAlso ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Utente_SottosCorrentePassivo Then 'Se la causale prevede un fornitore autofattura allora lo visualizzo
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("fornautofatt") Then
                    TDTestata.Text = Me.Language.Item("fornautofatt")
                Else
                    TDTestata.Text = "fornautofatt"
                End If
                ' The short fornautofatt label carries the full fornitoreautofattura text as its
                ' tooltip, the same pattern used by the datadecpag, riffattele and user labels.
                If Me.Language.ContainsKey("fornitoreautofattura") Then
                    TDTestata.ToolTip = Me.Language.Item("fornitoreautofattura")
                Else
                    TDTestata.ToolTip = "fornitoreautofattura"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                If Trim(Me.TestataFatturaVendita.FornitoreAutofattura) <> "" Then
                    TDTestata.CssClass = "LinkCell"
                    ' Concatenating & "" turns a Nothing from the lookup into an empty string
                    ' before encoding.
                    TDTestata.Text = HttpUtility.HtmlEncode(Trim(Me.TestataFatturaVendita.FornitoreAutofattura) + " - " & Utility.GetCodeValue(DBData, "an_enti", Trim(Me.TestataFatturaVendita.FornitoreAutofattura), "CODICE", "RAGIONE", True) & "")
                    ' Uri.EscapeDataString keeps characters such as & or spaces in the supplier
                    ' code from breaking the query string of the tab opened on double-click.
                    TDTestata.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" + Uri.EscapeDataString(Me.TestataFatturaVendita.FornitoreAutofattura) + "&modalitascheda=visualizza"))
                End If
                ' The value cell is added even when the supplier is empty, so the row still has
                ' four cells.
                TRTestata.Cells.Add(TDTestata)
            Else
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                TDTestata.ColumnSpan = 2
                TRTestata.Cells.Add(TDTestata)
            End If

            TBLTestata.Rows.Add(TRTestata)

            'Riga partita IVA / codice fiscale
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("pivacodfisc") Then
                TDTestata.Text = Me.Language.Item("pivacodfisc")
            Else
                TDTestata.Text = "pivacodfisc"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.ColumnSpan = 3
            ' The tax code or VAT number spans the three remaining columns.
            TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.PIVACodFisc)
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            ' Riga causale
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("causale") Then
                TDTestata.Text = Me.Language.Item("causale")
            Else
                TDTestata.Text = "causale"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' With no causale code, the value cell is added empty.
            If Trim(ObjCausale.Codice) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Trim(ObjCausale.Codice) & " - " & Trim(ObjCausale.Descrizione))
            End If
            TRTestata.Cells.Add(TDTestata)


            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("valuta") Then
                TDTestata.Text = Me.Language.Item("valuta")
            Else
                TDTestata.Text = "valuta"
            End If
            TRTestata.Cells.Add(TDTestata)


            TDTestata = New TableCell
            If Me.TestataFatturaVendita.Valuta <> "" Then
                ' The currency name comes from an_nazioni matched on CODICEVALUTA. For example, in
                ' a company whose currency differs, USD with Cambio 1.1 reads "USD - <name> (1
                ' cambio = 1.1)" with an untranslated label.
                Dim TestoValuta As String = Me.TestataFatturaVendita.Valuta + " - " & Utility.GetCodeValue(DBData, "an_nazioni", Me.TestataFatturaVendita.Valuta, "CODICEVALUTA", "NOMEVALUTA") & ""


                ' The exchange note, as "(1 <label> = Cambio)", is added only for a foreign
                ' currency. CStr formats Cambio with the current culture.
                If Me.TestataFatturaVendita.Valuta <> Login.ValutaAzienda Then
                    TestoValuta += " (1 "

                    If Me.Language.ContainsKey("cambio") Then
                        TestoValuta += Me.Language.Item("cambio")
                    Else
                        TestoValuta += "cambio"
                    End If

                    TestoValuta += " = " + CStr(Me.TestataFatturaVendita.Cambio) + ")"
                End If
                ' The whole currency text, including the translated cambio label, is encoded in
                ' one call.
                TDTestata.Text = HttpUtility.HtmlEncode(TestoValuta)
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)
            TRTestata = New TableRow

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitapagamento") Then
                TDTestata.Text = Me.Language.Item("modalitapagamento")
            Else
                TDTestata.Text = "modalitapagamento"
            End If
            TRTestata.Cells.Add(TDTestata)


            TDTestata = New TableCell
            If Me.TestataFatturaVendita.ModalitaPagamento <> "" Then
                ' Payment, delivery and shipping method codes are each followed by the description
                ' from their own table: an_modpag, an_modcons and an_modsped. An empty code leaves
                ' the value cell empty.
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.ModalitaPagamento + " - " & Utility.GetCodeValue(DBData, "an_modpag", Me.TestataFatturaVendita.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("datadecpag") Then
                TDTestata.Text = Me.Language.Item("datadecpag")
            Else
                TDTestata.Text = "datadecpag"
            End If
            If Me.Language.ContainsKey("datadecorrenzapagamento") Then
                TDTestata.ToolTip = Me.Language.Item("datadecorrenzapagamento")
            Else
                TDTestata.ToolTip = "datadecorrenzapagamento"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' The payment start date is optional: the cell stays empty unless Utility.IsDate
            ' accepts the value.
            If Utility.IsDate(TestataFatturaVendita.DataDecorrenzaPag) Then
                ' In a custom format, the / is replaced by the current culture's date separator,
                ' so some cultures show another separator here and in the other dates.
                TDTestata.Text = Date.ParseExact(TestataFatturaVendita.DataDecorrenzaPag, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'Riga 3
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitaconsegna") Then
                TDTestata.Text = Me.Language.Item("modalitaconsegna")
            Else
                TDTestata.Text = "modalitaconsegna"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Me.TestataFatturaVendita.ModalitaConsegna <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.ModalitaConsegna + " - " & Utility.GetCodeValue(DBData, "an_modcons", Me.TestataFatturaVendita.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitaspedizione") Then
                TDTestata.Text = Me.Language.Item("modalitaspedizione")
            Else
                TDTestata.Text = "modalitaspedizione"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Me.TestataFatturaVendita.ModalitaSpedizione <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.ModalitaSpedizione + " - " & Utility.GetCodeValue(DBData, "an_modsped", Me.TestataFatturaVendita.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'Riga Vettore
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("vettore") Then
                TDTestata.Text = Me.Language.Item("vettore")
            Else
                TDTestata.Text = "vettore"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' Both carrier pairs use the same vettore label, and the second one shows Vettore2.
            ' Codes are trimmed for the lookup but shown untrimmed.
            If Trim(Me.TestataFatturaVendita.Vettore) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.Vettore + " - " & Utility.GetCodeValue(DBData, "an_enti", Trim(Me.TestataFatturaVendita.Vettore), "CODICE", "RAGIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("vettore") Then
                TDTestata.Text = Me.Language.Item("vettore")
            Else
                TDTestata.Text = "vettore"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.Vettore2) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.Vettore2 + " - " & Utility.GetCodeValue(DBData, "an_enti", Trim(Me.TestataFatturaVendita.Vettore2), "CODICE", "RAGIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'RIGA RAGGRUPPAMENTO
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                ' This row needs the company parameter DDTASSOCIATE to convert to True with CBool,
                ' which also accepts numeric text such as "1".
                TRTestata = New TableRow
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("raggrupparighe") Then
                    TDTestata.Text = Me.Language.Item("raggrupparighe")
                Else
                    TDTestata.Text = "raggrupparighe"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' There is no Case Else, so a value outside the three listed leaves the cell
                ' empty.
                Select Case TestataFatturaVendita.RaggruppaRighe
                    Case FunzioniFattureVendita.RaggrupaRighe.Nessuno
                        If Me.Language.ContainsKey("nessuno") Then
                            TDTestata.Text = Me.Language.Item("nessuno")
                        Else
                            TDTestata.Text = "nessuno"
                        End If

                    Case FunzioniFattureVendita.RaggrupaRighe.NonRaggruppare
                        If Me.Language.ContainsKey("nonraggruppare") Then
                            TDTestata.Text = Me.Language.Item("nonraggruppare")
                        Else
                            TDTestata.Text = "nonraggruppare"
                        End If

                    Case FunzioniFattureVendita.RaggrupaRighe.Raggruppa
                        If Me.Language.ContainsKey("raggruppa") Then
                            TDTestata.Text = Me.Language.Item("raggruppa")
                        Else
                            TDTestata.Text = "raggruppa"
                        End If

                End Select

                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' The unused half of the row is one blank cell spanning 2 columns.
                TDTestata.ColumnSpan = 2
                TDTestata.Text = "&nbsp;"
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)

            End If

            TRTestata = New TableRow
            TDTestata = New TableCell
            'Nuovo campo id SDI
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("idsdi") Then
                TDTestata.Text = Me.Language.Item("idsdi")
            Else
                TDTestata.Text = "idsdi"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' IdSdi is tested for Nothing before calling the .Trim method, which would throw on
            ' Nothing. The Trim() function used elsewhere returns an empty string for Nothing.
            If Me.TestataFatturaVendita.IdSdi IsNot Nothing AndAlso Me.TestataFatturaVendita.IdSdi.Trim <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.IdSdi.Trim)
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.ColumnSpan = 2
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)


            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell

            ' A full-width blank row separates the header sections.
            TDTestata.ColumnSpan = 4
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            ' The original holder block appears only when the holder differs from the billing
            ' customer and a holder address or contact is set. Ids of 0 or less mean not set.
            If Me.TestataFatturaVendita.IntestatarioOriginale <> Me.TestataFatturaVendita.ClienteFatturazione AndAlso (Me.TestataFatturaVendita.ContattoRifIntestatario > 0 OrElse Me.TestataFatturaVendita.IndirizzoIntestatario > 0) Then
                'Intestatario DDT e l'intestatario Fattura sono diversi
                TRTestata = New TableRow
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("intestatario") Then
                    TDTestata.Text = Me.Language.Item("intestatario")
                Else
                    TDTestata.Text = "intestatario"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' The holder is looked up again here through an_enti rather than reusing
                ' AziendaIntestatario.
                If Trim(Me.TestataFatturaVendita.IntestatarioOriginale) <> "" Then
                    TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.IntestatarioOriginale + " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaVendita.IntestatarioOriginale, "CODICE", "RAGIONE", True) & "")
                End If
                TRTestata.Cells.Add(TDTestata)

                ' Empty label and value cells complete the four columns of the holder row.
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)
                'Indirizzo e contatto di riferimento

                TRTestata = New TableRow
                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("indirizzo") Then
                    TDTestata.Text = Me.Language.Item("indirizzo")
                Else
                    TDTestata.Text = "indirizzo"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' Each address lookup runs only for an id above 0, so a holder block with only a
                ' contact leaves this cell empty.
                If TestataFatturaVendita.IndirizzoIntestatario > 0 Then
                    Dim ind = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFatturaVendita.IndirizzoIntestatario)
                    ' A lookup that finds no address returns Codice <= 0. The thrown code carries
                    ' the address id and aborts the whole table.
                    If ind.Codice <= 0 Then
                        Throw New Exception("er_Indirizzo_" & CStr(TestataFatturaVendita.IndirizzoIntestatario))
                    Else
                        ' The address is written as "Via,Civico CAP Localita Provincia", with no
                        ' space after the comma, and the country name is appended when Nazione >
                        ' 0.
                        TDTestata.Text = HttpUtility.HtmlEncode(ind.Via & "," & ind.Civico & " " & ind.CAP & " " & ind.Localita & " " & ind.Provincia)
                        If ind.Nazione > 0 Then
                            ' an_nazioni is matched on CODICE for addresses, on CODICEVALUTA for
                            ' the currency and on ISO3166 for the origin of goods, so each field
                            ' must hold the matching kind of key.
                            TDTestata.Text &= HttpUtility.HtmlEncode(" " & Utility.GetCodeValue(DBData, "an_nazioni", ind.Nazione, "CODICE", "DESCRIZIONE"))
                        End If
                    End If

                End If

                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("contattoriferimento") Then
                    TDTestata.Text = Me.Language.Item("contattoriferimento")
                Else
                    TDTestata.Text = "contattoriferimento"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                If TestataFatturaVendita.ContattoRifIntestatario > 0 Then
                    ' A contact lookup that returns a blank Codice aborts the table with an error
                    ' message naming the field.
                    Dim cont As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, TestataFatturaVendita.ContattoRifIntestatario)
                    If Trim(cont.Codice) = "" Then
                        Throw New Exception("er_TestataOfferta.ContattoRifIntestatario")
                    Else
                        ' The contact shows its description, then " Tel: " and " Fax: " only for
                        ' non-blank values. Each part is encoded on its own, so the labels are
                        ' added as plain text.
                        TDTestata.Text = HttpUtility.HtmlEncode(cont.Descrizione)

                        If Trim(cont.Telefono) <> "" Then
                            TDTestata.Text += " Tel: " & HttpUtility.HtmlEncode(cont.Telefono)
                        End If

                        If Trim(cont.Fax) <> "" Then
                            TDTestata.Text += " Fax: " & HttpUtility.HtmlEncode(cont.Fax)
                        End If
                    End If
                End If
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)
            End If

            ' The billing customer block is always shown, with its address and contact on the next
            ' row.
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("clientefatturazione") Then
                TDTestata.Text = Me.Language.Item("clientefatturazione")
            Else
                TDTestata.Text = "clientefatturazione"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.ClienteFatturazione) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.ClienteFatturazione + " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaVendita.ClienteFatturazione, "CODICE", "RAGIONE", True) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'Indirizzo e contatto di riferimento
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("indirizzo") Then
                TDTestata.Text = Me.Language.Item("indirizzo")
            Else
                TDTestata.Text = "indirizzo"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' Uses the same address format and failure rule as the holder address above. An id of
            ' 0 or less leaves the cell empty.
            If TestataFatturaVendita.IndirizzoClieFatt > 0 Then
                Dim ind = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFatturaVendita.IndirizzoClieFatt)
                If ind.Codice <= 0 Then
                    Throw New Exception("er_Indirizzo_" & CStr(TestataFatturaVendita.IndirizzoClieFatt))
                Else
                    TDTestata.Text = HttpUtility.HtmlEncode(ind.Via & "," & ind.Civico & " " & ind.CAP & " " & ind.Localita & " " & ind.Provincia)
                    If ind.Nazione > 0 Then
                        TDTestata.Text &= HttpUtility.HtmlEncode(" " & Utility.GetCodeValue(DBData, "an_nazioni", ind.Nazione, "CODICE", "DESCRIZIONE"))
                    End If
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("contattoriferimento") Then
                TDTestata.Text = Me.Language.Item("contattoriferimento")
            Else
                TDTestata.Text = "contattoriferimento"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If TestataFatturaVendita.ContattoRifFatturazione > 0 Then
                Dim cont As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, Me.TestataFatturaVendita.ContattoRifFatturazione)
                If Trim(cont.Codice) = "" Then
                    Throw New Exception("er_TestataOfferta.ContattoRifFatturazione")
                Else
                    TDTestata.Text = HttpUtility.HtmlEncode(cont.Descrizione)

                    If Trim(cont.Telefono) <> "" Then
                        TDTestata.Text += " Tel: " & HttpUtility.HtmlEncode(cont.Telefono)
                    End If

                    If Trim(cont.Fax) <> "" Then
                        TDTestata.Text += " Fax: " & HttpUtility.HtmlEncode(cont.Fax)
                    End If
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            ' Stays Nothing when RifClieSped is blank.
            Dim RifClienteSpedizione As PWKernel.FunzioniElementi.AnagraficaElementi = Nothing
            If Trim(Me.TestataFatturaVendita.RifClieSped) <> "" Then
                ' RifClieSped can hold a comma-separated list of entity codes. Only the first code
                ' is loaded here, for example C1 from "C1,C2". The full list is written out
                ' further down when there is more than one code.
                RifClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Me.TestataFatturaVendita.RifClieSped.Split(",")(0))
                If Trim(RifClienteSpedizione.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_RifClieSped_" & Me.TestataFatturaVendita.RifClieSped.Split(",")(0))
                End If
            End If

            Dim IndFornSped As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Nothing
            ' The shipping address is chosen in this order: the explicit IndirizzoClieSped, then
            ' the first address of the shipping customer, then the first address of the invoice
            ' holder. For example, with IndirizzoClieSped = 0, a shipping customer with no
            ' addresses and a holder with two addresses, the holder's first address is used.
            If Me.TestataFatturaVendita.IndirizzoClieSped > 0 Then
                IndFornSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, Me.TestataFatturaVendita.IndirizzoClieSped)

                ' An explicit shipping address id that does not resolve to Codice > 0 aborts the
                ' table.
                If IndFornSped.Codice <= 0 Then
                    Throw New Exception("er_IndirizzoAlternativo")
                End If
            Else
                'Se l'indirizzo non è impostato lo leggo dal cliente di spedizione
                'e in alternativa dall'indirizzo definito dell'intestatario principale
                If RifClienteSpedizione.Indirizzi IsNot Nothing AndAlso RifClienteSpedizione.Indirizzi.Count > 0 Then
                    IndFornSped = RifClienteSpedizione.Indirizzi(0)
                ElseIf AziendaIntestatario.Indirizzi.Count > 0 Then
                    ' The holder record used for this fallback is the one loaded at the start of
                    ' the method.
                    IndFornSped = AziendaIntestatario.Indirizzi(0)
                End If
            End If

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("spedizione") Then
                TDTestata.Text = Me.Language.Item("spedizione")
            Else
                TDTestata.Text = "spedizione"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' With several shipping codes, each code gets its own line as "code - company name".
            ' Each item is HTML-encoded before "<br/>" is appended, so the tag stays markup. The
            ' trailing "<br/>" (5 characters) is then cut off.
            If Me.TestataFatturaVendita.RifClieSped.Split(",").Count > 1 Then
                For Each fornitore As String In Me.TestataFatturaVendita.RifClieSped.Split(",")
                    TDTestata.Text &= HttpUtility.HtmlEncode(fornitore + " - " & Utility.GetCodeValue(DBData, "an_enti", fornitore, "CODICE", "RAGIONE", True) & "") & "<br/>"
                Next
                If TDTestata.Text.EndsWith("<br/>") Then TDTestata.Text = TDTestata.Text.Remove(TDTestata.Text.Length - 5, 5)
            Else
                ' With a single code, the address description replaces the customer name only when
                ' the shipping customer is the billing customer and the chosen address has a
                ' description. Otherwise the shipping customer is shown, and if there is none, the
                ' billing customer.
                If RifClienteSpedizione.Codice = Me.TestataFatturaVendita.ClienteFatturazione AndAlso IndFornSped.Codice > 0 AndAlso Trim(IndFornSped.Descrizione) <> "" Then
                    TDTestata.Text = HttpUtility.HtmlEncode(IndFornSped.Descrizione)
                ElseIf Trim(RifClienteSpedizione.Codice) <> "" Then
                    TDTestata.Text = HttpUtility.HtmlEncode(RifClienteSpedizione.Codice + " - " + RifClienteSpedizione.RagioneSociale)
                Else
                    TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.ClienteFatturazione + " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaVendita.ClienteFatturazione, "CODICE", "RAGIONE", True) & "")
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            ' Blank label and value cells pad the shipping row to four columns.
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'Indirizzo
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("indirizzo") Then
                TDTestata.Text = Me.Language.Item("indirizzo")
            Else
                TDTestata.Text = "indirizzo"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' The address cell stays empty when no address was resolved with Codice > 0.
            If IndFornSped.Codice > 0 Then
                TDTestata.Text = HttpUtility.HtmlEncode(IndFornSped.Via & "," & IndFornSped.Civico & " " & IndFornSped.CAP & " " & IndFornSped.Localita & " " & IndFornSped.Provincia)
                If IndFornSped.Nazione > 0 Then
                    TDTestata.Text &= HttpUtility.HtmlEncode(" " & Utility.GetCodeValue(DBData, "an_nazioni", IndFornSped.Nazione, "CODICE", "DESCRIZIONE"))
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("contattoriferimento") Then
                TDTestata.Text = Me.Language.Item("contattoriferimento")
            Else
                TDTestata.Text = "contattoriferimento"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' The shipping contact uses the same lookup, failure rule and Tel/Fax text as the
            ' other contacts.
            If Me.TestataFatturaVendita.ContattoRiFSpedizione > 0 Then
                Dim cont As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, Me.TestataFatturaVendita.ContattoRiFSpedizione)
                If Trim(cont.Codice) = "" Then
                    Throw New Exception("er_TestataOfferta.ContattoRiFSpedizione")
                Else
                    TDTestata.Text = HttpUtility.HtmlEncode(cont.Descrizione)

                    If Trim(cont.Telefono) <> "" Then
                        TDTestata.Text += " Tel: " & HttpUtility.HtmlEncode(cont.Telefono)
                    End If

                    If Trim(cont.Fax) <> "" Then
                        TDTestata.Text += " Fax: " & HttpUtility.HtmlEncode(cont.Fax)
                    End If
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            ' A blank separator row comes before the bank and goods section.
            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.ColumnSpan = 4
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("bancaappoggio") Then
                TDTestata.Text = Me.Language.Item("bancaappoggio")
            Else
                TDTestata.Text = "bancaappoggio"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.BancaAppoggio) <> "" Then
                Dim SottoInsieme As New System.Collections.Specialized.StringCollection
                ' The bank lookup is restricted to rows of the current company (Login.Azienda). It
                ' runs on Login.DBString, not on DBData.
                SottoInsieme.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                TDTestata.Text = HttpUtility.HtmlEncode(Utility.GetCodeValue(Login.DBString, "an_aziende_bank", Me.TestataFatturaVendita.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, SottoInsieme) & "")
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("originemerce") Then
                TDTestata.Text = Me.Language.Item("originemerce")
            Else
                TDTestata.Text = "originemerce"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.OrigineMerce) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.OrigineMerce + " - " & Utility.GetCodeValue(DBData, "an_nazioni", Me.TestataFatturaVendita.OrigineMerce, "ISO3166", "DESCRIZIONE"))
            Else
                TDTestata.Text = ""
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("bancacliente") Then
                TDTestata.Text = Me.Language.Item("bancacliente")
            Else
                TDTestata.Text = "bancacliente"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.BancaCliente) <> "" Then
                Dim ragioneSoc As String = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaVendita.BancaCliente, "CODICE", "DESCRIZIONE", True) & ""
                ' When the bank has no description, the raw bank code is shown instead.
                If ragioneSoc <> "" Then
                    TDTestata.Text += HttpUtility.HtmlEncode(ragioneSoc)
                Else
                    TDTestata.Text += HttpUtility.HtmlEncode(Me.TestataFatturaVendita.BancaCliente)
                End If
                TDTestata.Text += " (ABI : "
                Dim ABI As String = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaVendita.BancaCliente, "CODICE", "ABI", True) & ""
                ' ABI and CAB are left-padded with zeros to five characters, so "3069" becomes
                ' "03069". Longer values are left as they are.
                TDTestata.Text += HttpUtility.HtmlEncode(ABI.PadLeft(5, "0"c))
                TDTestata.Text += " CAB : "
                Dim CAB As String = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaVendita.BancaCliente, "CODICE", "CAB", True) & ""
                TDTestata.Text += HttpUtility.HtmlEncode(CAB.PadLeft(5, "0"c)) + ")"
            End If
            TRTestata.Cells.Add(TDTestata)

            ' A blank cell spanning 2 columns finishes the customer bank row.
            TDTestata = New TableCell
            TDTestata.ColumnSpan = 2
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("aspettoesterioredeibeni") Then
                TDTestata.Text = Me.Language.Item("aspettoesterioredeibeni")
            Else
                TDTestata.Text = "aspettoesterioredeibeni"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.ColumnSpan = 3
            ' When ASPETTOESTERIOREBENITABELLATO is true, both coded fields are looked up in
            ' an_aspbeni and a "<BR>" is always written between them, even if both are empty.
            ' Otherwise only field 1 is shown as free text. Boolean.Parse throws on anything other
            ' than true/false, which ends in the Catch.
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb.Item("ASPETTOESTERIOREBENITABELLATO")) Then
                If Me.TestataFatturaVendita.AspettoEsterioreDeiBeni1 <> "" Then
                    TDTestata.Text &= HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_aspbeni", Me.TestataFatturaVendita.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "")
                End If
                TDTestata.Text += "<BR>"
                If Me.TestataFatturaVendita.AspettoEsterioreDeiBeni2 <> "" Then
                    TDTestata.Text &= HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_aspbeni", Me.TestataFatturaVendita.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "")
                End If
            Else 'FreeText
                TDTestata.Text += HttpUtility.HtmlEncode(Me.TestataFatturaVendita.AspettoEsterioreDeiBeni1)
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("imballaggio") Then
                TDTestata.Text = Me.Language.Item("imballaggio")
            Else
                TDTestata.Text = "imballaggio"
            End If
            TRTestata.Cells.Add(TDTestata)

            ' The packaging cell reads "colli <Colli> pallet <Pallet> ". For example, 12 and 2
            ' give "colli 12 pallet 2 " with untranslated labels.
            TDTestata = New TableCell
            If Me.Language.ContainsKey("colli") Then
                TDTestata.Text += Me.Language("colli")
            Else
                TDTestata.Text += "colli"
            End If
            TDTestata.Text += " "
            ' N0 prints no decimals and uses the current culture's group separator.
            TDTestata.Text += Me.TestataFatturaVendita.Colli.ToString("N0")
            TDTestata.Text += " "
            If Me.Language.ContainsKey("pallet") Then
                TDTestata.Text += Me.Language.Item("pallet")
            Else
                TDTestata.Text += "pallet"
            End If
            TDTestata.Text += " "
            TDTestata.Text += Me.TestataFatturaVendita.Pallet.ToString("N0")
            TDTestata.Text += " "
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("peso") Then
                TDTestata.Text = Me.Language.Item("peso")
            Else
                TDTestata.Text = "peso"
            End If
            TRTestata.Cells.Add(TDTestata)

            ' The weight cell lists net, gross and pallet weight in that order. With untranslated
            ' labels and a culture using a dot as decimal separator, 10.5, 12 and 1 give "netto
            ' 10.50 KG lordo 12.00 KG pallet 1.00 KG".
            TDTestata = New TableCell
            If Me.Language.ContainsKey("netto") Then
                TDTestata.Text += Me.Language.Item("netto")
            Else
                TDTestata.Text += "netto"
            End If
            TDTestata.Text += " "

            ' Weights use 2 decimals and are always labelled KG.
            TDTestata.Text += Me.TestataFatturaVendita.PesoNetto.ToString("N2") + " KG"
            TDTestata.Text += " "

            If Me.Language.ContainsKey("lordo") Then
                TDTestata.Text += Me.Language.Item("lordo")
            Else
                TDTestata.Text += "lordo"
            End If
            TDTestata.Text += " "

            TDTestata.Text += Me.TestataFatturaVendita.PesoLordo.ToString("N2") + " KG"
            TDTestata.Text += " "

            If Me.Language.ContainsKey("pallet") Then
                TDTestata.Text += Me.Language.Item("pallet")
            Else
                TDTestata.Text += "pallet"
            End If
            TDTestata.Text += " "

            TDTestata.Text += Me.TestataFatturaVendita.PesoPallet.ToString("N2") + " KG"

            TRTestata.Cells.Add(TDTestata)
            TBLTestata.Rows.Add(TRTestata)

            ' This test uses Me.Causale, not the ObjCausale argument. For type
            ' Utente_SottosCorrentePassivo this row is skipped and the next row is relabelled as
            ' invoice reference and reference date.
            If Me.Causale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.Utente_SottosCorrentePassivo Then
                ' A blank separator row comes before the invoice references.
                TRTestata = New TableRow
                TDTestata = New TableCell
                TDTestata.ColumnSpan = 4
                TDTestata.Text = "&nbsp;"
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)

                TRTestata = New TableRow

                TDTestata = New TableCell
                TDTestata.VerticalAlign = VerticalAlign.Top
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("riferimentifatture") Then
                    TDTestata.Text = Me.Language.Item("riferimentifatture")
                Else
                    TDTestata.Text = "riferimentifatture"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' The references cell spans the three remaining columns and holds label controls
                ' rather than Text.
                TDTestata.ColumnSpan = 3
                If Trim(Me.TestataFatturaVendita.RiferimentiFatture) <> "" Then
                    Dim Fat As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
                    Dim lblFattura As Label = Nothing
                    ' RiferimentiFatture is a comma-separated list of invoice keys, and blank
                    ' entries are skipped. A key that loads with Chiave <= 0 aborts the whole
                    ' table. Each found invoice becomes a double-clickable "number del date" label
                    ' followed by a spacer label.
                    For Each fatt In Trim(Me.TestataFatturaVendita.RiferimentiFatture).Split(",")
                        If Trim(fatt) <> "" Then
                            ' Each key loads its own invoice header through DBData.
                            Fat = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, fatt)
                            If Fat.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & fatt)
                            Else
                                lblFattura = New Label
                                lblFattura.CssClass = "LinkCell"
                                ' The referenced invoice's DataFattura must also be a yyyyMMdd
                                ' string, otherwise ParseExact throws and the table is lost.
                                lblFattura.Text = HttpUtility.HtmlEncode(Fat.NumeroFattura + " " & If(Me.Language.ContainsKey("del"), Me.Language.Item("del"), "del") & " " & Date.ParseExact(Fat.DataFattura, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
                                ' Double-clicking opens the referenced invoice by its key in view
                                ' mode, through the tab-change script.
                                lblFattura.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneFattureVendita&page=6&chiavefattura=" & Fat.Chiave & "&modalitascheda=visualizza"))
                                TDTestata.Controls.Add(lblFattura)

                                lblFattura = New Label
                                ' Two non-breaking spaces separate consecutive invoice labels.
                                lblFattura.Text = "&nbsp;&nbsp;"
                                TDTestata.Controls.Add(lblFattura)
                            End If
                        End If
                    Next
                Else
                    ' An empty reference list leaves the cell blank.
                    TDTestata.Text = ""
                End If
                TRTestata.Cells.Add(TDTestata)
                TBLTestata.Rows.Add(TRTestata)
            End If

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Utente_SottosCorrentePassivo Then
                If Me.Language.ContainsKey("riferimentifatture") Then
                    TDTestata.Text = Me.Language.Item("riferimentifatture")
                Else
                    TDTestata.Text = "riferimentifatture"
                End If
            Else
                If Me.Language.ContainsKey("ddtriferimento") Then
                    TDTestata.Text = Me.Language.Item("ddtriferimento")
                Else
                    TDTestata.Text = "ddtriferimento"
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(35)
            ' NumeroDDTRiferimento fills the value cell under either label.
            TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.NumeroDDTRiferimento)
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Utente_SottosCorrentePassivo Then
                If Me.Language.ContainsKey("datarif") Then
                    TDTestata.Text = Me.Language.Item("datarif")
                Else
                    TDTestata.Text = "datarif"
                End If
            Else
                If Me.Language.ContainsKey("dataddtriferimento") Then
                    TDTestata.Text = Me.Language.Item("dataddtriferimento")
                Else
                    TDTestata.Text = "dataddtriferimento"
                End If
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(35)
            ' The DDT reference date is optional: anything Utility.IsDate rejects leaves the cell
            ' empty.
            If Utility.IsDate(Me.TestataFatturaVendita.DataDDTRiferimento) Then
                TDTestata.Text = Date.ParseExact(Me.TestataFatturaVendita.DataDDTRiferimento, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                TDTestata.Text = ""
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("motivazionedoc") Then
                TDTestata.Text = Me.Language.Item("motivazionedoc")
            Else
                TDTestata.Text = "motivazionedoc"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            If Trim(Me.TestataFatturaVendita.MotivazioneDoc) <> "" Then
                ' The document reason code is followed by its description from an_motiv_notecr.
                TDTestata.Text = HttpUtility.HtmlEncode(Me.TestataFatturaVendita.MotivazioneDoc + " - " & Utility.GetCodeValue(DBData, "an_motiv_notecr", Me.TestataFatturaVendita.MotivazioneDoc, "CODICE", "DESCRIZIONE", True))
            Else
                TDTestata.Text = ""
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("riffattele") Then
                TDTestata.Text = Me.Language.Item("riffattele")
            Else
                TDTestata.Text = "riffattele"
            End If
            If Me.Language.ContainsKey("riferimentifattele") Then
                TDTestata.ToolTip = Me.Language.Item("riferimentifattele")
            Else
                TDTestata.ToolTip = "riferimentifattele"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            ' RifFattEle is shown trimmed and encoded, with no lookup.
            TDTestata.Text = HttpUtility.HtmlEncode(Trim(Me.TestataFatturaVendita.RifFattEle))
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.ColumnSpan = 4
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            ' Unlike the other labels, Translate is used here for the lookup of "ftdaemettere".
            TDTestata.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.Language, "ftdaemettere", "")
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            Dim TickImg As HtmlInputButton = New HtmlInputButton
            ' The button only shows a tick or cross icon through its CSS class and has no handler
            ' attached here.
            If Me.TestataFatturaVendita.FattDaEmettere Then
                TickImg.Attributes.Add("class", "ButtonTick")
            Else
                TickImg.Attributes.Add("class", "ButtonClose")
            End If

            TDTestata.Controls.Add(TickImg)

            ' The date is parsed only when FattDaEmettere is true, so DataFattDaEmettere must then
            ' be a "yyyyMMdd" string or the table is lost.
            If Me.TestataFatturaVendita.FattDaEmettere Then
                Dim lblData As New Label
                lblData.Text = " dt. " & Date.ParseExact(Me.TestataFatturaVendita.DataFattDaEmettere, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                TDTestata.Controls.Add(lblData)
            End If

            TRTestata.Cells.Add(TDTestata)

            ' A blank cell spanning 2 columns forms the right half of the row.
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            TDTestata.ColumnSpan = 2
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totalefattura") Then
                TDTestata.Text = Me.Language.Item("totalefattura")
            Else
                TDTestata.Text = "totalefattura"
            End If

            TRTestata.Cells.Add(TDTestata)


            TDTestata = New TableCell
            ' Amounts in this block are prefixed with the invoice currency code and use
            ' NumeroDecimaliTotali decimals.
            TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
            ' The invoice total is Totale + TotaleImposte - vaScontoPag. For example, 1000 + 220 -
            ' 20 gives 1,200.00 when NumeroDecimaliTotali is 2. Split-payment tax is not part of
            ' this sum.
            TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.Totale + Me.TestataFatturaVendita.TotaleImposte - TestataFatturaVendita.vaScontoPag)).ToString("N" & NumeroDecimaliTotali)

            'Eventuale nota di sconto pagamento
            If Me.TestataFatturaVendita.ScontoPagamento <> 0 Then
                Dim nota As String = ""
                If Me.Language.ContainsKey("compresoscontopagamento") Then
                    nota = Me.Language.Item("compresoscontopagamento")
                Else
                    nota = "compresoscontopagamento"
                End If
                ' The %PARAMETRO% placeholder in the translated note takes the discount percentage
                ' with 2 decimals, so 2 becomes "2.00%". The note follows the amount with no
                ' separator added here.
                TDTestata.Text += nota.Replace("%PARAMETRO%", Me.TestataFatturaVendita.ScontoPagamento.ToString("N2") + "%")
            End If

            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totaleimponibile") Then
                TDTestata.Text = Me.Language.Item("totaleimponibile")
            Else
                TDTestata.Text = "totaleimponibile"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
            ' "N" & NumeroDecimaliTotali builds the format, so 3 gives N3 and 1234.5 shows as
            ' 1,234.500 in an en-US culture. Double.Parse(CStr(...)) turns the value into a Double
            ' through text in the current culture before formatting.
            TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.Totale)).ToString("N" & NumeroDecimaliTotali)

            ' The subtraction is shown only when there is a payment discount and its type is not
            ' Imponibile. Both operands are rounded to 2 decimals away from zero before
            ' subtracting, so Totale 100.125 minus vaScontoPag 10 shows 90.13, whatever
            ' NumeroDecimaliTotali is.
            If Me.TestataFatturaVendita.vaScontoPag <> 0 AndAlso Me.TestataFatturaVendita.tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.Imponibile Then

                TDTestata.Text &= " - " + Double.Parse(CStr(Me.TestataFatturaVendita.vaScontoPag)).ToString("N" & NumeroDecimaliTotali) & " = " + Double.Parse(CStr(Math.Round(Me.TestataFatturaVendita.Totale, 2, MidpointRounding.AwayFromZero) - Math.Round(Me.TestataFatturaVendita.vaScontoPag, 2, MidpointRounding.AwayFromZero))).ToString("N" & NumeroDecimaliTotali)

            End If

            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow

            ' Either the payment discount pair or a blank cell spanning 2 columns is added, so the
            ' tax pair always lands in columns 3 and 4.
            If Me.TestataFatturaVendita.vaScontoPag <> 0 Then

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totalescontopagamento") Then
                    TDTestata.Text = Me.Language.Item("totalescontopagamento")
                Else
                    TDTestata.Text = "totalescontopagamento"
                End If
                TRTestata.Cells.Add(TDTestata)


                TDTestata = New TableCell
                TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
                ' The payment discount amount itself, in the invoice currency.
                TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.vaScontoPag)).ToString("N" & NumeroDecimaliTotali)


                TRTestata.Cells.Add(TDTestata)
            Else
                TDTestata = New TableCell
                TDTestata.ColumnSpan = 2
                TDTestata.Text = "&nbsp;"
                TRTestata.Cells.Add(TDTestata)

            End If

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totaleimposte") Then
                TDTestata.Text = Me.Language.Item("totaleimposte")
            Else
                TDTestata.Text = "totaleimposte"
            End If
            TRTestata.Cells.Add(TDTestata)


            TDTestata = New TableCell
            TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
            ' The displayed tax is TotaleImposte plus TotaleImpSplit. For example, 100 + 22 shows
            ' 122.00, followed by the split share "(… 22.00)" only when TotaleImpSplit > 0.
            TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.TotaleImposte + Me.TestataFatturaVendita.TotaleImpSplit)).ToString("N" & NumeroDecimaliTotali)

            ' Three non-breaking spaces follow the tax amount whether or not the split note is
            ' added.
            TDTestata.Text += "&nbsp&nbsp&nbsp"
            'Aggiungo il trattamento dello split paymente
            If Me.TestataFatturaVendita.TotaleImpSplit > 0 Then
                If Me.Language.ContainsKey("dicuiinsplit") Then
                    TDTestata.Text += "(" & Me.Language.Item("dicuiinsplit")
                Else
                    TDTestata.Text += "(dicuiinsplit"
                End If

                TDTestata.Text += "&nbsp&nbsp&nbsp" & Double.Parse(CStr(Me.TestataFatturaVendita.TotaleImpSplit)).ToString("N" & NumeroDecimaliTotali)
                TDTestata.Text += ")"
            End If


            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            ' The withholding row appears only when TotRitenuta is not zero.
            If Me.TestataFatturaVendita.TotRitenuta <> 0 Then
                TRTestata = New TableRow

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totaleritenute") Then
                    TDTestata.Text = Me.Language.Item("totaleritenute")
                Else
                    TDTestata.Text = "totaleritenute"
                End If
                TRTestata.Cells.Add(TDTestata)


                TDTestata = New TableCell
                TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
                ' The withholding row shows the total withheld, then the amount left after
                ' subtracting it.
                TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.TotRitenuta)).ToString("N" & NumeroDecimaliTotali)
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totalemenoritenute") Then
                    TDTestata.Text = Me.Language.Item("totalemenoritenute")
                Else
                    TDTestata.Text = "totalemenoritenute"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.Text = Me.TestataFatturaVendita.Valuta + " "
                ' The amount net of withholding is total + tax - payment discount - withholding.
                ' For example, 1000 + 220 - 20 - 200 = 1000.00.
                TDTestata.Text += Double.Parse(CStr(Me.TestataFatturaVendita.Totale + Me.TestataFatturaVendita.TotaleImposte - Me.TestataFatturaVendita.vaScontoPag - Me.TestataFatturaVendita.TotRitenuta)).ToString("N" & NumeroDecimaliTotali)

                'Eventuale nota di sconto pagamento
                If Me.TestataFatturaVendita.ScontoPagamento <> 0 Then
                    Dim nota As String = ""
                    If Me.Language.ContainsKey("compresoscontopagamento") Then
                        nota = Me.Language.Item("compresoscontopagamento")
                    Else
                        nota = "compresoscontopagamento"
                    End If
                    ' The same payment discount note follows the net-of-withholding amount.
                    TDTestata.Text += nota.Replace("%PARAMETRO%", Me.TestataFatturaVendita.ScontoPagamento.ToString("N2") + "%")
                End If


                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)
            End If

            'Dati valuta predefinita Azienda
            If Login.ValutaAzienda <> Me.TestataFatturaVendita.Valuta Then
                ' This block repeats the totals divided by Cambio, matching the "1 cambio =
                ' Cambio" note. With Cambio 1.2, an invoice total of 1,200 shows as 1,000.00 in
                ' the company currency.
                TRTestata = New TableRow

                TDTestata = New TableCell
                TDTestata.ColumnSpan = 4
                TDTestata.Text = "&nbsp;"
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)


                TRTestata = New TableRow

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totalefattura") Then
                    TDTestata.Text = Me.Language.Item("totalefattura")
                Else
                    TDTestata.Text = "totalefattura"
                End If

                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                ' Amounts in this block are prefixed with the company currency code.
                TDTestata.Text = Login.ValutaAzienda + " "
                TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.Totale + Me.TestataFatturaVendita.TotaleImposte - Me.TestataFatturaVendita.vaScontoPag) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)

                'Eventuale nota di sconto pagamento
                If Me.TestataFatturaVendita.ScontoPagamento <> 0 Then
                    Dim nota As String = ""
                    If Me.Language.ContainsKey("compresoscontopagamento") Then
                        nota = Me.Language.Item("compresoscontopagamento")
                    Else
                        nota = "compresoscontopagamento"
                    End If
                    TDTestata.Text += nota.Replace("%PARAMETRO%", Me.TestataFatturaVendita.ScontoPagamento.ToString("N2") + "%")
                End If

                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totaleimponibile") Then
                    TDTestata.Text = Me.Language.Item("totaleimponibile")
                Else
                    TDTestata.Text = "totaleimponibile"
                End If
                TRTestata.Cells.Add(TDTestata)


                TDTestata = New TableCell
                TDTestata.Text = Login.ValutaAzienda + " "
                ' Taxable amount in company currency is Totale / Cambio, for example 1000 / 1.25 =
                ' 800.00.
                TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.Totale) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)

                ' As in the invoice-currency row, both operands are rounded to 2 decimals before
                ' subtracting, and the difference is then divided by Cambio.
                If Me.TestataFatturaVendita.vaScontoPag <> 0 And Me.TestataFatturaVendita.tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.Imponibile Then
                    TDTestata.Text &= " - " & Double.Parse(CStr(Me.TestataFatturaVendita.vaScontoPag / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali) & " = " + Double.Parse(CStr((Math.Round(Me.TestataFatturaVendita.Totale, 2, MidpointRounding.AwayFromZero) - Math.Round(Me.TestataFatturaVendita.vaScontoPag, 2, MidpointRounding.AwayFromZero)) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)

                End If

                ' Unlike the invoice-currency block, this split note also needs TotaleImposte > 0.
                ' It shows (Totale + TotaleImposte - TotaleImpSplit) / Cambio, so 1000 + 220 - 220
                ' with Cambio 1.25 gives 800.00.
                TDTestata.Text += "&nbsp&nbsp&nbsp"
                'Aggiungo il trattamento dello split paymente
                If Me.TestataFatturaVendita.TotaleImposte > 0 AndAlso Me.TestataFatturaVendita.TotaleImpSplit > 0 Then
                    If Me.Language.ContainsKey("totaleimponibilesplit") Then
                        TDTestata.Text += Me.Language.Item("totaleimponibilesplit")
                    Else
                        TDTestata.Text += "totaleimponibilesplit"
                    End If

                    TDTestata.Text += "&nbsp&nbsp&nbsp" & Double.Parse(CStr((Me.TestataFatturaVendita.Totale + Me.TestataFatturaVendita.TotaleImposte - Me.TestataFatturaVendita.TotaleImpSplit) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)

                End If

                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)

                TRTestata = New TableRow

                If Me.TestataFatturaVendita.vaScontoPag <> 0 Then

                    TDTestata = New TableCell
                    TDTestata.CssClass = "BlueCell"
                    If Me.Language.ContainsKey("totalescontopagamento") Then
                        TDTestata.Text = Me.Language.Item("totalescontopagamento")
                    Else
                        TDTestata.Text = "totalescontopagamento"
                    End If
                    TRTestata.Cells.Add(TDTestata)


                    TDTestata = New TableCell
                    TDTestata.Text = Login.ValutaAzienda + " "
                    ' The payment discount divided by Cambio.
                    TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.vaScontoPag) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)


                    TRTestata.Cells.Add(TDTestata)
                Else
                    TDTestata = New TableCell
                    TDTestata.ColumnSpan = 2
                    TDTestata.Text = "&nbsp;"
                    TRTestata.Cells.Add(TDTestata)

                End If

                TDTestata = New TableCell
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totaleimposte") Then
                    TDTestata.Text = Me.Language.Item("totaleimposte")
                Else
                    TDTestata.Text = "totaleimposte"
                End If
                TRTestata.Cells.Add(TDTestata)


                TDTestata = New TableCell
                TDTestata.Text = Login.ValutaAzienda + " "
                ' The tax shown here is TotaleImposte alone divided by Cambio, without adding
                ' TotaleImpSplit as the invoice-currency row does.
                TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.TotaleImposte) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)


                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)

                ' Withholding amounts in company currency, shown only when TotRitenuta is not
                ' zero.
                If Me.TestataFatturaVendita.TotRitenuta <> 0 Then
                    TRTestata = New TableRow

                    TDTestata = New TableCell
                    TDTestata.CssClass = "BlueCell"
                    If Me.Language.ContainsKey("totaleritenute") Then
                        TDTestata.Text = Me.Language.Item("totaleritenute")
                    Else
                        TDTestata.Text = "totaleritenute"
                    End If
                    TRTestata.Cells.Add(TDTestata)


                    TDTestata = New TableCell
                    TDTestata.Text = Login.ValutaAzienda + " "
                    TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.TotRitenuta) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)
                    TRTestata.Cells.Add(TDTestata)

                    TDTestata = New TableCell
                    TDTestata.CssClass = "BlueCell"
                    If Me.Language.ContainsKey("totalemenoritenute") Then
                        TDTestata.Text = Me.Language.Item("totalemenoritenute")
                    Else
                        TDTestata.Text = "totalemenoritenute"
                    End If
                    TRTestata.Cells.Add(TDTestata)

                    TDTestata = New TableCell
                    TDTestata = New TableCell
                    TDTestata.Text = Login.ValutaAzienda + " "
                    ' The net of withholding is (Totale + TotaleImposte - vaScontoPag -
                    ' TotRitenuta) / Cambio. For example, (1000 + 220 - 20 - 200) / 1.25 = 800.00.
                    TDTestata.Text += Double.Parse(CStr((Me.TestataFatturaVendita.Totale + Me.TestataFatturaVendita.TotaleImposte - Me.TestataFatturaVendita.vaScontoPag - Me.TestataFatturaVendita.TotRitenuta) / Me.TestataFatturaVendita.Cambio)).ToString("N" & NumeroDecimaliTotali)

                    'Eventuale nota di sconto pagamento
                    If Me.TestataFatturaVendita.ScontoPagamento <> 0 Then
                        Dim nota As String = ""
                        If Me.Language.ContainsKey("compresoscontopagamento") Then
                            nota = Me.Language.Item("compresoscontopagamento")
                        Else
                            nota = "compresoscontopagamento"
                        End If
                        TDTestata.Text += nota.Replace("%PARAMETRO%", Me.TestataFatturaVendita.ScontoPagamento.ToString("N2") + "%")
                    End If


                    TRTestata.Cells.Add(TDTestata)

                    TBLTestata.Rows.Add(TRTestata)
                End If
            End If


            'AvanzamentoPagamenti e EsitoPagamenti
            If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari.Item("SCADENZIARIOCLIENTI")) Then
                ' This block runs only when ListaModuliScadenziari has SCADENZIARIOCLIENTI set to
                ' True. Boolean.Parse throws on any other text, and the table is then lost.
                TRTestata = New TableRow
                TDTestata = New TableCell
                TDTestata.ColumnSpan = 4
                TDTestata.Text = "&nbsp;"
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)

                TRTestata = New TableRow
                TDTestata = New TableCell
                ' This row uses 15% and 35% widths instead of 10% and 40%.
                TDTestata.Width = Unit.Percentage(15)

                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("statoscadenze") Then
                    TDTestata.Text = Me.Language.Item("statoscadenze")
                Else
                    TDTestata.Text = "statoscadenze"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.Width = Unit.Percentage(35)
                ' Neither Select has a Case Else, so an unlisted status leaves its cell empty and
                ' without a colour class.
                Select Case TestataFatturaVendita.AvanzamentoPagamento
                    Case PWKernel.FunzioniFattureVendita.StatoPagamentoFattura.NonGestito
                        TDTestata.CssClass = "OrangeCell"
                        If Me.Language.ContainsKey("nongestito") Then
                            TDTestata.Text = Me.Language.Item("nongestito")
                        Else
                            TDTestata.Text = "nongestito"
                        End If

                    Case PWKernel.FunzioniFattureVendita.StatoPagamentoFattura.EmessaScadenza
                        TDTestata.CssClass = "GreenCell"
                        If Me.Language.ContainsKey("emessascadenza") Then
                            TDTestata.Text = Me.Language.Item("emessascadenza")
                        Else
                            TDTestata.Text = "emessascadenza"
                        End If

                End Select
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.Width = Unit.Percentage(15)
                TDTestata.CssClass = "BlueCell"
                If Me.Language.ContainsKey("statopagamento") Then
                    TDTestata.Text = Me.Language.Item("statopagamento")
                Else
                    TDTestata.Text = "statopagamento"
                End If
                TRTestata.Cells.Add(TDTestata)

                TDTestata = New TableCell
                TDTestata.Width = Unit.Percentage(35)
                ' Payment outcomes are coloured by class: SenzaEsito red, EsitoParziale orange,
                ' Pagato green.
                Select Case TestataFatturaVendita.EsitoPagamento
                    Case PWKernel.FunzioniFattureVendita.EsitoPagamentoFattura.SenzaEsito
                        TDTestata.CssClass = "RedCell"
                        If Me.Language.ContainsKey("senzaesito") Then
                            TDTestata.Text = Me.Language.Item("senzaesito")
                        Else
                            TDTestata.Text = "senzaesito"
                        End If

                    Case PWKernel.FunzioniFattureVendita.EsitoPagamentoFattura.EsitoParziale
                        TDTestata.CssClass = "OrangeCell"
                        If Me.Language.ContainsKey("esitoparziale") Then
                            TDTestata.Text = Me.Language.Item("esitoparziale")
                        Else
                            TDTestata.Text = "esitoparziale"
                        End If

                    Case PWKernel.FunzioniFattureVendita.EsitoPagamentoFattura.Pagato
                        TDTestata.CssClass = "GreenCell"
                        If Me.Language.ContainsKey("pagato") Then
                            TDTestata.Text = Me.Language.Item("pagato")
                        Else
                            TDTestata.Text = "pagato"
                        End If
                End Select
                TRTestata.Cells.Add(TDTestata)

                TBLTestata.Rows.Add(TRTestata)
            End If

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.ColumnSpan = 4
            TDTestata.Text = "&nbsp;"
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            TRTestata = New TableRow
            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            TDTestata.Width = Unit.Percentage(10)
            ' Creation and last-change data close the table on one row.
            If Me.Language.ContainsKey("usrcreazione") Then
                TDTestata.Text = Me.Language.Item("usrcreazione")
            Else
                TDTestata.Text = "usrcreazione"
            End If
            If Me.Language.ContainsKey("usercreazione") Then
                TDTestata.ToolTip = Me.Language("usercreazione")
            Else
                TDTestata.ToolTip = "usercreazione"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(40)

            ' For a blank creator, the codes listed here, or any code containing "admin", no name
            ' is looked up and only " - " precedes the creation time. Other codes are resolved to
            ' "NOME COGNOME" through DBLocal.
            If Trim(Me.TestataFatturaVendita.UserCreazione) = "" OrElse Trim(Me.TestataFatturaVendita.UserCreazione) = "jalvevio" OrElse Trim(Me.TestataFatturaVendita.UserCreazione) = "import" OrElse Trim(Me.TestataFatturaVendita.UserCreazione) = "admetm" OrElse Trim(Me.TestataFatturaVendita.UserCreazione).ToString().IndexOf("admin") > -1 Then
                TDTestata.Text = " - "
            Else
                ' The value column is given as a CONCAT expression, so the name and surname come
                ' back joined by a space. The & "" turns a missing user into an empty name before
                ' " - ".
                TDTestata.Text = HttpUtility.HtmlEncode(Utility.GetCodeValue(DBLocal, "an_utenti", Me.TestataFatturaVendita.UserCreazione, "CODICE", "CONCAT(NOME,' ',COGNOME) ") & "") & " - "
            End If

            ' DataCreazione is a date value, shown with seconds, unlike the "yyyyMMdd" strings
            ' above.
            TDTestata.Text += Me.TestataFatturaVendita.DataCreazione.ToString("dd/MM/yyyy HH:mm:ss")
            TRTestata.Cells.Add(TDTestata)


            Dim ultmod, datamod As String
            ' Both values start empty, so if RecuperaDataUtenteUltMod leaves them empty the cell
            ' shows " - " followed by a space.
            datamod = ""
            ultmod = ""
            ' RecuperaDataUtenteUltMod receives both connections, the table dt_fatven_head, its
            ' key column CHIAVE, this invoice's key, and the ultmod and datamod variables to fill.
            FunzioniPegasoWeb.RecuperaDataUtenteUltMod(DBLocal, DBData, "dt_fatven_head", "CHIAVE", Me.TestataFatturaVendita.Chiave, ultmod, datamod)

            TDTestata = New TableCell
            TDTestata.CssClass = "BlueCell"
            TDTestata.Width = Unit.Percentage(10)
            If Me.Language.ContainsKey("usrultmod") Then
                TDTestata.Text = Me.Language.Item("usrultmod") + " - "
            Else
                ' The fallback text here differs in case from the lookup key.
                TDTestata.Text = "UsrUltMod - "
            End If
            If Me.Language.ContainsKey("userultimamod") Then
                TDTestata.ToolTip = Me.Language.Item("userultimamod")
            Else
                TDTestata.ToolTip = "UsrUltMod"
            End If
            TRTestata.Cells.Add(TDTestata)

            TDTestata = New TableCell
            TDTestata.Width = Unit.Percentage(40)
            ' The cell reads "<date> - <user>". A missing date leaves " - " at the start.
            If Trim(datamod) <> "" Then
                TDTestata.Text = HttpUtility.HtmlEncode(datamod) + " - "
            Else
                TDTestata.Text = " - "
            End If
            If Trim(ultmod) <> "" Then
                TDTestata.Text += HttpUtility.HtmlEncode(ultmod)
            Else
                TDTestata.Text += " "
            End If
            TRTestata.Cells.Add(TDTestata)

            TBLTestata.Rows.Add(TRTestata)

            'Return

            DBLocal.Close()

            ' Only DBLocal is closed before returning, and DBData is left as the caller passed it.
            Return TBLTestata
        Catch ex As Exception
            '*************************************************
            'GESTIONE ERRORE
            '*************************************************
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged with the current user and DBLocal is closed if still open.
            ' Returning Nothing means callers must handle a missing table.
            If DBLocal.State <> ConnectionState.Closed Then DBLocal.Close()
            Return Nothing
            '-----------------------------------------

        End Try
    End Function


#End Region

End Class
