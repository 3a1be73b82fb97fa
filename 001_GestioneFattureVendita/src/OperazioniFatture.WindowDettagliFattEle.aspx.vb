' Builds the read-only detail panel for one electronic-invoice state record and adds it to a
' WebWindow. Two request values give the invoice key and the state key. The code loads the invoice
' header, the state record and the invoice holder's registry entry, and throws a coded exception
' when any of them is missing. It then fills an outer two-row table, each row holding an inner
' five-column table. The first shows the progressive, loaded flag, send time, document, type,
' error and notification. The second shows identifiers, the notification document with its viewer
' buttons, receipt and delivery times, and notes.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel
Imports System.Data.Odbc
Imports System.IO
Imports System.Math
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Web


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region " Variabili "

#End Region

    ''' <summary>
    ''' Renders the state details into Window. The outer table reaches Window.Controls only as the
    ''' last step of the Try. If any lookup, parse or file step throws, the Catch logs it and the
    ''' window keeps only what the header step added.
    ''' </summary>
    Private Sub GeneraWindowDettagliFattEle_Tabella(ByRef DBData As OdbcConnection,
                                                    ByRef Window As WebWindow.WebWindow)
        Try
            ' The header is generated before any validation, so it is present even when a later
            ' check throws.
            GeneraWindowDettagliFattEle_Tabella_Intestazione(Window)

            ' Both keys come from the request and must parse as Int32. On failure, the exception
            ' message joins the raw value to a prefix, for example "abc" gives
            ' "er_chiavefattura_abc", and the Catch below logs that message.
            Dim ChiaveFattura As Int32 = 0
            If Int32.TryParse(Request.Item("chiavefattura"), ChiaveFattura) = False Then
                Throw New Exception("er_chiavefattura_" & Request.Item("chiavefattura"))
            End If
            Dim ChiaveStato As Int32 = 0
            If Int32.TryParse(Request.Item("chiavestato"), ChiaveStato) = False Then
                Throw New Exception("er_chiavestato_" & Request.Item("chiavestato"))
            End If

            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData,
                                                                           ChiaveFattura)
            ' A returned key of zero or less is treated as "not found". The same convention is
            ' used for the state record and, later, the notification document.
            If Fattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            End If
            Dim StatoFattElettronica As PWKernel.FunzioniFattureVendita.StatoFattElettronica
            StatoFattElettronica = FunzioniFattureVendita.RecuperaStatoFattElettronicaDaChiave(DBData,
                                                                                               ChiaveStato)
            If StatoFattElettronica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaStatoFattElettronicaDaChiave_" & ChiaveStato)
            End If

            Dim IntestatarioFatt As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The holder is fetched by the invoice's IntestatarioOriginale with no addresses. Only
            ' its Codice is checked here; the record is then passed on to the document cell
            ' builder.
            IntestatarioFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData,
                                                                          Fattura.IntestatarioOriginale,
                                                                          PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo,
                                                                          False,
                                                                          True,
                                                                          False,
                                                                          False,
                                                                          False)
            ' Concatenating with "" turns Nothing into an empty string before Trim, so a null
            ' Codice counts as missing. The same idiom guards every optional string below.
            If ("" & IntestatarioFatt.Codice).Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Fattura.IntestatarioOriginale)
            End If

            ' Tabella is the outer container. TabellaCopia goes in its first row and TabellaCopia2
            ' in its second, each inside a PadCell.
            Dim Tabella, TabellaCopia, TabellaCopia2 As Table
            Tabella = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            ' The two-slot arrays hold one outer row and cell per section, index 0 for the first
            ' inner table and index 1 for the second.
            Dim TRighe(0 To 1) As TableRow
            Dim TCelle(0 To 1) As TableCell

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' DETTAGLI STATO
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            TRighe(0) = New TableRow
            TCelle(0) = New TableCell
            TCelle(0).CssClass = "PadCell"
            TabellaCopia = New Table
            TabellaCopia.ID = "TabellaCopia"
            TabellaCopia.CssClass = "WhiteTable"
            TabellaCopia.Width = Unit.Percentage(100)
            TabellaCopia.CellPadding = 1
            TabellaCopia.CellSpacing = 0
            ' These slots are reused for every inner row and cell. Each slot is reassigned to a
            ' new object before being filled, so rows and cells already added to a table are not
            ' altered by later assignments.
            Dim TRigheCopia(0 To 1) As TableRow
            Dim TCelleCopia(0 To 1) As TableCell

            TRigheCopia(0) = New TableRow
            TCelleCopia(0) = New TableCell
            ' titolo
            '''''''''
            TRigheCopia(0) = New TableRow
            TCelleCopia(0) = New TableCell
            ' The first row sets the column widths: label 19, value 30, spacer 2, label 19, value
            ' 30, which totals 100 percent. Later rows follow this five-column grid or use
            ' ColumnSpan to fill it.
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            ' Labels come from the Language lookup when it has the key. Otherwise the key itself
            ' is shown, so a missing translation still renders readable text.
            If Language.ContainsKey("progressivo") Then
                TCelleCopia(0).Text = Language.Item("progressivo")
            Else
                TCelleCopia(0).Text = "progressivo"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            TCelleCopia(0).CssClass = "textTruncate"
            ' The progressive is the text after the first underscore of NomeDocumento, up to the
            ' first dot. For example, "AB_00123.xml" splits to "00123.xml" and then to "00123".
            ' With more underscores, as in "A_B_C.xml", only "B" is kept.
            If StatoFattElettronica.NomeDocumento.IndexOf("_") <> -1 Then
                TCelleCopia(0).Text = StatoFattElettronica.NomeDocumento.Split("_"c)(1).Split("."c)(0)
            Else
                ' A non-breaking space keeps the empty cell from collapsing in the rendered HTML.
                TCelleCopia(0).Text = "&nbsp;"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(2)
            TCelleCopia(0).Text = ""
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("caricato") Then
                TCelleCopia(0).Text = Language.Item("caricato")
            Else
                TCelleCopia(0).Text = "caricato"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            Dim BottoneTickCalendar As HtmlInputButton
            BottoneTickCalendar = New HtmlInputButton
            ' The loaded flag is shown as an input button styled ButtonTick when Caricato is True
            ' and ButtonClose otherwise. No click behaviour is attached to it here.
            If StatoFattElettronica.Caricato = True Then
                BottoneTickCalendar.Attributes.Add("class", "ButtonTick")
            Else
                BottoneTickCalendar.Attributes.Add("class", "ButtonClose")
            End If
            TCelleCopia(0).Controls.Add(BottoneTickCalendar)
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia.Rows.Add(TRigheCopia(0))

            TRigheCopia(1) = New TableRow
            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("dataorainvio") Then
                TCelleCopia(0).Text = Language.Item("dataorainvio")
            Else
                TCelleCopia(0).Text = "dataorainvio"
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            Dim DataInvio As DateTime
            ' An empty DataInvio leaves the cell blank. A non-empty one must match exactly,
            ' milliseconds and trailing literal Z included, or the exception abandons the whole
            ' panel. The parsed value is printed as is, with no ToLocalTime call.
            If ("" & StatoFattElettronica.DataInvio).Trim <> "" Then
                DataInvio = New DateTime
                If DateTime.TryParseExact(("" & StatoFattElettronica.DataInvio).Trim,
                                          "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'",
                                          New System.Globalization.DateTimeFormatInfo(),
                                          System.Globalization.DateTimeStyles.None,
                                          DataInvio) = False Then
                    Throw New Exception("er_ParseData_" & StatoFattElettronica.DataInvio)
                End If
                TCelleCopia(0).Text = DataInvio.ToString("dd/MM/yyyy HH:mm:ss")
            Else
                TCelleCopia(0).Text = ""
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            ' After a label and a value, a span of 3 fills the rest of the five-column grid.
            TCelleCopia(0).ColumnSpan = 3
            TCelleCopia(0).Text = ""
            TRigheCopia(1).Cells.Add(TCelleCopia(0))
            TabellaCopia.Rows.Add(TRigheCopia(1))

            TRigheCopia(0) = New TableRow
            TCelleCopia(0) = New TableCell
            ' titolo
            '''''''''
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("nomedoc") Then
                TCelleCopia(0).Text = Language.Item("nomedoc")
            Else
                TCelleCopia(0).Text = "nomedoc"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' The helper appends the document-name value cell(s) to this same row. It must run
            ' after the label cell and before the spacer below so that the columns stay in order.
            GeneraWindowDettagliFattEle_Tabella_CellaDoc(DBData,
                                                         TRigheCopia(0),
                                                         StatoFattElettronica,
                                                         IntestatarioFatt)

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Text = ""
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("tipodoc") Then
                TCelleCopia(0).Text = Language.Item("tipodoc")
            Else
                TCelleCopia(0).Text = "tipodoc"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            ' Each known document type maps to its own label key. A TipoDoc outside these four
            ' cases matches no branch and leaves the cell empty.
            Select Case StatoFattElettronica.TipoDoc
                Case TelnoVan.TelnoVan.TipoFattura.FatturaAcquisto
                    If Language.ContainsKey("fattfornitore") = True Then
                        TCelleCopia(0).Text = Language.Item("fattfornitore")
                    Else
                        TCelleCopia(0).Text = "fattfornitore"
                    End If
                Case TelnoVan.TelnoVan.TipoFattura.FatturaVendita
                    If Language.ContainsKey("fattvendita") = True Then
                        TCelleCopia(0).Text = Language.Item("fattvendita")
                    Else
                        TCelleCopia(0).Text = "fattvendita"
                    End If
                Case TelnoVan.TelnoVan.TipoFattura.NessunaFattura
                    If Language.ContainsKey("nessuna") = True Then
                        TCelleCopia(0).Text = Language.Item("nessuna")
                    Else
                        TCelleCopia(0).Text = "nessuna"
                    End If
                Case TelnoVan.TelnoVan.TipoFattura.NotaAccredito
                    If Language.ContainsKey("notaaccredito") = True Then
                        TCelleCopia(0).Text = Language.Item("notaaccredito")
                    Else
                        TCelleCopia(0).Text = "notaaccredito"
                    End If
            End Select
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia.Rows.Add(TRigheCopia(0))

            TRigheCopia(1) = New TableRow
            TCelleCopia(0) = New TableCell
            ' titolo
            '''''''''
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("errore") Then
                TCelleCopia(0).Text = Language.Item("errore")
            Else
                TCelleCopia(0).Text = "errore"
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "textTruncate"
            ' The error is shown as "code - description". The description is the VALORE of the
            ' dt_fattele_err_desc row whose CODICE matches, limited by a LINGUA condition built
            ' from the user's language. The trailing & "" turns a Nothing result into empty text,
            ' giving just "code - ".
            If ("" & StatoFattElettronica.ErrorCode).Trim <> "" Then
                Dim CustomCondition As New Collections.Specialized.StringCollection
                CustomCondition.Add("LINGUA = '" & Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.No) & "'")
                TCelleCopia(0).Text = StatoFattElettronica.ErrorCode & " - " & Utility.GetCodeValue(DBData,
                                                                                                    "dt_fattele_err_desc",
                                                                                                    StatoFattElettronica.ErrorCode,
                                                                                                    "CODICE",
                                                                                                    "VALORE",
                                                                                                    False,
                                                                                                    CustomCondition,
                                                                                                    "",
                                                                                                    -1) & ""
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Text = ""
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("oraerrore") Then
                TCelleCopia(0).Text = Language.Item("oraerrore")
            Else
                TCelleCopia(0).Text = "oraerrore"
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            ' ParseExact throws on a non-matching string, and the outer Catch then drops the
            ' panel. The parsed value has unspecified Kind, and ToLocalTime treats that as UTC, so
            ' the Z time is shifted to the server's local zone before display.
            If ("" & StatoFattElettronica.TimeErrore).Trim <> "" Then
                Dim TimeErrore As DateTime
                TimeErrore = DateTime.ParseExact(StatoFattElettronica.TimeErrore,
                                                 "yyyy-MM-dd'T'HH:mm:ss.fff'Z'",
                                                 New System.Globalization.DateTimeFormatInfo())
                TimeErrore = TimeErrore.ToLocalTime()
                TCelleCopia(0).Text = TimeErrore.ToString("dd/MM/yyyy HH:mm:ss")
            End If
            TRigheCopia(1).Cells.Add(TCelleCopia(0))
            TabellaCopia.Rows.Add(TRigheCopia(1))

            TRigheCopia(0) = New TableRow
            TCelleCopia(0) = New TableCell
            ' titolo
            '''''''''
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("notifica") Then
                TCelleCopia(0).Text = Language.Item("notifica")
            Else
                TCelleCopia(0).Text = "notifica"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "textTruncate"
            ' Same display rule as the error code, but descriptions come from
            ' dt_fattele_state_desc.
            If ("" & StatoFattElettronica.StatoNotifica).Trim <> "" Then
                Dim CustomCondition As New Collections.Specialized.StringCollection
                CustomCondition.Add("LINGUA = '" & Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.No) & "'")
                TCelleCopia(0).Text = StatoFattElettronica.StatoNotifica & " - " & Utility.GetCodeValue(DBData,
                                                                                                        "dt_fattele_state_desc",
                                                                                                        StatoFattElettronica.StatoNotifica,
                                                                                                        "CODICE",
                                                                                                        "VALORE",
                                                                                                        False,
                                                                                                        CustomCondition,
                                                                                                        "",
                                                                                                        -1) & ""
            End If

            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Text = ""
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TCelleCopia(0) = New TableCell
            TCelleCopia(0).CssClass = "BlueCell"
            If Language.ContainsKey("oranotifica") Then
                TCelleCopia(0).Text = Language.Item("oranotifica")
            Else
                TCelleCopia(0).Text = "oranotifica"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' Empty TimeNotifica leaves the cell blank. Otherwise it gets the same exact-format
            ' parse and UTC-to-local conversion as the error time.
            TCelleCopia(0) = New TableCell
            If ("" & StatoFattElettronica.TimeNotifica).Trim <> "" Then
                Dim TimeNotifica As DateTime
                TimeNotifica = DateTime.ParseExact(StatoFattElettronica.TimeNotifica,
                                                   "yyyy-MM-dd'T'HH:mm:ss.fff'Z'",
                                                   New System.Globalization.DateTimeFormatInfo())
                TimeNotifica = TimeNotifica.ToLocalTime()
                TCelleCopia(0).Text = TimeNotifica.ToString("dd/MM/yyyy HH:mm:ss")
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia.Rows.Add(TRigheCopia(0))


            ' The first inner table is complete, so it is nested in the first outer cell and that
            ' row is added to the outer table.
            TCelle(0).Controls.Add(TabellaCopia)
            TRighe(0).Cells.Add(TCelle(0))
            Tabella.Rows.Add(TRighe(0))

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' SECONDA PARTE DETTAGLI STATO
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            TRighe(1) = New TableRow
            TCelle(1) = New TableCell
            TCelle(1).CssClass = "PadCell"
            ' The second inner table repeats the first one's styling and column widths, so the two
            ' sections line up.
            TabellaCopia2 = New Table
            TabellaCopia2.ID = "TabellaCopia2"
            TabellaCopia2.CssClass = "WhiteTable"
            TabellaCopia2.Width = Unit.Percentage(100)
            TabellaCopia2.CellPadding = 1
            TabellaCopia2.CellSpacing = 0

            TRigheCopia(0) = New TableRow

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("idsdi") Then
                TCelleCopia(0).Text = Language.Item("idsdi")
            Else
                TCelleCopia(0).Text = "idsdi"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            ' IdSdi and, below, MessageId are assigned straight to the cell's Text.
            TCelleCopia(0).Text = StatoFattElettronica.IdSdi
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' tag
            '''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(2)
            TCelleCopia(0).Text = ""
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("messageid") Then
                TCelleCopia(0).Text = Language.Item("messageid")
            Else
                TCelleCopia(0).Text = "messageid"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            TCelleCopia(0).Text = StatoFattElettronica.MessageId
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia2.Rows.Add(TRigheCopia(0))

            TRigheCopia(0) = New TableRow

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("documento") Then
                TCelleCopia(0).Text = Language.Item("documento")
            Else
                TCelleCopia(0).Text = "documento"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore
            '''''''''
            TCelleCopia(0) = New TableCell
            ' The document value spans the remaining four columns, because it holds up to two
            ' buttons instead of text.
            TCelleCopia(0).ColumnSpan = 4
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left

            ' Buttons are built only when the state record points to a notification document. A
            ' key of zero or less leaves the cell empty.
            If StatoFattElettronica.KDocNotifica > 0 Then
                ' documento originale di comunicazione con FatturaPA
                '''''''''''''''''''''''''''''''''''''''''''''''''''''

                Dim Documento As PWKernel.FunzioniDocumentale.DocumentProperty
                Documento = FunzioniDocumentale.PrelevaDocumentoDaCodice(DBData,
                                                                         StatoFattElettronica.KDocNotifica)
                If Documento.Codice <= 0 Then
                    Throw New Exception("er_PrelevaDocumentoDaCodice_" & StatoFattElettronica.KDocNotifica)
                End If

                Dim ReturnClassificazioneFatt As String
                ReturnClassificazioneFatt = ""

                ' The archive lookup must return a non-empty path, or the panel is abandoned. The
                ' path is then used both for the XML viewer button and as the transform input.
                Dim ReturnPath As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(DBData,
                                                                                          Documento.Codice)
                If ("" & ReturnPath).Trim = "" Then
                    Throw New Exception("er_RecuperaFileFromPWArchivio_" & Documento.Codice)
                End If

                ' The raw-XML button is added only if the file exists on disk. The path is passed
                ' through CryptData before it goes into the fileviewer.aspx URL, along with the
                ' document's Mime.
                If ("" & ReturnPath).Trim <> "" AndAlso IO.File.Exists(("" & ReturnPath).Trim) = True Then
                    ' pulsante per vedere il documento originale
                    '''''''''''''''''''''''''''''''''''''''''''''
                    BottoneTickCalendar = New HtmlInputButton
                    BottoneTickCalendar.Attributes.Add("class", "ButtonFileXml")
                    BottoneTickCalendar.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(("" & ReturnPath).Trim) & "&mime=" & Documento.Mime & "');")
                    TCelleCopia(0).Controls.Add(BottoneTickCalendar)
                End If

                Dim FoglioDiStile As String
                ' The stylesheet name is a template whose %TIPO% is filled from the upper-cased
                ' notification state. "IF" and "NS" share the NS sheet, both NE variants share NE,
                ' and the other listed codes use their own name. An unlisted code leaves the
                ' placeholder in the name, and the File.Exists check below then decides whether
                ' any transform runs.
                FoglioDiStile = "Notifica_%TIPO%.xsl"
                Select Case StatoFattElettronica.StatoNotifica.ToUpper
                    Case "IF", "NS"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "NS")
                    Case "NE(KO)", "NE(OK)"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "NE")
                    Case "DT"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "DT")
                    Case "RC"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "RC")
                    Case "MT"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "MT")
                    Case "MC"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "MC")
                    Case "SE"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "SE")
                    Case "AT"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "AT")
                    Case "EC"
                        FoglioDiStile = FoglioDiStile.Replace("%TIPO%", "EC")
                End Select

                Dim NomeFile As String
                ' The HTML file is named after the part of the document number before the first
                ' dot, followed by a unique suffix, so each view writes its own file in the
                ' temp folder.
                NomeFile = Utility.ValidateString(Documento.Numero.Split("."c).First, TelnoVan.TelnoVan.MatchType.Int)

                ' MapPath resolves the FogliDiStile folder relative to the current request, so the
                ' sheets must sit beside the page.
                FoglioDiStile = Server.MapPath("FogliDiStile\" & ("" & FoglioDiStile).Trim)
                ' The output goes to the GENERIC temp path. The "N" GUID format is 32 hex digits
                ' without hyphens, so a document number "123.4" yields a name like "123_" followed
                ' by those digits and ".html".
                Dim NomeFileHTML As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & "\" & NomeFile & "_" & Guid.NewGuid().ToString("N") & ".html"

                ' trasformo il file XML con il messaggio originale in HTML
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim MyTrasform As XslCompiledTransform
                MyTrasform = New XslCompiledTransform()
                ' The transform runs only when the resolved stylesheet exists. Transform reads the
                ' archived XML from ReturnPath and writes the HTML to NomeFileHTML; otherwise no
                ' HTML file is produced.
                If ("" & FoglioDiStile).Trim <> "" AndAlso IO.File.Exists(FoglioDiStile) = True Then
                    MyTrasform.Load(FoglioDiStile)
                    MyTrasform.Transform(ReturnPath,
                                         NomeFileHTML)
                End If
                MyTrasform = Nothing

                ' The simplified-view button appears only if the HTML file was actually written.
                ' It opens the encrypted path in fileviewer.aspx as html, with its tooltip taken
                ' from the "semplificato" label.
                If ("" & NomeFileHTML).Trim <> "" AndAlso IO.File.Exists(("" & NomeFileHTML).Trim) = True Then

                    BottoneTickCalendar = New HtmlInputButton
                    BottoneTickCalendar.Attributes.Add("class", "ButtonFilePdf")
                    BottoneTickCalendar.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(("" & NomeFileHTML).Trim) & "&mime=html&contenttype=text');")
                    If Language.ContainsKey("semplificato") Then
                        BottoneTickCalendar.Attributes.Add("title", Language.Item("semplificato"))
                    Else
                        BottoneTickCalendar.Attributes.Add("title", "semplificato")
                    End If
                    TCelleCopia(0).Controls.Add(BottoneTickCalendar)
                End If

            Else
                ' Without a notification document, the spanning cell is added empty, so the row
                ' keeps its layout.
                TCelleCopia(0).Text = ""
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia2.Rows.Add(TRigheCopia(0))

            TRigheCopia(0) = New TableRow

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("dataric") Then
                TCelleCopia(0).Text = Language.Item("dataric")
            Else
                TCelleCopia(0).Text = "dataric"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            Dim ValoreDataOra As DateTime
            ValoreDataOra = DateTime.MinValue
            ' Unlike the exact-format fields above, DataOraRic uses a lenient TryParse with the
            ' current culture. An unparsable value just leaves the cell blank instead of throwing.
            ' ToLocalTime treats a value without zone information as UTC.
            If DateTime.TryParse(StatoFattElettronica.DataOraRic, ValoreDataOra) = True Then
                TCelleCopia(0).Text = ValoreDataOra.ToLocalTime.ToString("dd/MM/yyyy HH:mm:ss")
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' tag
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(2)
            TCelleCopia(0).Text = ""
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("datacons") Then
                TCelleCopia(0).Text = Language.Item("datacons")
            Else
                TCelleCopia(0).Text = "datacons"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(30)
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            ' The shared variable is reset before reuse, so a failed parse cannot carry over the
            ' receipt time. The delivery time follows the same lenient rule.
            ValoreDataOra = DateTime.MinValue
            If DateTime.TryParse(StatoFattElettronica.DataOraCons, ValoreDataOra) = True Then
                TCelleCopia(0).Text = ValoreDataOra.ToLocalTime.ToString("dd/MM/yyyy HH:mm:ss")
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))
            TabellaCopia2.Rows.Add(TRigheCopia(0))

            TRigheCopia(0) = New TableRow

            ' titolo
            '''''''''
            TCelleCopia(0) = New TableCell
            TCelleCopia(0).Width = Unit.Percentage(19)
            TCelleCopia(0).CssClass = "BlueCell"
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            ' Top alignment keeps the label level with the first line when the notes wrap over
            ' several lines.
            TCelleCopia(0).VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("note") Then
                TCelleCopia(0).Text = Language.Item("note")
            Else
                TCelleCopia(0).Text = "note"
            End If
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            ' valore su 4 colonne
            '''''''''''''''''''''
            TCelleCopia(0) = New TableCell
            ' The notes span the four remaining columns and are written as the cell's Text without
            ' change.
            TCelleCopia(0).ColumnSpan = 4
            TCelleCopia(0).HorizontalAlign = HorizontalAlign.Left
            TCelleCopia(0).Text = StatoFattElettronica.Note
            TRigheCopia(0).Cells.Add(TCelleCopia(0))

            TabellaCopia2.Rows.Add(TRigheCopia(0))

            ' The second inner table goes into the second outer row. That row is then added, and
            ' only after that is the finished outer table attached to the window.
            TCelle(1).Controls.Add(TabellaCopia2)

            TRighe(1).Cells.Add(TCelle(1))
            Tabella.Rows.Add(TRighe(1))

            ' inserisco la tabella nella window
            Window.Controls.Add(Tabella)

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown. The caller carries
            ' on, and the page renders without this table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
