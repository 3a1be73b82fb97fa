' Builds a label-printing window whose contents depend on the "programma" request value: a
' supplier DDT row (also used when the value is empty), a production order with one of its
' deposits, or a product print configuration. The main routine opens one ODBC connection and loads
' the records for the chosen case. It passes that connection and those objects to the header
' builder and to a case-specific body builder, then adds the window, a keyboard manager and four
' DIV containers. Each routine logs its exceptions with Utility.LogRecord instead of rethrowing
' them, so a failure leaves whatever controls were already added in place.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "GeneraWindowStampaEtichette_Esterne"
    Private Sub GeneraWindowStampaEtichette_Esterne()
        ' Declared outside the Try so the Finally block can dispose it even when setting the
        ' connection string or opening it throws.
        Dim DBData As New Odbc.OdbcConnection

        Try
            'apro la connessione al DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            '----------------------------------------------------------------------------
            ' CONTENITORE WINDOW
            '----------------------------------------------------------------------------
            Dim ContainerWindow As New WebWindow.WebWindow(Login, "windowlistastamp", True, Request("container2"))
            ' The window ID "windowlistastamp" given to the constructor is the same ID the close
            ' script below passes to the key-list deactivation calls.
            ContainerWindow.Width = 500
            ContainerWindow.Height = 300

            ' Same lookup pattern used throughout: take the translated text if the key exists,
            ' otherwise show the key itself as the label.
            If Language.ContainsKey("etichette") = True Then
                ContainerWindow.Title = Language("etichette")
            Else
                ContainerWindow.Title = "etichette"
            End If

            '---------------------------------------------------------------------
            'dichiarazione oggetti
            '--------------------------------------------------------------------
            Dim ObjRigaDDTFornitore As New FunzioniDDTFornitore.RigaDDT
            Dim ObjVers As New FunzioniOrdiniProduzione.VersamentoProduzione
            Dim ObjOrdPrz As New FunzioniOrdiniProduzione.OrdineProduzione
            Dim ObjAnagElem As New FunzioniElementi.AnagraficaElementi
            Dim ObjConfigEtich As New FunzioniStampe.ConfigurazioneStampa

            '---------------------------GESTIONE CONTENUTO SCROLLTABLE--------------------------------------

            Select Case (Request("programma") & "").Trim
                ' Each case throws a message prefixed "er_" or "ER_" and followed by the offending
                ' key when a lookup returns Chiave <= 0. A non-numeric or empty "chiaveriga" makes
                ' CInt throw instead. In both cases control jumps to the Catch, so nothing after
                ' this point is built.
                Case "GestioneDDTFornitore", ""
                    'recupero il record in corso
                    ObjRigaDDTFornitore = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBData, CInt((Request("chiaveriga") & "").Trim), False, FunzioniCommenti.ModalitaRestituzioneNota.NON_TRADURRE)
                    If ObjRigaDDTFornitore.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaDDTFornitore_" + (Request("chiaveriga") & "").Trim)
                    End If

                    'carico i valori dell'elemento
                    ObjAnagElem = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ObjRigaDDTFornitore.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NESSUNO, False, False, False, False, False)
                    ' A blank supplier code is treated as "element not found", because the element
                    ' lookup is keyed on the row's Fornitore.
                    If (ObjAnagElem.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" + ObjRigaDDTFornitore.Fornitore)
                    End If

                ' This case needs two numeric keys: "chiaveordine" for the order and "chiaveriga"
                ' for the deposit. Either one missing or not found aborts the build.
                Case "GestioneOrdiniProduzione"
                    'recupero il record in corso
                    ObjOrdPrz = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt((Request("chiaveordine") & "").Trim), False, FunzioniCommenti.ModalitaRestituzioneNota.NON_TRADURRE)
                    If ObjOrdPrz.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & (Request("chiaveordine") & "").Trim)
                    End If
                    ObjVers = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBData, CInt((Request("chiaveriga") & "").Trim))
                    If ObjVers.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaVersamentoProduzione_" & (Request("chiaveriga") & "").Trim)
                    End If
                    'carico i valori dell'elemento
                    If ObjOrdPrz.Chiave > 0 Then
                        ' The element is derived from the order object itself, not from a supplier
                        ' code, so no blank-code check follows here.
                        ObjAnagElem = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBData, Nothing, ObjOrdPrz, FunzioniElementi.ModalitaRecuperoindirizzi.NESSUNO, False, False, False, False, False, False)
                    End If

                ' Only the print configuration is loaded for products. ObjAnagElem, ObjOrdPrz and
                ' ObjVers keep their fresh default instances. Any "programma" value not listed in
                ' this Select loads nothing and leaves Scroll.Body unset further down.
                Case "GestioneProdotti"
                    'recupero il record in corso
                    ObjConfigEtich = FunzioniStampe.RecuperaConfigurazioneDaChiave(DBData, CInt((Request("chiaveriga") & "").Trim))
                    If ObjConfigEtich.Chiave <= 0 Then
                        Throw New Exception("ER_RecuperaConfigurazioneDaChiave_" + Request("chiaveriga"))
                    End If


            End Select

            '----------------------------------------------------------------------------
            'generazione dell'intestazione della tabella
            '----------------------------------------------------------------------------
            GeneraWindowStampaEtichette_Esterne_Intestazione(DBData, ObjRigaDDTFornitore, ObjOrdPrz, ObjVers, ObjConfigEtich)

            'DEFINIZIONE DELLA SCROLLTABLE
            Dim Scroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, ContainerWindow.ID, 200, True, 450, True, True)
            ' The header routine called just above has already added its info table to this
            ' control, so the scroll table added here renders below it.
            Me.Controls.Add(Scroll)
            ' If the header-row builder fails, it logs the error and returns Nothing, which is
            ' then assigned as the header.
            Scroll.Header = GeneraWindowStampaEtichette_Esterne_HeaderRow()


            '----------------------------------------------------------------------------
            'generazione corpo della tabella ( generazione del body della scrolltable)
            '----------------------------------------------------------------------------
            Select Case (Request("programma") & "").Trim
                ' Same branching as the loading Select above, so each body builder receives
                ' exactly the objects that were loaded and checked for its case.
                Case "GestioneDDTFornitore", ""
                    '----------ETICHETTE DA ORDINI FORNITORE/PRODOTTI
                    Scroll.Body = GeneraWindowStampaEtichette_Esterne_Dati_DDTForn(DBData, ObjRigaDDTFornitore, ObjAnagElem)

                Case "GestioneOrdiniProduzione"
                    '----------ETICHETTE DA VERSAMENTI PRODUZIONE
                    Scroll.Body = GeneraWindowStampaEtichette_Esterne_Dati_OrdPrzVers(DBData, ObjOrdPrz, ObjVers, ObjAnagElem)

                Case "GestioneProdotti"
                    '----------ETICHETTE DA PRODOTTI
                    Scroll.Body = GeneraWindowStampaEtichette_Esterne_Dati_Prodotto(DBData)

            End Select

            ' Client-side script run when the window closes; it deactivates the action and
            ' function key lists registered under this window's ID.
            ContainerWindow.OnCloseWindow = "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');  "

            ' The window is added after the info table and the scroll table, so in the control
            ' tree it follows them.
            Me.Controls.Add(ContainerWindow)

            '---------------------------------------------------------------------------------------------------------------------
            '-- KEYBOARDMANAGER  
            '---------------------------------------------------------------------------------------------------------------------
            Dim keys As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            keys = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction

            ' Enter is bound to a client ID built from this control's ClientID plus
            ' "_ButtonCerca".
            keys.EnterKey = Me.ClientID + "_ButtonCerca"

            Dim MyKeyMngr As ControlliGrafici.KeyboardManager
            MyKeyMngr = New ControlliGrafici.KeyboardManager(Login, keys, "notespesa")
            Me.Controls.Add(MyKeyMngr)

            '---------------------------------------------------------------------------------------------------------------------
            '-- ALTRI CONTAINER 
            '---------------------------------------------------------------------------------------------------------------------

            Dim Container4, Container5, Container6, Container7 As HtmlControls.HtmlGenericControl

            ' The IDs Container4 and Container5 produce the client IDs Me.ClientID & "_Container4"
            ' and "_Container5", which the element search popup in the header receives as its
            ' target containers.
            Container4 = New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Container5 = New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

            Container6 = New HtmlControls.HtmlGenericControl("DIV")
            Container6.ID = "Container6"
            Me.Controls.Add(Container6)

            Container7 = New HtmlControls.HtmlGenericControl("DIV")
            Container7.ID = "Container7"
            Me.Controls.Add(Container7)

            ' Closes only on the success path; on failure the Finally still disposes the
            ' connection.
            DBData.Close()
        Catch ex As Exception
            ' Errors are logged against the current user and swallowed, so the caller gets a
            ' partially built control rather than an exception.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            DBData.Dispose()
        End Try
    End Sub

    'GENERA INTESTAZIONE : INFO SULLA RIGA SELEZIONATA------------------------------------------------------
    Private Sub GeneraWindowStampaEtichette_Esterne_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ObjRigaDDTFornitore As FunzioniDDTFornitore.RigaDDT, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjVers As FunzioniOrdiniProduzione.VersamentoProduzione, ByVal ObjConfigEtich As FunzioniStampe.ConfigurazioneStampa)
        ' Builds a full-width table describing the selected record and adds it directly to this
        ' user control, not to the window. The table has product and quantity rows, plus an
        ' element search row that appears only in the GestioneProdotti case when the configuration
        ' asks for an element.
        Try

            Dim tabella As New Table
            tabella.CssClass = "WhiteTable"
            tabella.Width = Unit.Percentage(100)
            tabella.CellPadding = 5
            tabella.CellSpacing = 0

            'RIGA 1 -----------------------------------------

            Dim riga As New TableRow
            Dim cellaIcon As New TableCell
            ' The icon cell spans three rows so that rows two and three start directly with their
            ' label cell. Their label and value widths of 20% + 70% sit beside the 10% icon
            ' column.
            cellaIcon.RowSpan = 3
            cellaIcon.Width = Unit.Percentage(10)

            'costruzione dell'icona
            Dim NewIcon As New HtmlControls.HtmlGenericControl("DIV")
            NewIcon.Attributes.Add("Class", "IconDiv Barcode")

            'AGGIUNTA DELLE CELLE
            cellaIcon.Controls.Add(NewIcon)
            riga.Cells.Add(cellaIcon)

            Dim Cella As New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("prodotto") = True Then
                Cella.Text = Language("prodotto")
            Else
                Cella.Text = "prodotto"
            End If
            riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(70)

            ' For DDT and production orders the code comes from the loaded record. For products it
            ' comes from the "codprodotto" query value, which is HTML-encoded because it is
            ' request input written into the cell text.
            Select Case (Request("programma") & "").Trim
                Case "GestioneDDTFornitore", ""
                    Cella.Text = ObjRigaDDTFornitore.Prodotto
                Case "GestioneOrdiniProduzione"
                    Cella.Text = ObjOrdPrz.CodiceProdotto
                Case "GestioneProdotti"
                    Cella.Text = Server.HtmlEncode((Request("codprodotto") & "").Trim)
            End Select
            riga.Cells.Add(Cella)

            tabella.Rows.Add(riga)

            'RIGA 2 -----------------------------------------
            riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("quantita") = True Then
                Cella.Text = Language("quantita")
            Else
                Cella.Text = "quantita"
            End If
            riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(70)

            Select Case (Request("programma") & "").Trim
                Case "GestioneDDTFornitore", ""
                    ' The format is "N" plus the configured number of decimals. For example, with
                    ' 2 decimals, 1234.5 is shown as "1,234.50" under an en-US culture. In the
                    ' GestioneProdotti case neither branch runs, so this cell stays empty.
                    Cella.Text = ObjRigaDDTFornitore.Quantita.ToString("N" & NumeroDecimaliQuantita)
                Case "GestioneOrdiniProduzione"
                    Cella.Text = ObjVers.Quantita.ToString("N" & NumeroDecimaliQuantita)
            End Select
            riga.Cells.Add(Cella)

            tabella.Rows.Add(riga)

            'RIGA 3 -----------------------------------------
            If Request("programma") = "GestioneProdotti" Then
                If ObjConfigEtich.RichiediElemento = True Then
                    riga = New TableRow

                    Cella = New TableCell
                    Cella.CssClass = "BlueCell"
                    Cella.Text = Language.Translate("elemento")
                    riga.Cells.Add(Cella)

                    Cella = New TableCell
                    ' Search popup over the "an_enti" table, returning CODICE as the value and
                    ' showing RAGIONE. It is filtered to rows whose TIPO is 'CLIENTE', and its
                    ' result and list go to the Container4 and Container5 DIVs created at the end
                    ' of the main routine.
                    Dim PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaElemento", "an_enti", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUp.Width = Unit.Percentage(90)
                    PopUp.CodeField = "CODICE"
                    PopUp.DescriptionField = "RAGIONE"
                    PopUp.Filter = "TIPO = 'CLIENTE'"
                    ' Preselects the element only when "codiceelemento" is non-blank after
                    ' trimming; otherwise the popup starts empty.
                    If (Request("codiceelemento") & "").Trim <> "" Then
                        PopUp.Value = (Request("codiceelemento") & "").Trim
                    End If
                    Cella.Controls.Add(PopUp)
                    riga.Cells.Add(Cella)

                    tabella.Rows.Add(riga)
                End If


            End If


            Me.Controls.Add(tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'GENERA INTESTAZIONE COLONNE DELLA TABELLA------------------------------------------------------
    Private Function GeneraWindowStampaEtichette_Esterne_HeaderRow() As Table
        ' Returns a one-row header table for the scroll table. The five column widths add up to
        ' 100% (25 + 25 + 25 + 23 + 2), with the last narrow column left blank.
        Try

            Dim tabella As New Table
            tabella.CssClass = "HeaderTable"
            tabella.Width = Unit.Percentage(100)

            tabella.CellSpacing = 0
            tabella.CellPadding = 0

            'RIGA

            Dim riga As New TableRow
            riga.CssClass = "HeaderRow"

            'creo le celle che poi verranno aggiunte all'oggetto riga
            Dim MyCell As TableHeaderCell = Nothing

            '--------CELLA 1 ModCopie
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(25)
            If Language.ContainsKey("modcopie") = True Then
                MyCell.Text = Language("modcopie")
            Else
                MyCell.Text = ("modcopie")
            End If
            riga.Cells.Add(MyCell)

            '--------CELLA 2 CodFormato
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(25)
            If Language.ContainsKey("formato") = True Then
                MyCell.Text = Language("formato")
            Else
                MyCell.Text = ("formato")
            End If
            riga.Cells.Add(MyCell)

            '--------CELLA 3 Quantita
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(25)
            If Language.ContainsKey("quantita") = True Then
                MyCell.Text = Language("quantita")
            Else
                MyCell.Text = ("quantita")
            End If
            riga.Cells.Add(MyCell)

            '--------CELLA 4 NEtichette
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(23)
            If Language.ContainsKey("netichette") = True Then
                MyCell.Text = Language("netichette")
            Else
                MyCell.Text = ("netichette")
            End If
            riga.Cells.Add(MyCell)

            '--------CELLA 5 x eliminare
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(2)
            MyCell.Text = " "
            riga.Cells.Add(MyCell)

            tabella.Rows.Add(riga)
            Return tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing on error leaves the caller's scroll table without a header instead
            ' of stopping the window build.
            Return Nothing
        End Try
    End Function
#End Region
End Class
