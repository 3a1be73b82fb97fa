' Builds a label-print dialog for one print configuration and, once confirmed, queues label print
' jobs for a DDT row. GeneraWindowStampaEtichette_Esterne_Dati_Prodotto reads the configuration
' named by the chiaveriga request value. It renders one row showing the copy mode, the format and
' two input boxes, plus a confirm button. That button's AjaxExecute call re-posts the current
' request values together with the typed quantities and confermato=true. StampaEtichette_DDTForn
' runs on the caller's connection and transaction: it loads the DDT row and its supplier, reuses
' or creates the label record, then reads per-label quantities from the request for each matching
' configuration and inserts print documents according to the sheet format's software. Both
' functions log any exception and report failure only through their return value (Nothing or
' False).
#Region "Imports"
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Math
Imports TelnoVan.TextFunctions
Imports TelnoVan.DateTimeFunctions
Imports System.Globalization
Imports OnBarcode.Barcode.WinForms
Imports OnBarcode.Barcode
#End Region

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Proprietà"

#End Region

#Region "Funzioni"

    ''' <summary>
    ''' Returns a two-row table: the data row and a button row. Any failure, including an unknown
    ''' chiaveriga, is logged and yields Nothing, so the caller must check the result before adding
    ''' it to the page.
    ''' </summary>
    Private Function GeneraWindowStampaEtichette_Esterne_Dati_Prodotto(ByRef DBData As OdbcConnection) As System.Web.UI.WebControls.Table
        Dim MyTable As Table = Nothing

        Try
            Dim ConnSqlString As String = ""

            MyTable = New Table
            MyTable.CssClass = "CoolGridSmall"
            MyTable.Width = Unit.Percentage(100)
            MyTable.CellSpacing = 0
            MyTable.CellPadding = 0

            Dim CurrentRow As TableRow = Nothing
            Dim CurrentCell As TableCell = Nothing
            Dim Textbox As TextBox = Nothing
            Dim StrCommand As String = ""
            Dim Pulsante As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim strParameters As String = ""


            ' Despite its name, ConnSqlString is a query string, not SQL; it later becomes the
            ' body of a single-quoted JavaScript literal. JavaScriptStringEncode escapes each
            ' request value so that it cannot end that literal early.
            ConnSqlString = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            ConnSqlString &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            ConnSqlString &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ConnSqlString &= "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            ConnSqlString &= "&programma=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("programma"))
            ConnSqlString &= "&modalita=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("modalita"))
            ConnSqlString &= "&tracciabile=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("tracciabile"))
            ConnSqlString &= "&codprodotto=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("codprodotto"))
            ConnSqlString &= "&checkfittizio=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("checkfittizio"))
            ' GeneraUrl runs on the base parameters before the configuration-specific ones are
            ' appended below, so those later fragments are not processed by it.
            GeneraUrl(ConnSqlString, True, True, True, False)

            ' The configuration is looked up by the trimmed chiaveriga; a Chiave of zero or less
            ' means no configuration was found.
            Dim ConfiguraizoneDaChiave As PWKernel.FunzioniStampe.ConfigurazioneStampa = FunzioniStampe.RecuperaConfigurazioneDaChiave(DBData, (Request("chiaveriga") & "").Trim)
            If ConfiguraizoneDaChiave.Chiave <= 0 Then
                ' The message embeds the raw chiaveriga, so the log shows which key failed; the
                ' Catch below turns it into a Nothing return.
                Throw New Exception("ER_RecuperaConfigurazioneDaChiave_" & Request("chiaveriga"))
            End If
            ' The element's search box stands in the window's header only when the configuration asks for an element.
            If ConfiguraizoneDaChiave.RichiediElemento Then ConnSqlString &= "&codiceelemento='+encodeURIComponent($('" & Me.ClientID & "_RicercaElemento_Hidden').value)+'"
            Dim TotaleEtichette As Integer = 0
            Dim QuantitaEtichetta As Decimal = 0
            Dim QuantitaTotale As Decimal = 0
            Dim NumEtichet As Integer
            Dim QuantitaTot As Decimal = 0

            NumEtichet = 0
            QuantitaTot = 0

            'colonna etichettecompletatotale
            CurrentRow = New TableRow
            CurrentCell = New TableCell
            CurrentCell.Width = Unit.Percentage(25)
            CurrentCell.CssClass = "textTruncate"
            ' modCopie selects the label for the copy-mode cell: 0 gives nessuna, 1 perpezzo and 2
            ' perimballo. Any other value leaves the cell without text. Each text comes from the
            ' Language dictionary when the key exists, and otherwise the key itself is shown.
            Select Case ConfiguraizoneDaChiave.modCopie
                Case 0
                    If Language.ContainsKey("nessuna") = True Then
                        CurrentCell.Text = Language("nessuna")
                    Else
                        CurrentCell.Text = "nessuna"
                    End If
                    If Language.ContainsKey("nessuna") = True Then
                        CurrentCell.ToolTip = Language("nessuna")
                    Else
                        CurrentCell.ToolTip = "nessuna"
                    End If
                Case 1
                    If Language.ContainsKey("perpezzo") = True Then
                        CurrentCell.Text = Language("perpezzo")
                    Else
                        CurrentCell.Text = "perpezzo"
                    End If
                    If Language.ContainsKey("perpezzo") = True Then
                        CurrentCell.ToolTip = Language("perpezzo")
                    Else
                        CurrentCell.ToolTip = "perpezzo"
                    End If
                Case 2
                    If Language.ContainsKey("perimballo") = True Then
                        CurrentCell.Text = Language("perimballo")
                    Else
                        CurrentCell.Text = "perimballo"
                    End If
                    If Language.ContainsKey("perimballo") = True Then
                        CurrentCell.ToolTip = Language("perimballo")
                    Else
                        CurrentCell.ToolTip = "perimballo"
                    End If
            End Select

            CurrentRow.Cells.Add(CurrentCell)

            'colonna etichettecompletatotale
            CurrentCell = New TableCell
            CurrentCell.Width = Unit.Percentage(25)
            CurrentCell.CssClass = "textTruncate"
            ' The second cell shows the configuration's format code as both text and tooltip; with
            ' textTruncate, the tooltip is where a clipped code can be read in full.
            CurrentCell.Text = ConfiguraizoneDaChiave.Formato
            CurrentCell.ToolTip = ConfiguraizoneDaChiave.Formato
            CurrentRow.Cells.Add(CurrentCell)

            'colonna quantità totale
            CurrentCell = New TableCell
            CurrentCell.Width = Unit.Percentage(25)
            Textbox = New TextBox
            Textbox.Width = Unit.Percentage(60)
            ' The textbox ID carries the configuration key, so the request field qtanew_<Chiave>
            ' and this box refer to the same configuration.
            Textbox.ID = "TextQuantita_" & ConfiguraizoneDaChiave.Chiave
            Textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Textbox.CssClass = "InputWhiteRight"
            ' If the page is rebuilt after a post, the previous quantity is put back. A comma is
            ' replaced by a dot before parsing, and Math.Round on Decimal rounds half to even:
            ' with two places, 2.345 shows 2.34 and 2.355 shows 2.36. A non-numeric value throws
            ' and the whole table becomes Nothing.
            If (Request("qtanew_" & ConfiguraizoneDaChiave.Chiave) & "").Trim <> "" Then
                Textbox.Text = Math.Round(Decimal.Parse(Request("qtanew_" & ConfiguraizoneDaChiave.Chiave).Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
            End If
            CurrentCell.Controls.Add(Textbox)
            CurrentRow.Cells.Add(CurrentCell)

            'colonna quantità colata
            CurrentCell = New TableCell
            CurrentCell.Width = Unit.Percentage(18)
            Textbox = New TextBox
            Textbox.Width = Unit.Percentage(60)
            Textbox.ID = "TextQuantitaEtich_" & ConfiguraizoneDaChiave.Chiave
            ' The second box gets the 'number' check instead of 'decimal', matching its use as a
            ' count of labels.
            Textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            Textbox.CssClass = "InputWhiteRight"
            ' The label count is parsed and rounded the same way as the quantity, so a posted "3"
            ' comes back as 3.
            If (Request("qtaetich_" & ConfiguraizoneDaChiave.Chiave) & "").Trim <> "" Then
                Textbox.Text = Math.Round(Decimal.Parse(Request("qtaetich_" & ConfiguraizoneDaChiave.Chiave).Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
            End If
            CurrentCell.Controls.Add(Textbox)
            CurrentRow.Cells.Add(CurrentCell)

            ' Each fragment closes the JavaScript string, inserts the box's current value through
            ' encodeURIComponent, and reopens the string. The values are therefore read when the
            ' button is clicked, not when the page is built. The element IDs are this control's
            ' ClientID plus the textbox IDs set above.
            ConnSqlString &= "&qtanew_" & ConfiguraizoneDaChiave.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & ConfiguraizoneDaChiave.Chiave & "').value) +'"
            ConnSqlString &= "&qtaetich_" & ConfiguraizoneDaChiave.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & ConfiguraizoneDaChiave.Chiave & "').value) +'"

            CurrentCell = New TableCell
            CurrentCell.Width = Unit.Percentage(2)
            CurrentCell.Text = "&nbsp;"
            CurrentRow.Cells.Add(CurrentCell)

            MyTable.Rows.Add(CurrentRow)

            ' The confirm call always asks for one label set for this configuration
            ' (numetichtostamp_<Chiave>=1).
            strParameters &= "&numetichtostamp_" & ConfiguraizoneDaChiave.Chiave & "=1"

            'pulsanti 
            CurrentRow = New TableRow
            CurrentCell = New TableCell()
            ' Five matches the number of cells in the data row (25+25+25+18+2 percent), so the
            ' button aligns under the whole row.
            CurrentCell.ColumnSpan = 5
            CurrentCell.HorizontalAlign = HorizontalAlign.Right
            Pulsante = New System.Web.UI.HtmlControls.HtmlInputButton()
            Pulsante.ID = "ButtonConferma"
            Pulsante.Attributes.Add("class", "ButtonBlue")
            ' The window's action and function key lists are deactivated before posting, so key
            ' shortcuts cannot fire a second request. The result is loaded into the element named
            ' by the container2 request value.
            Pulsante.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');" & _
                                               "DeActivateFunctionKeyList('toolwindowlistastamp');" & _
                                               "AjaxExecute('" & ConnSqlString & strParameters & "&confermato=true" & _
                                               "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlistastamp');")
            If Language.ContainsKey("conferma") = True Then
                Pulsante.Value = Language("conferma")
            Else
                Pulsante.Value = "conferma"
            End If
            CurrentCell.Controls.Add(Pulsante)
            CurrentRow.Cells.Add(CurrentCell)
            MyTable.Rows.Add(CurrentRow)


            Return MyTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if every step completed. All database calls use DBData and DBDataTran from
    ''' the caller, and this method neither commits nor rolls back. Undoing partial inserts after a
    ''' False return is therefore up to the caller's transaction handling.
    ''' </summary>
    Private Function StampaEtichette_DDTForn(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        Try
            Dim QuantitàScaricoEtich As Decimal = 0
            Dim NumEtichetteTostamp As Integer = 0
            Dim NumeroCopie As Integer = 0
            Dim ChiaveEtich As Integer = 0
            Dim NumProgressivoEtich As Integer = 0
            Dim ChiaveDDTForn As Integer = 0
            If (Request("chiaveriga") & "").Trim <> "" Then
                ChiaveDDTForn = Request("chiaveriga")
            End If

            'recupero dati descrittivi del ddt
            Dim RigaDDTForn As PWKernel.FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBData, DBDataTran, Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
            If RigaDDTForn.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitore_" & Request("chiaveriga"))
            End If

            'recupero dati anagrafica di testata (terzista) \ fornitore
            Dim AnagraficaElementi As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, RigaDDTForn.Fornitore, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, False, False, False, False)
            If (AnagraficaElementi.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & RigaDDTForn.Fornitore)
            End If

            'dobbiamo verificare quali sono le configurazioni che hanno un formato di stampa
            'che è supportato sulla pagina di creazione delle etichette manuale
            'lettura delle configurazioni con formato supportato
            Dim LetturaConfigurazioni As ArrayList = FunzioniStampe.RecuperaConfigurazioni(DBData, DBDataTran, 1, RigaDDTForn.Causale, RigaDDTForn.Prodotto, AnagraficaElementi.Nazione, RigaDDTForn.Fornitore, Login.Utente, "", "")

            'dobbiamo creare un'etichetta nel caso in cui non ci sia già un'etichetta associata a questa
            'lettura dell'ultima etichetta creata
            Dim LetturaEtichette As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBData, DBDataTran, RigaDDTForn.ChiaveTestataLotto, (RigaDDTForn.Prodotto & "").Trim)
            ' Nothing from the lookup is an error, but an empty list is not: it leaves ChiaveEtich
            ' at zero, so a new label is inserted below.
            If LetturaEtichette Is Nothing Then
                Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif_" & RigaDDTForn.ChiaveTestataLotto & "_" & (RigaDDTForn.Prodotto & "").Trim)
            Else
                ' Only the first label returned is used; the loop exits after reading its key and
                ' progressive number.
                For Each Etich As PWKernel.FunzioniEtichette.Etichetta In LetturaEtichette
                    ChiaveEtich = Etich.Chiave
                    NumProgressivoEtich = Etich.Progressivo
                    Exit For
                Next
            End If

            ' A new label is created only when none exists for this lot and product. It is tied to
            ' the DDT detail row, the DDT and the supplier, with a quantity of 1 and the row's
            ' unit of measure.
            If ChiaveEtich <= 0 Then
                'dobbiamo inserire un'etichetta
                'inserimento etiechtta (TEMPORANEA) (ENTITA IN PICKING CHE FAR RIFERIMENTO A IN MEMORY)
                ChiaveEtich = FunzioniEtichette.InserisciEtichetta(DBData, DBDataTran, 1, RigaDDTForn.Prodotto, RigaDDTForn.ChiaveTestataLotto, RigaDDTForn.UnitaMisura, 0, PWKernel.FunzioniEtichette.TipoRiferimento.DettaglioDDTFornitore, RigaDDTForn.Chiave, RigaDDTForn.ChiaveDDT, RigaDDTForn.Fornitore, "", "")
                If ChiaveEtich <= 0 Then
                    Throw New Exception("er_inserisciEtichetta_" & RigaDDTForn.Chiave)
                End If
            End If

            'per ogni configurazione lette determiniamo se è stata completata o meno l'etichetta
            'e in caso di etichetta completata si va a vedere quanti documenti della configurazione analizzata
            'abbiamo creato
            If Not LetturaConfigurazioni Is Nothing Then
                If LetturaConfigurazioni IsNot DBNull.Value AndAlso LetturaConfigurazioni.Count > 0 Then
                    Dim FormatoFoglio As PWKernel.FunzioniStampe.FormatoFoglio = Nothing
                    ' Sheet formats are cached by trimmed format code, so each distinct format is
                    ' read once per call. For example, three configurations sharing one format
                    ' make one RecuperaFormatoFoglio call.
                    Dim FormatiFoglio As New Hashtable
                    For Each Conf As PWKernel.FunzioniStampe.ConfigurazioneStampa In LetturaConfigurazioni

                        If Not FormatiFoglio.ContainsKey((Conf.Formato & "").Trim) Then
                            FormatiFoglio.Add((Conf.Formato & "").Trim, FunzioniStampe.RecuperaFormatoFoglio(DBData, DBDataTran, (Conf.Formato & "").Trim))
                        End If
                        FormatoFoglio = FormatiFoglio.Item((Conf.Formato & "").Trim)
                        ' An empty Codice means the format lookup failed. The error names the
                        ' configuration key, not the format.
                        If (FormatoFoglio.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & Conf.Chiave)
                        End If

                        ' The request keys combine product, lot header key and configuration key.
                        ' For example, product P1, lot 15 and configuration 7 read
                        ' numetichtostamp_P1_15_7, and each label i then reads qtanew_P1_15_7_i
                        ' and qtaetich_P1_15_7_i. Configurations with no such key are skipped.
                        If (Request("numetichtostamp_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave) & "").Trim <> "" Then
                            Dim numEtichette As Integer = Integer.Parse((Request("numetichtostamp_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave) & "").Trim, NumeroDecimaliQuantita)
                            For iEtich As Integer = 1 To numEtichette
                                ' Both values are reset for each label, so a blank field never
                                ' inherits the previous label's value.
                                QuantitàScaricoEtich = 0
                                NumEtichetteTostamp = 0
                                If (Request("qtanew_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave & "_" & iEtich) & "").Trim <> "" Then
                                    QuantitàScaricoEtich = Decimal.Parse(Request("qtanew_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave & "_" & iEtich).Replace(",", "."), FormatoDecimali)
                                End If
                                If (Request("qtaetich_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave & "_" & iEtich) & "").Trim <> "" Then
                                    NumEtichetteTostamp = Integer.Parse((Request("qtaetich_" & RigaDDTForn.Prodotto & "_" & RigaDDTForn.ChiaveTestataLotto & "_" & Conf.Chiave & "_" & iEtich) & "").Trim)
                                End If
                                ' A label is printed only when both its quantity and its count are
                                ' positive; a blank or zero in either field skips it without an
                                ' error.
                                If QuantitàScaricoEtich > 0 AndAlso NumEtichetteTostamp > 0 Then
                                    Select Case FormatoFoglio.Software
                                        ' Formats whose software is Delphi queue nothing here.
                                        Case PWKernel.FunzioniStampe.SoftwareEtichetta.Delphi
                                            Exit Select
                                        ' For Sicelweb and Zebra, one print document is queued
                                        ' with the full quantity and the label count as its number
                                        ' of copies, not one document per copy.
                                        Case PWKernel.FunzioniStampe.SoftwareEtichetta.Sicelweb, PWKernel.FunzioniStampe.SoftwareEtichetta.Zebra
                                            'incremento numeri di copie
                                            'e inserisco il comando nella tabella comandi altrimenti
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, "", Conf.Stampante, "", 0, 1, QuantitàScaricoEtich, RigaDDTForn.Chiave, Conf.Chiave, NumEtichetteTostamp, ChiaveEtich, Conf.CodaStampa, Conf.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare")
                                            End If
                                        ' For Windows, each copy is handled on its own with a
                                        ' quantity of one. NumeroCopie is declared once per call,
                                        ' so it keeps counting across labels and configurations.
                                        Case PWKernel.FunzioniStampe.SoftwareEtichetta.Windows
                                            For iEtich1 As Integer = 0 To NumEtichetteTostamp - 1
                                                NumeroCopie = NumeroCopie + 1
                                                Dim ContenutoStampa As String = ""
                                                If ContenutoStampa <> "" Then
                                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, ContenutoStampa, Conf.Stampante, "", 0, 1, Decimal.One, RigaDDTForn.Chiave, Conf.Chiave, 1, ChiaveEtich, Conf.CodaStampa, Conf.IncrementaEtich, "") Then
                                                        Throw New Exception("er_InserisciDocumentoDaStampare_" & RigaDDTForn.Chiave)
                                                    End If
                                                    'se è stato richiesto l'incremento del progressivo di stampa della copia della configurazione analizzata
                                                    If Conf.IncrementaEtich = True Then
                                                        'allora settiamo le etiiete stampate 
                                                        'al progressivo aumentato di 1
                                                        If Not FunzioniEtichette.SettaEtichetteStampate(DBData, DBDataTran, ChiaveEtich, 1) Then
                                                            Throw New Exception("er_SettaEtichetteStampate_" & ChiaveEtich)
                                                        End If
                                                        'settiamo di etichette aumentate anche sulla riga.
                                                        If Not FunzioniDDTFornitore.SettaEtichetteStampateRigheDDTFor(DBData, DBDataTran, NumeroCopie, RigaDDTForn.Prodotto, RigaDDTForn.ChiaveDDT) Then
                                                            Throw New Exception("er_SettaEtichetteStampateRigheDDTFor_" & RigaDDTForn.ChiaveDDT & "_PROD_" & RigaDDTForn.Prodotto)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                    End Select
                                End If
                            Next
                        End If
                    Next
                End If
            End If
            ' Reaching this point means no step threw, including configurations that had no
            ' request keys or no positive quantities.
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            ' Every thrown error, including the er_ messages above, is logged here, and the caller
            ' sees only False.
            Return False
        End Try
    End Function

#End Region


End Class
