' Builds one page of a label for a sales delivery note (DDT) inside a Siberix report. It loads the
' company heading, the delivery-note header (Testata), the recipient and its address, and the
' extra parameters stored for the header's Vettore, then lays out a bordered table and a Code 128
' barcode. The barcode text comes from the label record; when that is blank it is generated from
' the header and parameters and written back to the label, so a reprint shows the same code.
' Lookups use the passed DBData connection, except the company heading, which uses a connection
' opened from Login.DBString and closed in Finally. A missing record raises an exception whose
' message is an error key followed by the record's key; each exception raised in the Try is logged
' with the current user and rethrown.
Imports System.Data.Odbc
Imports PWKernel.FunzioniEtichette

Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports OnBarcode.Barcode

Partial Public Class StampaEtichetta

    '#################################################################################################
    '#  SUB_AMBIENTE -> Stampa TORDELIX DDTVEN                                          
    '#################################################################################################
    Private Sub Stampa_TORDELIX_DDTVEN(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String, ByVal ContaEtich As Integer)
        ' Separate from DBData: it is opened only to read the company heading, and Finally closes
        ' it on every path.
        Dim Connessione As New OdbcConnection
        Try
            'apertura connessione db
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            '==================================================================================================================================
            'Oggetti
            Dim FunzioniParametriAggiuntivi As New PWKernel.FunzioniParametriAggiuntivi(Login)
            Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim Testata As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
            Dim FunzioneWeb As New PWKernel.FunzioniPegasoWeb(Login)

            '==================================================================================================================================
            'recupero i dati dell'azienda
            Dim Azienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzioneWeb.RecuperaIntestazioneAzienda(Connessione, Login.Azienda)
            ' A blank company code counts as not found; the message is
            ' "er_recuperaIntestazioneAzienda_" followed by the company value from Login.
            If (Azienda.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            '==================================================================================================================================

            'recupero i dati del ddt
            If Etichetta.ChiaveTestataRiferimento > 0 Then
                ' Only a positive reference key is looked up. With zero or a negative key, Testata
                ' stays the empty header created above, and the lookups below run with its default
                ' values.
                Testata = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, Etichetta.ChiaveTestataRiferimento)
                ' A header returned with a non-positive Chiave is treated as not found and stops
                ' the label.
                If Testata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTVendita_" & Etichetta.ChiaveTestataRiferimento)
                End If
            End If
            '==================================================================================================================================
            'recupero i dati cliente
            Dim Intestatario_ As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Reads the recipient from the header's IntestatarioOriginale, using the
            ' registered-office address mode. Its Indirizzi list is the fallback address source
            ' below.
            Intestatario_ = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.PrendiSedeLegale, False, False, False, False, False)
            If (Intestatario_.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.IntestatarioOriginale)
            End If
            Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' Address choice: a non-empty IndirizzoAlternativo goes through CInt and is used as
            ' the address key, so a non-numeric value raises a cast exception here. Otherwise the
            ' recipient's first address is used, or a blank address when the list is empty.
            If Testata.IndirizzoAlternativo <> "" Then
                Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(Testata.IndirizzoAlternativo))
            Else
                Indirizzo = If(Intestatario_.Indirizzi.Count > 0, Intestatario_.Indirizzi.Item(0), New PWKernel.FunzioniElementi.AnagraficaIndirizzo)
            End If
            ' Only the alternative address is validated: if description, street, postcode,
            ' locality and province are all blank, it is treated as not found. A blank fallback
            ' address is accepted and prints an almost empty locality line.
            If Testata.IndirizzoAlternativo <> "" AndAlso (Indirizzo.Descrizione & Indirizzo.Via & Indirizzo.CAP & Indirizzo.Localita & Indirizzo.Provincia & "").Trim = "" Then
                Throw New Exception("er_Indirizzo_" & Testata.Chiave)
            End If
            '==================================================================================================================================
            'recupero i parametri aggiuntivi cliente che mi servono per stampare l'etichetta
            Dim Parametro_ As System.Collections.Hashtable
            Dim ListaParametri As System.Collections.ArrayList
            Parametro_ = New Hashtable
            ListaParametri = New ArrayList
            ' Loads the an_enti_pa parameters for the header's Vettore by internal key. Each list
            ' item is assigned to a Hashtable variable in the loop below, so each item is read as
            ' one.
            ListaParametri = FunzioniParametriAggiuntivi.RecuperaListaCampoValoreParametri(DBData, "an_enti_pa", PWKernel.FunzioniParametriAggiuntivi.keyType.internalKey, Testata.Vettore, True, 0)
            ' The loop body is empty. It only leaves Parametro_ set to the last item of the list,
            ' or to the empty Hashtable created above when the list has no items. That single
            ' table is where the keys below are read from and what Etichetta_DDTVEN receives.
            For Each Parametro_ In ListaParametri
            Next
            ' Defaults when a key is absent: a blank emitter code, a blank reference mode (printed
            ' as the order reference) and a blank recipient mode (printed as the recipient's
            ' company name).
            Dim CodClienteEmittente As String = ""
            Dim RiferimentoDastamp As String = ""
            Dim TestoDestinatario As String = ""
            If Parametro_ IsNot Nothing Then
                ' Each entry is read late-bound through key and value. Keys are compared after
                ' trimming and values are stored trimmed; other keys are ignored.
                For Each Voce As Object In Parametro_
                    If (Voce.key & "").trim = "CODCLIEMITTENTE" Then
                        CodClienteEmittente = (Voce.value & "").trim
                    ElseIf (Voce.key & "").trim = "RIFDASTAMP" Then
                        RiferimentoDastamp = (Voce.value & "").trim
                    ElseIf (Voce.key & "").trim = "TESTODESTINATARIO" Then
                        TestoDestinatario = (Voce.value & "").trim
                    End If
                Next
            End If
            '==================================================================================================================================
            'devo capire se stampare disegnare il qr con il testo preso dall'etichetta oppure no perchè essendo una etichette multipla la stessa 
            'la metto su tutti i colli quindi va bene prenderla dalla prima

            Dim TestoEtichetta As String = Etichetta.ChiaveQr
            ' A stored label text always wins; generation happens only when ChiaveQr is blank.
            If (TestoEtichetta & "").Trim = "" Then
                ' Generated from the header and the single parameter table. A blank result aborts
                ' the label with an error keyed by the header's Chiave.
                TestoEtichetta = FunzioniEtichette.Etichetta_DDTVEN(DBData, Nothing, Testata, Parametro_)
                If (TestoEtichetta & "").Trim = "" Then
                    Throw New Exception("er_TORDELIX_Etichetta_DDTVEN_" & Testata.Chiave)
                End If
                'ora devo salvare in etichetta anche il testo dell'etichetta perchè poi se devo riprint devo ristamapre anche quel testo
                If FunzioniEtichette.ModificaEtichetta(DBData, Etichetta.Chiave, Etichetta.Quantita, TestoEtichetta) = False Then
                    Throw New Exception("er_ModificaEtichetta_" & Etichetta.Chiave)
                End If
            End If
            '==================================================================================================================================
            'creo etichetta
            'creo la nuova pagina
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize.Width = 602.8
            Section.PageSize.Height = 422.5
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            '==================================================================================================================================
            'creo gli stili
            Dim StileCodiceABarre As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("BC C128 Narrow", 115, IndirizzoCartellaFont & "/c128n.ttf"), Siberix.Graphics.Brushes.Black)
            ' StileTesto is used for captions and the clear-text code, StileInfo for the weight
            ' and total-package figures, and StileTestoInfo for the recipient, address, reference
            ' and package counter.
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileInfo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoInfo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20), Siberix.Graphics.Brushes.Black)
            '==================================================================================================================================
            Dim Table As Siberix.Report.Table.ITable
            Dim RiferimentoRow As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As IText
            'riferimento azienda 
            Table = Section.AddTable
            ' One table fills the whole section, with 30 units of top padding. Every row starts
            ' and ends with a 5% margin cell, and the middle cells add up to 90%; in the first
            ' row, for example, 5 + 80 + 10 + 5 = 100.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Height = New Siberix.Report.RelativeHeight(100)
            Table.Paddings.Top = 30

            ' First row: the company name and the CODCLIEMITTENTE value side by side. The left
            ' cell has no right border and the right cell no left border, so together they read as
            ' one frame.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(80)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(Azienda.RagioneSociale)
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(CodClienteEmittente)
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' From here, rows alternate. A caption row has only side borders, and the value row
            ' after it closes the box with a bottom border: Destinatario and its value, then
            ' Località and the address.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Left = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Destinatario")
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 8
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 5
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' Recipient mode from TESTODESTINATARIO: blank prints the recipient's company name,
            ' "indirizzoalt" in any letter case prints the chosen address's description, and any
            ' other value leaves the cell with no text.
            If (TestoDestinatario & "").Trim = "" Then
                Testo.AddContent(Intestatario_.RagioneSociale)
            ElseIf (TestoDestinatario & "").Trim.ToLower = "indirizzoalt" Then
                Testo.AddContent((Indirizzo.Descrizione & "").Trim)
            End If

            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Left = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Località")
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 8
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Paddings.Left = 5
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' Street, postcode, locality and province are joined with single spaces. Blank parts
            ' still keep their separators, so a missing province leaves a trailing space.
            Testo.AddContent(Indirizzo.Via & " " & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia)
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' Caption row for the four-column block: reference, weight, an unlabelled 30% cell and
            ' total packages; 5 + 20 + 20 + 30 + 20 + 5 = 100.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("")
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Paddings.Left = 3
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' RIFDASTAMP chooses the reference. "D" prints the DDT caption; "O" and every other
            ' value, blank included, print the order caption. The value cell in the next row
            ' follows the same split.
            Select Case (RiferimentoDastamp & "").Trim
                Case "O" : Testo.AddContent("Rif.Ordine")
                Case "D" : Testo.AddContent("Rif.DDT")
                Case Else : Testo.AddContent("Rif.Ordine")
            End Select
            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Paddings.Left = 3
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Peso")

            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(" ")

            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Paddings.Left = 3
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Totale colli")
            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(" ")

            ' Value row, aligned column by column with the captions above. Each inner value cell
            ' has a bottom border that closes its box.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(" ")
            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Center

            ' For "O" and any value other than "D", the reference is the NUMEROALLESTIMENTO of the
            ' dt_allven_head row linked to this header, read through DBData. ODBC binds the ?
            ' placeholder by position, so the parameter name is only a label.
            Select Case (RiferimentoDastamp & "").Trim
                Case "O"
                    Dim Query_ As String = "SELECT NUMEROALLESTIMENTO FROM dt_allven_head where CHIAVEDDT=?"
                    Dim Comando_ As New OdbcCommand(Query_, DBData)
                    Comando_.Parameters.AddWithValue("CHIAVEDDT", Testata.Chiave)
                    ' ExecuteScalar gives Nothing when no row matches. Concatenating with an empty
                    ' string turns that, or a database null, into an empty string, and the cell
                    ' then gets a single space.
                    Dim Risultato_ As String = Comando_.ExecuteScalar() & ""
                    If (Risultato_ & "").Trim <> "" Then Testo.AddContent((Risultato_ & "").Trim) Else Testo.AddContent(" ")
                Case "D"
                    ' Case "D" prints the header's own document number instead of querying.
                    Testo.AddContent(Testata.NumeroDDT)
                Case Else
                    ' Same query as the "O" branch, so a blank or unknown RIFDASTAMP prints the
                    ' allestimento number under the order caption.
                    Dim Query_ As String = "SELECT NUMEROALLESTIMENTO FROM dt_allven_head where CHIAVEDDT=?"
                    Dim Comando_ As New OdbcCommand(Query_, DBData)
                    Comando_.Parameters.AddWithValue("CHIAVEDDT", Testata.Chiave)
                    Dim Risultato_ As String = Comando_.ExecuteScalar() & ""
                    If (Risultato_ & "").Trim <> "" Then Testo.AddContent((Risultato_ & "").Trim) Else Testo.AddContent(" ")
            End Select

            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 5
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' Gross weight with two decimals in the current culture's number format; a weight of
            ' 12.5, for example, prints as 12.50 with that culture's separators.
            Testo.AddContent(Testata.PesoLordo.ToString("N2"))
            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' Package counter: ContaEtich over Pallet plus ColliSfusi, with no decimals.
            ' ContaEtich 2 with 1 pallet and 3 loose packages prints "2/4". ContaEtich is printed
            ' exactly as passed, so the caller decides each page's number.
            Testo.AddContent(ContaEtich & "/" & (Testata.Pallet + CDec(Testata.ColliSfusi)).ToString("N0"))

            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cell.AddText
            Testo.Style = StileInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' The same total without the counter. It is computed again here rather than shared, so
            ' both cells must change together.
            Testo.AddContent((Testata.Pallet + CDec(Testata.ColliSfusi)).ToString("N0"))


            '*********************************************************
            Cell = RiferimentoRow.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cell.AddText
            Testo.Style = StileTestoInfo
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent(" ")

            ' Barcode row: every cell has 16 units of top padding, and the boxed 90% cell adds 30
            ' units of left padding before the image.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Paddings.Left = 30
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Dim Barcode As Linear
            Barcode = New Linear()
            Barcode.Type = BarcodeType.CODE128
            ' Encodes the same TestoEtichetta that the last row prints in clear text, as a Code
            ' 128 symbol.
            Barcode.Data = TestoEtichetta
            Barcode.UOM = UnitOfMeasure.CM
            Barcode.BarcodeHeight = 3
            ' Height and width are read in centimetres, given the UOM set just above.
            Barcode.BarcodeWidth = 14.3
            Barcode.X = 1
            Barcode.Y = 90
            Dim Immagine As Siberix.Graphics.Image
            Dim ImmagineEtichetta As Siberix.Report.IImage
            ' OnBarcode draws the symbol, which is wrapped as a Siberix image and placed in the
            ' cell at a fixed 450 by 60 size.
            Immagine = New Siberix.Graphics.Image(Barcode.drawBarcode())
            ImmagineEtichetta = Cell.AddImage(Immagine)
            ImmagineEtichetta.Width = New Siberix.Report.FixedWidth(450)
            ImmagineEtichetta.Height = New Siberix.Report.FixedHeight(60)

            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left


            ' The last row closes the box with the label text centred under the barcode, so the
            ' code stays readable if the barcode cannot be scanned.
            RiferimentoRow = Table.AddRow
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(90)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo = Cell.AddText
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent(TestoEtichetta)
            Cell = RiferimentoRow.AddCell
            Cell.Paddings.Top = 16
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Cell.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'chiudo connessione db
            Connessione.Close()
        Catch ex As Exception
            'gestione errore 
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, including the er_ exceptions above, is logged with the current user.
            ' Throw rethrows the same exception with its stack trace, and a section already added
            ' to Report stays there.
            Throw
        Finally
            ' Runs on both paths, so the heading connection is closed even when a lookup or the
            ' layout throws; after the normal Close it finds the connection already closed.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try

    End Sub


End Class
