' Inserts, copies and edits production orders from request fields, and builds the order data
' window heading and the order release window. Each ControllaDati function checks the request for
' one action. It returns the first failing language key ("at_" for a field, "er_" for a failure,
' "dm_" for a packaging case) or an empty string when every check passes. The action methods call
' FunzioniOrdiniProduzione, then redirect the browser with an emitted SCRIPT control or through
' VaiSchedaOrdine. Every method reads its inputs straight from Request and logs exceptions through
' Utility.LogRecord with the current user instead of rethrowing. ModificaOrdine works on one
' company connection with a transaction, a second company connection without one, and an archive
' connection with its own transaction.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.GestioniTabelle.Condizioni
Imports PWKernel.GestioniTabelle
Imports System.Web.Security.AntiXss
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports PWKernel
Imports TelnoVan
Imports Siberix

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Window Dati e operazioni sull'ordine"

    ''' <summary>
    ''' Adds to Window a one-row table with an icon cell 60 pixels wide and a text cell that
    ''' explains the current azione. Each of the three known actions shows its Language entry when
    ''' present, or else the bare key as placeholder text. Any other action leaves the text cell
    ''' empty. The table is added to the window only at the end, so an exception before that leaves
    ''' the window without it.
    ''' </summary>
    Private Sub GeneraWindowDatiTestataOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table

            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow
            Dim Cell As TableCell
            Dim Container As HtmlGenericControl

            Cell = New TableCell()
            Cell.Width = Unit.Pixel(60)

            Container = New HtmlGenericControl("DIV")
            ' The trailing space after IconDivMedium separates it from the login's own icon class
            ' in the combined class list.
            Container.Attributes.Add("Class", "IconDivMedium " + Login.Icona)
            Cell.Controls.Add(Container)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            ' Appending "" turns a missing parameter (Nothing) into an empty string, so Trim and
            ' the comparisons never meet a null. The same idiom is used throughout the file.
            If (Request("azione") & "").Trim = "inserisciordine" Then
                If Language.ContainsKey("spiegazioneinserisciordine") Then
                    Cell.Text = Language("spiegazioneinserisciordine")
                Else
                    Cell.Text = "spiegazioneinserisciordine"
                End If
            ElseIf (Request("azione") & "").Trim = "modificaordine" Then
                If Language.ContainsKey("spiegazionemodificaordine") Then
                    Cell.Text = Language("spiegazionemodificaordine")
                Else
                    Cell.Text = "spiegazionemodificaordine"
                End If
            ElseIf (Request("azione") & "").Trim = "copiaordine" Then
                If Language.ContainsKey("spiegazionecopiaordine") Then
                    Cell.Text = Language("spiegazionecopiaordine")
                Else
                    Cell.Text = "spiegazionecopiaordine"
                End If
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the insert fields in a fixed order and returns only the first failure, so a request
    ''' with a blank number and a bad date reports just at_numeroordine. Once the presence checks
    ''' pass, it asks the kernel whether the order number is unused and whether the product has a
    ''' supply entry on the chosen production line. Any exception, including a parse error, becomes
    ''' er_ControllaDatiInserisciOrdine.
    ''' </summary>
    Private Function ControllaDatiInserisciOrdine() As String
        Try
            If (Request("numeroordine") & "").Trim = "" Then
                Return "at_numeroordine"
            End If

            If Not Utility.IsDate(Request("dataordine") & "") Then
                Return "at_dataordine"
            End If

            If (Request("prodotto") & "").Trim = "" Then
                Return "at_prodotto"
            End If

            If (Request("magazzino") & "").Trim = "" Then
                Return "at_magazzino"
            End If

            ' OrElse keeps Integer.Parse off blank text. Text that is not an integer, such as 2.5
            ' or abc, throws, so the catch returns er_ControllaDatiInserisciOrdine instead of
            ' at_quantita. Zero or a negative number returns at_quantita.
            If (Request("quantita") & "").Trim = "" OrElse Not Integer.Parse(Request("quantita") & "") > 0 Then
                Return "at_quantita"
            End If

            If (Request("lineaproduzione") & "").Trim = "" Then
                Return "at_lineaproduzione"
            End If

            If Not Utility.IsDate(Request("dataconsegnarichiesta") & "") Then
                Return "at_dataconsegnarichiesta"
            End If

            Dim NumeroOrdineUnivoco As Boolean
            NumeroOrdineUnivoco = FunzioniOrdiniProduzione.ControllaNumeroOrdineProduzioneUnivoco(Request("numeroordine"), 0)
            ' A number that is already in use reports the same at_numeroordine key as a blank
            ' number.
            If Not NumeroOrdineUnivoco Then
                Return "at_numeroordine"
            End If

            Dim ProdottoTrovato As Boolean = False
            Dim ElencoApprovvigionamenti As System.Collections.ArrayList
            ElencoApprovvigionamenti = FunzioniProdotti.RecuperaApprovigionamentiProdotto(Request("prodotto"))

            ' Stops at the first supply entry whose LineaProduzione equals the requested line. A
            ' product with no supply entries at all ends in at_approvvigionamentoprodotto.
            For Each ApprovvigionamentoProdotto As PWKernel.FunzioniProdotti.ApprovigionamentoProdotto In ElencoApprovvigionamenti
                If ApprovvigionamentoProdotto.LineaProduzione = Request("lineaproduzione") Then
                    ProdottoTrovato = True
                    Exit For
                End If
            Next

            If Not ProdottoTrovato Then
                Return "at_approvvigionamentoprodotto"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiInserisciOrdine"
        End Try
    End Function

    ''' <summary>
    ''' Checks a copy request. The source key must be non-blank and must load an order with a
    ''' positive Chiave. The copy options are checked only when the requested product differs from
    ''' the source product. In that case, copying the reference, phases or bill of materials is
    ''' refused with its own er_ key. Copying packaging returns dm_imballi unless confermaimballi is
    ''' "true", so a resubmit with that flag lets the copy go ahead. The copianote and copiaallegati
    ''' options are never checked here. Exceptions return the same key as the insert check.
    ''' </summary>
    Private Function ControllaDatiCopiaOrdine() As String
        Try
            Dim Valore As String = ""
            Dim ChiaveOrdineOrigine As String = (Request("ordineorigine") & "").Trim()
            If ChiaveOrdineOrigine = "" Then Return "er_noordorigine"

            Dim RigaOrdineOriginale As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            RigaOrdineOriginale = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ChiaveOrdineOrigine)
            If RigaOrdineOriginale.Chiave <= 0 Then Return "er_ordineoriginesbagliato"

            If (Request("prodotto") & "").Trim <> RigaOrdineOriginale.CodiceProdotto Then

                If (Request("copiareferenza") & "").Trim <> "" Then
                    ' Boolean.Parse accepts only True or False in any letter case after trimming.
                    ' Text such as 1 or on throws and ends in the catch.
                    If Boolean.Parse((Request("copiareferenza") & "").Trim) Then
                        Return "er_copiareferenza"
                    End If
                End If

                If (Request("copiafasi") & "").Trim <> "" Then
                    If Boolean.Parse((Request("copiafasi") & "").Trim) Then
                        Return "er_copiafasi"
                    End If
                End If

                If (Request("copiadistinta") & "").Trim <> "" Then
                    If Boolean.Parse((Request("copiadistinta") & "").Trim) Then
                        Return "er_copiadistinta"
                    End If
                End If

                ' The confirmation flag is compared with lowercase "true" exactly, so "True" does
                ' not count as confirmed.
                If (Request("confermaimballi") & "").Trim <> "true" Then
                    If (Request("copiaimballi") & "").Trim <> "" Then
                        If Boolean.Parse((Request("copiaimballi") & "").Trim) Then
                            Return "dm_imballi"
                        End If
                    End If
                End If

            End If


            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiInserisciOrdine"
        End Try
    End Function

    ''' <summary>
    ''' Reads the quantity and an optional component key, then inserts the order. When the kernel
    ''' returns a positive key, it emits a script that opens the details tab of the new order on
    ''' page 6. A failure is only logged, so no script is emitted and the page stays where it is.
    ''' </summary>
    Private Sub InserisciOrdine()
        Try
            ' *** PASSAGGIO 2 ***
            ' INSERIMENTO DEL NUOVO ORDINE NEL DB
            Dim Quantita As Decimal = 0
            ' Each comma becomes a dot before parsing with FormatoDecimali, so a comma typed as
            ' decimal separator is parsed under the dot rule of that format.
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim ChiaveComponente As Integer = 0
            If (Request("chiavecomponente") & "").Trim <> "" Then
                ' Text that is not a number and numbers that are not positive both reduce to 0.
                ' For example, abc gives 0 and -3 gives 0.
                If Not Integer.TryParse((Request("chiavecomponente") & "").Trim, ChiaveComponente) Then
                    ChiaveComponente = 0
                Else
                    If Not ChiaveComponente > 0 Then ChiaveComponente = 0
                End If
            End If

            Dim ParametriGestioneOrdiniContoLavoro As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

            Dim chiaveordine As Integer = FunzioniOrdiniProduzione.InserisciRigaOrdineProduzione(Request("numeroordine"), Request("dataordine"), Request("prodotto"), _
            Request("magazzino"), Quantita, Request("lineaproduzione"), Request("dataconsegnarichiesta"), Request("commessa") & "", True, ChiaveComponente, True)
            ' A non-positive key means the insert failed. The exception thrown here goes straight
            ' to the catch below, so the redirect code is skipped.
            If chiaveordine <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineProduzione")
            End If

            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & 6
            Url &= "&chiaveordine=" & chiaveordine
            Url &= "&tab=dettagli"
            GeneraUrl(Url, False, False, False)
            ' When the order was opened from job management, the new order opens in view mode
            ' through CreaScriptCambioTab. Otherwise the whole page is replaced and the order
            ' opens in edit mode.
            If (Request("provenienza") & "").Trim <> "" AndAlso (Request("provenienza") & "").Trim = "GestioneCommessa" Then
                Script.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & Url & "&modalitascheda=visualizza", "")
            Else
                ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run.
                Script.InnerHtml = "window.location.href='default.aspx?" & Url & "&modalitascheda=modifica';"
            End If
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the source order into a new one. It reads the quantity, the source key and six copy
    ''' flags, calls CopiaOrdineProduzione, unlocks the order record and redirects to the new order
    ''' in edit mode. Unlike InserisciOrdine, any failure here also sends the user to the order card
    ''' with er_copiaordine, whatever the inner cause was.
    ''' </summary>
    Private Sub CopiaOrdine()
        Try
            ' *** PASSAGGIO 2 ***
            ' INSERIMENTO DEL NUOVO ORDINE NEL DB
            Dim Quantita As Decimal = 0
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim ChiaveOrdineOrigine As Integer = 0
            ' TryParse leaves 0 when the text does not parse, so an unreadable source key and a
            ' literal 0 both throw er_No_ordine_origine. Negative keys pass this check.
            Integer.TryParse(Request("ordineorigine") & "", ChiaveOrdineOrigine)
            If ChiaveOrdineOrigine = 0 Then
                Throw New Exception("er_No_ordine_origine")
            End If

            Dim CopiaReferenzaRigaOrdineOrigine As Boolean = False
            Dim CopiaImballiRigaOrdineOrigine As Boolean = False
            Dim CopiaNoteRigaOrdineOrigine As Boolean = False
            Dim CopiaDistintaRigaOrdineOrigine As Boolean = False
            Dim CopiaFasiRigaOrdineOrigine As Boolean = False
            Dim CopiaAllegatiRigaOrdine As Boolean = False

            ' A blank or absent flag counts as False. A flag that is present but is not True or
            ' False throws, and the copy is reported as er_copiaordine.
            If (Request("copiareferenza") & "").Trim <> "" AndAlso Boolean.Parse((Request("copiareferenza") & "").Trim) Then
                CopiaReferenzaRigaOrdineOrigine = True
            End If
            If (Request("copiaimballi") & "").Trim <> "" AndAlso Boolean.Parse((Request("copiaimballi") & "").Trim) Then
                CopiaImballiRigaOrdineOrigine = True
            End If
            If (Request("copianote") & "").Trim <> "" AndAlso Boolean.Parse((Request("copianote") & "").Trim) Then
                CopiaNoteRigaOrdineOrigine = True
            End If
            If (Request("copiaallegati") & "").Trim <> "" AndAlso Boolean.Parse((Request("copiaallegati") & "").Trim) Then
                CopiaAllegatiRigaOrdine = True
            End If
            If (Request("copiafasi") & "").Trim <> "" AndAlso Boolean.Parse((Request("copiafasi") & "").Trim) Then
                CopiaFasiRigaOrdineOrigine = True
            End If
            If (Request("copiadistinta") & "").Trim <> "" AndAlso Boolean.Parse((Request("copiadistinta") & "").Trim) Then
                CopiaDistintaRigaOrdineOrigine = True
            End If

            Dim chiaveordine As Integer = 0
            chiaveordine = FunzioniOrdiniProduzione.CopiaOrdineProduzione(ChiaveOrdineOrigine, Request("numeroordine") & "", Request("dataordine") & "", Request("prodotto") & "", Request("magazzino") & "", Quantita, Request("lineaproduzione") & "", Request("dataconsegnarichiesta") & "", Request("commessa") & "", CopiaReferenzaRigaOrdineOrigine, CopiaImballiRigaOrdineOrigine, CopiaNoteRigaOrdineOrigine, CopiaDistintaRigaOrdineOrigine, CopiaFasiRigaOrdineOrigine, CopiaAllegatiRigaOrdine)
            If chiaveordine <= 0 Then
                Throw New Exception("er_CopiaOrdineProduzione")
            End If

            ' The unlock runs only after a successful copy. If the copy throws, this line is
            ' skipped.
            FunzioniOrdiniProduzione.SbloccaRecordOrdineProduzione(False, "SessionID")

            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & 6
            Url &= "&chiaveordine=" & chiaveordine
            Url &= "&tab=dettagli"
            GeneraUrl(Url, False, False, False)
            Script.InnerHtml = "window.location.href='default.aspx?" & Url & "&modalitascheda=modifica';"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_copiaordine")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the kernel to release the counter. A False result is turned into an exception that is
    ''' only logged, so a caller gets no signal that the release failed.
    ''' </summary>
    Private Sub SbloccaContatoreOrdine()
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.SbloccaContatore(False, "SessionID")
            If Not Risultato Then
                Throw New Exception("er_SbloccaContatore")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object, but every path yields a string key.
    ''' The checks are: quantity must be positive, delivery date must be valid, the order must load,
    ''' a warehouse is required only while nothing has been delivered, and a line is required for
    ''' modificaordine only while nothing has been produced. The new quantity must also be at least
    ''' the highest quantity produced in any of the order's production programs.
    ''' </summary>
    Private Function ControllaDatiModificaOrdine()
        ' Controlliamo la quantità che potrebbe essere stata cambiata
        Try
            Dim Quantita As Decimal = 0
            ' Here the quantity is parsed as a decimal, so 2,5 is accepted. Blank or zero text
            ' leaves 0, which returns at_quantita.
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            If Not Quantita > 0 Then Return "at_quantita"

            If Not Utility.IsDate(Request("dataconsegnarichiesta") & "") Then Return "at_dataconsegnarichiesta"

            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Request("chiaveordine"))
            ' A missing order is thrown rather than returned, so the caller gets
            ' er_ControllaDatiModificaOrdine instead of a field key.
            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            If OrdineProduzione.QuantitaVersata = 0 Then
                If (Request("magazzino") & "").Trim = "" Then Return "at_magazzino"
            End If

            If (Request("azione") & "").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0 Then
                If (Request("lineaproduzione") & "").Trim = "" Then Return "at_lineaproduzione"
            End If

            ' Cerco la quantità prodotta massima sul programma di produzione dell'ordine
            Dim QuantitaProdottaMassima As Decimal = 0
            ' With programs that produced 40 and 75, the maximum is 75: a quantity of 60 returns
            ' at_quantita and 80 passes. With no programs the maximum stays 0, so any positive
            ' quantity passes.
            Dim ElencoProgrammi As System.Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(OrdineProduzione.Chiave)
            For Each Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ElencoProgrammi
                If Programma.QuantitaProdotta > QuantitaProdottaMassima Then QuantitaProdottaMassima = Programma.QuantitaProdotta
            Next
            If Quantita < QuantitaProdottaMassima Then Return "at_quantita"

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaOrdine"
        End Try
    End Function

    ''' <summary>
    ''' Reloads the order inside the main transaction and recomputes the planned start and end dates
    ''' from the new delivery date and quantity. If the production line is unchanged, it edits the
    ''' order in place. If the line changed, it deletes the order and inserts a new one on the new
    ''' line, and the redirect then uses the new key. The main transaction is committed only after
    ''' the redirect script or VaiSchedaOrdine has been added.
    ''' </summary>
    Private Sub ModificaOrdine()
        Dim Connessione As New Odbc.OdbcConnection, Transazione As Odbc.OdbcTransaction = Nothing
        Dim ConnessioneArchivio As New Odbc.OdbcConnection, TransazioneArchivio As Odbc.OdbcTransaction = Nothing
        Dim ConnessioneTemp As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Transazione = Connessione.BeginTransaction

            ConnessioneTemp.ConnectionString = Login.DBAziendaString
            ' This company connection has no transaction. It is passed to the kernel functions
            ' next to the transactional one and is used alone to look up the production line.
            ConnessioneTemp.Open()

            ConnessioneArchivio.ConnectionString = Login.DBArchivioString
            ConnessioneArchivio.Open()
            TransazioneArchivio = ConnessioneArchivio.BeginTransaction

            Dim RigaInserita As Integer = 0

            ' Recupero l'ordine precedente
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Transazione, Request("chiaveordine"))

            If OrdineProduzione.Chiave <= 0 Then
                Throw New Exception("er_OrdineProduzione")
            End If


            ' Cambio la quantità valida delle righe figlie
            Dim Quantita As Decimal = 0
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            Dim DataConsegnaRichiesta As Integer = 0
            Dim DataInizioPrevista As Integer = 0
            Dim DataFinePrevista As Integer = 0

            ' When the requested date is not valid, the delivery date and both planned dates stay
            ' 0 and are passed on as 0.
            If Utility.IsDate(Request("dataconsegnarichiesta")) Then

                ' The request text is converted implicitly to Integer. Text that Utility.IsDate
                ' accepts but that is not a plain number throws here, and the whole edit goes to
                ' the catch.
                DataConsegnaRichiesta = Request("dataconsegnarichiesta")
                ' DataInizioPrevista and DataFinePrevista are passed here and then given to
                ' ModificaOrdineProduzione on the in-place path. A False result aborts the edit.
                If Not FunzioniOrdiniProduzione.CalcolaDataInizioFineApprovvigionamento(Connessione, Transazione, OrdineProduzione.CodiceProdotto, DataConsegnaRichiesta, Quantita, DataInizioPrevista, DataFinePrevista, True) Then
                    Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
                End If

            End If

            ' This comparison of the trimmed line codes chooses between delete-and-reinsert and
            ' the in-place edit. The same test at the redirect chooses which order key to open.
            If (Request("lineaproduzione") & "").Trim <> (OrdineProduzione.LineaProduzione & "").Trim Then

                Dim ChiaveTestataCommessa As Integer = 0
                Dim FunzioniRichieste As New PWKernel.FunzioniRichieste(Login)
                ' ChiaveTestataCommessa is overwritten for each linked request, so the last
                ' request wins. With no linked requests it stays 0. A linked request that does not
                ' load aborts the edit with its key in the message.
                Dim ElencoRichiste As System.Collections.ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(Connessione, Transazione, 0, OrdineProduzione.Chiave, TelnoVan.TelnoVan.TipoOrdine.OrdinePF)
                For Each RichiestaRigaOrdineLegame As PWKernel.FunzioniRichieste.RichiestaRigaOrdineLegame In ElencoRichiste
                    Dim Richiesta As PWKernel.FunzioniRichieste.Richiesta = FunzioniRichieste.RecuperaRichiesta(Connessione, Transazione, RichiestaRigaOrdineLegame.ChiaveRichiesta)
                    If Richiesta.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRichiesta_" & RichiestaRigaOrdineLegame.ChiaveRichiesta)
                    End If
                    ChiaveTestataCommessa = Richiesta.ChiaveDettaglioRigaCommessa
                Next

                ' The old order is removed before the new one is created and before the new line
                ' is looked up. A bad line code therefore throws only after the deletion call.
                If Not FunzioniOrdiniProduzione.EliminaOrdineProduzione(ConnessioneTemp, Connessione, Transazione, ConnessioneArchivio, TransazioneArchivio, OrdineProduzione.Chiave) Then
                    Throw New Exception("er_EliminaOrdineProduzione_ " & OrdineProduzione.Chiave)
                End If

                ' Recupero la linea di produzione
                Dim LineaProduzione As PWKernel.FunzioniAnagrafiche.LineaProduzione
                LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(ConnessioneTemp, Request("lineaproduzione"))
                If (LineaProduzione.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaLineaProduzione_" & Request("lineaproduzione"))
                End If

                ' The new order keeps the old number, order date, product, job code and the old
                ' planned start and end dates, not the ones just computed. The warehouse, quantity
                ' and delivery date come from the request, and the line code and department come
                ' from the loaded line record.
                RigaInserita = FunzioniOrdiniProduzione.InserisciRigaOrdineProduzione(ConnessioneTemp, Connessione, Transazione, _
                OrdineProduzione.NumeroOrdine, OrdineProduzione.DataOrdine, OrdineProduzione.CodiceProdotto, _
                Request("magazzino"), Quantita, LineaProduzione.Codice, LineaProduzione.Reparto, DataConsegnaRichiesta, _
                OrdineProduzione.DataInizioProdPrevista, OrdineProduzione.DataFineProdPrevista, OrdineProduzione.CodiceCommessa, _
                "", PWKernel.FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.NotaSuSingoloOrdine, False, True, True, False, True, ChiaveTestataCommessa, True)

                If RigaInserita <= 0 Then
                    Throw New Exception("er_InserisciRigaOrdineProduzione")
                End If
            Else
                ' The in-place edit receives the order key as request text together with the
                ' recomputed planned dates.
                If Not FunzioniOrdiniProduzione.ModificaOrdineProduzione(ConnessioneTemp, Connessione, Transazione, Request("chiaveordine"), Quantita, DataConsegnaRichiesta, Request("magazzino") & "", DataInizioPrevista, DataFinePrevista, OrdineProduzione.CodiceCommessa) Then
                    Throw New Exception("er_ModificaQuantitaOrdineProduzione")
                End If
            End If

            If (Request("lineaproduzione") & "").Trim <> (OrdineProduzione.LineaProduzione & "").Trim Then
                Dim Script As New HtmlGenericControl("SCRIPT")
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & 6
                ' The new key is used because the order with the old key has been deleted.
                Url &= "&chiaveordine=" & RigaInserita
                Url &= "&tab=dettagli"
                GeneraUrl(Url, False, False, False)
                Script.InnerHtml = "window.location.href='default.aspx?" & Url & "&modalitascheda=modifica';"
                Me.Controls.Add(Script)
            Else
                VaiSchedaOrdine("")
            End If

            ' The main transaction is committed before the archive one.
            Transazione.Commit()
            ' Clearing the reference means that if the archive commit throws, the catch does not
            ' try to roll back a transaction that is already committed.
            Transazione = Nothing
            Connessione.Close()

            TransazioneArchivio.Commit()
            ConnessioneArchivio.Close()
            ConnessioneTemp.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not Transazione Is Nothing Then Transazione.Rollback()

            ' Any failure in the edit reaches the user as this single key.
            VaiSchedaOrdine("er_ModificaQuantitaOrdineProduzione")
        Finally
            ' Closes whatever is still open on every path. After a successful run all three
            ' connections are already closed, so nothing happens here.
            If Not Connessione.State = ConnectionState.Closed Then Connessione.Close()
            If Not ConnessioneTemp.State = ConnectionState.Closed Then ConnessioneTemp.Close()
            If Not ConnessioneArchivio.State = ConnectionState.Closed Then ConnessioneArchivio.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the phases of the order in chiaveordine and uses only the first one returned. It
    ''' then posts the release action for that phase to page 2. A blank chiaveordine does nothing. A
    ''' first phase without a positive key throws er_FasediProduzione, which is only logged, so no
    ''' script is emitted.
    ''' </summary>
    Private Sub RilasciaOrdineDaElenco()
        Try
            If (Request("chiaveordine") & "").Trim <> "" Then
                Dim ElencoFasi As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = _
                FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Request("chiaveordine"))
                Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = ElencoFasi.FirstOrDefault()
                If Not Fase.Chiave > 0 Then
                    Throw New Exception("er_FasediProduzione")
                End If

                Dim Script As New HtmlGenericControl("SCRIPT")
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & 2
                Url &= "&azione=rilasciaordine"
                Url &= "&chiaveordine=" & Request("chiaveordine")
                Url &= "&chiavefase=" & Fase.Chiave
                GeneraUrl(Url, False, True, False)
                ' Posts the release action for that phase to page 2 and renders the result
                ' into container2; the query goes as it is, its GeneraUrl fragments run.
                Script.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the release window, 1300 by 300, in container2 and fills it through
    ''' GeneraWindowRilasciaOrdine_Tabella with the optional error key. It then adds the keyboard
    ''' managers and two empty DIV containers.
    ''' </summary>
    Private Sub GeneraWindowRilasciaOrdine(Optional ByVal Errore As String = "")
        Try
            ' The id windowrilasciaordine must match the name in the OnCloseWindow deactivation
            ' calls and in the action KeyboardManager. The same applies to
            ' toolwindowrilasciaordine and the tool KeyboardManager.
            Dim Window As New WebWindow.WebWindow(Login, "windowrilasciaordine", True, Request("container2"))
            If Language.ContainsKey("rilasciaordine") Then
                Window.Title = Language("rilasciaordine")
            Else
                Window.Title = "rilasciaordine"
            End If
            Window.Width = 1300
            Window.Height = 300
            GeneraWindowRilasciaOrdine_Tabella(Window, Errore)

            ' Closing the window deactivates both key lists and reloads a table into container1.
            ' The reload comes from page 5 when the window was opened from order search, and
            ' otherwise from the page 6 table of this order.
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & 5
                Url &= "&azione=caricatabella"
                GeneraUrl(Url, False, True, False)
                ' The &= operator appends to any close handler script the window already holds.
                Window.OnCloseWindow &= "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');" & _
                "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            Else
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & 6
                Url &= "&azione=caricatabella"
                Url &= "&chiaveordine=" & Request("chiaveordine")
                GeneraUrl(Url, True, True, False)
                Window.OnCloseWindow &= "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');" & _
                "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            End If

            Me.Controls.Add(Window)

            ' Definizione delle shortcut
            Dim KeyboardFunctionsList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter fires the element whose id is this control's ClientID followed by
            ' _ButtonConferma, so the confirm button's id must match that pattern.
            KeyboardFunctionsList.EnterKey = ClientID + "_ButtonConferma"

            Dim Keyboard As New ControlliGrafici.KeyboardManager(Login, KeyboardFunctionsList, "windowrilasciaordine")
            Me.Controls.Add(Keyboard)

            ' The tool window gets a KeyboardManager built with a new, empty function list, so
            ' only its id ties it to the window.
            Dim KeyboardTool As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowrilasciaordine")
            Me.Controls.Add(KeyboardTool)

            Dim Container As HtmlGenericControl
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

End Class
