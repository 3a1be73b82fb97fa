' Builds the table of a popup window that splits one production reading's produced quantity and
' defect count across production programs and orders of the same product and line, prefilling
' editable boxes with a proposed split. GeneraWindowDistribuisciQuantitaProd_Tabella loads the
' reading, its program and its order over one ODBC connection. It writes the reading's own program
' as the first row, then open programs from a first query, then orders with unprogrammed quantity
' from a second query. Two running totals, quantity left and defects left, are shared by all three
' stages and shrink row by row, so row order decides who gets quantity first. Alongside, a
' JavaScript URL string grows by one pair of parameters per row; these read the boxes' values when
' the confirm button posts the URL back with confermato=true.
Imports Microsoft.VisualBasic
#Region " Imports "
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.Organizzazione
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Data
Imports WebWindow
Imports System.Data.Odbc
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports System.Drawing
Imports PWKernel
Imports Newtonsoft
#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Window "

#Region " Distribuisci Quantità Produzione "

    ''' <summary>
    ''' Reads the reading key from the chiaverilevazione request value. The other request values
    ''' (app, page, azione, chiaveordine, container2) are only copied into the postback URL and the
    ''' button script. Window is also handed to the header helper together with the connection and
    ''' both starting totals.
    ''' </summary>
    Private Sub GeneraWindowDistribuisciQuantitaProd_Tabella(ByRef Window As WebWindow.WebWindow)

        ' Created outside the Try so the Finally block can test its State and close it, even when
        ' Open itself throws.
        Dim CN As New Odbc.OdbcConnection

        Try

            ' Every lookup and both queries below share this one open connection.
            CN.ConnectionString = Login.DBAziendaString
            CN.Open()

            ' Recupero Rilevazione
            Dim Rilevazione As RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(CN, CInt(Request("chiaverilevazione")))
            ' Each lookup signals "not found" through a key of zero or less. The thrown message
            ' code only reaches the log in the catch block, and the table is then never added to
            ' the window.
            If Rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")

            ' Recupero Programma
            Dim Programma As ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(CN, Rilevazione.ChiaveProgramma)
            If Programma.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            ' Recupero Ordine
            Dim Ordine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CN, Rilevazione.ChiaveOrdine, False, Nothing)
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' QuantitaRimanente and QuantitaScartiRimanente are the running totals of the split:
            ' every row subtracts what it proposes, so later rows only see what earlier rows left.
            Dim QuantitaRimanente As Decimal = Rilevazione.Quantita
            Dim QuantitaScartiRimanente As Decimal = Rilevazione.TotaleDifettosita
            Dim ContaRiferimenti As Integer = 0
            ' Defects per unit of the reading, e.g. 30 defects over 300 pieces gives 0.1, and each
            ' row proposes its produced share times this ratio as defects. A reading quantity of
            ' zero makes this Decimal division throw, which the catch logs before any table is
            ' built.
            Dim RapportoScarti As Decimal = QuantitaScartiRimanente / QuantitaRimanente

            ' Stays at the reading's full quantity and is never decremented. It is subtracted from
            ' the produced totals of the reading's own program and own order, so those cells show
            ' the produced total less this reading.
            Dim QuantitaTotaleOrdine As Decimal = QuantitaRimanente

            ' Aggiunge intestazione
            GeneraWindowDistribuisciQuantitaProd_Tabella_Intestazione(Window, CN, Rilevazione, QuantitaRimanente, QuantitaScartiRimanente)

            Dim TabellaColonne As New WebControls.Table
            Dim Url As String

            TabellaColonne.CssClass = "InTable"
            TabellaColonne.Width = WebControls.Unit.Percentage(100)
            TabellaColonne.CellPadding = 1
            TabellaColonne.CellSpacing = 0

            ' Generazione header
            GeneraWindowDistribuisciQuantitaProd_Tabella_Header(TabellaColonne)

            Dim TabellaRiga As WebControls.TableRow = Nothing
            Dim TabellaCella As WebControls.TableCell = Nothing
            ' Url is not a finished query string but the body of a single-quoted JavaScript string
            ' literal that ends up inside the confirm button's AjaxExecute call. Fixed values are
            ' URL-encoded here on the server.
            Url = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url = Url & "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url = Url & "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url = Url & "&chiaveordine=" & Uri.EscapeDataString(Request("chiaveordine") & "")
            ' Here the literal is closed with a quote, an encodeURIComponent call is spliced in,
            ' and the literal is reopened with '+'. Every per-row parameter uses the same pattern,
            ' so its value is computed in the browser at click time.
            Url = Url & "&chiaverilevazione='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaverilevazione") & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "')+'"

            ' GeneraUrl is handed Url holding only the fixed parameters; the per-row pairs are
            ' appended after it returns.
            GeneraUrl(Url, True, True, False)

            ' When set, produced quantities are taken net of defects: the queries subtract
            ' QUANTITASCARTI from QUANTITAPRODOTTA, and CalcQtaRilevPrecedenti receives the flag.
            Dim SommaQProdottaSuSelezionata As Boolean = False

            ' The three parameter lists are tested in turn and any single match sets the flag.
            ' IndexOf is a plain substring search, so a line code matches wherever it appears
            ' inside the trimmed parameter value, including as part of a longer code.
            If ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTACONDOC") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTACONDOC").Trim.IndexOf(Rilevazione.LineaProduzione & "") <> -1 Then
                SommaQProdottaSuSelezionata = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTA") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTA").Trim.IndexOf(Rilevazione.LineaProduzione) <> -1 Then
                SommaQProdottaSuSelezionata = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOCONTASCARTI") AndAlso ListaParametri("ELCOLINEAVERSAMENTOCONTASCARTI").Trim.IndexOf(Rilevazione.LineaProduzione) <> -1 Then
                SommaQProdottaSuSelezionata = True
            End If

            ' Always true here, because a reading with key zero or less already threw above. This
            ' block writes the first row, the reading's own program.
            If Rilevazione.Chiave > 0 Then
                TabellaRiga = New WebControls.TableRow
                TabellaCella = New WebControls.TableCell
                ' Maps the program state to a CSS icon class; a state not listed leaves the cell
                ' empty. The later loops map the letter codes I, P, V, W and F to the same five
                ' classes in the same order.
                Select Case Programma.StatoProgramma
                    Case StatoOrdineProduzione.Iniziato
                        Dim BottoneLoading As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneLoading.Attributes.Add("class", "ButtonLoading")
                        TabellaCella.Controls.Add(BottoneLoading)
                    Case StatoOrdineProduzione.Interrotto
                        Dim BottonePause As New HtmlControls.HtmlGenericControl("DIV")
                        BottonePause.Attributes.Add("class", "ButtonPause")
                        TabellaCella.Controls.Add(BottonePause)
                    Case StatoOrdineProduzione.Predisposto
                        Dim BottoneStop As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneStop.Attributes.Add("class", "ButtonLoadingRed")
                        TabellaCella.Controls.Add(BottoneStop)
                    Case StatoOrdineProduzione.Sospeso
                        Dim BottoneSospeso As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneSospeso.Attributes.Add("class", "ButtonLoadingOrange")
                        TabellaCella.Controls.Add(BottoneSospeso)
                    Case StatoOrdineProduzione.Concluso
                        Dim BottoneTick As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneTick.Attributes.Add("class", "ButtonTick")
                        TabellaCella.Controls.Add(BottoneTick)
                End Select
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                ' ParseExact with a new DateTimeFormatInfo needs the trimmed delivery date as
                ' exactly eight yyyyMMdd digits and shows it as dd/MM/yyyy. Any other text throws
                ' and aborts the whole window.
                TabellaCella.Text = " N° " & Ordine.NumeroOrdine & " Dt. consegna " & DateTime.ParseExact((CStr(Ordine.DataConsegnaRichiesta) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(100)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                ' Unlike the delivery date, the start date is parsed only when Utility.IsDate
                ' accepts it; otherwise the cell stays blank.
                If Utility.IsDate(CStr(Programma.DataInizio) & "") Then
                    TabellaCella.Text = DateTime.ParseExact(CStr(Programma.DataInizio), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                TabellaCella.Text = Decimal.Parse(Programma.Quantita).ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' Program's produced total less the reading's full quantity, e.g. 800 produced
                ' with a 300 reading shows 500.
                TabellaCella.Text = Decimal.Parse(Programma.QuantitaProdotta - QuantitaTotaleOrdine).ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                Dim TextQProdotta As New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' The ID encodes the order key and the program key. The URL fragments below
                ' rebuild the client id as this control's ClientID, an underscore and this ID, so
                ' the two formats must change together. The first query excludes this program, so
                ' this row's IDs are not repeated by its rows.
                TextQProdotta.ID = "TextQProdotta" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                Dim QProdotta As Decimal = 0
                Dim QProdottaPrecedenti As Decimal = 0
                ' CalcQtaRilevPrecedenti returns -1 to signal failure, which is turned into an
                ' exception carrying the reading key.
                QProdottaPrecedenti = CalcQtaRilevPrecedenti(CN, Rilevazione, SommaQProdottaSuSelezionata)
                If QProdottaPrecedenti = -1 Then Throw New Exception("er_ CalcQtaRilevPrecedenti_" & Rilevazione.Chiave)
                ' Proposes the program's open quantity, capped by the reading. With a program of
                ' 1000, 800 already counted by earlier readings and a reading of 300, the row gets
                ' min(200, 300) = 200 and 100 stays for later rows. If earlier readings already
                ' reach the program quantity, the row gets 0.
                If Programma.Quantita - QProdottaPrecedenti > 0 Then
                    QProdotta = CDec(Programma.Quantita - QProdottaPrecedenti)
                    If QProdotta > Rilevazione.Quantita Then QProdotta = Rilevazione.Quantita
                End If

                ' decremento quantita totale rimanente
                QuantitaRimanente = QuantitaRimanente - QProdotta

                Dim QScarto As Decimal = 0
                ' Proposed defects are the row's share rounded to whole units and capped by the
                ' defects still left. Ratio 0.1 and 200 pieces give 20, leaving 10 of 30.
                ' Math.Round on Decimal rounds halves to even, so 15 pieces and 25 pieces at 0.1
                ' both give 2. Any negative result is clamped to zero.
                If QuantitaScartiRimanente > Math.Round(QProdotta * RapportoScarti, 0) Then
                    QScarto = Math.Round(QProdotta * RapportoScarti, 0)
                Else
                    QScarto = QuantitaScartiRimanente
                End If
                If QScarto < 0 Then QScarto = 0
                QuantitaScartiRimanente = QuantitaScartiRimanente - QScarto

                TextQProdotta.Text = Math.Round(QProdotta, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                ' The same variable is reused for the defects box, whose ID differs only by the
                ' TextQScarti prefix.
                TextQProdotta = New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextQProdotta.ID = "TextQScarti" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                TextQProdotta.Text = Math.Round(QScarto, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaColonne.Rows.Add(TabellaRiga)

                ' Adds qprodotta and qscarti parameters named after the same order_program key.
                ' Each reads .value from the element whose id is built from this control's
                ' ClientID, so edits made before clicking confirm are what gets posted.
                Url = Url & "&qprodotta" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQProdotta" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma & "').value)+'"
                Url = Url & "&qscarti" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQScarti" & Rilevazione.ChiaveOrdine & "_" & Rilevazione.ChiaveProgramma & "').value)+'"

                ContaRiferimenti = ContaRiferimenti + 1
            End If

            ' This selects the open programs, other than the reading's own (the first row), of orders
            ' for the same product and line. A program needs quantity left and a state other than 'F'. Its order must pass the same test
            ' unless it is the reading's own order, which is kept even when full or closed. The
            ' ORDER BY decides which programs get quantity first.
            Dim SQL As String = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            SQL = SQL & "dt_ordprz_prog.CHIAVE as CHIAVEPROGRAMMA,dt_ordprz_prog.DATAINIZIO,dt_ordprz_prog.QUANTITA as QUANTITAPROGRAMMA,dt_ordprz_prog.IMPIANTO,dt_ordprz_prog.STATOPROGRAMMA,"
            If SommaQProdottaSuSelezionata Then
                SQL = SQL & "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE,"
                SQL = SQL & "(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) as QUANTITAPRODOTTAPROGRAMMA"
            Else
                SQL = SQL & "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE,"
                SQL = SQL & "dt_ordprz_prog.QUANTITAPRODOTTA as QUANTITAPRODOTTAPROGRAMMA"
            End If
            ' The inner join admits only orders that have program rows; orders are listed once per
            ' qualifying program.
            SQL = SQL & " FROM dt_ordprz inner join dt_ordprz_prog ON dt_ordprz_prog.CHIAVEORDINE=dt_ordprz.CHIAVE"
            ' ODBC binds ? markers by position, so the AddWithValue calls below must stay in the
            ' order product, line, program; their names play no part in binding.
            SQL = SQL & " WHERE  dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            SQL = SQL & " AND dt_ordprz_prog.CHIAVE<>?"

            If SommaQProdottaSuSelezionata Then ' SELEZIONARE ANCHE GLI ORDINI CHE SONO IN RIENTRO SCARTI PER IL QUALE POSSO SCEGLIERE LA RIDUZIONE DELLE PRODOTTE NEL CALCOLO DELLE ORE SCARTATE DEL RIENTRO SCARTI GENERATO
                SQL = SQL & " AND (dt_ordprz_prog.QUANTITA>(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) AND dt_ordprz_prog.STATOPROGRAMMA<>'F')"
                SQL = SQL & " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & Rilevazione.ChiaveOrdine & ")"
            Else
                SQL = SQL & " AND (dt_ordprz_prog.QUANTITA>dt_ordprz_prog.QUANTITAPRODOTTA AND dt_ordprz_prog.STATOPROGRAMMA<>'F')"
                SQL = SQL & " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & Rilevazione.ChiaveOrdine & ")"
            End If
            ' Ties on start date fall back to the earlier requested delivery date.
            SQL = SQL & " ORDER BY dt_ordprz_prog.DATAINIZIO,dt_ordprz.DATACONSEGNARICHIESTA"
            Dim CMD As New OdbcDataAdapter(SQL, CN)
            CMD.SelectCommand.Parameters.AddWithValue("CODICEPRODOTTO", Rilevazione.CodiceProdotto & "")
            CMD.SelectCommand.Parameters.AddWithValue("LINEAPRODUZIONE", Rilevazione.LineaProduzione & "")
            CMD.SelectCommand.Parameters.AddWithValue("CHIAVEPROGRAMMA", Rilevazione.ChiaveProgramma)
            Dim dtOrdiniProgrammaOTerzista As New DataTable
            Dim dtrOrdiniProgrammaOTerzista As IDataReader

            ' Fill loads every row into memory before reading. The in-memory reader therefore
            ' holds nothing on the connection, and the second query can run on it afterwards.
            CMD.Fill(dtOrdiniProgrammaOTerzista)
            dtrOrdiniProgrammaOTerzista = dtOrdiniProgrammaOTerzista.CreateDataReader

            While dtrOrdiniProgrammaOTerzista.Read
                TabellaRiga = New WebControls.TableRow
                TabellaCella = New WebControls.TableCell

                ' State codes are trimmed and upper-cased before matching, so ' i' and 'I' both
                ' show the loading icon.
                Select Case (dtrOrdiniProgrammaOTerzista("STATOPROGRAMMA") & "").Trim.ToUpper
                    Case "I"
                        Dim BottoneLoading As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneLoading.Attributes.Add("class", "ButtonLoading")
                        TabellaCella.Controls.Add(BottoneLoading)
                    Case "P"
                        Dim BottonePause As New HtmlControls.HtmlGenericControl("DIV")
                        BottonePause.Attributes.Add("class", "ButtonPause")
                        TabellaCella.Controls.Add(BottonePause)
                    Case "V"
                        Dim BottoneStop As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneStop.Attributes.Add("class", "ButtonLoadingRed")
                        TabellaCella.Controls.Add(BottoneStop)
                    Case "W"
                        Dim BottoneSospeso As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneSospeso.Attributes.Add("class", "ButtonLoadingOrange")
                        TabellaCella.Controls.Add(BottoneSospeso)
                    Case "F"
                        Dim BottoneTick As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneTick.Attributes.Add("class", "ButtonTick")
                        TabellaCella.Controls.Add(BottoneTick)
                End Select

                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                ' Same eight-digit rule as the first row: one malformed delivery date in any
                ' selected row aborts the whole window.
                TabellaCella.Text = " N° " & (dtrOrdiniProgrammaOTerzista("NUMEROORDINE") & "").Trim & " Dt. consegna " & DateTime.ParseExact(CStr((dtrOrdiniProgrammaOTerzista("DATACONSEGNARICHIESTA") & "").Trim), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(100)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                If Utility.IsDate(CStr(dtrOrdiniProgrammaOTerzista("DATAINIZIO") & "")) Then
                    TabellaCella.Text = DateTime.ParseExact(CStr(dtrOrdiniProgrammaOTerzista("DATAINIZIO")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' Program quantity and its produced quantity. The produced figure is already net
                ' of defects when the flag is set, because the query subtracted them.
                TabellaCella.Text = Decimal.Parse(dtrOrdiniProgrammaOTerzista("QUANTITAPROGRAMMA")).ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                TabellaCella.Text = Decimal.Parse(dtrOrdiniProgrammaOTerzista("QUANTITAPRODOTTAPROGRAMMA")).ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                Dim TextQProdotta As New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextQProdotta.ID = "TextQProdotta" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA")
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                Dim QProdotta As Decimal = 0
                ' Greedy fill: the row gets the smaller of what is left and the program's open
                ' quantity, which the query keeps positive. With 100 left and a program of 500
                ' with 450 produced, it gets 50 and 50 remain; once nothing is left, every further
                ' row gets 0. The flag is already applied in QUANTITAPRODOTTAPROGRAMMA, so both
                ' branches use the same rule.
                If QuantitaRimanente > 0 Then
                    If SommaQProdottaSuSelezionata Then
                        If QuantitaRimanente > (dtrOrdiniProgrammaOTerzista("QUANTITAPROGRAMMA") - dtrOrdiniProgrammaOTerzista("QUANTITAPRODOTTAPROGRAMMA")) Then
                            QProdotta = CDec(dtrOrdiniProgrammaOTerzista("QUANTITAPROGRAMMA") - dtrOrdiniProgrammaOTerzista("QUANTITAPRODOTTAPROGRAMMA"))
                        Else
                            QProdotta = QuantitaRimanente
                        End If
                    Else
                        If QuantitaRimanente > (dtrOrdiniProgrammaOTerzista("QUANTITAPROGRAMMA") - dtrOrdiniProgrammaOTerzista("QUANTITAPRODOTTAPROGRAMMA")) Then
                            QProdotta = CDec(dtrOrdiniProgrammaOTerzista("QUANTITAPROGRAMMA") - dtrOrdiniProgrammaOTerzista("QUANTITAPRODOTTAPROGRAMMA"))
                        Else
                            QProdotta = QuantitaRimanente
                        End If
                    End If
                End If
                ' decremento quantita totale rimanente
                QuantitaRimanente = QuantitaRimanente - QProdotta

                ' Same defect rule as the first row, drawn from the same defects left. Rounding
                ' each row on its own can leave defects unassigned: a reading of 50 with 5 defects
                ' split 25 and 25 proposes 2 and 2, leaving 1.
                Dim QScarto As Decimal = 0
                If QuantitaScartiRimanente > Math.Round(QProdotta * RapportoScarti, 0) Then
                    QScarto = Math.Round(QProdotta * RapportoScarti, 0)
                Else
                    QScarto = QuantitaScartiRimanente
                End If
                If QScarto < 0 Then QScarto = 0
                QuantitaScartiRimanente = QuantitaScartiRimanente - QScarto

                TextQProdotta.Text = Math.Round(QProdotta, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                TextQProdotta = New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextQProdotta.ID = "TextQScarti" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA")
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                TextQProdotta.Text = Math.Round(QScarto, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaColonne.Rows.Add(TabellaRiga)

                Url = Url & "&qprodotta" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA") & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQProdotta" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA") & "').value)+'"
                Url = Url & "&qscarti" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA") & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQScarti" & dtrOrdiniProgrammaOTerzista("CHIAVEORDINE") & "_" & dtrOrdiniProgrammaOTerzista("CHIAVEPROGRAMMA") & "').value)+'"
                ContaRiferimenti = ContaRiferimenti + 1
            End While

            ' Closing the reader only ends the in-memory read; the connection stays open for the
            ' second query.
            dtrOrdiniProgrammaOTerzista.Close()

            ' Second source: orders whose quantity is not fully covered by programs. Each row is
            ' shaped like a program row, with 0 in place of the program key, start date and
            ' program quantities, so the same cell code and an order_0 key serve it.
            SQL = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            If SommaQProdottaSuSelezionata Then
                SQL = SQL & "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE,"
            Else
                SQL = SQL & "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE,"
            End If
            ' The reading's work center is written into the SQL as a literal, with single quotes
            ' doubled.
            SQL = SQL & "0 as CHIAVEPROGRAMMA,0 AS DATAINIZIO,0 as QUANTITAPROGRAMMA,0 as QUANTITAPRODOTTAPROGRAMMA,'" & (Rilevazione.CentroDiLavoro & "").Replace("'", "''") & "' AS IMPIANTO"
            SQL = SQL & " FROM dt_ordprz"
            SQL = SQL & " WHERE dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            If SommaQProdottaSuSelezionata Then
                ' An order qualifies when its quantity exceeds both its produced quantity (net of
                ' defects when the flag is set) and its programmed quantity, and its state is not
                ' F.
                SQL = SQL & " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')"
            Else
                SQL = SQL & " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')"
            End If
            ' This alternative admits the reading's own order whenever it has unprogrammed
            ' quantity and is not F, however much it has already produced. The outer parentheses
            ' keep the OR inside the product and line filter.
            SQL = SQL & " OR (dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F' AND dt_ordprz.CHIAVE=" & Rilevazione.ChiaveOrdine & "))"
            ' These orders are served after all program rows, earliest requested delivery first.
            SQL = SQL & " ORDER BY dt_ordprz.DATACONSEGNARICHIESTA"
            ' Only two ? markers here, bound in the order product, line.
            CMD = New OdbcDataAdapter(SQL, CN)
            CMD.SelectCommand.Parameters.AddWithValue("CODICEPRODOTTO", Rilevazione.CodiceProdotto & "")
            CMD.SelectCommand.Parameters.AddWithValue("LINEAPRODUZIONE", Rilevazione.LineaProduzione & "")

            Dim DtOrdiniDaProgramma As New DataTable
            Dim DtrOrdiniDaProgramma As IDataReader

            CMD.Fill(DtOrdiniDaProgramma)
            DtrOrdiniDaProgramma = DtOrdiniDaProgramma.CreateDataReader

            While DtrOrdiniDaProgramma.Read
                TabellaRiga = New WebControls.TableRow
                TabellaCella = New WebControls.TableCell

                Select Case (DtrOrdiniDaProgramma("STATOORDINE") & "").Trim.ToUpper
                    Case "I"
                        Dim BottoneLoading As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneLoading.Attributes.Add("class", "ButtonLoading")
                        TabellaCella.Controls.Add(BottoneLoading)
                    Case "P"
                        Dim BottonePause As New HtmlControls.HtmlGenericControl("DIV")
                        BottonePause.Attributes.Add("class", "ButtonPause")
                        TabellaCella.Controls.Add(BottonePause)
                    Case "V"
                        Dim BottoneStop As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneStop.Attributes.Add("class", "ButtonLoadingRed")
                        TabellaCella.Controls.Add(BottoneStop)
                    Case "W"
                        Dim BottoneSospeso As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneSospeso.Attributes.Add("class", "ButtonLoadingOrange")
                        TabellaCella.Controls.Add(BottoneSospeso)
                    Case "F"
                        Dim BottoneTick As New HtmlControls.HtmlGenericControl("DIV")
                        BottoneTick.Attributes.Add("class", "ButtonTick")
                        TabellaCella.Controls.Add(BottoneTick)
                End Select

                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Text = " N° " & (DtrOrdiniDaProgramma("NUMEROORDINE") & "").Trim & " Dt. consegna " & DateTime.ParseExact(CStr((DtrOrdiniDaProgramma("DATACONSEGNARICHIESTA") & "").Trim), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(100)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                ' DATAINIZIO is the constant 0 for these rows, so the start cell depends on
                ' whether Utility.IsDate accepts the text 0.
                If Utility.IsDate(CStr(DtrOrdiniDaProgramma("DATAINIZIO") & "")) Then
                    TabellaCella.Text = DateTime.ParseExact(CStr(DtrOrdiniDaProgramma("DATAINIZIO")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' These rows show order figures instead of program figures.
                TabellaCella.Text = Decimal.Parse(DtrOrdiniDaProgramma("QUANTITAORDINE")).ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' For the reading's own order, the produced cell subtracts the reading's full
                ' quantity, as the first row did for its program.
                If Rilevazione.ChiaveOrdine = DtrOrdiniDaProgramma("CHIAVEORDINE") Then
                    TabellaCella.Text = Decimal.Parse(DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE") - QuantitaTotaleOrdine).ToString("N0")
                Else
                    TabellaCella.Text = Decimal.Parse(DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE")).ToString("N0")
                End If
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                Dim TextQProdotta As New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextQProdotta.ID = "TextQProdotta" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA")
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                Dim QProdotta As Decimal = 0
                If QuantitaRimanente > 0 Then
                    ' For the reading's own order, the open quantity is QUANTITAORDINE -
                    ' (QUANTITAPRODOTTAORDINE - left), with the current leftover added back. The
                    ' test left > Q - P + left reduces to P > Q. The row therefore takes
                    ' everything left unless produced already exceeds the order quantity; then it
                    ' takes left minus that excess, e.g. order 1000, produced 1030 and 50 left
                    ' give 20.
                    If Rilevazione.ChiaveOrdine = DtrOrdiniDaProgramma("CHIAVEORDINE") Then
                        If QuantitaRimanente > (DtrOrdiniDaProgramma("QUANTITAORDINE") - (DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE") - QuantitaRimanente)) Then
                            QProdotta = CDec(DtrOrdiniDaProgramma("QUANTITAORDINE") - (DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE") - QuantitaRimanente))
                        Else
                            QProdotta = QuantitaRimanente
                        End If
                    Else
                        ' Any other order takes the smaller of what is left and its quantity minus
                        ' produced, which the query keeps positive for such orders.
                        If QuantitaRimanente > (DtrOrdiniDaProgramma("QUANTITAORDINE") - DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE")) Then
                            QProdotta = CDec(DtrOrdiniDaProgramma("QUANTITAORDINE") - DtrOrdiniDaProgramma("QUANTITAPRODOTTAORDINE"))
                        Else
                            QProdotta = QuantitaRimanente
                        End If
                    End If
                End If
                ' decremento quantita totale rimanente
                QuantitaRimanente = QuantitaRimanente - QProdotta
                TextQProdotta.Text = Math.Round(QProdotta, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaCella = New WebControls.TableCell
                TabellaCella.Width = WebControls.Unit.Pixel(90)
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Center
                TextQProdotta = New WebControls.TextBox
                TextQProdotta.CssClass = "InputRedRight"
                TextQProdotta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextQProdotta.ID = "TextQScarti" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA")
                TextQProdotta.Width = WebControls.Unit.Percentage(80)
                ' Same capped, rounded defect rule as the earlier rows, drawn from the same
                ' defects left.
                Dim QuantitaScarti As Decimal = 0
                If QuantitaScartiRimanente > Math.Round(QProdotta * RapportoScarti, 0) Then
                    QuantitaScarti = Math.Round(QProdotta * RapportoScarti, 0)
                Else
                    QuantitaScarti = QuantitaScartiRimanente
                End If
                If QuantitaScarti < 0 Then QuantitaScarti = 0
                QuantitaScartiRimanente = QuantitaScartiRimanente - QuantitaScarti
                TextQProdotta.Text = Math.Round(QuantitaScarti, 0)
                TabellaCella.Controls.Add(TextQProdotta)
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaColonne.Rows.Add(TabellaRiga)

                Url = Url & "&qprodotta" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA") & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQProdotta" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA") & "').value)+'"
                Url = Url & "&qscarti" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA") & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQScarti" & DtrOrdiniDaProgramma("CHIAVEORDINE") & "_" & DtrOrdiniDaProgramma("CHIAVEPROGRAMMA") & "').value)+'"
                ContaRiferimenti = ContaRiferimenti + 1

            End While
            DtrOrdiniDaProgramma.Close()

            ' A positive leftover means the listed programs and orders could not absorb the whole
            ' reading. It is only displayed and is not assigned to any box.
            If QuantitaRimanente > 0 Then
                TabellaRiga = New WebControls.TableRow
                TabellaCella = New WebControls.TableCell
                TabellaCella.ColumnSpan = 12
                TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
                TabellaCella.Text += "Q. rimanente " & QuantitaRimanente.ToString("N0")
                TabellaRiga.Cells.Add(TabellaCella)
                TabellaColonne.Rows.Add(TabellaRiga)
            End If
            TabellaRiga = New WebControls.TableRow
            TabellaCella = New WebControls.TableCell
            TabellaCella.ColumnSpan = 12
            TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
            TabellaCella.Text += "&nbsp;"
            TabellaRiga.Cells.Add(TabellaCella)
            TabellaColonne.Rows.Add(TabellaRiga)

            TabellaRiga = New WebControls.TableRow
            TabellaCella = New WebControls.TableCell
            TabellaCella.ColumnSpan = 12
            TabellaCella.HorizontalAlign = WebControls.HorizontalAlign.Right
            ' A plain HTML input with no server click handler: confirming happens only through the
            ' AJAX request built in its onclick.
            Dim Conferma As New HtmlControls.HtmlInputButton

            Conferma.ID = "ButtonConferma"
            Conferma.Attributes.Add("class", "ButtonBlue")
            ' Calls DeActivateActionKeyList and DeActivateFunctionKeyList with this window's ids,
            ' then AjaxExecute with the accumulated Url plus confermato=true as a POST. The target
            ' container comes from the container2 request value, JavaScript-string-encoded because
            ' it sits inside a quoted literal.
            Conferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowdistribuisciquantitaprod');DeActivateFunctionKeyList('toolwindowdistribuisciquantitaprod');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowdistribuisciquantitaprod');")
            ' Uses the localized label when the Language dictionary has a conferma entry,
            ' otherwise the key text itself.
            If Language.ContainsKey("conferma") Then
                Conferma.Value = Language("conferma")
            Else
                Conferma.Value = "conferma"
            End If

            TabellaCella.Controls.Add(Conferma)
            TabellaRiga.Cells.Add(TabellaCella)
            TabellaColonne.Rows.Add(TabellaRiga)

            ' The table reaches the window only here, after every row and the button are built, so
            ' any earlier exception leaves it out.
            Window.Controls.Add(TabellaColonne)
            CN.Close()
        Catch ex As Exception

            ' Errors are logged with the current user and not rethrown; the window keeps only what
            ' was added to it before the failure.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the Close inside the Try; after a
            ' normal run it is already closed.
            If CN.State <> ConnectionState.Closed Then
                CN.Close()
            End If
        End Try
    End Sub
#End Region

#End Region

End Class
