' Builds part of a user control for releasing a production order: one routine draws the header of
' the release window, and the other checks the posted release form before anything is saved. The
' header routine reads the order, the phase, the localised texts in Language and the switches in
' ListaParametri, and adds a two-row table to the given window. The check routine opens its own
' ODBC connection and reads the phase and its existing programme rows. It then checks the request
' fields for those rows and for the new plant rows, then the quantity or plant-load rules, and
' returns an empty string or the key of the first failed check.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Number format passed to Decimal.Parse for the quantities of existing programme rows, after
    ''' commas in them have been turned into dots.
    ''' </summary>
    Dim FormatoDecimali As System.Globalization.NumberFormatInfo

#Region "Rilascia Ordine"

    ''' <summary>
    ''' The first row holds an icon cell and a quantity/phase cell, each spanning both rows, with
    ''' the explanation text between them. The second row holds only the calendar link, so with
    ''' MODALITAELCO on it is an empty cell.
    ''' </summary>
    Private Sub GeneraWindowRilasciaOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
        Try
            Dim tabHeader As New Table
            tabHeader.CssClass = "WhiteTable"
            tabHeader.Width = Unit.Percentage(100)
            tabHeader.CellPadding = 3
            tabHeader.CellSpacing = 3
            Dim HeaderRow As New TableRow
            Dim HeaderCell As New TableCell
            HeaderCell.Width = Unit.Pixel(80)
            HeaderCell.HorizontalAlign = HorizontalAlign.Center
            HeaderCell.RowSpan = 2
            Dim IconaDiv As New HtmlGenericControl("DIV")
            IconaDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            HeaderCell.Controls.Add(IconaDiv)
            HeaderRow.Cells.Add(HeaderCell)

            HeaderCell = New TableCell
            HeaderCell.CssClass = "BlueCell"
            ' Each localised text falls back to its own key when Language has no entry, so a
            ' missing translation shows the raw key instead of failing.
            If Language.ContainsKey("spiegazionerilasciaordine") Then
                HeaderCell.Text = Language.Item("spiegazionerilasciaordine")
            Else
                HeaderCell.Text = "spiegazionerilasciaordine"
            End If
            HeaderRow.Cells.Add(HeaderCell)

            HeaderCell = New TableCell
            HeaderCell.Width = Unit.Pixel(300)
            HeaderCell.RowSpan = 2
            HeaderCell.CssClass = "BlueCell"
            HeaderCell.Text = " Ord. <font color=#000>" & Ordine.NumeroOrdine & "</font> "
            If Language.ContainsKey("qta") Then
                HeaderCell.Text &= Language.Item("qta")
            Else
                HeaderCell.Text &= "qta"
            End If
            HeaderCell.Text &= " <font color=#000>" & Ordine.Quantita.ToString("N0") & "</font>"

            HeaderCell.Text &= "<br />"
            If Language.ContainsKey("fase") Then
                HeaderCell.Text &= Language.Item("fase")
            Else
                HeaderCell.Text &= "fase"
            End If
            ' The phase description is looked up through Utility.GetCodeValue, passing the phase
            ' code and the CODICE and DESCRIZIONE column names of an_prz_fasi.
            HeaderCell.Text &= ": <font color=#000>" & Utility.GetCodeValue(DBData, "an_prz_fasi", FaseProd.CodiceFase, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "</font>"
            HeaderCell.Text &= "<br />"
            If Language.ContainsKey("qprogrammata") Then
                HeaderCell.Text &= Language.Item("qprogrammata")
            Else
                HeaderCell.Text &= "qprogrammata"
            End If
            HeaderCell.Text &= ": <font color=#000>" & FaseProd.QuantitaProgrammata.ToString("N0") & "</font>"

            HeaderRow.Cells.Add(HeaderCell)
            tabHeader.Rows.Add(HeaderRow)

            HeaderRow = New TableRow
            HeaderCell = New TableCell

            ' The calendar link appears only when MODALITAELCO is absent or false; a value that
            ' Boolean.Parse cannot read throws and is logged by the Catch below.
            If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Not Boolean.Parse(ListaParametri.Item("MODALITAELCO")) Then
                Dim ParamGestCal As String = "app=GestioneCalendario"
                ParamGestCal &= "&page=1"
                ' The planned start is expected to print as eight digits in yyyyMMdd form: the
                ' first four characters become anno, the next two mese and the last two giorno. A
                ' shorter string makes Substring throw.
                Dim dataGestCal As String = FaseProd.DataInizioPrevista.ToString()
                ParamGestCal &= "&anno=" & dataGestCal.Substring(0, 4)
                ParamGestCal &= "&mese=" & dataGestCal.Substring(4, 2)
                ParamGestCal &= "&giorno=" & dataGestCal.Substring(6, 2)
                ParamGestCal &= "&impianto=" & FaseProd.CentroDiLavoroPrevisto
                Dim calLabel As New Label
                calLabel.CssClass = "BlueCell"
                If Language.ContainsKey("controllacalendarioprimadirilasciare") Then
                    calLabel.Text = Language.Item("controllacalendarioprimadirilasciare")
                Else
                    calLabel.Text = "controllacalendarioprimadirilasciare"
                End If
                ' The label and the button get the same script, so clicking either opens the
                ' calendar page in view mode for the phase's planned plant and day.
                calLabel.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & ParamGestCal & "&modalitascheda=visualizza", ""))
                HeaderCell.Controls.Add(calLabel)
                Dim CalBtn As New HtmlInputButton
                CalBtn.Attributes.Add("class", "ButtonCalendar")
                CalBtn.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & ParamGestCal & "&modalitascheda=visualizza", ""))
                HeaderCell.Controls.Add(CalBtn)
            End If
            HeaderRow.Cells.Add(HeaderCell)
            tabHeader.Rows.Add(HeaderRow)

            Window.Controls.Add(tabHeader)
        Catch ex As Exception
            ' Any error is logged and swallowed, so the window may be left without a header
            ' instead of failing the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when every check passes, otherwise an at_ or er_ key for the caller
    ''' to show. Checks run in order and the first failure returns at once.
    ''' </summary>
    Private Function ControllaDatiRilasciaOrdine() As String
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            FaseProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, Request("chiavefase"))
            ' A key of zero or less means the phase was not found. The exception thrown here is
            ' caught below, so the caller gets er_ControllaDatiRilasciaOrdine, not this text.
            If FaseProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If
            Dim QtaSumProgProduzionePrec As Decimal = 0
            Dim ColPr As Collections.ArrayList
            ColPr = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBData, Request("chiavefase"))
            ' Fields for existing programme rows carry the programme's key as suffix, for example
            ' quantitaprog plus the key, while new rows use the counter c below.
            For Each ProgProd As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ColPr
                'CONTROLLO CHE IL LOCK DL IMPIANTO NON SIA FISSATO DA UN ALTRO UTENTE NEL FRATTEMPO
                If FunzioniOrdiniProduzione.RecuperaLockImpiantoProduzione(DBData, ProgProd.Impianto).isLock Then
                    Return "er_impiantoBloccato"
                End If
                ' Appending an empty string turns a missing field (Nothing) into an empty string
                ' before it is tested.
                If Not Utility.IsDate(Request("datainizioprodprog" & ProgProd.Chiave) & "") Then
                    Return "at_datainizioprod"
                End If
                ' Unless single-day programming is on, an end date is required, and the two dates
                ' are compared as yyyyMMdd integers, so a start later than the end is rejected.
                If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri.Item("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                    If Not Utility.IsDate(Request("datafineprodprog" & ProgProd.Chiave) & "") Then
                        Return "at_datafineprodprog"
                    End If
                    If Integer.Parse(Request("datainizioprodprog" & ProgProd.Chiave)) > Integer.Parse(Request("datafineprodprog" & ProgProd.Chiave)) Then
                        Return "at_datafineprod"
                    End If
                End If
                Dim QtaProgProdProg As Decimal = 0
                If (Request("quantitaprog" & ProgProd.Chiave) & "").Trim = "" Then
                    Return "at_quantitanonvalida"
                Else
                    ' A comma decimal separator is accepted by rewriting it as a dot: "12,5"
                    ' becomes "12.5" before parsing.
                    QtaProgProdProg = Decimal.Parse(Request("quantitaprog" & ProgProd.Chiave).Replace(",", "."), FormatoDecimali)
                End If

                ' The running total starts with the quantities of existing programme rows and
                ' later gets the new rows added, for the MODALITAELCO check.
                QtaSumProgProduzionePrec += QtaProgProdProg

                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri.Item("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
                    If (Request("oreinizioprodprog" & ProgProd.Chiave) & "").Trim = "" Then
                        Return "at_oreinizio_vuote"
                    End If
                    If (Request("minutiinizioprodprog" & ProgProd.Chiave) & "").Trim = "" Then
                        Return "at_minutiinizio_vuote"
                    End If
                    ' Hours and minutes are left-padded to two digits and glued after the date, so
                    ' an hour "8" and a minute "5" add "0805" to the string parsed as
                    ' yyyyMMddHHmm.
                    Dim Data1 As Date = Date.ParseExact((Request("datainizioprodprog" & ProgProd.Chiave) & (Request("oreinizioprodprog" & ProgProd.Chiave) & "").PadLeft(2, "0"c) & (Request("minutiinizioprodprog" & ProgProd.Chiave) & "").PadLeft(2, "0"c)).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo())
                    ' In single-day mode the end equals the start, so the order check below always
                    ' passes.
                    Dim Data2 As Date = Data1
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri.Item("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        If (Request("orefineprodprog" & ProgProd.Chiave) & "").Trim = "" Then
                            Return "at_orefine_vuote"
                        End If
                        If (Request("minutifineprodprog" & ProgProd.Chiave) & "").Trim = "" Then
                            Return "at_minutifine_vuote"
                        End If
                        Data2 = Date.ParseExact((Request("datafineprodprog" & ProgProd.Chiave) & (Request("orefineprodprog" & ProgProd.Chiave) & "").PadLeft(2, "0"c) & (Request("minutifineprodprog" & ProgProd.Chiave) & "").PadLeft(2, "0"c)).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo())
                    End If
                    If Data1 > Data2 Then
                        Return "at_date_nonvalide"
                    End If
                End If
            Next
            ' numeroimpianti gives how many new plant rows were posted, numbered from 1; without
            ' it one row is assumed.
            Dim Len As Integer = 1
            If (Request("numeroimpianti") & "").Trim <> "" Then Len = Integer.Parse(Request("numeroimpianti") & "")
            For c As Integer = 1 To Len
                If (Request("impianto" & c) & "").Trim = "" Then
                    Return "at_vuotoimpianto"
                End If
                'CONTROLLO CHE IL LOCK DL IMPIANTO NON SIA FISSATO DA UN ALTRO UTENTE NEL FRATTEMPO
                If FunzioniOrdiniProduzione.RecuperaLockImpiantoProduzione(DBData, Request("impianto" & c) & "").isLock Then
                    Return "er_impiantoBloccato"
                End If
                If (Request("turno" & c) & "").Trim = "" Then
                    Return "at_vuototurno"
                End If

                ' OrElse stops an empty field from reaching Decimal.Parse; zero or negative
                ' quantities are rejected. Unlike the programme rows, this parse uses no explicit
                ' format.
                If (Request("quantita" & c) & "").Trim = "" OrElse Decimal.Parse(Request("quantita" & c) & "") <= 0 Then
                    Return "at_quantitanonvalida"
                End If

                Dim numpers As Decimal = 0
                ' Any number is accepted for the number of people, zero included; only text that
                ' does not parse is rejected.
                If Not Decimal.TryParse((Request("numpersone" & c) & "").Trim, numpers) Then
                    Return "at_vuotonumpersone"
                End If

                If Not Utility.IsDate(Request("datainizioprod" & c) & "") Then
                    Return "at_datainizioprod"
                End If
                ' New rows may not start before today. Both sides are compared as yyyyMMdd
                ' integers. Existing programme rows are not checked this way.
                If Integer.Parse(Request("datainizioprod" & c)) < Integer.Parse(Date.Now.ToString("yyyyMMdd")) Then
                    Return "at_datainizioprod"
                End If
                If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri.Item("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                    If Not Utility.IsDate(Request("datafineprod" & c) & "") Then
                        Return "at_datafineprod"
                    End If
                    If Integer.Parse(Request("datainizioprod" & c)) > Integer.Parse(Request("datafineprod" & c)) Then
                        Return "at_datafineprod"
                    End If
                End If
                QtaSumProgProduzionePrec += Decimal.Parse(Request("quantita" & c))
                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri.Item("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
                    ' New rows have hour and minute fields of their own (oreinizioprod1, ...), apart
                    ' from the programme rows' ones, which end with the programme's key.
                    If (Request("oreinizioprod" & c) & "").Trim = "" Then
                        Return "at_oreinizio_vuote"
                    End If
                    If (Request("minutiinizioprod" & c) & "").Trim = "" Then
                        Return "at_minutiinizio_vuote"
                    End If
                    Dim Data1 As Date = Date.ParseExact((Request("datainizioprod" & c) & (Request("oreinizioprod" & c) & "").PadLeft(2, "0"c) & (Request("minutiinizioprod" & c) & "").PadLeft(2, "0"c)).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo())
                    Dim Data2 As Date = Data1
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri.Item("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        If (Request("orefineprod" & c) & "").Trim = "" Then
                            Return "at_orefine_vuote"
                        End If
                        If (Request("minutifineprod" & c) & "").Trim = "" Then
                            Return "at_minutifine_vuote"
                        End If
                        Data2 = Date.ParseExact((Request("datafineprod" & c) & (Request("orefineprod" & c) & "").PadLeft(2, "0"c) & (Request("minutifineprod" & c) & "").PadLeft(2, "0"c)).Trim, "yyyyMMddHHmm", New System.Globalization.DateTimeFormatInfo())
                    End If
                    If Data1 > Data2 Then
                        Return "at_date_nonvalide"
                    End If
                End If

            Next
            ' With MODALITAELCO on, the total minus the phase's scrap may not exceed the phase
            ' quantity. With quantity 1000 and scrap 50, a total of 1050 passes (1000) and 1060
            ' fails (1010).
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri.Item("MODALITAELCO")) Then
                If QtaSumProgProduzionePrec - FaseProduzione.QuantitaScarti > FaseProduzione.Quantita Then
                    Return "at_quantitaprodmaggioreaqord"
                End If
            End If
            If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Not Boolean.Parse(ListaParametri.Item("MODALITAELCO")) Then
                ' The plant-load checks run only when MODALITAELCO is off and confermato2 is not
                ' exactly "true".
                If (Request("confermato2") & "").Trim <> "true" Then
                    For Each Progr As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ColPr
                        ' Selects the plant's working days (type 'L' with working hours above
                        ' zero) between the programme's start and end. The plant is bound as a
                        ' parameter, and the dates are inserted as yyyyMMdd numbers.
                        Dim Qry As String = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA>=" & Progr.DataInizio.ToString("yyyyMMdd")
                        Qry &= " AND DATA<=" & Progr.DataFine.ToString("yyyyMMdd") & " ORDER BY DATA"
                        Dim DBcmd As New System.Data.Odbc.OdbcCommand(Qry, DBData)
                        DBcmd.Parameters.AddWithValue("@IMPIANTO", Progr.Impianto)
                        Dim DBDataAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
                        Dim DBTable As New System.Data.DataTable
                        DBDataAdapter.Fill(DBTable)
                        Dim DBrows As IEnumerator = DBTable.Rows.GetEnumerator
                        While DBrows.MoveNext
                            Dim ColCaric As Collections.ArrayList
                            ColCaric = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneImpianto(DBData, Progr.Impianto, CInt(DBrows.Current("DATA")))
                            For Each Caricop As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione In ColCaric
                                ' On each working day, a load row is allowed if it is a production
                                ' row of the same order or belongs to this programme. Any other
                                ' load returns at_caricoproduzione. Continue For skips only to the
                                ' next load row.
                                If (Caricop.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.Produzione AndAlso Caricop.ChiaveOrdine = Progr.ChiaveOrdine) OrElse Caricop.ChiaveProgramma = Progr.Chiave Then
                                    Continue For
                                Else
                                    Return "at_caricoproduzione"
                                End If
                            Next
                        End While
                    Next
                    For c As Integer = 1 To Len
                        Dim ImpAppo As String = (Request("impianto" & c) & "").Trim
                        Dim DataInizioAppo As Integer = CInt(Request("datainizioprod" & c))
                        ' When no valid end date was posted (single-day mode), the range shrinks
                        ' to the start day alone.
                        Dim DataFineAppo As Integer = DataInizioAppo
                        If Utility.IsDate(Request("datafineprod" & c) & "") Then
                            DataFineAppo = CInt(Request("datafineprod" & c))
                        End If
                        Dim Qry As String = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA>=" & DataInizioAppo
                        Qry &= " AND DATA<=" & DataFineAppo & " ORDER BY DATA"
                        Dim DBcmd As New System.Data.Odbc.OdbcCommand(Qry, DBData)
                        DBcmd.Parameters.AddWithValue("@IMPIANTO", ImpAppo)
                        Dim DBDataAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
                        Dim DBTable As New System.Data.DataTable
                        DBDataAdapter.Fill(DBTable)
                        Dim DBrows As IEnumerator = DBTable.Rows.GetEnumerator
                        While DBrows.MoveNext
                            Dim ColCaric As Collections.ArrayList
                            ColCaric = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneImpianto(DBData, ImpAppo, CInt(DBrows.Current("DATA")))
                            For Each Caricop As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione In ColCaric
                                ' For new rows, a load counts as allowed only when it has both the
                                ' same order and the same phase; loads of other phases of the same
                                ' order block the release.
                                If Caricop.ChiaveOrdine = FaseProduzione.ChiaveOrdine AndAlso Caricop.ChiaveFase = FaseProduzione.Chiave Then
                                    Continue For
                                Else
                                    Return "at_caricoproduzione"
                                End If
                            Next
                        End While
                    Next
                End If
            End If
            ' Every Return inside the Try still passes through Finally, which closes the
            ' connection if it is still open.
            DBData.Close()
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including form values that fail to parse as numbers or dates, is
            ' logged and reported with this single key.
            Return "er_ControllaDatiRilasciaOrdine"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region


End Class
