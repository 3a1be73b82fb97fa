' Drives the confirmation step of sales-invoice generation inside the OperazioniFatture user
' control, reading every input from Request and the shared Login, Language and ListaParametri
' members. One method renders a window with an invoice-date picker and a confirm button; clicking
' the button re-posts the current filters with confermato=true and the chosen date. Another packs
' request values into a dash-separated parameter string, starts a background Conferma_Fatture job
' and emits a script that polls its progress. The third runs single invoicing synchronously in one
' transaction, commits it, and then queues, archives or marks each new invoice for sending
' according to the print configurations found for it.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniFattureVendita
Imports System.Globalization
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniWebl
Imports PWKernel.FunzioniVarie
Imports System.Web
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports PWKernel.ConnectionManager
Imports PWKernel.ConstDB
Imports PWKernel.ConstGen
Imports PWKernel.FunzioniCommesse
Imports PWKernel.FunzioniServizi
Imports PWKernel.FunzioniScadenze
Imports System.Collections.Generic
Imports PWKernel.FunzioniLanguages
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniTabelleProtette
Imports PWKernel.FunzioniSessioni
Imports PWKernel.FunzioniModalitaPagamento
Imports System.Web.Script.Serialization
Imports SelezionaData
Imports PopUpRicerca
Imports PWKernel.FunzioniCicli
Imports PWKernel.FunzioniContabilita
Imports PWKernel.FunzioniFattureVendita.TDatiAccompagnatori
Imports PWKernel.FunzioniFattureAcquisto
Imports PWKernel.FunzioniFattureAcquisto.TRigaFatturaAcquisto
Imports PWKernel.FunzioniBancheAgenzieDitte
Imports PWKernel.FunzioniCespiti
Imports PWKernel.FunzioniDoganali
Imports PWKernel.EncryptionManager
Imports PWKernel.FunzioniStampe
Imports System.Reflection.Emit
Imports PWKernel.FunzioniInvioDocumenti
Imports System.Web.UI

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Genera l'html della finestra dati di fatture vendita
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowDati_FattDiMassa_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is opened at the start and closed at the end, with the Finally block
        ' closing it if an exception leaves it open; exceptions are only logged, and in that case
        ' the window gets none of the table built below.
        Dim Cmd As New OdbcConnection

        Try
            Cmd.ConnectionString = Login.DBAziendaString
            Cmd.Open()

            ' The header is generated first so that it sits above the table added to the window at
            ' the end.
            GeneraWindowDati_FattDiMassa_Tabella_Intestazione(Window)
            'Passo alcuni parametri per effettuare la ricerca da tastiera
            Dim link As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            ' Each value is JavaScript-string-encoded because link is later embedded inside a
            ' single-quoted literal in the onclick attribute.
            link &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            link &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))

            GeneraUrl(link, True, False, False)

            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Dim Colonna As New TableCell
            Colonna.CssClass = "PadCell"


            ' This inner table holds the date row, a spacer row and the button row, and is nested
            ' in the single padded cell of the outer table.
            Dim TabellaFromUpload As New Table
            TabellaFromUpload.CssClass = "WhiteTable"
            TabellaFromUpload.Width = Unit.Percentage(100)
            TabellaFromUpload.CellPadding = 1
            TabellaFromUpload.CellSpacing = 0


            'Seleziona data abbinazione
            Dim riga2 As New TableRow()
            Dim colonna2 As New TableCell()
            colonna2.CssClass = "BlueCell"
            colonna2.Width = Unit.Percentage(50)
            ' Labels come from the Language dictionary and fall back to the key itself when no
            ' translation exists; the button text below follows the same pattern.
            If Language.ContainsKey("datafattura") Then
                colonna2.Text = Language("datafattura")
            Else
                colonna2.Text = "datafattura"
            End If

            riga2.Cells.Add(colonna2)


            colonna2 = New TableCell()
            colonna2.Width = Unit.Percentage(50)

            ' The picker ID SelDataFattura, prefixed by this control's ClientID, produces the
            ' client-side ids read by the confirm link, so renaming it breaks the date that link
            ' sends.
            Dim SelDataFattura As New SelezionaData.SelezionaData(Login, "SelDataFattura", Me.ClientID & "_Container5", False)
            SelDataFattura.HighLight = True

            ' A missing or blank DATAFATTDATAOGGIINS counts as False; any other value goes through
            ' Boolean.Parse, so a non-boolean setting throws and ends up in the Catch block.
            Dim bDataOdierna As Boolean = If(ListaParametri.ContainsKey("DATAFATTDATAOGGIINS") AndAlso If(ListaParametri("DATAFATTDATAOGGIINS"), "").Trim <> "", Boolean.Parse(ListaParametri("DATAFATTDATAOGGIINS")), False)
            If bDataOdierna = True Then
                ' When the parameter forces today's date, the picker gets it in yyyyMMdd form and
                ' is disabled so the user cannot change it.
                SelDataFattura.Parse(System.DateTime.Now.ToString("yyyyMMdd"))
                SelDataFattura.Enable = False
            Else
                ' Otherwise a datafattura already present in the request is shown again, but only
                ' if it passes Utility.IsDate.
                If If(Request("datafattura"), "").Trim <> "" AndAlso Utility.IsDate(Request("datafattura")) Then SelDataFattura.Parse(Request("datafattura"))
            End If


            colonna2.Controls.Add(SelDataFattura)

            riga2.Cells.Add(colonna2)
            TabellaFromUpload.Rows.Add(riga2)

            ' Empty row spanning both columns, used only as vertical spacing before the button.
            riga2 = New TableRow
            colonna2 = New TableCell
            colonna2.ColumnSpan = 2
            colonna2.Text = "&nbsp;"

            riga2.Cells.Add(colonna2)
            TabellaFromUpload.Rows.Add(riga2)

            'Bottone di conferma
            riga2 = New TableRow
            colonna2 = New TableCell
            colonna2.ColumnSpan = 2
            colonna2.HorizontalAlign = HorizontalAlign.Right

            ' The confirm link carries confermato=true and repeats the original filter values, so
            ' the next request sees the same selection plus the confirmation.
            link &= "&confermato=true"
            link &= "&datada=" & HttpUtility.JavaScriptStringEncode(Request("datada"))
            link &= "&dataa=" & HttpUtility.JavaScriptStringEncode(Request("dataa"))
            link &= "&dataspedda=" & HttpUtility.JavaScriptStringEncode(Request("dataspedda"))
            link &= "&dataspeda=" & HttpUtility.JavaScriptStringEncode(Request("dataspeda"))
            link &= "&ifstampafatture=" & HttpUtility.JavaScriptStringEncode(Request("ifstampafatture"))
            link &= "&combinazione=" & HttpUtility.JavaScriptStringEncode(Request("combinazione"))
            link &= "&combinazioni=" & HttpUtility.JavaScriptStringEncode(Request("combinazioni"))
            link &= "&tipoconferma=" & HttpUtility.JavaScriptStringEncode(Request("tipoconferma"))
            link &= "&cliefattelemento=" & HttpUtility.JavaScriptStringEncode(Request("cliefattelemento"))
            link &= "&tipoelemento=" & HttpUtility.JavaScriptStringEncode(Request("tipoelemento"))
            ' The date is not a server value: the text closes the JavaScript string, concatenates
            ' year padded to 4, month to 2 and day to 2 as read at click time, then reopens it;
            ' month 3 and day 5 become 03 and 05, giving an eight-digit yyyyMMdd value.
            link &= "&datafattura='+ PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFattura_Giorno').value, 2) +'"

            Dim InputConferma As New HtmlInputButton
            InputConferma.ID = "ButtonConferma"
            InputConferma.Attributes.Add("class", "ButtonBlue")
            ' On click, the action-key and function-key lists of windowfattdimassa_dati and its
            ' toolbar are deactivated, then AjaxExecute posts link by POST into the container
            ' named by the container2 request value.
            InputConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowfattdimassa_dati');DeActivateFunctionKeyList('toolwindowfattdimassa_dati');AjaxExecute('" & link & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfattdimassa_dati');")

            If Language.ContainsKey("conferma") Then
                InputConferma.Value = Language("conferma")
            Else
                InputConferma.Value = "conferma"
            End If

            colonna2.Controls.Add(InputConferma)

            riga2.Cells.Add(colonna2)

            TabellaFromUpload.Rows.Add(riga2)

            Colonna.Controls.Add(TabellaFromUpload)

            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            ' The whole table reaches the window only here, after every row has been built.
            Window.Controls.Add(Tabella)
            Cmd.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Cmd.State <> ConnectionState.Closed Then Cmd.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Starts the invoice confirmation as a background job instead of running it in the request.
    ''' Its fields are positional and separated only by '-', so adding, removing or reordering any
    ''' of them shifts every later field.
    ''' </summary>
    Private Sub LanciaConfermaFatture()
        Try
            ' DataNuovaFattura stays 0 unless datanuovafattura passes Utility.IsDate, in which
            ' case the numeric yyyyMMdd text is converted with CInt.
            Dim DataNuovaFattura As Integer = 0
            If Utility.IsDate(If(Request("datanuovafattura"), "").Trim()) Then
                DataNuovaFattura = CInt(If(Request("datanuovafattura"), "").Trim())
            End If

            Dim Parametri As String = ""
            Parametri &= Login.IDLogin
            Parametri &= "-" & Login.SessionID
            Parametri &= "-" & "Conferma_Fatture"

            Dim tipoFattura As String = ""
            ' The two known actions map to short codes; any other action is passed through
            ' unchanged, and a missing one appends nothing, leaving that slot empty.
            Select Case If(Request("azione"), "").Trim()
                Case "fatturazionecentralizzata"
                    tipoFattura = "centralizzata"
                Case "fatturazionedimassa"
                    tipoFattura = "dimassa"
                Case Else
                    tipoFattura = Request("azione")
            End Select

            Dim bPreFatture As Boolean = False
            ' Boolean.Parse throws on any non-blank value that is not a boolean; the exception is
            ' only logged and no job is launched.
            If If(Request("prefattura"), "").Trim() <> "" Then bPreFatture = Boolean.Parse(Request("prefattura"))

            Dim bStampa As Boolean = False
            ' The print flag is read only when not producing pre-invoices, so prefattura=true
            ' always sends false for printing.
            If If(Request("ifstampafatture"), "").Trim() <> "" AndAlso bPreFatture = False Then bStampa = Boolean.Parse(If(Request("ifstampafatture"), "").Trim())

            ' Dashes inside combinazioni are turned into '~' because '-' is the field separator;
            ' for example A-B is sent as A~B.
            Parametri &= "-" & If(Request("combinazioni"), "").Trim().ToString().Replace("-", "~")
            Parametri &= "-" & If(Request("cliefattelemento"), "").Trim()
            Parametri &= "-" & tipoFattura
            ' ToLower makes the flag travel as true or false rather than True or False.
            Parametri &= "-" & bStampa.ToString().ToLower()
            Parametri &= "-" & If(Request("datafattura"), "").Trim()

            ' Both branches emit exactly six fields: centralised and mass invoicing send only
            ' datada and dataa plus four empty slots, while other actions fill all six with
            ' invoice date range, number range, agent and key list, keeping the later positions
            ' aligned.
            Select Case If(Request("azione"), "").Trim()
                Case "fatturazionecentralizzata", "fatturazionedimassa"
                    Parametri &= "-" & If(Request("datada"), "").Trim()
                    Parametri &= "-" & If(Request("dataa"), "").Trim()
                    Parametri &= "-"
                    Parametri &= "-"
                    Parametri &= "-"
                    Parametri &= "-"
                Case Else
                    Parametri &= "-" & If(Request("datafatturada"), "").Trim()
                    Parametri &= "-" & If(Request("datafatturaa"), "").Trim()
                    Parametri &= "-" & If(Request("numeroda"), "").Trim()
                    Parametri &= "-" & If(Request("numeroa"), "").Trim()
                    Parametri &= "-" & If(Request("agente"), "").Trim()
                    Parametri &= "-" & If(Request("listachiavifatt"), "").Trim()
            End Select

            Parametri &= "-" & bPreFatture.ToString().ToLower()
            ' These constant fields hold their places so that the shipment dates, element type and
            ' DataNuovaFattura stay at the same positions.
            Parametri &= "-" & 2
            Parametri &= "-"
            Parametri &= "-0"
            Parametri &= "-" & If(Request("dataspedda"), "").Trim()
            Parametri &= "-" & If(Request("dataspeda"), "").Trim()
            Parametri &= "-" & If(Request("tipoelemento"), "").Trim()
            Parametri &= "-" & DataNuovaFattura

            ' LanciaJob registers a SyncFunctionsJob for the current company, user and session at
            ' the current time and returns its key; a negative key signals failure.
            Dim ChiaveJob As Integer = FunzioniPegasoWeb.LanciaJob(0, "Conferma_Fatture", jobsType.SyncFunctionsJob, Login.Azienda, Login.Utente, System.DateTime.Now, Login.SessionID, Parametri, "", "", "", True, 0, 0)

            ' The exception is caught below and only logged, so the progress script is never added
            ' when the launch fails.
            If ChiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            ' The script calls AjaxExecute with azione=aggiornaavanzamento, lanciato=true and the
            ' job key, so the container2 area follows the progress of this job.
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml &= "AjaxExecute('app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Script.InnerHtml &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Script.InnerHtml &= "&azione=aggiornaavanzamento"
            Script.InnerHtml &= "&lanciato=true"
            Script.InnerHtml &= "&chiavejob=" & ChiaveJob
            Script.InnerHtml &= "&codicejob=Conferma_Fatture"
            ' GeneraUrl is applied to the script text while the URL literal is still open, before
            ' the closing quote and the remaining AjaxExecute arguments are appended.
            GeneraUrl(Script.InnerHtml, False, False, True)
            Script.InnerHtml &= "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"

            ' Adding the script to the control makes it run in the browser when the response is
            ' rendered.
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Lancia la funzione che inserisce effettivamente la fattura a DB mediante routine standard ( da sopprimere )
    ''' </summary>
    ''' <remarks>
    ''' Parameters requests:
    ''' _azione
    ''' _combinazione
    ''' _cliefattelemento
    ''' _numerofattura
    ''' _datafattura
    ''' _datada
    ''' _dataa
    ''' _scontopagamento
    ''' _tiposcontopagamento
    ''' _valuta
    ''' _aspettoesterioredeibeni1
    ''' _aspettoesterioredeibeni2
    ''' _modalitaconsegna
    ''' _modalitaspedizione
    ''' _vettore
    ''' _vettore2
    ''' _bancaappoggio
    ''' _originemerce
    ''' _bancacliente
    ''' _datadecorrenza
    ''' </remarks>
    Private Sub FatturazioneSingola()
        ' Three connections are used: Cmd on the company database carries the transaction, CmdFatt
        ' uses Login.DBString, and CmdRD is a second company connection outside the transaction.
        Dim Cmd As New OdbcConnection
        Dim CmdTrans As OdbcTransaction = Nothing
        Dim CmdFatt As New OdbcConnection
        Dim CmdRD As New OdbcConnection



        Try
            Cmd.ConnectionString = Login.DBAziendaString
            Cmd.Open()

            ' The transaction belongs to Cmd only, so work done through CmdRD or CmdFatt is not
            ' undone by its rollback.
            CmdTrans = Cmd.BeginTransaction()


            CmdFatt.ConnectionString = Login.DBString
            CmdFatt.Open()

            CmdRD.ConnectionString = Login.DBAziendaString
            CmdRD.Open()


            Dim Chiavi As List(Of Integer)
            Dim TipoFatturaC As String = ""

            ' For any action other than the two listed, TipoFatturaC stays empty.
            Select Case If(Request("azione"), "").Trim()
                Case "fatturazionecentralizzata"
                    TipoFatturaC = "centralizzata"
                Case "fatturazionedimassa"
                    TipoFatturaC = "dimassa"
            End Select

            Dim bStampa As Boolean = False
            If If(Request("ifstampafatture"), "").Trim <> "" Then
                ' CType from String to Boolean accepts True and False and also numeric text, where
                ' 0 is False and any other number is True, so it is more lenient than
                ' Boolean.Parse used elsewhere.
                bStampa = CType(Request("ifstampafatture"), Boolean)
            End If

            Dim bMelvoZo_DistintaBaseElos As Boolean = False
            ' The flag is true only when the parameter exists and parses as True; unlike the
            ' FATTSINGOLAX settings below, a blank value is not skipped and makes Boolean.Parse
            ' throw.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") = True AndAlso Boolean.Parse((ListaParametri("DISTINTABASEELOS"))) = True Then
                bMelvoZo_DistintaBaseElos = True
            End If

            Dim bMelvoZo_NonFiltrareperCausaleVendita As Boolean = False
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") = True AndAlso Boolean.Parse((ListaParametri("NONFILTRAREPERCAUSALEVENDITA"))) = True Then
                bMelvoZo_NonFiltrareperCausaleVendita = True
            End If

            Dim DataDa As Integer = 0
            ' Each date defaults to 0 when missing or rejected by Utility.IsDate, and otherwise is
            ' converted to its yyyyMMdd integer.
            If Utility.IsDate(If(Request("datada"), "").Trim) = True Then
                DataDa = CType(Request("datada"), Integer)
            End If

            Dim DataA As Integer = 0
            If Utility.IsDate(If(Request("dataa"), "").Trim) = True Then
                DataA = CType(Request("dataa"), Integer)
            End If

            Dim DataSpedDa As Integer = 0
            If Utility.IsDate(If(Request("dataspedda"), "").Trim) = True Then
                DataSpedDa = CType(Request("dataspedda"), Integer)
            End If

            Dim DataSpedA As Integer = 0
            If Utility.IsDate(If(Request("dataspeda"), "").Trim) = True Then
                DataSpedA = CType(Request("dataspeda"), Integer)
            End If

            Dim strScontoPag As Decimal = 0
            If If(Request("scontopagamento"), "").Trim <> "" Then
                ' Commas are replaced with dots before parsing with FormatoDecimali, so input 2,5
                ' reaches the parser as 2.5.
                strScontoPag = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If

            ' The default is PercFinRiga; a supplied value is converted with CInt and stored in
            ' the enum as it is.
            Dim tiposconto As tipoScontoPag = tipoScontoPag.PercFinRiga
            If If(Request("tiposcontopagamento"), "").Trim <> "" Then
                tiposconto = CInt(Request("tiposcontopagamento"))
            End If


            ' Address and contact keys default to 0 when blank; non-numeric text makes CInt throw,
            ' which rolls back and reports an error for the whole operation.
            Dim intDestinazione As Integer = 0
            If If(Request("indirizzocliefatt"), "").Trim <> "" Then
                intDestinazione = CInt(If(Request("indirizzocliefatt"), "").Trim())
            End If

            Dim cRifc As Integer = 0
            If If(Request("contattoriffatturazione"), "").Trim <> "" Then
                cRifc = CInt(If(Request("contattoriffatturazione"), "").Trim())
            End If

            ' The shipping reference is the only one of these kept as text.
            Dim cRifs As String = If(Request("rifcliesped"), "").Trim

            Dim indirizzoCliEsped As Integer = 0
            If If(Request("indirizzocliesped"), "").Trim <> "" Then
                indirizzoCliEsped = CInt(If(Request("indirizzocliesped"), "").Trim())
            End If

            Dim contRifspedizione As Integer = 0
            If If(Request("contattorifspedizione"), "").Trim <> "" Then
                contRifspedizione = CInt(If(Request("contattorifspedizione"), "").Trim())
            End If

            Dim intContattoRifDestinatarioMerci As Integer = 0
            If If(Request("contattorifintestatario"), "").Trim <> "" Then
                intContattoRifDestinatarioMerci = CInt(If(Request("contattorifintestatario"), "").Trim())
            End If

            Dim intIndirizzoDestinatarioMerci As Integer = 0
            If If(Request("indirizzointestatario"), "").Trim <> "" Then
                intIndirizzoDestinatarioMerci = CInt(If(Request("indirizzointestatario"), "").Trim())
            End If

            Dim bMelvoZo_SettaArrayModCons As Boolean = False
            ' Missing or blank FATTSINGOLAX settings mean False; a non-blank value that is not a
            ' boolean throws.
            If ListaParametri.ContainsKey("FATTSINGOLAXMODCONS") = True AndAlso ListaParametri("FATTSINGOLAXMODCONS") <> "" Then
                bMelvoZo_SettaArrayModCons = Boolean.Parse(ListaParametri("FATTSINGOLAXMODCONS"))
            End If

            Dim bMelvoZo_SettaArrayModSped As Boolean = False
            If ListaParametri.ContainsKey("FATTSINGOLAXMODSPED") = True AndAlso ListaParametri("FATTSINGOLAXMODSPED") <> "" Then
                bMelvoZo_SettaArrayModSped = Boolean.Parse(ListaParametri("FATTSINGOLAXMODSPED"))
            End If

            Dim bMelvoZo_SettaArraySconPag As Boolean = False
            If ListaParametri.ContainsKey("FATTSINGOLAXSCONTOPAG") = True AndAlso ListaParametri("FATTSINGOLAXSCONTOPAG") <> "" Then
                bMelvoZo_SettaArraySconPag = Boolean.Parse(ListaParametri("FATTSINGOLAXSCONTOPAG"))
            End If

            Dim bMelvoZo_SettaArrayBAppoggio As Boolean = False
            If ListaParametri.ContainsKey("FATTSINGOLAXBANCAAPP") = True AndAlso ListaParametri("FATTSINGOLAXBANCAAPP") <> "" Then
                bMelvoZo_SettaArrayBAppoggio = Boolean.Parse(ListaParametri("FATTSINGOLAXBANCAAPP"))
            End If

            Dim bMelvoZo_SettaArrayBCliente As Boolean = False
            If ListaParametri.ContainsKey("FATTSINGOLAXBANCACLIE") = True AndAlso ListaParametri("FATTSINGOLAXBANCACLIE") <> "" Then
                bMelvoZo_SettaArrayBCliente = Boolean.Parse(ListaParametri("FATTSINGOLAXBANCACLIE"))
            End If

            Dim bPreFattura As Boolean = False
            If If(Request("prefattura"), "").Trim() <> "" Then bPreFattura = Boolean.Parse(Request("prefattura"))

            Dim bLanciaModuloFTDaEmettere As Boolean = False
            If If(Request("ftdaemettere"), "").Trim <> "" Then
                bLanciaModuloFTDaEmettere = Boolean.Parse(Request("ftdaemettere"))
            End If
            Dim dtFattDaEmettereInt As Integer = 0
            ' The date for invoices to issue stays 0 unless it passes Utility.IsDate.
            If Utility.IsDate(If(Request("dtfattdaemettere"), "").Trim()) = True Then dtFattDaEmettereInt = CInt(If(Request("dtfattdaemettere"), "").Trim())

            Dim eRaggrupparighe As RaggrupaRighe = 0
            ' Row grouping is read from the request only when the company parameter DDTASSOCIATE
            ' exists and is true; otherwise it stays 0.
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso Login.ParametriAziendali("DDTASSOCIATE") AndAlso If(Request("raggrupparighe"), "").Trim <> "" Then
                eRaggrupparighe = Integer.Parse(If(Request("raggrupparighe"), "").Trim)
            End If

            Dim cambio As Decimal = 0
            If If(Request("cambio"), "").Trim <> "" Then
                ' The exchange rate follows the same comma-to-dot parsing as the payment discount.
                cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            End If

            ' The kernel routine gets the connections, the transaction, mode "singola", two empty
            ' ArrayLists and every option gathered above, and returns the keys of the invoices it
            ' created.
            Chiavi = FunzioniFattureVendita.FatturazioneSingola(CmdRD, Cmd, CmdTrans, CmdFatt, Language, Request("combinazione"), If(Request("cliefattelemento"), "").Trim(), Request("numerofattura"), Request("datafattura"), TipoFatturaC, "singola", New ArrayList, _
                                                                New ArrayList, DataDa, DataA, intDestinazione, cRifc, cRifs, indirizzoCliEsped, contRifspedizione, intContattoRifDestinatarioMerci, intIndirizzoDestinatarioMerci, strScontoPag, tiposconto, If(Request("valuta"), "").Trim(), If(Request("aspettoesterioredeibeni1"), "").Trim(), _
                                                                If(Request("aspettoesterioredeibeni2"), "").Trim(), If(Request("modalitaconsegna"), "").Trim(), If(Request("modalitaspedizione"), "").Trim(), If(Request("vettore"), "").Trim(), If(Request("vettore2"), "").Trim(), If(Request("bancaappoggio"), "").Trim(), _
                                                                If(Request("originemerce"), "").Trim, If(Request("bancacliente"), "").Trim, bMelvoZo_DistintaBaseElos, bMelvoZo_NonFiltrareperCausaleVendita, bMelvoZo_SettaArrayModSped, bMelvoZo_SettaArrayModCons, If(Request("datadecorrenza"), "").Trim(), _
                                                                bPreFattura, DataSpedDa, DataSpedA, eRaggrupparighe, "", cambio, If(Request("modalitapagamento"), "").Trim(), If(Request("riffattele"), "").Trim(), _
                                                                bMelvoZo_SettaArraySconPag, bMelvoZo_SettaArrayBAppoggio, bMelvoZo_SettaArrayBCliente, ListaParametriPegasoWeb, bLanciaModuloFTDaEmettere, dtFattDaEmettereInt)

            ' A Nothing result counts as failure: the exception carries the combination and leads
            ' to rollback and the error message.
            If Chiavi Is Nothing Then
                Throw New Exception("er_FatturazioneSingola_" & Request("combinazione"))
            End If

            'Effettuo le stampe
            If Not CmdTrans Is Nothing Then
                ' The commit happens before any printing, so invoices stay saved even if a later
                ' print or archive step throws; clearing CmdTrans stops the Catch block from
                ' rolling back a committed transaction.
                CmdTrans.Commit()
                CmdTrans = Nothing

                For Each Chiave As Integer In Chiavi
                    ' Verifico dunque la presenza di configurazioni abbinate ad PWKernel.FunzioniStampe.intCR_Codice del cliente
                    Dim RitornoU As Integer = FunzioniStampe.VerificaPresenzaConfigurazione(PWKernel.FunzioniStampe.Tipologia.FatturaVendita, Login.Utente)

                    ' Si procede con la generazione del documento solo se non è stata trovata nessuna configurazione 
                    ' o se è stato individuato un utente e quindi il RitornoU >= 1
                    If RitornoU <= 0 Then
                        ' PDF Non previsto
                        If bStampa Then
                            ArchiviaPdfFattura(Chiave, True, False, True, ListaParametri)
                        End If
                    Else

                        Dim documentoDaAllegare As Boolean = False
                        Dim docBytes As String = Nothing
                        Dim chiaveDoc As Integer = 0


                        ' Recupero le configurazioni di stampa necessarie
                        ' a completare la fattura di vendita in oggetto
                        Dim resRecuperaTestataFatturaVendita As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Cmd, Chiave)
                        ' A header key of 0 or less means the invoice just created could not be
                        ' read back, which aborts the print phase.
                        If resRecuperaTestataFatturaVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Chiave)
                        ' The original holder's registry record is loaded without addresses
                        ' because only its country is needed for the configuration lookup; an
                        ' empty code aborts.
                        Dim AnagraficaElementi As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Cmd, resRecuperaTestataFatturaVendita.IntestatarioOriginale, ModalitaRecuperoindirizzi.NonRecuperarli, False, False, False, False, False)
                        If If(AnagraficaElementi.Codice, "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & resRecuperaTestataFatturaVendita.IntestatarioOriginale)
                        ' Configurations are selected by sales-invoice tipology, invoice causale,
                        ' holder country, holder and current user; none found means nothing is
                        ' printed or archived for this invoice.
                        Dim configurazioneStampe As ArrayList = FunzioniStampe.RecuperaConfigurazioni(Cmd, PWKernel.FunzioniStampe.Tipologia.FatturaVendita, resRecuperaTestataFatturaVendita.Causale, "", AnagraficaElementi.Nazione, resRecuperaTestataFatturaVendita.IntestatarioOriginale, Login.Utente, "", "")

                        If Not configurazioneStampe Is Nothing AndAlso configurazioneStampe.Count > 0 Then
                            'Devo stampare il pdf della fattura
                            docBytes = GeneraPdfFattura(Chiave, True, ListaParametri, False)

                            Dim bDocGenerato As Boolean = False
                            If If(docBytes, "").Trim() <> "" Then

                                ' For pre-invoices nothing is archived: configurations set to
                                ' Fatture or Entrambe queue the decrypted content directly for
                                ' their printer and queue.
                                If bPreFattura Then
                                    For Each c As ConfigurazioneStampa In configurazioneStampe
                                        If c.AutoStampa = EnumAutoStampa.Prefatture OrElse c.AutoStampa = EnumAutoStampa.Entrambe Then
                                            documentoDaAllegare = True
                                        End If

                                        If c.AutoStampa = EnumAutoStampa.Fatture OrElse c.AutoStampa = EnumAutoStampa.Entrambe Then
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(Utility.DecryptData(docBytes), c.Stampante, "", 0, Tipologia.FatturaVendita, 1, 0, c.Chiave, 0, 0, c.CodaStampa, c.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & Chiave)
                                            End If
                                        End If
                                    Next
                                Else
                                    ' For final invoices each configuration is examined in order,
                                    ' with archiving, printing and the attachment flag handled
                                    ' separately.
                                    For Each c As ConfigurazioneStampa In configurazioneStampe
                                        ' FASE DELLA DOCUMENTAZIONE ALLEGATA
                                        ' Eseguo un solo salvataggio per il documento di tipo fattura
                                        If bDocGenerato = False Then
                                            ' Archiving happens at most once per invoice, on the
                                            ' first configuration set to PrefatStampato, Entrambe
                                            ' or Prefatture, and chiaveDoc is reused afterwards;
                                            ' with configurations Fatture then Entrambe, the first
                                            ' queues the raw content and the second archives and
                                            ' then prints by key.
                                            If (c.AutoStampa = EnumAutoStampa.PrefatStampato OrElse c.AutoStampa = EnumAutoStampa.Entrambe) OrElse (c.AutoStampa = EnumAutoStampa.Prefatture) Then
                                                chiaveDoc = FunzioniFattureVendita.ArchiviaDocFatturaVendita(Chiave, Utility.DecryptData(docBytes), False, False, "")
                                                If chiaveDoc <= 0 Then
                                                    Throw New Exception("er_ArchiviaDocFatturaVendita_" & Chiave)
                                                End If
                                                bDocGenerato = True
                                            End If
                                        End If

                                        ' Definisce la tipologia del documento da condificare in aree di transito ritenuto allegato della mail quindi di tipo documentazione
                                        If c.AutoStampa = EnumAutoStampa.Entrambe OrElse c.AutoStampa = EnumAutoStampa.Prefatture Then
                                            documentoDaAllegare = True
                                        End If

                                        ' FASE DELLA STAMPA
                                        ' Controllo se c'è autostampa solo dopo va avanti con la stampa
                                        If c.AutoStampa = EnumAutoStampa.PrefatStampato OrElse c.AutoStampa = EnumAutoStampa.Entrambe Then
                                            ' Printing passes no content but the archive key;
                                            ' PrefatStampato and Entrambe are also archiving
                                            ' values, so chiaveDoc has already been set by the
                                            ' block above for this same configuration.
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare("", c.Stampante, "", chiaveDoc, Tipologia.FatturaVendita, 1, 0, c.Chiave, 0, 0, c.CodaStampa, c.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & Chiave)
                                            End If

                                            ' Inserisco solo se la fattura è da inviare 
                                        ElseIf c.AutoStampa = EnumAutoStampa.Fatture Then
                                            ' Fatture queues the decrypted content directly,
                                            ' without using the archived document.
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(Utility.DecryptData(docBytes), c.Stampante, "", 0, Tipologia.FatturaVendita, 1, 0, c.Chiave, 0, 0, c.CodaStampa, c.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & Chiave)
                                            End If
                                        End If
                                    Next

                                    ' Entrambe and Prefatture both trigger archiving before
                                    ' setting the flag, so chiaveDoc refers to an archived
                                    ' document when it is placed in the transit area for sending.
                                    If documentoDaAllegare Then
                                        If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(chiaveDoc) Then
                                            Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' Connections are closed on success; the Finally block repeats the check for every
            ' exit path.
            Cmd.Close()
            CmdFatt.Close()
            CmdRD.Close()

            ' Returns to invoice search with a message key formed from ok_ and the action name.
            VaiRicercaFattura("ok_" & Request("azione"), "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rollback runs only while the transaction is still open; after the commit CmdTrans is
            ' Nothing, so failures in the print phase leave the invoices saved but still report
            ' er_ plus the action name.
            If Not CmdTrans Is Nothing Then CmdTrans.Rollback()

            VaiRicercaFattura("er_" & Request("azione"), "")
        Finally
            If Cmd.State <> ConnectionState.Closed Then Cmd.Close()
            If CmdFatt.State <> ConnectionState.Closed Then CmdFatt.Close()
            If CmdRD.State <> ConnectionState.Closed Then CmdRD.Close()
        End Try
    End Sub

End Class
