' Builds the header block printed for a proforma invoice as a four-column Web Forms table,
' alternating label cells and value cells row by row. Every value comes from the
' TestataFatturaProforma record or from code-to-description lookups on the open ODBC connection
' through Utility.GetCodeValue and the PWKernel.FunzioniElementi helpers. Label text comes from
' the Language dictionary and falls back to the key itself when no translation exists. The rows
' cover invoice identity, holder, payment and shipping details, billing and delivery addresses
' with contacts, banks, goods appearance, packaging and weights. They end with totals, repeated in
' the company currency when the invoice currency differs. Any exception is logged and turns into a
' Nothing result, so the caller must handle a missing table.
Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl


#Region "Gestione Stampa"

    ''' <summary>
    ''' Returns the filled table, or Nothing if any step throws. The er_ messages raised below, a
    ''' bad date or a failed parse all end in the Catch block and are logged there, not passed on.
    ''' DBData must be open because every lookup below runs on it; only the bank lookup uses the
    ''' connection string from Login.
    ''' </summary>
    Private Function StampaTabellaTestata_RigheDati(ByRef DBData As Odbc.OdbcConnection) As Web.UI.WebControls.Table
        Try

            ' One helper instance serves the holder, the alternative delivery address and both
            ' contact lookups further down.
            Dim objElementi As New PWKernel.FunzioniElementi(Me.Login)


            Dim objAnagaficaElemento As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Loads the invoice holder with the PrimoIndirizzoAvanzato address mode. Only
            ' Indirizzi(0) is read later, both for the billing address and as the default delivery
            ' address.
            objAnagaficaElemento = objElementi.PrelevaAnagraficaElementi(DBData, Me.TestataFatturaProforma.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.PrimoIndirizzoAvanzato, False, False, False, False, False)
            ' Appending "" turns a Nothing code into an empty string so Trim cannot fail. A holder
            ' with no code stops the build before any row exists.
            If (objAnagaficaElemento.Codice & "").Trim = "" Then
                Throw New Exception("er_Intestatario")
            End If


            'Creo quindi la tabella di stampa della testata fattura
            Dim NewTable As New Web.UI.WebControls.Table


            ' The table fills the container width. The 10/40/10/40 percent widths set on the first
            ' row give the label and value columns that every later row follows.
            NewTable.Width = Web.UI.WebControls.Unit.Percentage(100)
            NewTable.CellPadding = 1
            NewTable.CellSpacing = 0

            Dim myRow As New Web.UI.WebControls.TableRow
            Dim myCell As New Web.UI.WebControls.TableCell

            ' Label cells get the BlueCell class, and value cells get no class.
            myCell.Width = Web.UI.WebControls.Unit.Percentage(10)
            myCell.CssClass = "BlueCell"
            ' When a key has no translation, the raw key is shown as the label, so a missing entry
            ' shows up as its key rather than as a blank.
            If Me.Language.ContainsKey("numerofattura") Then
                myCell.Text &= Me.Language("numerofattura")
            Else
                myCell.Text &= "numerofattura"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.Width = Web.UI.WebControls.Unit.Percentage(40)
            ' A revision number above zero is appended after a slash, so invoice 125 at revision 2
            ' prints as "125/2", and revision 0 prints just "125".
            If TestataFatturaProforma.Revisione > 0 Then
                myCell.Text = Me.TestataFatturaProforma.NumeroFattura & "/" & Me.TestataFatturaProforma.Revisione
            Else
                myCell.Text = Me.TestataFatturaProforma.NumeroFattura
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.Width = Web.UI.WebControls.Unit.Percentage(10)
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("datafattura") Then
                myCell.Text = Me.Language("datafattura")
            Else
                myCell.Text = "datafattura"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.Width = Web.UI.WebControls.Unit.Percentage(40)
            ' DataFattura is stored as yyyyMMdd text and shown as dd/MM/yyyy, so "20240315"
            ' becomes "15/03/2024". A value in any other shape throws here and the whole table
            ' becomes Nothing.
            myCell.Text = Date.ParseExact(Me.TestataFatturaProforma.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("intestatario") Then
                myCell.Text = Me.Language("intestatario")
            Else
                myCell.Text = "intestatario"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The holder value spans the three remaining columns so the row still totals four.
            myCell.ColumnSpan = 3

            ' Shows the code followed by the company name from an_enti, looked up by CODICE.
            ' Appending "" covers a Nothing lookup result, and the whole string is HTML-encoded
            ' because it goes into Text as raw markup.
            myCell.Text &= System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.IntestatarioOriginale & " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaProforma.IntestatarioOriginale, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("causale") Then
                myCell.Text = Me.Language("causale")
            Else
                myCell.Text = "causale"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell


            ' An empty causale leaves the value cell blank, which avoids a lookup with an empty
            ' code. The same guard pattern repeats for currency, payment, delivery, shipping and
            ' carriers.
            If Me.TestataFatturaProforma.Causale <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.Causale & " - " & Utility.GetCodeValue(DBData, "an_causaliven", Me.TestataFatturaProforma.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("valuta") Then
                myCell.Text = Me.Language("valuta")
            Else
                myCell.Text = "valuta"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.Valuta <> "" Then
                ' The currency name is read from an_nazioni by its CODICEVALUTA column, not by the
                ' country code.
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.Valuta & " - " & Utility.GetCodeValue(DBData, "an_nazioni", Me.TestataFatturaProforma.Valuta, "CODICEVALUTA", "NOMEVALUTA", False, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitapagamento") Then
                myCell.Text = Me.Language("modalitapagamento")
            Else
                myCell.Text = "modalitapagamento"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.ModalitaPagamento <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.ModalitaPagamento & " - " & Utility.GetCodeValue(DBData, "an_modpag", Me.TestataFatturaProforma.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("datadecpag") Then
                myCell.Text = Me.Language("datadecpag")
            Else
                myCell.Text = "datadecpag"
            End If

            ' The short datadecpag label gets the longer datadecorrenzapagamento text as its
            ' tooltip, with the same key fallback.
            If Me.Language.ContainsKey("datadecorrenzapagamento") Then
                myCell.ToolTip = Me.Language("datadecorrenzapagamento")
            Else
                myCell.ToolTip = "datadecorrenzapagamento"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The payment start date is printed only when Utility.IsDate accepts it, so a blank
            ' value leaves the cell empty instead of throwing like the invoice date can.
            If Utility.IsDate(Me.TestataFatturaProforma.DataDecorrenzaPag) Then
                myCell.Text = Date.ParseExact(Me.TestataFatturaProforma.DataDecorrenzaPag, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitaconsegna") Then
                myCell.Text = Me.Language("modalitaconsegna")
            Else
                myCell.Text = "modalitaconsegna"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.ModalitaConsegna <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.ModalitaConsegna & " - " & Utility.GetCodeValue(DBData, "an_modcons", Me.TestataFatturaProforma.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("modalitaspedizione") Then
                myCell.Text = Me.Language("modalitaspedizione")
            Else
                myCell.Text = "modalitaspedizione"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.ModalitaSpedizione <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.ModalitaSpedizione & " - " & Utility.GetCodeValue(DBData, "an_modsped", Me.TestataFatturaProforma.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")

            End If
            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("vettore") Then
                myCell.Text = Me.Language("vettore")
            Else
                myCell.Text = "vettore"
            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.Vettore <> "" Then
                ' Carriers are company records too, so their names come from an_enti exactly like
                ' the holder.
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.Vettore & " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaProforma.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)

            ' The second carrier gets the same label as the first one.
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("vettore") Then
                myCell.Text = Me.Language("vettore")
            Else
                myCell.Text = "vettore"
            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.Vettore2 <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.Vettore2 & " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaProforma.Vettore2, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            ' This is a spacer row across all four columns. The &nbsp; keeps it from collapsing to
            ' zero height.
            myRow = New Web.UI.WebControls.TableRow
            ' Spacer row; the &nbsp; keeps the four-column cell from collapsing to zero height,
            ' like the other spacer rows below.
            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 4

            myCell.Text = "&nbsp;"

            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("clientefatturazione") Then
                myCell.Text = Me.Language("clientefatturazione")
            Else
                myCell.Text = "clientefatturazione"
            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            ' The billing client is printed even when empty, with no guard, so the cell can show
            ' just " - ".
            myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaProforma.ClienteFatturazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")

            myRow.Cells.Add(myCell)

            ' An empty label and an empty value cell pad this row to four columns.
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myRow.Cells.Add(myCell)


            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("indirizzo") Then
                myCell.Text = Me.Language("indirizzo")
            Else
                myCell.Text = "indirizzo"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            Dim objAnagraficaIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' The holder may have no addresses; in that case the address cell stays empty and is
            ' still added, so the row keeps its four columns.
            If objAnagaficaElemento.Indirizzi.Count > 0 Then
                Dim rowIDX = objAnagaficaElemento.Indirizzi(0)
                objAnagraficaIndirizzo = rowIDX

                ' Format is street,number postcode town province, joined with spaces; a Nothing
                ' part simply becomes empty through string concatenation.
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objAnagraficaIndirizzo.Via & "," & objAnagraficaIndirizzo.Civico & " " & objAnagraficaIndirizzo.CAP & " " & objAnagraficaIndirizzo.Localita & " " & objAnagraficaIndirizzo.Provincia)
                ' The country is appended only for a positive country code, with its description
                ' read from an_nazioni by CODICE.
                If objAnagraficaIndirizzo.Nazione > 0 Then
                    myCell.Text &= " " & System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_nazioni", objAnagraficaIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                End If
            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("contattoriferimento") Then
                myCell.Text = Me.Language("contattoriferimento")
            Else
                myCell.Text = "contattoriferimento"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' A zero contact code means none is set. A positive code that resolves to a contact
            ' with no code throws, so a dangling reference drops the whole table rather than
            ' printing a blank contact.
            If Me.TestataFatturaProforma.ContattoRifFatturazione > 0 Then
                Dim objContatto As PWKernel.FunzioniElementi.AnagraficaContatti = objElementi.PrelevaContatto(DBData, Me.TestataFatturaProforma.ContattoRifFatturazione)
                If (objContatto.Codice & "").Trim = "" Then
                    Throw New Exception("er_TestataOfferta.ContattoRifFatturazione")
                End If
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objContatto.Descrizione)
                ' Phone and fax are appended only when they are present and not just spaces, each
                ' with its own prefix.
                If (objContatto.Telefono IsNot Nothing AndAlso objContatto.Telefono.Trim <> "") Then
                    myCell.Text &= " Tel: " & System.Web.HttpUtility.HtmlEncode(objContatto.Telefono)

                End If
                If (objContatto.Fax IsNot Nothing AndAlso objContatto.Fax.Trim <> "") Then
                    myCell.Text &= " Fax: " & System.Web.HttpUtility.HtmlEncode(objContatto.Fax)
                End If
            End If
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            ' Both start as fresh objects so the delivery fallback chain below can test their
            ' codes even when neither branch fills them.
            Dim objAnagraficaElementoSpedizione As New PWKernel.FunzioniElementi.AnagraficaElementi
            Dim objAnagraficaIndirizzoSpedizione As New PWKernel.FunzioniElementi.AnagraficaIndirizzo

            ' An alternative address counts only when it is not blank and parses to a number above
            ' zero. Non-numeric text makes Integer.Parse throw, and the table becomes Nothing.
            If (Me.TestataFatturaProforma.IndirizzoAlternativo IsNot Nothing AndAlso Me.TestataFatturaProforma.IndirizzoAlternativo.Trim <> "" AndAlso Integer.Parse(Me.TestataFatturaProforma.IndirizzoAlternativo) > 0) Then
                'Spedizione ad altra destinazione 
                objAnagraficaIndirizzoSpedizione = objElementi.PrelevaAnagraficaIndirizzo(DBData, Me.TestataFatturaProforma.IndirizzoAlternativo)
                ' An address id that loads with a code of zero or below is treated as missing and
                ' stops the build.
                If (objAnagraficaIndirizzoSpedizione.Codice <= 0) Then
                    Throw New Exception("er_IndirizzoAlternativo")
                End If

                ' When the alternative address belongs to another record than the holder, that
                ' record is loaded with all its addresses so its code and name can title the
                ' delivery block. Its address list itself is not used here.
                If objAnagraficaIndirizzoSpedizione.Elemento <> Me.TestataFatturaProforma.IntestatarioOriginale Then
                    objAnagraficaElementoSpedizione = objElementi.PrelevaAnagraficaElementi(DBData, objAnagraficaIndirizzoSpedizione.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, False, False, False, False)
                    If (objAnagraficaElementoSpedizione.Codice & "").Trim = "" Then
                        Throw New Exception("er_ClienteAlternativoSpedizione")
                    End If
                End If


            Else
                ' With no alternative address, delivery defaults to the holder's first address. If
                ' the holder has none, the blank address from above stays in place.
                If objAnagaficaElemento.Indirizzi.Count > 0 Then
                    Dim rowIDX = objAnagaficaElemento.Indirizzi(0)
                    objAnagraficaIndirizzoSpedizione = rowIDX
                End If

            End If


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("spedizione") Then
                myCell.Text = Me.Language("spedizione")
            Else
                myCell.Text = "spedizione"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The delivery title is chosen in order: the address description if the address is
            ' real and described, else the other record's code and name, else the billing client.
            ' For example, the holder's own address with no description and no other record falls
            ' through to the billing client.
            If objAnagraficaIndirizzoSpedizione.Codice > 0 AndAlso objAnagraficaIndirizzoSpedizione.Descrizione IsNot Nothing AndAlso objAnagraficaIndirizzoSpedizione.Descrizione.Trim <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objAnagraficaIndirizzoSpedizione.Descrizione)
            ElseIf (objAnagraficaElementoSpedizione.Codice IsNot Nothing AndAlso objAnagraficaElementoSpedizione.Codice.Trim <> "") Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objAnagraficaElementoSpedizione.Codice & " - " & objAnagraficaElementoSpedizione.RagioneSociale)
            Else
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", Me.TestataFatturaProforma.ClienteFatturazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            End If
            myRow.Cells.Add(myCell)

            ' An empty label and value pad the row to four columns, matching the billing client
            ' row.
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("indirizzo") Then
                myCell.Text = Me.Language("indirizzo")
            Else
                myCell.Text = "indirizzo"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The delivery address prints only for a loaded address with a positive code. The
            ' blank default from above leaves the cell empty.
            If objAnagraficaIndirizzoSpedizione.Codice > 0 Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objAnagraficaIndirizzoSpedizione.Via & "," & objAnagraficaIndirizzoSpedizione.Civico & " " & objAnagraficaIndirizzoSpedizione.CAP & " " & objAnagraficaIndirizzoSpedizione.Localita & " " & objAnagraficaIndirizzoSpedizione.Provincia)
                If objAnagraficaIndirizzoSpedizione.Nazione > 0 Then
                    myCell.Text &= " " & System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_nazioni", objAnagraficaIndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                End If

            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("contattoriferimento") Then
                myCell.Text = Me.Language("contattoriferimento")
            Else
                myCell.Text = "contattoriferimento"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' Mirrors the billing contact: zero means none, and an unresolved positive code throws
            ' with its own message.
            If Me.TestataFatturaProforma.ContattoRiFSpedizione > 0 Then
                Dim objContatto As PWKernel.FunzioniElementi.AnagraficaContatti = objElementi.PrelevaContatto(DBData, Me.TestataFatturaProforma.ContattoRiFSpedizione)
                If (objContatto.Codice & "").Trim = "" Then
                    Throw New Exception("er_TestataOfferta.ContattoRiFSpedizione")
                End If
                myCell.Text = System.Web.HttpUtility.HtmlEncode(objContatto.Descrizione)
                If (objContatto.Telefono IsNot Nothing AndAlso objContatto.Telefono.Trim <> "") Then
                    myCell.Text &= " Tel: " & System.Web.HttpUtility.HtmlEncode(objContatto.Telefono)

                End If
                If (objContatto.Fax IsNot Nothing AndAlso objContatto.Fax.Trim <> "") Then
                    myCell.Text &= " Fax: " & System.Web.HttpUtility.HtmlEncode(objContatto.Fax)
                End If
            End If
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 4

            myCell.Text = "&nbsp;"


            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("bancaappoggio") Then
                myCell.Text = Me.Language("bancaappoggio")
            Else
                myCell.Text = "bancaappoggio"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The bank is looked up in an_aziende_bank by CODICEBANCA, with an extra filter
            ' restricting rows to the logged-in company. This lookup uses Login.DBString instead
            ' of the open DBData connection.
            If Me.TestataFatturaProforma.BancaAppoggio IsNot Nothing AndAlso Me.TestataFatturaProforma.BancaAppoggio.Trim <> "" Then
                Dim FiltriAggiuntivi As New System.Collections.Specialized.StringCollection
                FiltriAggiuntivi.Add("CODICEAZIENDA='" & Me.Login.Azienda & "'")
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(Me.Login.DBString, "an_aziende_bank", Me.TestataFatturaProforma.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, FiltriAggiuntivi, "") & "")
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("originemerce") Then
                myCell.Text = Me.Language("originemerce")
            Else
                myCell.Text = "originemerce"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.OrigineMerce IsNot Nothing AndAlso Me.TestataFatturaProforma.OrigineMerce.Trim <> "" Then
                ' Origin of goods is matched on the ISO3166 column of an_nazioni and printed as
                ' code - description.
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.OrigineMerce & " - " & Utility.GetCodeValue(DBData, "an_nazioni", Me.TestataFatturaProforma.OrigineMerce, "ISO3166", "DESCRIZIONE", False, Nothing, "", -1))
            Else
                myCell.Text = ""
            End If
            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("bancacliente") Then
                myCell.Text = Me.Language("bancacliente")
            Else
                myCell.Text = "bancacliente"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.BancaCliente IsNot Nothing AndAlso Me.TestataFatturaProforma.BancaCliente.Trim <> "" Then

                Dim stringa As String
                ' The bank description from an_banche is shown if found, otherwise the raw bank
                ' code is shown, so the cell is never empty once a code is set.
                stringa = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaProforma.BancaCliente, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                If stringa <> "" Then
                    myCell.Text &= System.Web.HttpUtility.HtmlEncode(stringa)
                Else
                    myCell.Text &= System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.BancaCliente)
                End If
                myCell.Text &= " (ABI : "
                Dim stringa2 As String
                ' ABI and CAB are read with two more lookups on the same bank code and left-padded
                ' with zeros to five digits, so an ABI of "3069" prints as "03069". A missing
                ' value prints as "00000".
                stringa2 = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaProforma.BancaCliente, "CODICE", "ABI", True, Nothing, "", -1) & ""
                myCell.Text &= System.Web.HttpUtility.HtmlEncode(stringa2.PadLeft(5, "0"c))
                myCell.Text &= " CAB : "
                Dim stringa3 As String
                stringa3 = Utility.GetCodeValue(DBData, "an_banche", Me.TestataFatturaProforma.BancaCliente, "CODICE", "CAB", True, Nothing, "", -1) & ""
                myCell.Text &= System.Web.HttpUtility.HtmlEncode(stringa3.PadLeft(5, "0"c)) & ")"
            End If
            myRow.Cells.Add(myCell)

            ' One cell spanning two columns closes the row, since the bank value is a single cell.
            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 2
            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("aspettoesterioredeibeni") Then
                myCell.Text = Me.Language("aspettoesterioredeibeni")
            Else
                myCell.Text = "aspettoesterioredeibeni"
            End If
            myRow.Cells.Add(myCell)


            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 3


            ' When the ASPETTOESTERIOREBENITABELLATO parameter is present and parses as True, both
            ' coded appearance values are translated through an_aspbeni and shown on two lines.
            ' Otherwise only the first value is printed as free text. A parameter value other than
            ' True or False makes Boolean.Parse throw.
            If Me.ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(Me.ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) Then
                If Me.TestataFatturaProforma.AspettoEsterioreDeiBeni1 <> "" Then
                    myCell.Text &= System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_aspbeni", Me.TestataFatturaProforma.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
                ' The line break is appended outside the encoding so it renders as markup; it is
                ' added even when either value is empty.
                myCell.Text &= "<BR>"
                If Me.TestataFatturaProforma.AspettoEsterioreDeiBeni2 <> "" Then
                    myCell.Text &= System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_aspbeni", Me.TestataFatturaProforma.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If

            Else
                myCell.Text &= System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.AspettoEsterioreDeiBeni1)
            End If

            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)


            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("tempiconsegna") Then
                myCell.Text = Me.Language("tempiconsegna")
            Else
                myCell.Text = "tempiconsegna"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.TestataFatturaProforma.TempiConsegna <> "" Then
                myCell.Text = System.Web.HttpUtility.HtmlEncode(Me.TestataFatturaProforma.TempiConsegna)
            End If
            myRow.Cells.Add(myCell)

            ' A two-column empty cell fills the rest of the delivery-times row.
            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 2

            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell

            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("imballaggio") Then
                myCell.Text = Me.Language("imballaggio")
            Else
                myCell.Text = "imballaggio"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.Language.ContainsKey("colli") Then
                myCell.Text &= Me.Language("colli")
            Else
                myCell.Text &= "colli"
            End If
            myCell.Text &= " "
            ' Package and pallet counts use N0, so 1234 prints with the culture's group separator
            ' and no decimals.
            myCell.Text &= Me.TestataFatturaProforma.Colli.ToString("N0")
            myCell.Text &= " "
            If Me.Language.ContainsKey("pallet") Then
                myCell.Text &= Me.Language("pallet")
            Else
                myCell.Text &= "pallet"
            End If
            myCell.Text &= " "
            myCell.Text &= Me.TestataFatturaProforma.Pallet.ToString("N0")
            myCell.Text &= " "
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("peso") Then
                myCell.Text = Me.Language("peso")
            Else
                myCell.Text = "peso"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            If Me.Language.ContainsKey("netto") Then
                myCell.Text &= Me.Language("netto")
            Else
                myCell.Text &= "netto"
            End If
            myCell.Text &= " "
            ' Net, gross and pallet weights each use N2 and a fixed KG suffix, so 12.5 prints as
            ' "12.50 KG" in an invariant-style format.
            myCell.Text &= Me.TestataFatturaProforma.PesoNetto.ToString("N2") & " KG"
            myCell.Text &= " "

            If Me.Language.ContainsKey("lordo") Then
                myCell.Text &= Me.Language("lordo")
            Else
                myCell.Text &= "lordo"
            End If
            myCell.Text &= " "
            myCell.Text &= Me.TestataFatturaProforma.PesoLordo.ToString("N2") & " KG"
            myCell.Text &= " "

            If Me.Language.ContainsKey("pallet") Then
                myCell.Text &= Me.Language("pallet")
            Else
                myCell.Text &= "pallet"
            End If
            myCell.Text &= " "
            myCell.Text &= Me.TestataFatturaProforma.PesoPallet.ToString("N2") & " KG"

            myRow.Cells.Add(myCell)

            NewTable.Rows.Add(myRow)

            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell
            myCell.ColumnSpan = 4
            myCell.Text = "&nbsp;"
            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)


            'DATI TOTALI DELLA FATTURA --- DATI TOTALI ---------
            myRow = New Web.UI.WebControls.TableRow
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totalefattura") Then
                myCell.Text = Me.Language("totalefattura")
            Else
                myCell.Text = "totalefattura"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' Grand total is taxable amount plus taxes minus the payment discount value. For
            ' example, Totale 1000, TotaleImposte 220 and VaScontoPag 20 give 1200, printed with
            ' NumeroDecimaliTotali decimals, so N2 shows "1,200.00" in an English culture.
            myCell.Text = Me.TestataFatturaProforma.Valuta & " " & Double.Parse((Me.TestataFatturaProforma.Totale + Me.TestataFatturaProforma.TotaleImposte - Me.TestataFatturaProforma.VaScontoPag)).ToString("N" & Me.NumeroDecimaliTotali) & " "
            ' A non-zero discount percentage appends a translated note in which %PARAMETRO% is
            ' replaced by the percentage, so 2 becomes "2.00%".
            If Me.TestataFatturaProforma.ScontoPagamento <> 0 Then
                Dim stringaIVA As String = ""
                If Me.Language.ContainsKey("compresoscontopagamento") Then
                    stringaIVA = Me.Language("compresoscontopagamento")
                Else
                    stringaIVA = "compresoscontopagamento"
                End If
                myCell.Text &= stringaIVA.Replace("%PARAMETRO%", Me.TestataFatturaProforma.ScontoPagamento.ToString("N2") & "%")
            End If
            myRow.Cells.Add(myCell)
            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totaleimponibile") Then
                myCell.Text = Me.Language("totaleimponibile")
            Else
                myCell.Text = "totaleimponibile"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' The taxable cell shows Totale alone, and when a discount value exists it adds the
            ' working: Totale - discount = net. In the net, both terms are rounded to two decimals
            ' away from zero first, so 1000.005 and 20.004 give 1000.01 - 20.00 = 980.01.
            myCell.Text = Me.TestataFatturaProforma.Valuta & " " & Double.Parse((Me.TestataFatturaProforma.Totale)).ToString("N" & Me.NumeroDecimaliTotali)
            If Me.TestataFatturaProforma.VaScontoPag <> 0 Then
                myCell.Text &= " - " & Double.Parse(Me.TestataFatturaProforma.VaScontoPag).ToString("N" & Me.NumeroDecimaliTotali) & " = " & Double.Parse((System.Convert.ToDouble(Math.Round(Me.TestataFatturaProforma.Totale, 2, MidpointRounding.AwayFromZero)) - Math.Round(Double.Parse(Me.TestataFatturaProforma.VaScontoPag), 2, MidpointRounding.AwayFromZero))).ToString("N" & Me.NumeroDecimaliTotali)
            End If

            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)
            ' This new row carries either the discount-value pair or a two-column spacer, and then
            ' the tax pair, so it always has four columns.
            myRow = New Web.UI.WebControls.TableRow
            If Me.TestataFatturaProforma.VaScontoPag <> 0 Then
                myCell = New Web.UI.WebControls.TableCell
                myCell.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totalescontopagamento") Then
                    myCell.Text = Me.Language("totalescontopagamento")
                Else
                    myCell.Text = "totalescontopagamento"
                End If
                myRow.Cells.Add(myCell)
                myCell = New Web.UI.WebControls.TableCell
                myCell.Text = Me.TestataFatturaProforma.Valuta & " " & Double.Parse(Me.TestataFatturaProforma.VaScontoPag).ToString("N" & Me.NumeroDecimaliTotali)
                myRow.Cells.Add(myCell)
            Else
                myCell = New Web.UI.WebControls.TableCell
                myCell.ColumnSpan = 2
                myCell.Text = "&nbsp;"
                myRow.Cells.Add(myCell)
            End If

            ' The row is added before its tax cells; since the table holds the row object, the
            ' cells appended next still render in it.
            NewTable.Rows.Add(myRow)

            myCell = New Web.UI.WebControls.TableCell
            myCell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totaleimposte") Then
                myCell.Text = Me.Language("totaleimposte")
            Else
                myCell.Text = "totaleimposte"
            End If
            myRow.Cells.Add(myCell)

            myCell = New Web.UI.WebControls.TableCell
            ' Taxes shown are TotaleImposte plus TotaleImpSplit. For example, 220 and 50 print as
            ' 270, followed by "(dicuiinsplit 50.00)" when the split part is above zero.
            myCell.Text = Me.TestataFatturaProforma.Valuta & " " & Double.Parse((Me.TestataFatturaProforma.TotaleImposte + Me.TestataFatturaProforma.TotaleImpSplit)).ToString("N" & Me.NumeroDecimaliTotali)
            myCell.Text &= "&nbsp&nbsp&nbsp"
            If (Me.TestataFatturaProforma.TotaleImpSplit > 0) Then
                If Me.Language.ContainsKey("dicuiinsplit") Then
                    myCell.Text &= "(" & Me.Language("dicuiinsplit")
                Else
                    myCell.Text &= "(" & "dicuiinsplit"
                End If
                myCell.Text &= "&nbsp&nbsp&nbsp" & Double.Parse((Me.TestataFatturaProforma.TotaleImpSplit)).ToString("N" & Me.NumeroDecimaliTotali)
                myCell.Text &= ")"
            End If
            myRow.Cells.Add(myCell)
            NewTable.Rows.Add(myRow)

            'DATI TOTALI DELLA FATTURA --- DATI TOTALI IN VALUTA AZIENDA -----
            If (Me.Login.ValutaAzienda <> Me.TestataFatturaProforma.Valuta) Then
                myRow = New Web.UI.WebControls.TableRow
                myCell = New Web.UI.WebControls.TableCell
                myCell.ColumnSpan = 4

                myCell.Text = "&nbsp;"

                myRow.Cells.Add(myCell)
                NewTable.Rows.Add(myRow)

                myRow = New Web.UI.WebControls.TableRow
                myCell = New Web.UI.WebControls.TableCell
                myCell.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totalefattura") Then
                    myCell.Text = Me.Language("totalefattura")
                Else
                    myCell.Text = "totalefattura"
                End If
                myRow.Cells.Add(myCell)

                myCell = New Web.UI.WebControls.TableCell
                ' Converts by dividing by Cambio, so an invoice total of 1200 with Cambio 1.2
                ' shows as 1000 in the company currency. The discount note is repeated unchanged.
                myCell.Text = Me.Login.ValutaAzienda & " " & Double.Parse(((Me.TestataFatturaProforma.Totale + Me.TestataFatturaProforma.TotaleImposte - Me.TestataFatturaProforma.VaScontoPag) / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali) & " "
                If Me.TestataFatturaProforma.ScontoPagamento <> 0 Then
                    Dim stringaIVA As String = ""
                    If Me.Language.ContainsKey("compresoscontopagamento") Then
                        stringaIVA = Me.Language("compresoscontopagamento")
                    Else
                        stringaIVA = "compresoscontopagamento"
                    End If
                    myCell.Text &= stringaIVA.Replace("%PARAMETRO%", Me.TestataFatturaProforma.ScontoPagamento.ToString("N2") & "%")
                End If
                myRow.Cells.Add(myCell)
                myCell = New Web.UI.WebControls.TableCell
                myCell.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totaleimponibile") Then
                    myCell.Text = Me.Language("totaleimponibile")
                Else
                    myCell.Text = "totaleimponibile"
                End If
                myRow.Cells.Add(myCell)

                myCell = New Web.UI.WebControls.TableCell
                myCell.Text = Me.Login.ValutaAzienda & " " & Double.Parse((Me.TestataFatturaProforma.Totale / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali)
                If Me.TestataFatturaProforma.VaScontoPag <> 0 Then
                    ' Same working as the invoice-currency row. The two-decimal rounding happens
                    ' in invoice currency and the difference is divided by Cambio afterwards, so
                    ' the net can differ slightly from subtracting the two converted figures shown
                    ' before it.
                    myCell.Text &= " - " & Double.Parse(Me.TestataFatturaProforma.VaScontoPag / Me.TestataFatturaProforma.Cambio).ToString("N" & Me.NumeroDecimaliTotali) & " = " & Double.Parse(((Math.Round(Me.TestataFatturaProforma.Totale, 2, MidpointRounding.AwayFromZero) - Math.Round(Me.TestataFatturaProforma.VaScontoPag, 2, MidpointRounding.AwayFromZero)) / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali)
                End If

                myCell.Text &= "&nbsp&nbsp&nbsp"

                ' A split taxable figure is appended only when both the taxes and the split part
                ' are positive. It is (Totale + TotaleImposte - TotaleImpSplit) / Cambio, so 1000,
                ' 220 and 50 at Cambio 1 give 1170.
                If (Me.TestataFatturaProforma.TotaleImposte > 0) AndAlso (Me.TestataFatturaProforma.TotaleImpSplit > 0) Then
                    If Me.Language.ContainsKey("totaleimponibilesplit") Then
                        myCell.Text &= Me.Language("totaleimponibilesplit")
                    Else
                        myCell.Text &= "totaleimponibilesplit"
                    End If
                    myCell.Text &= "&nbsp&nbsp&nbsp" & Double.Parse(((Me.TestataFatturaProforma.Totale + Me.TestataFatturaProforma.TotaleImposte - Me.TestataFatturaProforma.TotaleImpSplit) / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali)
                End If
                myRow.Cells.Add(myCell)


                NewTable.Rows.Add(myRow)

                myRow = New Web.UI.WebControls.TableRow
                ' As in the invoice-currency block, this row holds the discount pair or a
                ' two-column spacer and then the tax pair.
                If Me.TestataFatturaProforma.VaScontoPag <> 0 Then
                    myCell = New Web.UI.WebControls.TableCell
                    myCell.CssClass = "BlueCell"
                    If Me.Language.ContainsKey("totalescontopagamento") Then
                        myCell.Text = Me.Language("totalescontopagamento")
                    Else
                        myCell.Text = "totalescontopagamento"
                    End If
                    myRow.Cells.Add(myCell)
                    myCell = New Web.UI.WebControls.TableCell
                    myCell.Text = Me.Login.ValutaAzienda & " " & Double.Parse((Me.TestataFatturaProforma.VaScontoPag / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali)

                    myRow.Cells.Add(myCell)
                Else
                    myCell = New Web.UI.WebControls.TableCell
                    myCell.ColumnSpan = 2
                    myCell.Text = "&nbsp;"
                    myRow.Cells.Add(myCell)
                End If
                myCell = New Web.UI.WebControls.TableCell
                myCell.CssClass = "BlueCell"
                If Me.Language.ContainsKey("totaleimposte") Then
                    myCell.Text = Me.Language("totaleimposte")
                Else
                    myCell.Text = "totaleimposte"
                End If
                myRow.Cells.Add(myCell)

                myCell = New Web.UI.WebControls.TableCell
                ' The converted tax figure divides TotaleImposte alone by Cambio.
                myCell.Text = Me.Login.ValutaAzienda & " " & Double.Parse((Me.TestataFatturaProforma.TotaleImposte / Me.TestataFatturaProforma.Cambio)).ToString("N" & Me.NumeroDecimaliTotali)

                myRow.Cells.Add(myCell)
                NewTable.Rows.Add(myRow)

            End If


            ' Only reached when every lookup and parse succeeded. The caller then owns the fully
            ' built table.
            Return NewTable
        Catch Err As Exception
            ' Errors are logged with the current user and not rethrown. Returning Nothing is the
            ' only signal that the header could not be built.
            Utility.LogRecord(Err, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
