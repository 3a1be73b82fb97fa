' Renders the popup window in which the user sets the type and working hours of one production day
' for a plant. GeneraWindowImpostaGiornataProduzione creates the window and its keyboard bindings,
' and the _Tabella method fills the window with a header and a form. The form is prefilled from
' request values, then from a day already saved in the production calendar, then from the holiday
' list, and last from the plant's weekday parameters for the year. The confirm button sends the
' form back through an AJAX call with confermato=true. That call reads field values on the client
' by control ID, so the IDs set here and the script built in the URL must stay in step.
Imports PWKernel.FunzioniCalendario

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Apre finestra impostazione giornata produzione
    ''' </summary>
    Private Sub GeneraWindowImpostaGiornataProduzione()
        ' The window is filled before it is added to Controls, and the keyboard managers and DIVs
        ' are added after it. Any exception is logged and not rethrown, so the page can keep a
        ' partly built window.
        Try
            ' Request("container2") names the element that hosts the window. The confirm button
            ' passes the same value to AjaxExecute as the target of its call.
            Dim Window As New WebWindow.WebWindow(Login, "windowimpostagiornataproduzione", True, Request("container2"))
            ' Every label in this control follows this pattern: the translated text when the key
            ' exists, otherwise the key itself is shown as the text.
            If Language.ContainsKey("impostagiornataproduzione") = True Then
                Window.Title = Language("impostagiornataproduzione")
            Else
                Window.Title = "impostagiornataproduzione"
            End If
            Window.Width = 700
            Window.Height = 200
            GeneraWindowImpostaGiornataProduzione_Tabella(Window)
            Controls.Add(Window)

            Dim KeyboardActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client ID of the confirm button created in the table method.
            ' That button's ID ("ButtonConferma") must stay equal to the suffix used here.
            KeyboardActionList.EnterKey = ClientID & "_ButtonConferma"
            Dim Keyboard As New ControlliGrafici.KeyboardManager(Login, KeyboardActionList, "windowimpostagiornataproduzione")
            Controls.Add(Keyboard)

            ' A second manager is bound to the tool-window ID and given no function list. The
            ' explicit cast selects the constructor overload that takes a
            ' KeyboardButtonsListFunction.
            Dim Keyboard2 As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowimpostagiornataproduzione")
            Controls.Add(Keyboard2)

            ' The two DIVs are added empty with fixed IDs; nothing in this control fills them.
            Dim Container4 As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Controls.Add(Container4)

            Dim Container5 As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Apre finestra impostazione giornata produzione
    ''' </summary>
    Private Sub GeneraWindowImpostaGiornataProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is declared outside the Try so that the Finally block can check its state
        ' and close it.
        Dim Cnn As New Data.Odbc.OdbcConnection
        Try
            Cnn.ConnectionString = Login.DBAziendaString
            Cnn.Open()

            ' The header is added before any data is read. If a later step throws, the window
            ' still shows the header and explanation.
            GeneraWindowImpostaGiornataProduzione_Tabella_Intestazione(Window)

            'se giornata impostata allora prendo dati di quella giornata

            Dim DataProduzione As DateTime = DateTime.ParseExact(Request("datainizio"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            ' Substring(0, 4) is the year part of the yyyyMMdd value, and calendar parameters are
            ' read per year and plant. `& ""` turns a missing plant into an empty string. A
            ' missing or malformed datainizio makes ParseExact on the line above throw, and the
            ' Catch only logs it.
            Dim ParametriCalendario As PWKernel.FunzioniCalendario.ParametriCalendario = FunzioniCalendario.RecuperaParametriCalendarioAnno(Cnn, Request("datainizio").ToString.Substring(0, 4), Request("impiantoprod") & "")
            ' The holiday list for the same year is searched below only when no saved day exists.
            Dim Festivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(Cnn, Request("datainizio").ToString.Substring(0, 4))

            ' Day type starts at 0, which checks the "lavorativo" radio. If neither the saved day
            ' nor any holiday matches, the day is shown as a working day.
            Dim TipoGiorno As PWKernel.FunzioniCalendario.TipoGiornoCalendario = CType(0, PWKernel.FunzioniCalendario.TipoGiornoCalendario)
            Dim TipoFestivita As New PWKernel.FunzioniCalendario.Festivita

            ' The date is formatted back to yyyyMMdd so the lookup key matches the format of the
            ' incoming parameter.
            Dim Giorno As GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(Cnn, DataProduzione.ToString("yyyyMMdd"), Request("impiantoprod") & "")
            ' A positive key means the day is already saved, and its type takes precedence over
            ' the holiday list. Forcing Tipo to 1 means none of the lock checks below apply,
            ' because they all require Tipo 0. Saved days therefore stay fully editable.
            If Giorno.Chiave > 0 Then
                TipoGiorno = Giorno.TipoGiorno
                TipoFestivita.Tipo = CType(1, PWKernel.FunzioniCalendario.TipoFestivita)
            Else
                ' The first matching holiday wins because each branch leaves the loop on a match.
                For Each Current As PWKernel.FunzioniCalendario.Festivita In Festivita
                    ' Type 0 entries are compared on day and month only, so the same entry matches
                    ' that day in every year. Such a match yields day type 1 with Tipo 0, which is
                    ' the locked combination used throughout the form.
                    If Current.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                        If DataProduzione.Day = Current.Giorno AndAlso DataProduzione.Month = Current.Mese Then
                            TipoGiorno = CType(1, TipoGiornoCalendario)
                            TipoFestivita = Current
                            Exit For
                        End If
                    Else
                        ' Other entries are compared on the full yyyyMMdd string. Only types 1 and
                        ' 2 assign a result. A date match with any other type is skipped and the
                        ' search continues.
                        If Current.Data = DataProduzione.ToString("yyyyMMdd") Then
                            If Current.Tipo = CType(1, PWKernel.FunzioniCalendario.TipoFestivita) Then
                                TipoGiorno = CType(1, TipoGiornoCalendario)
                                TipoFestivita = Current
                                Exit For
                            ElseIf Current.Tipo = CType(2, PWKernel.FunzioniCalendario.TipoFestivita) Then
                                ' Type 2 maps to day type 2, which checks the "ferie" radio below.
                                TipoGiorno = CType(2, TipoGiornoCalendario)
                                TipoFestivita = Current
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            ' Table4 wraps the form table in a single padded cell that spans the full width.
            Dim Table4 As New Web.UI.WebControls.Table
            Table4.CssClass = "PadTable"
            Table4.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim Row4 As New Web.UI.WebControls.TableRow
            Dim Cell4 As New Web.UI.WebControls.TableCell
            Cell4.CssClass = "PadCell"

            Dim Table3 As New Web.UI.WebControls.Table
            Table3.CssClass = "WhiteTable"
            ' The client script in the confirm URL reads the checked radio through this table's
            ' ID, prefixed with ClientID and "_".
            Table3.ID = "TableTipoGiorno"
            Table3.Width = Web.UI.WebControls.Unit.Percentage(100)
            Table3.CellPadding = 1
            Table3.CellSpacing = 0

            Dim Row3 As Web.UI.WebControls.TableRow
            Dim Cell3 As Web.UI.WebControls.TableCell
            Dim Radio3 As Web.UI.HtmlControls.HtmlInputRadioButton
            Dim TextBox As Web.UI.WebControls.TextBox

            ' Row one has 12 cells: radio, label, "ore" label, hours box, start label, start hour,
            ' colon, start minute, end label, end hour, colon, end minute. The later rows span to
            ' the same 12 columns.
            Row3 = New Web.UI.WebControls.TableRow
            Cell3 = New Web.UI.WebControls.TableCell
            Radio3 = New Web.UI.HtmlControls.HtmlInputRadioButton
            ' All three radios share this Name, so the browser lets only one be checked. Their
            ' Value strings are what the confirm call sends as tipogiorno.
            Radio3.Name = "RadioTipoGiorno"
            Radio3.ID = "RadioLavorativo"
            Radio3.Value = "lavorativo"
            ' "lavorativo" is checked for day type 0. It is disabled for a recurring holiday (day
            ' type 1 from a Tipo 0 entry), so the user cannot turn that day into a working day.
            If TipoGiorno = CType(0, TipoGiornoCalendario) Then
                Radio3.Checked = True
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                Radio3.Disabled = True
            End If
            Cell3.Controls.Add(Radio3)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("lavorativo") = True Then
                Cell3.Text = Language("lavorativo")
            Else
                Cell3.Text = "lavorativo"
            End If
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("ore") = True Then
                Cell3.Text = Language("ore")
            Else
                Cell3.Text = "ore"
            End If
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            TextBox = New Web.UI.WebControls.TextBox
            TextBox.Width = Web.UI.WebControls.Unit.Pixel(40)
            TextBox.ID = "TextOreLavorative"
            TextBox.CssClass = "InputWhiteRight"
            ' The keyup handler checks the value on the client with the 'hour' mode. The minute
            ' boxes use 'minute'.
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            ' Each time field uses the same precedence: a non-empty request value, then the saved
            ' day, then the weekday parameter when the day is a working day. Otherwise the box is
            ' left empty, and it is also disabled in the locked case.
            If Request("orelavorative") & "" <> "" Then
                TextBox.Text = Request("orelavorative")
            ElseIf Giorno.Chiave > 0 Then
                TextBox.Text = Giorno.OreLavorative
            ElseIf TipoGiorno = CType(0, TipoGiornoCalendario) Then
                ' The weekday selects the parameter. For example, a Monday reads OreLavorativeLun
                ' and a Sunday reads OreLavorativeDom.
                Select Case DataProduzione.DayOfWeek
                    Case DayOfWeek.Monday
                        TextBox.Text = ParametriCalendario.OreLavorativeLun
                    Case DayOfWeek.Tuesday
                        TextBox.Text = ParametriCalendario.OreLavorativeMar
                    Case DayOfWeek.Wednesday
                        TextBox.Text = ParametriCalendario.OreLavorativeMer
                    Case DayOfWeek.Thursday
                        TextBox.Text = ParametriCalendario.OreLavorativeGio
                    Case DayOfWeek.Friday
                        TextBox.Text = ParametriCalendario.OreLavorativeVen
                    Case DayOfWeek.Saturday
                        TextBox.Text = ParametriCalendario.OreLavorativeSab
                    Case DayOfWeek.Sunday
                        TextBox.Text = ParametriCalendario.OreLavorativeDom
                End Select
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                TextBox.Enabled = False
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            If Language.ContainsKey("hinizio") = True Then
                Cell3.Text = Language("hinizio")
            Else
                Cell3.Text = "hinizio"
            End If
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            TextBox = New Web.UI.WebControls.TextBox
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBox.ID = "TextOraInizio"
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            If Request("orainizio") & "" <> "" Then
                TextBox.Text = Request("orainizio")
            ElseIf Giorno.Chiave > 0 Then
                ' The saved start time is split across two boxes. Its Hours go here and its
                ' Minutes go into TextMinutiInizio.
                TextBox.Text = Giorno.OraInizio.Hours
            ElseIf TipoGiorno = CType(0, TipoGiornoCalendario) Then
                Select Case DataProduzione.DayOfWeek
                    Case DayOfWeek.Monday
                        ' Weekday defaults come from the per-day start values, split the same way,
                        ' with the hour here and the minute in the next box.
                        TextBox.Text = ParametriCalendario.oraInizioLun.Hours
                    Case DayOfWeek.Tuesday
                        TextBox.Text = ParametriCalendario.oraInizioMar.Hours
                    Case DayOfWeek.Wednesday
                        TextBox.Text = ParametriCalendario.oraInizioMer.Hours
                    Case DayOfWeek.Thursday
                        TextBox.Text = ParametriCalendario.oraInizioGio.Hours
                    Case DayOfWeek.Friday
                        TextBox.Text = ParametriCalendario.oraInizioVen.Hours
                    Case DayOfWeek.Saturday
                        TextBox.Text = ParametriCalendario.oraInizioSab.Hours
                    Case DayOfWeek.Sunday
                        TextBox.Text = ParametriCalendario.oraInizioDom.Hours
                End Select
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                TextBox.Enabled = False
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(10)
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            ' The colon cell only separates the hour box from the minute box. Together with them
            ' it takes three of the 12 columns.
            Cell3.Text = ":"
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            TextBox = New Web.UI.WebControls.TextBox
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBox.ID = "TextMinutiInizio"
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If Request("mininizio") & "" <> "" Then
                TextBox.Text = Request("mininizio")
            ElseIf Giorno.Chiave > 0 Then
                ' The minute part of the saved start time fills this box.
                TextBox.Text = Giorno.OraInizio.Minutes
            ElseIf TipoGiorno = CType(0, TipoGiornoCalendario) Then
                Select Case DataProduzione.DayOfWeek
                    Case DayOfWeek.Monday
                        TextBox.Text = ParametriCalendario.oraInizioLun.Minutes
                    Case DayOfWeek.Tuesday
                        TextBox.Text = ParametriCalendario.oraInizioMar.Minutes
                    Case DayOfWeek.Wednesday
                        TextBox.Text = ParametriCalendario.oraInizioMer.Minutes
                    Case DayOfWeek.Thursday
                        TextBox.Text = ParametriCalendario.oraInizioGio.Minutes
                    Case DayOfWeek.Friday
                        TextBox.Text = ParametriCalendario.oraInizioVen.Minutes
                    Case DayOfWeek.Saturday
                        TextBox.Text = ParametriCalendario.oraInizioSab.Minutes
                    Case DayOfWeek.Sunday
                        TextBox.Text = ParametriCalendario.oraInizioDom.Minutes
                End Select
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                TextBox.Enabled = False
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            If Language.ContainsKey("hfine") = True Then
                Cell3.Text = Language("hfine")
            Else
                Cell3.Text = "hfine"
            End If
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            TextBox = New Web.UI.WebControls.TextBox
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBox.ID = "TextOraFine"
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            If Request("orafine") & "" <> "" Then
                TextBox.Text = Request("orafine")
            ElseIf Giorno.Chiave > 0 Then
                ' The end time follows the same split and precedence as the start time, using
                ' OraFine and the oraFine weekday parameters.
                TextBox.Text = Giorno.OraFine.Hours
            ElseIf TipoGiorno = CType(0, TipoGiornoCalendario) Then
                Select Case DataProduzione.DayOfWeek
                    Case DayOfWeek.Monday
                        TextBox.Text = ParametriCalendario.oraFineLun.Hours
                    Case DayOfWeek.Tuesday
                        TextBox.Text = ParametriCalendario.oraFineMar.Hours
                    Case DayOfWeek.Wednesday
                        TextBox.Text = ParametriCalendario.oraFineMer.Hours
                    Case DayOfWeek.Thursday
                        TextBox.Text = ParametriCalendario.oraFineGio.Hours
                    Case DayOfWeek.Friday
                        TextBox.Text = ParametriCalendario.oraFineVen.Hours
                    Case DayOfWeek.Saturday
                        TextBox.Text = ParametriCalendario.oraFineSab.Hours
                    Case DayOfWeek.Sunday
                        TextBox.Text = ParametriCalendario.oraFineDom.Hours
                End Select
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                TextBox.Enabled = False
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(10)
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            Cell3.Text = ":"
            Row3.Cells.Add(Cell3)
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(50)
            TextBox = New Web.UI.WebControls.TextBox
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBox.ID = "TextMinutiFine"
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If Request("minfine") & "" <> "" Then
                TextBox.Text = Request("minfine")
            ElseIf Giorno.Chiave > 0 Then
                ' The minute part of the saved end time fills this box.
                TextBox.Text = Giorno.OraFine.Minutes
            ElseIf TipoGiorno = CType(0, TipoGiornoCalendario) Then
                Select Case DataProduzione.DayOfWeek
                    Case DayOfWeek.Monday
                        TextBox.Text = ParametriCalendario.oraFineLun.Minutes
                    Case DayOfWeek.Tuesday
                        TextBox.Text = ParametriCalendario.oraFineMar.Minutes
                    Case DayOfWeek.Wednesday
                        TextBox.Text = ParametriCalendario.oraFineMer.Minutes
                    Case DayOfWeek.Thursday
                        TextBox.Text = ParametriCalendario.oraFineGio.Minutes
                    Case DayOfWeek.Friday
                        TextBox.Text = ParametriCalendario.oraFineVen.Minutes
                    Case DayOfWeek.Saturday
                        TextBox.Text = ParametriCalendario.oraFineSab.Minutes
                    Case DayOfWeek.Sunday
                        TextBox.Text = ParametriCalendario.oraFineDom.Minutes
                End Select
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                TextBox.Enabled = False
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)
            Table3.Rows.Add(Row3)

            ' Row two has the "ferie" radio and label, an empty cell, and a cell spanning 9
            ' columns, which makes 12 in total.
            Row3 = New Web.UI.WebControls.TableRow
            Cell3 = New Web.UI.WebControls.TableCell
            Radio3 = New Web.UI.HtmlControls.HtmlInputRadioButton
            Radio3.Name = "RadioTipoGiorno"
            Radio3.ID = "RadioFerie"
            Radio3.Value = "ferie"
            ' "ferie" is checked only for day type 2. It is disabled in the locked
            ' recurring-holiday case.
            If TipoGiorno = CType(2, TipoGiornoCalendario) Then
                Radio3.Checked = True
            ElseIf TipoGiorno = CType(1, TipoGiornoCalendario) AndAlso TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                Radio3.Disabled = True
            End If
            Cell3.Controls.Add(Radio3)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("ferie") = True Then
                Cell3.Text = Language("ferie")
            Else
                Cell3.Text = "ferie"
            End If
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.ColumnSpan = 9
            Row3.Cells.Add(Cell3)

            Table3.Rows.Add(Row3)

            Row3 = New Web.UI.WebControls.TableRow
            Cell3 = New Web.UI.WebControls.TableCell
            Radio3 = New Web.UI.HtmlControls.HtmlInputRadioButton
            Radio3.Name = "RadioTipoGiorno"
            Radio3.ID = "RadioFesta"
            Radio3.Value = "festa"
            ' For a locked recurring holiday the "festa" radio stays checked but is disabled, so
            ' that choice cannot be changed.
            If TipoGiorno = CType(1, TipoGiornoCalendario) Then
                Radio3.Checked = True
                If TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                    Radio3.Disabled = True
                End If
            End If
            Cell3.Controls.Add(Radio3)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("festa") = True Then
                Cell3.Text = Language("festa")
            Else
                Cell3.Text = "festa"
            End If
            Row3.Cells.Add(Cell3)

            ' Radio and label plus this cell spanning 10 columns give 12 columns.
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.ColumnSpan = 10
            TextBox = New Web.UI.WebControls.TextBox
            ' The ID is used as written in the confirm URL script, so both places must match.
            TextBox.ID = "TexDescrizioneFesta"
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            TextBox.CssClass = "InputWhite"
            ' The description is filled only for holiday days. It comes from the matched holiday
            ' entry, or from an empty Festivita when the day type came from a saved day. It is
            ' read-only for a recurring holiday.
            If TipoGiorno = CType(1, TipoGiornoCalendario) Then
                TextBox.Text = TipoFestivita.Descrizione
                If TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                    TextBox.Enabled = False
                End If
            End If
            Cell3.Controls.Add(TextBox)
            Row3.Cells.Add(Cell3)
            Table3.Rows.Add(Row3)

            Row3 = New Web.UI.WebControls.TableRow
            Cell3 = New Web.UI.WebControls.TableCell
            ' A spacer row spans all 12 columns.
            Cell3.ColumnSpan = 12
            Cell3.Text = "&nbsp;"
            Row3.Cells.Add(Cell3)
            Table3.Rows.Add(Row3)

            Row3 = New Web.UI.WebControls.TableRow
            Cell3 = New Web.UI.WebControls.TableCell
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cell3.ColumnSpan = 12

            ' The condition is true except when the day type is 1 and Tipo is 0. A recurring
            ' holiday therefore gets no confirm button, and the window is display-only.
            If TipoGiorno <> CType(1, TipoGiornoCalendario) OrElse Not TipoFestivita.Tipo = CType(0, PWKernel.FunzioniCalendario.TipoFestivita) Then
                Dim Button As New Web.UI.HtmlControls.HtmlInputButton : Button.ID = "ButtonConferma"
                Button.Attributes.Add("class", "ButtonBlue")
                If Language.ContainsKey("conferma") = True Then
                    Button.Value = Language("conferma")
                Else
                    Button.Value = "conferma"
                End If

                ' Server-side request values are encoded once here for the URL and the JavaScript
                ' literal. confermato=true marks the request as the confirm call.
                Dim Url As String = "app=" & CodificaParametroUrl(Request("app"))
                Url &= "&page=" & CodificaParametroUrl(Request("page"))
                Url &= "&azione=" & CodificaParametroUrl(Request("azione"))
                Url &= "&confermato=true"
                Url &= "&datainizio=" & CodificaParametroUrl(Request("datainizio"))
                ' Each "'+ ... +'" fragment closes the single-quoted literal in the onclick script
                ' and concatenates a value read when the button is clicked. Each such value passes
                ' through encodeURIComponent. The IDs use the ClientID & "_" prefix set by this
                ' control.
                Url &= "&tipogiorno='+ encodeURIComponent(CheckedDataToString('" & ClientID & "_TableTipoGiorno','value')) + '"
                Url &= "&orelavorative='+encodeURIComponent($('" & ClientID & "_TextOreLavorative').value)+'"
                Url &= "&orainizio='+encodeURIComponent($('" & ClientID & "_TextOraInizio').value)+'"
                Url &= "&mininizio='+encodeURIComponent($('" & ClientID & "_TextMinutiInizio').value)+'"
                Url &= "&orafine='+encodeURIComponent($('" & ClientID & "_TextOraFine').value)+'"
                Url &= "&minfine='+encodeURIComponent($('" & ClientID & "_TextMinutiFine').value)+'"
                Url &= "&descrizionefestivita='+encodeURIComponent($('" & ClientID & "_TexDescrizioneFesta').value)+'"
                ' The URL passes through GeneraUrl before it is embedded in the onclick attribute.
                GeneraUrl(Url, True, True, True)
                ' The container name is encoded for the JavaScript literal. The call is sent as
                ' POST, and the last argument is the window ID used in the constructor.
                Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowimpostagiornataproduzione');")
                Cell3.Controls.Add(Button)
            End If

            Row3.Cells.Add(Cell3)
            Table3.Rows.Add(Row3)

            Cell4.Controls.Add(Table3)

            Row4.Cells.Add(Cell4)
            Table4.Rows.Add(Row4)

            Window.Controls.Add(Table4)

            ' The connection is closed on the normal path. The Finally block closes it only if an
            ' exception left it open.
            Cnn.Close()
        Catch ex As Exception
            ' Errors are logged and swallowed. The window keeps whatever was added before the
            ' failure, at least the header.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Cnn.State <> ConnectionState.Closed Then Cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Codifica un valore da inserire nella querystring di una stringa JavaScript
    ''' </summary>
    Private Function CodificaParametroUrl(ByVal Valore As String) As String
        ' The value is URL-encoded first, so a space becomes "+", and then escaped for a
        ' JavaScript string literal. `& ""` turns Nothing into an empty string, so a missing
        ' request value becomes an empty parameter.
        Return System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Valore & ""))
    End Function
    ''' <summary>
    ''' Draws the header of the popup window body.
    ''' </summary>
    ''' <param name="Window">Window object</param>
    Private Sub GeneraWindowImpostaGiornataProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Builds the header: a calendar icon cell 120 pixels wide next to the explanatory text.
        ' The caller adds it before the form table, so it appears at the top of the window.
        Try
            Dim Table3 As New Web.UI.WebControls.Table
            Table3.CssClass = "WhiteTable"
            Table3.Width = Web.UI.WebControls.Unit.Percentage(100)
            Table3.CellPadding = 1
            Table3.CellSpacing = 0

            Dim Row3 As New Web.UI.WebControls.TableRow
            Dim Cell3 As New Web.UI.WebControls.TableCell
            Cell3.Width = Web.UI.WebControls.Unit.Pixel(120)
            Cell3.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Dim IconDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The icon comes from the CSS classes "IconDiv Calendar", because the DIV itself has
            ' no content.
            IconDiv.Attributes.Add("Class", "IconDiv Calendar")
            Cell3.Controls.Add(IconDiv)
            Row3.Cells.Add(Cell3)

            Cell3 = New Web.UI.WebControls.TableCell
            ' When the key is missing, the explanation falls back to the key itself, as the labels
            ' do.
            If Language.ContainsKey("spiegazioneimpostagiornataproduzione") = True Then
                Cell3.Text = Language("spiegazioneimpostagiornataproduzione")
            Else
                Cell3.Text = "spiegazioneimpostagiornataproduzione"
            End If
            Row3.Cells.Add(Cell3)
            Table3.Rows.Add(Row3)

            Window.Controls.Add(Table3)

        Catch ex As Exception
            ' Failures are logged only, and the caller goes on to build the form table without a
            ' header.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
