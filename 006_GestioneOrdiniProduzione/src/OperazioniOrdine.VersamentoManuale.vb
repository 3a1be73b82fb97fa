' Validates and records a manual production deposit entered in a web form.
' ControllaDatiVersamentoManuale checks the request fields and the open orders, and returns an
' empty string or an "at_"/"er_" message key. VersamentoManuale rebuilds the same values,
' including the pending add or remove of a pause or defect row, and saves them in one transaction.
' It then redirects through VaiRicercaOrdine with a result key. GeneraWindowReportScartiProd
' builds the popup window for the scrap report, with its keyboard handlers and two empty container
' divs.
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports System.Globalization

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns "" when the deposit can be saved; otherwise returns the key of the first failed
    ''' check. Checks run in order, so the user sees one message at a time. Any exception is logged
    ''' and reported as "er_ControllaDatiVersamentoManuale".
    ''' </summary>
    Private Function ControllaDatiVersamentoManuale() As String
        Dim myConnection As New OdbcConnection
        Dim myConnectionVELVORO As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            ' In MODALITAELCO mode a second database is opened, because the per-order alignment
            ' check further down queries ORPR200F through it.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                myConnectionVELVORO.ConnectionString = Login.DBAzienda2String
                myConnectionVELVORO.Open()
            End If

            ' Each missing field returns its own message key at once; fields after the first
            ' failure are not checked.
            If If(Request("impianto"), "").Trim = "" Then Return "at_impianto"
            If If(Request("codiceprodotto"), "").Trim = "" Then Return "at_vuotocodiceprodotto"
            If Not Utility.IsDate(If(Request("datarilevazioneini"), "")) Then Return "at_datarilevazione"
            If If(Request("orarilevazioneini"), "").Trim = "" Then Return "at_orarilevazione"
            If If(Request("minutirilevazioneini"), "").Trim = "" Then Return "at_minutirilevazione"
            If Not Utility.IsDate(If(Request("datarilevazionefine"), "")) Then Return "at_datarilevazione"
            If If(Request("orarilevazionefine"), "").Trim = "" Then Return "at_orarilevazione"
            If If(Request("minutirilevazionefine"), "").Trim = "" Then Return "at_minutirilevazione"

            Dim numerodipendenti As Decimal = 0
            If Not Decimal.TryParse(If(Request("numerodipendenti"), "").Trim, numerodipendenti) Then Return "at_numerodipendenti"
            ' Zero employees is rejected even though it parses.
            If numerodipendenti = 0 Then Return "at_numerodipendenti"

            If If(Request("quantita"), "").Trim = "" Then Return "at_quantita"

            Dim sSQL As String = "SELECT CODICEPRODOTTO FROM dt_ordprz WHERE LINEAPRODUZIONE=?"
            sSQL &= " AND STATOORDINE IN('C','V','R') AND CODICEPRODOTTO=?"
            Dim myCommand As New OdbcCommand(sSQL, myConnection)
            myCommand.Parameters.AddWithValue("@lineaproduzione", If(Request("cercalineaproduzione"), ""))
            myCommand.Parameters.AddWithValue("@codiceprodotto", If(Request("codiceprodotto"), ""))
            ' When no open order matches, ExecuteScalar returns Nothing and the concatenation
            ' yields "". The product must belong to an order on the searched line with status C, V
            ' or R.
            Dim codiceprodotto As String = myCommand.ExecuteScalar & ""
            If If(codiceprodotto, "").Trim = "" Then Return "at_vuotocodiceprodotto"

            Dim impiantoprod As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(myConnection, Request("impianto"))
            ' An unknown plant is treated as an error, not a validation message, so the Catch
            ' block turns it into "er_ControllaDatiVersamentoManuale".
            If If(impiantoprod.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCentroDiLavoro")

            ' Plants flagged for control require the controlled quantity field.
            If impiantoprod.Controllo Then
                If If(Request("quantitacontrollata"), "").Trim = "" Then Return "at_quantitacontrollata"
                Dim quantita_controllata As Decimal = Decimal.Parse(If(Request("quantitacontrollata"), ""))
                If quantita_controllata > If(Request("quantita"), "") Then Return "at_quantitacontrollata"
            End If

            If impiantoprod.SpecificaDipendenti Then
                'controllo la corrispondenza del numero di dipendenti
                If If(Request("dipendenti"), "").Trim = "" Then Return "at_dipendenti"
                ' The declared employee count is rounded up and must equal the number of
                ' comma-separated entries in "dipendenti". For example, 2.5 employees needs three
                ' entries such as "a,b,c".
                If (Math.Ceiling(numerodipendenti) <> If(Request("dipendenti"), "").Split(","c).Count) Then Return "at_dipendenti"
            End If

            'controllo le nuove pause
            Dim numeronuovepause As Integer = 0
            ' The posted count does not include a row the user is adding or removing right now.
            ' With "2" and confermato = "aggiungipausa", rows 1 to 3 are validated.
            If If(Request("numeronuovepause"), "").Trim <> "" Then numeronuovepause = Integer.Parse(If(Request("numeronuovepause"), ""))
            If If(Request("confermato"), "").Trim = "aggiungipausa" Then
                numeronuovepause += 1
            ElseIf If(Request("confermato"), "").Trim = "eliminapausanuo" Then
                numeronuovepause -= 1
            End If

            ' Each new pause row must have valid start and end dates, hours, minutes and a reason.
            ' The fields are suffixed with the row index.
            For i As Integer = 1 To numeronuovepause
                If Not Utility.IsDate(If(Request("datapausaininuo" & i), "")) Then Return "at_datanuovapausa"
                If If(Request("orapausaininuo" & i), "").Trim = "" Then Return "at_oranuovapausa"
                If If(Request("minutipausaininuo" & i), "").Trim = "" Then Return "at_minutinuovapausa"
                If Not Utility.IsDate(If(Request("datapausafinenuo" & i), "")) Then Return "at_datanuovapausa"
                If If(Request("orapausafinenuo" & i), "").Trim = "" Then Return "at_oranuovapausa"
                If If(Request("minutipausafinenuo" & i), "").Trim = "" Then Return "at_minutinuovapausa"
                If If(Request("motivazpausanuo" & i), "").Trim = "" Then Return "at_motivaznuovapausa"
            Next

            'controllo le nuove difettosita
            Dim numeronuovedif As Integer = 0
            ' Same adjustment as for pauses, applied to the new defect rows.
            If If(Request("numeronuovedif"), "").Trim <> "" Then numeronuovedif = Integer.Parse(If(Request("numeronuovedif"), ""))
            If If(Request("confermato"), "").Trim = "aggiungidifettosita" Then
                numeronuovedif += 1
            ElseIf If(Request("confermato"), "").Trim = "eliminadifettositanuo" Then
                numeronuovedif -= 1
            End If

            ' Total of the defect quantities. It is subtracted from the entered quantity before
            ' comparing against the open orders.
            Dim sumnuqta_nuovedifett As Decimal = 0
            For i As Integer = 1 To numeronuovedif
                If If(Request("difettositanuo" & i), "").Trim = "" Then Return "at_nuovadifettosita"
                If If(Request("numdifnuo" & i), "").Trim = "" Then Return "at_nuovanumdif"
                sumnuqta_nuovedifett += Decimal.Parse(If(Request("numdifnuo" & i), ""))
            Next

            Dim quantita_ordini_disponibili As Decimal = 0

            ' MODALITAELCO mode sums the order residues row by row, because each order must also
            ' pass the alignment check in the other database.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                Dim magazziniesclusi As String() = New String() {}
                sSQL = "SELECT * FROM dt_ordprz WHERE LINEAPRODUZIONE=?"
                sSQL &= " AND STATOORDINE IN('C','V','R') "
                sSQL &= " AND CODICEPRODOTTO=?"
                sSQL &= " AND QUANTITA>QUANTITAPRODOTTA"
                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso If(ListaParametri("ESCLUDIMAGAMODALITAELCO"), "").Trim <> "" Then
                    magazziniesclusi = If(ListaParametri("ESCLUDIMAGAMODALITAELCO"), "").Trim.Split(","c)
                    ' One "?" placeholder per excluded warehouse. ODBC parameters are positional,
                    ' so the warehouse values must be added after line and product, in that same
                    ' order.
                    sSQL &= " AND MAGAZZINO not in(" & String.Join(",", Enumerable.Repeat("?", magazziniesclusi.Length)) & ")"
                End If
                sSQL &= " ORDER BY DATACONSEGNARICHIESTA"
                myCommand = New OdbcCommand(sSQL, myConnection)
                myCommand.Parameters.AddWithValue("@lineaproduzione", If(Request("cercalineaproduzione"), ""))
                myCommand.Parameters.AddWithValue("@codiceprodotto", If(Request("codiceprodotto"), ""))
                For Each magazzino As String In magazziniesclusi
                    myCommand.Parameters.AddWithValue("@magazzino", magazzino)
                Next
                Dim dataadapter As New OdbcDataAdapter(myCommand)
                Dim rsordini As New DataTable
                dataadapter.Fill(rsordini)
                Dim rdrordini As IDataReader
                rdrordini = rsordini.CreateDataReader
                ' Orders are read by requested delivery date. Each adds QUANTITA minus
                ' QUANTITAPRODOTTA to the available total.
                Do While rdrordini.Read
                    Dim qtadaproduzione As Decimal = rdrordini("QUANTITA") - rdrordini("QUANTITAPRODOTTA")
                    quantita_ordini_disponibili += qtadaproduzione

                    ' If any ORPR200F row for this company and order has ATM05 = 'A' or AVANZ =
                    ' '90', the check stops with "at_ordininonallineati".
                    sSQL = "SELECT COUNT(*) FROM ORPR200F WHERE CDDIT=? AND CDORD=? AND (ATM05='A' OR AVANZ='90')"
                    myCommand = New OdbcCommand(sSQL, myConnectionVELVORO)
                    myCommand.Parameters.AddWithValue("@cddit", Login.AliasAzienda & "")
                    myCommand.Parameters.AddWithValue("@cdord", rdrordini("NUMEROORDINE") & "")
                    Dim numeroordinielconvalidazioni As Integer = myCommand.ExecuteScalar
                    If numeroordinielconvalidazioni > 0 Then
                        Return "at_ordininonallineati"
                    End If
                Loop
                rdrordini.Close()
            Else
                ' Without ELCO, availability is the SQL sum of QUANTITA - (QUANTITAPRODOTTA -
                ' QUANTITASCARTI) over the open orders. A NULL sum, when no order matches, leaves
                ' the availability at 0.
                sSQL = "SELECT SUM(QUANTITA-(QUANTITAPRODOTTA-QUANTITASCARTI)) FROM dt_ordprz WHERE LINEAPRODUZIONE=?"
                sSQL &= " AND STATOORDINE IN('C','V','R') "
                sSQL &= " AND CODICEPRODOTTO=?"
                sSQL &= " AND QUANTITA>QUANTITAPRODOTTA"
                myCommand = New OdbcCommand(sSQL, myConnection)
                myCommand.Parameters.AddWithValue("@lineaproduzione", If(Request("cercalineaproduzione"), ""))
                myCommand.Parameters.AddWithValue("@codiceprodotto", If(Request("codiceprodotto"), ""))
                Dim sommaordini As Object = myCommand.ExecuteScalar
                If sommaordini IsNot Nothing AndAlso Not IsDBNull(sommaordini) Then quantita_ordini_disponibili = sommaordini
            End If

            ' The net quantity (entered minus defects) must fit in the open orders, unless the
            ' plant tolerance allows the excess.
            If quantita_ordini_disponibili < (Decimal.Parse(If(Request("quantita"), "").Replace(",", "."), FormatoDecimali) - sumnuqta_nuovedifett) Then
                'inserimento manuale
                Dim inserisci As Boolean = True
                If impiantoprod.TolleranzaQuantitaVersamento > 0 AndAlso quantita_ordini_disponibili <> 0 Then
                    ' The excess is a percentage of availability. For example, net 110 against 100
                    ' available gives 10. A tolerance of 15 accepts it, while a tolerance of 5
                    ' returns "at_quantitaordininonsufficiente". With zero availability the
                    ' tolerance is skipped and any positive net quantity is rejected.
                    Dim scostamento As Decimal = (((Decimal.Parse(If(Request("quantita"), "").Replace(",", "."), FormatoDecimali) - sumnuqta_nuovedifett) - quantita_ordini_disponibili) / quantita_ordini_disponibili) * 100
                    If impiantoprod.TolleranzaQuantitaVersamento > scostamento Then
                        inserisci = False
                    End If
                End If

                If inserisci Then
                    Return "at_quantitaordininonsufficiente"
                End If
            End If

            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then myConnectionVELVORO.Close()
            myConnection.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiVersamentoManuale"
        Finally
            ' Runs on every exit path, including the early Returns, so both connections are closed
            ' even when a validation key ends the method.
            If Not myConnection.State = ConnectionState.Closed Then myConnection.Close()
            If Not myConnectionVELVORO.State = ConnectionState.Closed Then myConnectionVELVORO.Close()
        End Try
    End Function

    ''' <summary>
    ''' Expects the request to have passed ControllaDatiVersamentoManuale, since it parses fields
    ''' without re-checking them. On failure the transaction is rolled back and
    ''' "er_versamentomanuale" is shown.
    ''' </summary>
    Private Sub VersamentoManuale()
        Dim myConnection As New OdbcConnection
        Dim myTransaction As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            myTransaction = myConnection.BeginTransaction

            ' Date is read as yyyyMMdd. Hour and minutes are left-padded, so "7" and "5" become
            ' "07:05:00", which is what ParseExact requires.
            Dim DataOraIniziale As Date = Date.ParseExact(Request("datarilevazioneini") & " " & Request("orarilevazioneini").ToString.PadLeft(2, "0"c) & ":" & Request("minutirilevazioneini").ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())
            Dim DataOraFinale As Date = Date.ParseExact(Request("datarilevazionefine") & " " & Request("orarilevazionefine").ToString.PadLeft(2, "0"c) & ":" & Request("minutirilevazionefine").ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())

            Dim Quantita As Decimal = 0
            ' Commas are replaced with dots so both decimal separators parse with FormatoDecimali.
            If If(Request("quantita"), "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            Dim Scarto As Decimal = 0

            'RECUPERO NUOVE DIFETTOSITA
            Dim numeronuovedif As Integer = 0
            ' The row count is adjusted for a pending add or remove exactly as in validation, so
            ' the same rows are saved.
            If If(Request("numeronuovedif"), "").Trim <> "" Then numeronuovedif = Integer.Parse(If(Request("numeronuovedif"), ""))
            If If(Request("confermato"), "").Trim = "aggiungidifettosita" Then
                numeronuovedif += 1
            ElseIf If(Request("confermato"), "").Trim = "eliminadifettositanuo" Then
                numeronuovedif -= 1
            End If
            Dim MaxDifettNumero As Integer = 0
            For i As Integer = 1 To numeronuovedif
                ' Request values are compared and summed through implicit conversion.
                ' MaxDifettNumero keeps the largest count of any single defect, and Scarto
                ' accumulates the total scrap.
                If Request("numdifnuo" & i) > MaxDifettNumero Then MaxDifettNumero = Request("numdifnuo" & i)
                Scarto += Request("numdifnuo" & i)
            Next

            Dim QuantitaPrelevata As Decimal = 0
            If If(Request("quantitacontrollata"), "").Trim <> "" Then QuantitaPrelevata = Decimal.Parse(Request("quantitacontrollata").Replace(",", "."), FormatoDecimali)

            ' The ratio of controlled to total quantity falls back to 0 when the quantity is zero,
            ' avoiding a division by zero.
            Dim QuantitaBuoni As Decimal = If(Quantita <> 0, QuantitaPrelevata / Quantita, 0D)

            'RECUPERO NUOVE PAUSE
            Dim ListaPause As New ArrayList

            Dim numeronuovepause As Integer = 0
            If If(Request("numeronuovepause"), "").Trim <> "" Then numeronuovepause = Integer.Parse(If(Request("numeronuovepause"), ""))
            If If(Request("confermato"), "").Trim = "aggiungipausa" Then
                numeronuovepause += 1
            ElseIf If(Request("confermato"), "").Trim = "eliminapausanuo" Then
                numeronuovepause -= 1
            End If

            If numeronuovepause > 0 Then
                'inserisco le pause
                Dim ListaNuovePause As New ArrayList
                Dim DataInizioPausa, DataFinePausa As Date
                Dim MotivazionePausa As String
                Dim TotaleOre As Decimal
                Dim myPausa As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre

                For i As Integer = 1 To numeronuovepause
                    DataInizioPausa = Date.ParseExact(Request("datapausaininuo" & i) & " " & Request("orapausaininuo" & i).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausaininuo" & i).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())
                    DataFinePausa = Date.ParseExact(Request("datapausafinenuo" & i) & " " & Request("orapausafinenuo" & i).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausafinenuo" & i).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())
                    MotivazionePausa = If(Request("motivazpausanuo" & i), "")

                    ' Pause length is stored in fractional hours; for example, 45 minutes gives
                    ' 0.75.
                    TotaleOre = DataFinePausa.Subtract(DataInizioPausa).TotalHours

                    myPausa = New PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre
                    myPausa.DataOraInizio = DataInizioPausa
                    myPausa.DataOraFine = DataFinePausa
                    myPausa.Motivazione = MotivazionePausa
                    myPausa.TotaleOre = TotaleOre

                    ListaPause.Add(myPausa)
                Next
            End If

            Dim NumeroDipendenti As Decimal = 0
            If If(Request("numerodipendenti"), "").Trim <> "" Then NumeroDipendenti = Decimal.Parse(Request("numerodipendenti").Replace(",", "."), FormatoDecimali)

            Dim NumeroMacchine As Integer = 0
            If If(Request("numeromacchine"), "").Trim <> "" Then NumeroMacchine = Integer.Parse(If(Request("numeromacchine"), ""))

            Dim ListaDifetti As New ArrayList
            ' Each defect code is added once per unit of its count, interleaved by round. With
            ' defect A counted 2 and B counted 1, the list becomes A, B, A.
            For i As Integer = 1 To MaxDifettNumero
                For j As Integer = 1 To numeronuovedif
                    If Request("numdifnuo" & j) >= i Then ListaDifetti.Add(If(Request("difettositanuo" & j), ""))
                Next
            Next

            Dim ConfermatoDaUtente As String = ""
            Dim Peso As Decimal = 0
            If If(Request("peso"), "").Trim <> "" Then Peso = Decimal.Parse(Request("peso").Replace(",", "."), FormatoDecimali)
            ' All values go to the kernel inside the transaction. A False result throws, which
            ' triggers the rollback in the Catch block. The message shown afterwards depends on
            ' ConfermatoDaUtente after the call.
            If Not FunzioniOrdiniProduzione.InserisciVersamentoManualeProduzione(myConnection, myTransaction, ListaParametri, 0, If(Request("codiceprodotto"), "").Trim, Request("impianto"), Request("cercalineaproduzione"), DataOraIniziale, DataOraFinale, Quantita, Scarto, QuantitaPrelevata, ListaPause, NumeroDipendenti, If(Request("dipendenti"), "").Trim, NumeroMacchine, ListaDifetti, ConfermatoDaUtente, Peso) Then Throw New Exception("er_InserisciVersamentoManualeProduzione")

            ' Commit happens only after a successful insert, so a partial deposit is never kept.
            myTransaction.Commit()
            myConnection.Close()

            If If(ConfermatoDaUtente, "").Trim = "" Then
                VaiRicercaOrdine("ok_versamentomanuale")
            Else
                VaiRicercaOrdine("at_versamentinonconfermati")
            End If
        Catch ex As Exception
            ' The transaction is Nothing only when the failure came before BeginTransaction, such
            ' as during Open.
            If Not myTransaction Is Nothing Then myTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiRicercaOrdine("er_versamentomanuale")
        Finally
            If Not myConnection.State = ConnectionState.Closed Then myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the scrap-report popup and adds it to this control. Errors are logged and swallowed,
    ''' so the page still renders without the window.
    ''' </summary>
    Private Sub GeneraWindowReportScartiProd()
        Try
            Dim MyWindow As New WebWindow.WebWindow(Login, "windowreportscartiprod", True, Request("container2"))
            ' The title comes from the language dictionary, falling back to the raw key when no
            ' translation exists.
            If Language.ContainsKey("reportscartiprod") Then
                MyWindow.Title = Language("reportscartiprod")
            Else
                MyWindow.Title = "reportscartiprod"
            End If
            MyWindow.Width = 600
            MyWindow.Height = 260

            ' The window's contents are filled by the table helper before the close handler and
            ' the keyboard managers are attached.
            GeneraWindowReportScartiProd_Tabella(MyWindow)

            With MyWindow
                ' Closing the window switches off both key lists registered below, so their
                ' shortcuts stop acting on the page.
                .OnCloseWindow &= "DeActivateActionKeyList('windowreportscartiprod');DeActivateFunctionKeyList('toolwindowreportscartiprod');"
            End With

            Me.Controls.Add(MyWindow)

            Dim myActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the confirm button. Its client id is built from this control's
            ' ClientID, so the button must keep the "_ButtonConferma" suffix.
            myActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim myKeyboardAction As New ControlliGrafici.KeyboardManager(Login, myActionKeyList, "windowreportscartiprod")
            Me.Controls.Add(myKeyboardAction)

            Dim myKeyboardFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportscartiprod")
            Me.Controls.Add(myKeyboardFunction)

            ' Adds empty divs Container4 and Container5 to the control.
            Dim MyContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            MyContainer.ID = "Container4"
            Me.Controls.Add(MyContainer)

            MyContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            MyContainer.ID = "Container5"
            Me.Controls.Add(MyContainer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
