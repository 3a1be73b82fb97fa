' Prints labels for production deposits and dispatches external label printing requests for a web
' user control, and also builds the lot-choice and default-printer popup windows.
' StampaEtichetta_Esterna opens three ODBC connections and starts a transaction unless the caller
' is GestioneProdotti. It then routes by the "programma" request value to the DDT path or to
' StampaEtichette_VersProd, commits, and emits a script that reloads the caller's list.
' StampaEtichette_VersProd loads the deposit, order, product and recipient, finds or creates the
' label record and the lot, then reads per-configuration quantities from the request and either
' queues print jobs or renders one PDF per label. Every step reads its inputs from Request, so the
' field names built here must match those posted by the client.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Oggetti"

    ' Oggetto per gestire le funzioni delle etichette


#End Region


#Region "Stampa Etichette Versamento Produzione"

    ''' <summary>
    ''' Returns False instead of throwing: any exception, including CInt failing on an empty
    ''' "chiaveriga" or "chiaveordine", is logged in the Catch and reported as False, and the caller
    ''' turns that into a rollback. Reads go through DBDataRead, while label inserts and print-queue
    ''' writes go through DBData inside DBDataTran.
    ''' </summary>
    Private Function StampaEtichette_VersProd(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBSys As OdbcConnection) As Boolean
        Try
            Dim Quantita As Decimal = 0
            Dim Chiave As Integer = 0
            Dim NumEtich As Integer = 0 'qta della formella che si intende stampare
            Dim ChiaveEtichetta As Integer = 0
            Dim ProgressivoConteggio As Integer = 0

            Dim VersProd As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione
            ' Appending "" turns a missing request value into an empty string before Trim, so the
            ' lookup gets a string rather than Nothing.
            VersProd = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBDataRead, CInt((Request("chiaveriga") & "").Trim))

            ' A non-positive key is how a failed lookup is reported, so it is turned into an
            ' exception carrying the requested key.
            If VersProd.Chiave <= 0 Then
                Throw New Exception("er_RecuperaVersamentoProduzione_" & (Request("chiaveriga") & "").Trim)
            End If

            Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBDataRead, CInt((Request("chiaveordine") & "").Trim))

            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & (Request("chiaveordine") & "").Trim)
            End If

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
            Prodotto = FunzioniProdotti.PrelevaProdotto(DBDataRead, (Ordine.CodiceProdotto & "").Trim, False, False)

            ' An empty product code means the product was not found.
            If (Prodotto.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & (Ordine.CodiceProdotto & "").Trim)
            End If

            Dim AnagElem As PWKernel.FunzioniElementi.AnagraficaElementi = Nothing
            If Ordine.Chiave > 0 Then
                ' Recipient data comes from the order using the arrival address, and its nation
                ' and code then select the print configurations.
                AnagElem = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBDataRead, Nothing, Ordine, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.indirizzoArrivo)
            End If

            ' Configurations are chosen by label type, product code, recipient nation, recipient
            ' code and current user.
            Dim Configurazioni As ArrayList = FunzioniStampe.RecuperaConfigurazioni(DBDataRead, PWKernel.FunzioniStampe.Tipologia.Etichette, "", (Prodotto.Codice & "").Trim, AnagElem.Nazione, (AnagElem.Codice & "").Trim, Login.Utente, "", "")

            ' Existing labels are read through DBData and its transaction, the same pair that
            ' InserisciEtichetta below writes with.
            Dim ArrEtichette As ArrayList = FunzioniEtichette.RecuperaEtichette_DaRiferimento_ConTipoEtichetta(DBData, DBDataTran, PWKernel.FunzioniEtichette.TipoRiferimento.RigaOrdineProduzione, Ordine.Chiave, VersProd.Chiave, PWKernel.FunzioniEtichette.TipoEtichetta.EtichettaOrdineProd)
            If ArrEtichette Is Nothing Then
                Throw New Exception("er_RecuperaEtichette_DaRiferimento_ConTipoEtichetta_" & VersProd.Chiave)
            End If


            ' Only the first label is used: its key and its progressive counter. If the list is
            ' empty, both stay 0 and a new label is inserted further down.
            For Each Etich As PWKernel.FunzioniEtichette.Etichetta In ArrEtichette
                ChiaveEtichetta = Etich.Chiave
                ProgressivoConteggio = Etich.Progressivo
                Exit For
            Next

            Dim KTestataLotto As Integer = 0
            Dim ArrRigheLotti As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBDataRead, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.RigaVersamentoProduzione, VersProd.Chiave, Ordine.Chiave)
            If ArrRigheLotti Is Nothing Then
                Throw New Exception("er_RecuperaTestateLottiDaOrigine_KOrd_" & Ordine.Chiave)
            End If
            If ArrRigheLotti.Count > 0 Then
                ' ArrayList items are typed as Object, so ".chiave" is resolved late at run time.
                ' When no lot header exists, KTestataLotto stays 0.
                KTestataLotto = ArrRigheLotti(0).chiave
            End If

            'controlli vari per non far lavorare la funzione se non serve
            If ChiaveEtichetta <= 0 Then
                ' The label record is created with Quantita still at its initial 0 and linked to
                ' the lot header found above.
                ChiaveEtichetta = FunzioniEtichette.InserisciEtichetta(DBData, DBDataTran, PWKernel.FunzioniEtichette.TipoEtichetta.EtichettaOrdineProd, (Prodotto.Codice & "").Trim, KTestataLotto, "NR", Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaOrdineProduzione, VersProd.Chiave, Ordine.Chiave, "", "", "")
                If ChiaveEtichetta <= 0 Then
                    Throw New Exception("er_inserisciEtichetta_KOrdineProd_" & Ordine.Chiave)
                End If
            End If

            ' With no configurations nothing is queued, but the function still returns True, so
            ' the label insert above is committed.
            If Not Configurazioni Is Nothing AndAlso Configurazioni IsNot System.DBNull.Value AndAlso Configurazioni.Count > 0 Then
                Dim FormatoFoglio As New PWKernel.FunzioniStampe.FormatoFoglio


                Dim DizFormatiFoglio As New Hashtable
                ' Sheet formats are cached in DizFormatiFoglio by trimmed format code, so
                ' configurations that share a format fetch it only once per call.
                For Each Conf As PWKernel.FunzioniStampe.ConfigurazioneStampa In Configurazioni


                    If Not DizFormatiFoglio.ContainsKey((Conf.Formato & "").Trim) Then

                        DizFormatiFoglio.Add((Conf.Formato & "").Trim, FunzioniStampe.RecuperaFormatoFoglio(DBDataRead, (Conf.Formato & "").Trim))

                    End If

                    FormatoFoglio = DizFormatiFoglio((Conf.Formato & "").Trim)


                    ' An empty format code means RecuperaFormatoFoglio found nothing. This check
                    ' runs for cached entries too, so every configuration using that format fails.
                    If (FormatoFoglio.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & Conf.Chiave)
                    End If

                    'ricevo quelle da stampare
                    If (Request("numetichtostamp_" & VersProd.Chiave & "_" & Conf.Chiave) & "").Trim <> "" Then


                        ' The request field gives the number of rows to read for this deposit and
                        ' configuration. For example, with VersProd.Chiave 45, Conf.Chiave 7 and a
                        ' value of 3, rows k = 1..3 are read from fields such as "qtanew_45_7_2"
                        ' and "qtaetich_45_7_2".
                        For k As Integer = 1 To Integer.Parse((Request("numetichtostamp_" & VersProd.Chiave & "_" & Conf.Chiave) & "").Trim, NumeroDecimaliQuantita)

                            ' Quantita and NumEtich are declared outside both loops, so they are
                            ' reset for each row. An empty field leaves the value at 0 and the row
                            ' is skipped.
                            Quantita = 0
                            NumEtich = 0
                            If (Request("qtanew_" & VersProd.Chiave & "_" & Conf.Chiave & "_" & k) & "").Trim <> "" Then
                                ' Commas become dots before parsing with FormatoDecimali, so "2,5"
                                ' is read as 2.5.
                                Quantita = Decimal.Parse(Request("qtanew_" & VersProd.Chiave & "_" & Conf.Chiave & "_" & k).Replace(",", "."), Me.FormatoDecimali)
                            End If
                            If (Request("qtaetich_" & VersProd.Chiave & "_" & Conf.Chiave & "_" & k) & "").Trim <> "" Then
                                NumEtich = Integer.Parse((Request("qtaetich_" & VersProd.Chiave & "_" & Conf.Chiave & "_" & k) & "").Trim)
                            End If

                            ' Both a positive quantity and a positive label count are needed, so a
                            ' row missing either field is skipped.
                            If Quantita > 0 AndAlso NumEtich > 0 Then
                                Select Case FormatoFoglio.Software
                                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.NIIMBOT
                                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.Siberix, PWKernel.FunzioniStampe.SoftwareEtichetta.BarcodeWriter
                                        ' For these formats a single queue entry with an empty
                                        ' file path carries both Quantita and NumEtich, instead of
                                        ' one entry per label.
                                        If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, "", Conf.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichette, Quantita, VersProd.Chiave, Conf.Chiave, NumEtich, ChiaveEtichetta, Conf.CodaStampa, Conf.IncrementaEtich, "") Then
                                            Throw New Exception("er_InserisciDocumentoDaStampare_" & VersProd.Chiave)
                                        End If
                                    Case PWKernel.FunzioniStampe.SoftwareEtichetta.Standard
                                        ' Standard formats render one file per label. For example,
                                        ' NumEtich 3 gives three PDFs, each queued with quantity 1
                                        ' and count 1.
                                        For h As Integer = 0 To NumEtich - 1
                                            ' Chiave is never reset between rows or
                                            ' configurations, so numbering keeps rising across the
                                            ' whole call. With a label progressive of 10, the PDFs
                                            ' get counters 11, 12, 13 and so on.
                                            Chiave += 1
                                            Dim PathFile As String = ""

                                            ' Only format "ETICHETTAORDINE" produces a file. For
                                            ' any other format PathFile stays empty, and the check
                                            ' below queues nothing.
                                            Select Case Conf.Formato
                                                Case "ETICHETTAORDINE"
                                                    Dim GestOrdProd As New GestioneOrdiniProduzione.VELVORO_EtichettaOrdine(Login)
                                                    Call GestOrdProd.GeneraReportPDF_VELVORO(DBDataRead, DBSys, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), PathFile, Ordine, VersProd, Nothing, Nothing, Nothing, Prodotto, Quantita, Chiave + ProgressivoConteggio, KTestataLotto, "", False, "GestioneOrdiniProduzione")
                                                    If PathFile.Trim = "" Then
                                                        Throw New Exception("er_GeneraReportPDF_VELVORO_" & VersProd.Chiave)
                                                    End If

                                            End Select

                                            If PathFile <> "" Then
                                                ' Each PDF is queued with the same label key, so the
                                                ' print queue stays linked to the label record found
                                                ' or created above.
                                                If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, PathFile, Conf.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichette, 1, VersProd.Chiave, Conf.Chiave, 1, ChiaveEtichetta, Conf.CodaStampa, Conf.IncrementaEtich, "") Then
                                                    Throw New Exception("er_InserisciDocumentoDaStampare_" & VersProd.Chiave)
                                                End If

                                                If Conf.IncrementaEtich Then
                                                    ' When the configuration asks for it, one printed
                                                    ' label is recorded per queued PDF.
                                                    If Not FunzioniEtichette.SettaEtichetteStampate(DBData, DBDataTran, ChiaveEtichetta, 1) Then
                                                        Throw New Exception("er_SettaEtichetteStampate_" & ChiaveEtichetta)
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

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region


#Region "Stampa Etichette dal Prodotto"
    ''' <summary>
    ''' Uses DBSys and DBData2 on the company connection string and DBData on Login.DBString. Writes
    ''' from the print paths share one transaction on DBData2. After success it emits a script that
    ''' reloads page 5 of the calling program into "container1".
    ''' </summary>
    Private Sub StampaEtichetta_Esterna()
        Dim DBData As New OdbcConnection
        Dim DBData2 As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBSys.ConnectionString = Login.DBAziendaString : DBSys.Open()
            DBData2.ConnectionString = Login.DBAziendaString : DBData2.Open() 'dati della gestione ddts fornitore 
            DBData.ConnectionString = Login.DBString : DBData.Open()


            ' GestioneProdotti runs without a transaction, and every other value, including empty,
            ' begins one on DBData2.
            If (Request("programma") & "").Trim <> "GestioneProdotti" Then
                DBDataTran = DBData2.BeginTransaction
            End If

            Select Case (Request("programma") & "").Trim
                ' An empty "programma" is handled the same as GestioneDDTFornitore.
                Case "GestioneDDTFornitore", ""

                    If Not StampaEtichette_DDTForn(DBData2, DBDataTran) Then
                        Throw New Exception("er_StampaEtichette_DDTForn_" & Request("chiaveriga"))
                    End If

                Case "GestioneOrdiniProduzione"

                    ' Connections are passed by position: DBSys fills the read parameter, DBData2
                    ' with the transaction fills the write parameter, and DBData fills the system
                    ' parameter.
                    If Not StampaEtichette_VersProd(DBSys, DBData2, DBDataTran, DBData) Then
                        Throw New Exception("er_StampaEtichette_VersProd_ " & Request("chiaveriga"))
                    End If


            End Select

            ' A "programma" value that matches no case still begins and commits a transaction with
            ' nothing written. GestioneProdotti instead runs StampaEtichetteDaProdotto here,
            ' outside any transaction.
            If (Request("programma") & "").Trim <> "GestioneProdotti" Then
                DBDataTran.Commit()
            Else
                If Not StampaEtichetteDaProdotto(DBSys, DBData, DBData2) Then
                    Throw New Exception("er_StampaEtichetteDaProdotto_" & Request("chiaveriga"))
                End If
            End If

            ' Connections are closed before the script is built. The Finally block then closes
            ' only those still open.
            DBData2.Close()
            DBSys.Close()
            DBData.Close()

            ' No refresh script is emitted for GestioneProdotti or after an error, because the
            ' Catch skips this block.
            If (Request("programma") & "").Trim <> "GestioneProdotti" Then
                Dim ScriptCode As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim StringaHTML As String = "app=" & Request("app")
                ' Every request value is passed through ValoreJs because the whole string ends up
                ' inside a single-quoted JavaScript literal in AjaxExecute.
                StringaHTML = "app=" & ValoreJs(Request("app"))
                StringaHTML &= "&page=5"

                Select Case (Request("programma") & "").Trim
                    ' Each calling program gets back its own search filters, so the reloaded list
                    ' keeps the user's current search.
                    Case "", "GestioneDDTFornitore"
                        If (Request("findprodotto") & "").Trim <> "" Then
                            StringaHTML &= "&findprodotto=" & ValoreJs(Request("findprodotto"))
                        End If
                        If (Request("cercalotto") & "").Trim <> "" Then
                            StringaHTML &= "&cercalotto=" & ValoreJs(Request("cercalotto"))
                        End If
                        If (Request("cercaddt") & "").Trim <> "" Then
                            StringaHTML &= "&cercaddt=" & ValoreJs(Request("cercaddt"))
                        End If

                    Case "GestioneOrdiniProduzione"
                        If (Request("cercaordineprod") & "").Trim <> "" Then
                            StringaHTML &= "&cercaordineprod=" & ValoreJs(Request("cercaordineprod"))
                        End If
                End Select

                StringaHTML &= "&programma=" & ValoreJs(Request("programma"))

                ' "modalita" is carried back only for the DDT path and the empty default.
                If (Request("programma") & "").Trim = "" OrElse (Request("programma") & "").Trim = "GestioneDDTFornitore" Then
                    StringaHTML &= "&modalita=" & ValoreJs(Request("modalita"))
                End If

                ScriptCode.InnerHtml = "AjaxExecute('" & StringaHTML & "','" & ValoreJs(Request("container1")) & "','POST');"
                Me.Controls.Add(ScriptCode)
            End If


        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)

            ' The transaction is Nothing on the GestioneProdotti path, so only the other paths
            ' roll back here.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
        Finally
            If DBData2.State <> ConnectionState.Closed Then
                DBData2.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The window id "windowlottoetichetta" is shared by the keyboard manager below and by the
    ''' confirm button's deactivate call, so all three must keep the same string.
    ''' </summary>
    Private Sub GeneraWindowLottoEtichetta()
        Dim Window As WebWindow.WebWindow

        Try
            Window = New WebWindow.WebWindow(Login, "windowlottoetichetta", True, Request("container2"))
            Window.Width = 400
            Window.Height = 200

            ' The table is built into the window before the window is added to Controls.
            Call GeneraWindowLottoEtichetta_Tabella(Window)

            Me.Controls.Add(Window)

            Dim FasciaPulsiera As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Because the user control is a naming container, the button's ID "ButtonConferma"
            ' renders as ClientID & "_ButtonConferma", so Enter triggers that button.
            FasciaPulsiera.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardWindow As New ControlliGrafici.KeyboardManager(Login, FasciaPulsiera, "windowlottoetichetta")
            Me.Controls.Add(KeyboardWindow)

            Dim KeyboardToolWindow As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowlottoetichetta")
            Me.Controls.Add(KeyboardToolWindow)

            ' Container4 and Container5 are the targets the lot search popup refers to as
            ' Me.ClientID & "_Container4" and "_Container5", so these IDs must stay in step with
            ' that constructor.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window body: a header, then a lot search field, a checkbox for using a fictitious
    ''' lot and a confirm button that posts the current request state back through AjaxExecute.
    ''' </summary>
    Private Sub GeneraWindowLottoEtichetta_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Call GeneraWindowLottoEtichetta_Tabella_Intestazione(Window)

            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)


            Dim Riga As New WebControls.TableRow
            Dim Cella As New WebControls.TableCell
            Cella.CssClass = "PadCell"


            'Tabella Dati dell'etichetta
            Dim Tabella4 As New WebControls.Table
            Tabella4.CssClass = "WhiteTable"
            Tabella4.CellPadding = 0
            Tabella4.CellSpacing = 0


            ' UrlPass replays the incoming request values so the confirm post carries the same
            ' context as the request that opened the window.
            Dim UrlPass As String = "app=" & ValoreJs(Request("app"))
            UrlPass &= "&page=" & ValoreJs(Request("page"))
            UrlPass &= "&azione=" & ValoreJs(Request("azione"))
            UrlPass &= "&chiaveriga=" & ValoreJs(Request("chiaveriga"))

            UrlPass &= "&programma=" & ValoreJs(Request("programma"))
            UrlPass &= "&modalita=" & ValoreJs(Request("modalita"))
            UrlPass &= "&confermato=" & ValoreJs(Request("confermato")) 'confermato=True mi fa fare la insert della stampa
            UrlPass &= "&tracciabile=" & ValoreJs(Request("tracciabile"))
            UrlPass &= "&codprodotto=" & ValoreJs(Request("codprodotto"))
            UrlPass &= "&codiceelemento=" & ValoreJs(Request("codiceelemento"))

            ' These keys use only the row key. For example, "chiaveriga" 45 copies
            ' Request("qtanew_45") to "qtanew_45". This differs from the longer
            ' key-plus-configuration-plus-row names read in StampaEtichette_VersProd.
            UrlPass &= "&qtanew_" & ValoreJs((Request("chiaveriga") & "").Trim) & "=" & ValoreJs((Request("qtanew_" & (Request("chiaveriga") & "").Trim) & "").Trim)
            UrlPass &= "&qtaetich_" & ValoreJs((Request("chiaveriga") & "").Trim) & "=" & ValoreJs((Request("qtaetich_" & (Request("chiaveriga") & "").Trim) & "").Trim)
            UrlPass &= "&numetichtostamp_" & ValoreJs((Request("chiaveriga") & "").Trim) & "=" & ValoreJs((Request("numetichtostamp_" & (Request("chiaveriga") & "").Trim) & "").Trim)


            ' GeneraUrl receives UrlPass before the lot and checkbox parts below are appended.
            Call GeneraUrl(UrlPass, True, True, True, False)


            '--------------lotto suggerito dal programma
            Dim Riga4 As New WebControls.TableRow

            Dim Cella4 As New WebControls.TableCell
            Cella4.CssClass = "BlueCell"

            ' When a translation key is missing, the key itself is shown as the text.
            If Me.Language.ContainsKey("lottosuggerito") Then
                Cella4.Text = Me.Language("lottosuggerito")
            Else
                Cella4.Text = "lottosuggerito"
            End If
            Riga4.Cells.Add(Cella4)

            Cella4 = New WebControls.TableCell
            ' The popup searches "dt_lotti_head" on the company database. It returns CHIAVE as the
            ' value and shows code with description.
            Dim Popup As New PopUpRicerca.PopupRicerca(Login, "RicercaLotto", "dt_lotti_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Popup.Width = WebControls.Unit.Percentage(90)
            Popup.CodeField = "CHIAVE"
            Popup.DescriptionField = "DESCRIZIONE"
            Popup.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            ' Single quotes in the product code are doubled so the code stays inside its SQL
            ' literal. Lots with TIPOLOTTO 'X' are excluded.
            Popup.Filter = "CODICEPRODOTTO='" & (Request("codprodotto") & "").Trim.Replace("'", "''") & "' AND TIPOLOTTO<>'X'"
            ' The fragment closes the surrounding single-quoted string, concatenates the hidden
            ' field's value read in the browser at click time, and reopens the string.
            UrlPass &= "&lotto='+encodeURIComponent($('" & Me.ClientID & "_RicercaLotto_Hidden').value)+'"

            If (Request("lotto") & "").Trim <> "" Then
                ' A lot sent with the previous request is preselected, so it survives a reload of
                ' the window.
                Popup.Value = (Request("lotto") & "").Trim
            End If

            Cella4.Controls.Add(Popup)
            Riga4.Cells.Add(Cella4)

            Tabella4.Rows.Add(Riga4)

            '--------------checkbox per indicare se è un lotto fittizio

            Riga4 = New WebControls.TableRow
            Cella4 = New WebControls.TableCell
            Cella4.ColumnSpan = 2
            Cella4.CssClass = "BlueCell"
            Cella4.HorizontalAlign = WebControls.HorizontalAlign.Left

            Dim LabelFittizio As New WebControls.Label
            If Me.Language.ContainsKey("oppureusalottofittizio") Then
                LabelFittizio.Text = Me.Language("oppureusalottofittizio")
            Else
                LabelFittizio.Text = "oppureusalottofittizio"
            End If

            Cella4.Controls.Add(LabelFittizio)

            Dim CheckFittizio As New HtmlControls.HtmlInputCheckBox
            If (Request("checkfittizio") & "").Trim <> "" Then
                ' Boolean.Parse accepts "true" or "false" in any case, which is exactly what the
                ' browser's ".checked" concatenation below produces.
                CheckFittizio.Checked = Boolean.Parse((Request("checkfittizio") & "").Trim)
            End If
            CheckFittizio.ID = "CheckFittizio"
            UrlPass &= "&checkfittizio='+ $('" & Me.ClientID & "_CheckFittizio').checked +'"

            Cella4.Controls.Add(CheckFittizio)

            Riga4.Cells.Add(Cella4)
            Tabella4.Rows.Add(Riga4)

            Riga4 = New WebControls.TableRow
            Cella4 = New WebControls.TableCell
            Cella4.ColumnSpan = 2
            ' A non-breaking space keeps the empty spacer row from collapsing.
            Cella4.Text = "&nbsp;"
            Riga4.Cells.Add(Cella4)
            Tabella4.Rows.Add(Riga4)

            '--------------Bottone di conferma

            Riga4 = New WebControls.TableRow
            Cella4 = New WebControls.TableCell
            Cella4.ColumnSpan = 2
            Cella4.HorizontalAlign = WebControls.HorizontalAlign.Right

            Dim ButtonConferma As New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Me.Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Me.Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ' Clicking turns off both keyboard lists for this window, then posts UrlPass with
            ' "confermato2=true" into "container2".
            ButtonConferma.Attributes.Add("OnClick", "DeActivateActionKeyList('windowlottoetichetta');DeActivateFunctionKeyList('toolwindowlottoetichetta');AjaxExecute('" & UrlPass & "&confermato2=true','" & ValoreJs(Request("container2")) & "','POST','windowlottoetichetta');")
            Cella4.Controls.Add(ButtonConferma)

            Riga4.Cells.Add(Cella4)
            Tabella4.Rows.Add(Riga4)
            Cella.Controls.Add(Tabella4)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

            DBData.Close()
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header row to the window with an icon cell 60 pixels wide and the translated
    ''' "sceglilotto" caption.
    ''' </summary>
    Private Sub GeneraWindowLottoEtichetta_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 2
            Tabella.CellSpacing = 2

            Dim Riga As New WebControls.TableRow
            Dim Cella As New WebControls.TableCell
            Cella.Width = Unit.Pixel(60)

            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv Scatolone")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "BlueCell"

            If Me.Language.ContainsKey("sceglilotto") Then
                Cella.Text = Me.Language("sceglilotto")
            Else
                Cella.Text = "sceglilotto"
            End If

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the lot window but uses the "windowconfprtdefault" ids, a 700 by
    ''' 400 size and a translated title.
    ''' </summary>
    Private Sub GeneraWindowConfPrtDefault()
        Dim Window As WebWindow.WebWindow

        Try
            Window = New WebWindow.WebWindow(Login, "windowconfprtdefault", True, Request("container2"))

            If Me.Language.ContainsKey("confprtdefault") Then
                Window.Title = Me.Language("confprtdefault")
            Else
                Window.Title = "confprtdefault"
            End If

            Window.Width = 700
            Window.Height = 400

            Call GeneraWindowConfPrtDefault_Tabella(Window)

            Me.Controls.Add(Window)

            Dim FasciaPulsiera As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The EnterKey target must match the ID of the confirm button this window renders.
            FasciaPulsiera.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardWindow As New ControlliGrafici.KeyboardManager(Login, FasciaPulsiera, "windowconfprtdefault")
            Me.Controls.Add(KeyboardWindow)

            Dim KeyboardToolWindow As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowconfprtdefault")
            Me.Controls.Add(KeyboardToolWindow)

            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowConfPrtDefault_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string. JavaScriptStringEncode then escapes quotes,
    ''' backslashes and control characters without adding surrounding quotes, so callers place the
    ''' result inside their own quoted literal.
    ''' </summary>
    Private Shared Function ValoreJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

#End Region

End Class
