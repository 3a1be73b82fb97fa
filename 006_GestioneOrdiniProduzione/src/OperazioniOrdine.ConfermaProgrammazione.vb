' Drives the import-and-confirm step for production planning held in the
' ralvonor_importprogrammazione_temp staging table. RALVONOR_PianificazioneProduzione chooses one
' of four paths from the staging row count and the confermato request value: the confirmation
' window, the confirm action, the import window or the upload action. The confirmation window uses
' a body table that lists each staged row with its state icon, result messages and a selection
' checkbox, and a footer whose two buttons post the checked keys back with confermato=true.
' ReportXLSPianificazione separately starts a background report job and injects a script that
' follows its progress. Every method here logs exceptions rather than rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Siberix.GestioneExcel
Imports TelnoVan.TelnoVan
Imports System.Web.UI.HtmlControls
Imports ExcelMaker.Write
Imports Newtonsoft.Json

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Routes the request on two facts: whether the staging table holds any rows, and whether
    ''' confermato is exactly "true". With rows present, the user either sees the confirmation
    ''' window or the confirmation is applied. With an empty table, the user either sees the import
    ''' window or the upload is processed. For example, 3 staged rows and no confermato parameter
    ''' open the confirmation window, while 0 rows and confermato=true call
    ''' RALVONOR_UploadFileProduzione.
    ''' </summary>
    Private Sub RALVONOR_PianificazioneProduzione()

        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim SQLString As String
            ' COUNT(*) yields a single row even on an empty table, so ExecuteScalar returns a
            ' number that can be parsed below.
            SQLString = "SELECT COALESCE(COUNT(*), 0) FROM ralvonor_importprogrammazione_temp"
            Dim SQLCommand As New Odbc.OdbcCommand(SQLString, DBData)

            Dim NumeroRecord As Integer
            NumeroRecord = Integer.Parse(CStr(SQLCommand.ExecuteScalar()))

            If NumeroRecord > 0 Then

                ' The three checks reduce to "confermato is not exactly true", so a missing value,
                ' an empty value or any other value such as "1" counts as not yet confirmed.
                If Request("confermato") Is Nothing OrElse Request("confermato") = "" OrElse Not Request("confermato") = "true" Then
                    GeneraWindowConfermaProgrammazione("")
                Else
                    RALVONOR_ConfermaPianificazioneProduzione()
                End If

            Else

                If Request("confermato") Is Nothing OrElse Request("confermato") = "" OrElse Not Request("confermato") = "true" Then
                    GeneraWindowImportPianificazione()
                Else
                    RALVONOR_UploadFileProduzione()
                End If

            End If

            ' The connection is closed here on the normal path. The Finally block closes it only
            ' if it is still open, which covers the exception path as well.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the 450 by 300 import popup "windowimportxls" and fills it through
    ''' GeneraWindowImportRowsXLS_Tabella. It then adds the keyboard managers and two container DIVs
    ''' after the window in Controls, so they render after it.
    ''' </summary>
    Private Sub GeneraWindowImportPianificazione()

        Try

            Dim WindowImportXLS As New WebWindow.WebWindow(Login, "windowimportxls", True, Request("container2"))
            ' Each visible text follows this pattern: the Language entry for the key is used when
            ' present, otherwise the key itself, so a missing translation shows
            ' "importpianificazione" as is.
            If Language.ContainsKey("importpianificazione") Then
                WindowImportXLS.Title = Language.Item("importpianificazione")
            Else
                WindowImportXLS.Title = "importpianificazione"
            End If
            WindowImportXLS.Width = 450
            WindowImportXLS.Height = 300
            GeneraWindowImportRowsXLS_Tabella(WindowImportXLS)

            ' The close script deactivates windowimportxls and toolwindowimportxls, which are
            ' exactly the list names the two keyboard managers below register. Renaming one
            ' requires renaming the other.
            WindowImportXLS.OnCloseWindow = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');"

            ' Resets client-side globals left by a file upload. The typeof guard keeps the script
            ' from throwing when no upload has defined them.
            WindowImportXLS.OnCloseWindow += "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            WindowImportXLS.OnCloseWindow += "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"

            Me.Controls.Add(WindowImportXLS)

            Dim LocButtonAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the element whose client id is this control's ClientID followed by
            ' "_ButtonConferma", so a button with ID ButtonConferma is expected inside this
            ' control.
            LocButtonAction.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardManagerW As New ControlliGrafici.KeyboardManager(Login, LocButtonAction, "windowimportxls")
            Me.Controls.Add(KeyboardManagerW)

            Dim KeyboardManagerW1 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowimportxls")
            Me.Controls.Add(KeyboardManagerW1)

            ' Two empty DIVs with the fixed IDs Container4 and Container5 are appended after the
            ' window. GeneraWindowSettaPriorita appends the same pair.
            Dim FloatDiv As New HtmlControls.HtmlGenericControl("DIV")
            FloatDiv.ID = "Container4"
            Me.Controls.Add(FloatDiv)

            FloatDiv = New HtmlControls.HtmlGenericControl("DIV")
            FloatDiv.ID = "Container5"
            Me.Controls.Add(FloatDiv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the Excel export as a background ReportWriter job instead of building the file in
    ''' this request. It then emits a script that calls the aggiornaavanzamento action with the job
    ''' id and the target path, so the client can follow the progress.
    ''' </summary>
    Private Sub ReportXLSPianificazione()

        Try

            Dim NomeFile As String
            NomeFile = Utility.CreatePath(TypePath.DirectoryTemp)
            NomeFile = NomeFile & "RALVONOR_ExportProgrammazioneXLS" & "_" & Date.Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' The path is encrypted once, and the same encrypted string goes into both the job
            ' parameters and the progress URL, so both refer to one file.
            NomeFile = Utility.CryptData(NomeFile)

            ' Job parameters are space separated: IDLogin, SessionID and the report name, then the
            ' encrypted file name followed by lineaprod and dataordine joined with hyphens. With
            ' lineaprod "L1" and no dataordine, the last field ends in "-L1-".
            Dim ParameterJob As String
            ParameterJob = ""
            ParameterJob = ParameterJob & Login.IDLogin & " "
            ParameterJob = ParameterJob & Login.SessionID
            ParameterJob = ParameterJob & " " & "RALVONOR_ExportProgrammazioneXLS"
            ParameterJob = ParameterJob & " "
            ParameterJob = ParameterJob & NomeFile
            ParameterJob = ParameterJob & "-" & Request("lineaprod")
            ParameterJob = ParameterJob & "-" & Request("dataordine")

            Dim LocIDJob As Integer
            ' LanciaJob returns the new job id. A negative value means no job was launched; it
            ' becomes er_LanciaJob, which is only logged, and no progress script is emitted.
            LocIDJob = FunzioniPegasoWeb.LanciaJob(0, "GenerazioneReport", PWKernel.FunzioniPegasoWeb.jobsType.ReportWriter, _
                                                Login.Azienda, Login.Utente, Date.Now, Login.SessionID, ParameterJob, "", "", "", True)
            If LocIDJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            Dim LocScript As HtmlControls.HtmlGenericControl
            LocScript = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")


            Dim FunctionUpdate As String
            ' The progress query string carries the job id as chiavejob, the current azione as
            ' operazioneorigine and the encrypted path as indirizzofile, together with
            ' lanciato=true.
            FunctionUpdate = "app=" & Request("app")
            FunctionUpdate &= "&page=" & Request("page")
            FunctionUpdate &= "&azione=aggiornaavanzamento"
            FunctionUpdate &= "&lanciato=true"
            FunctionUpdate &= "&chiavejob=" & LocIDJob
            FunctionUpdate &= "&operazioneorigine=" & Request("azione")
            FunctionUpdate &= "&indirizzofile=" & NomeFile

            GeneraUrl(FunctionUpdate, False, False, False)

            ' Only the container name is JavaScript-encoded. FunctionUpdate is placed as it is
            ' inside the single-quoted first argument of AjaxExecute.
            LocScript.InnerHtml = LocScript.InnerHtml & "AjaxExecute('" & FunctionUpdate & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST',null,false);"

            Me.Controls.Add(LocScript)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Renders one row per staged record, ordered by CHIAVEORDINE, with eleven cells whose
    ''' percentage widths add up to 100. The table ID TabellaPianificazione, prefixed with this
    ''' control's ClientID, is what the footer's CheckedDataToString reads. DBData must already be
    ''' open and remains the caller's. On any error the function logs and returns Nothing, so
    ''' callers must check the result.
    ''' </summary>
    Private Function GeneraWindowConfermaProgrammazione_Tabella_Body(ByRef DBData As Odbc.OdbcConnection) As WebControls.Table

        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.ID = "TabellaPianificazione"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0


            Dim LocUrl As String
            LocUrl = "app=" & Request("app")
            ' Order links use a fixed page value of 6 rather than the current page.
            LocUrl &= "&page=6"

            Dim DataOdierna As Date = Nothing


            Dim SQLString As String
            SQLString = "SELECT * FROM ralvonor_importprogrammazione_temp ORDER BY CHIAVEORDINE"
            Dim SQLCmmd As New Odbc.OdbcCommand(SQLString, DBData)
            Dim SQLDA As New Odbc.OdbcDataAdapter(SQLCmmd)
            Dim SQLDT As New DataTable

            SQLDA.Fill(SQLDT)
            ' SQLDR gets its type only from the For Each over DataRowCollection, so it is an
            ' Object, and every column access and comparison in the loop is resolved at run time.
            For Each SQLDR In SQLDT.Rows
                Dim Riga As New WebControls.TableRow

                Dim Cella As WebControls.TableCell
                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(5)
                Cella.HorizontalAlign = HorizontalAlign.Center

                If SQLDR("RIGAFILE") > 0 Then
                    Cella.Text = SQLDR("RIGAFILE")
                Else
                    Cella.Text = ""
                End If
                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(10)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.CssClass = "textTruncate LinkCell"
                ' Double-clicking runs the Utility.CreaScriptCambioTab script for the order URL.
                ' The key passes through Utility.ValidateString on the server and
                ' encodeURIComponent in the browser, and the URL ends with
                ' modalitascheda=visualizza.
                Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & LocUrl & "&chiaveordine='+ encodeURIComponent('" & Utility.ValidateString(SQLDR("CHIAVEORDINE") & "") & "') + '&modalitascheda=visualizza"))
                Cella.Text = System.Web.HttpUtility.HtmlEncode(CStr(SQLDR("NUMEROORDINE")))
                Cella.ToolTip = SQLDR("NUMEROORDINE")
                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(10)
                Cella.CssClass = "textTruncate"
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = System.Web.HttpUtility.HtmlEncode(CStr(SQLDR("CODICEPRODOTTO")))
                Cella.ToolTip = SQLDR("CODICEPRODOTTO")
                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(5)
                Cella.HorizontalAlign = HorizontalAlign.Center

                Dim Immagine As HtmlControls.HtmlInputButton = Nothing

                ' Maps the one-letter STATOPROGRAMMA to an icon button and a title. An empty value
                ' means not confirmed, and C sets only a cell tooltip with no icon. R, I, P, V, W
                ' and F each get their own button class. Any other code, for example "X", falls to
                ' Case Else and shows as annullato. C and F share the confermato text.
                Select Case SQLDR("STATOPROGRAMMA")

                    Case ""
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonHelp")
                        If Language.ContainsKey("nonconfermato") Then
                            Immagine.Attributes.Add("title", Language.Item("nonconfermato"))
                        Else
                            Immagine.Attributes.Add("title", "nonconfermato")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "C"
                        Cella.ToolTip = If(Language.ContainsKey("confermato"), Language.Item("confermato"), "confermato")

                    Case "R"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonLoadingGreen")
                        If Language.ContainsKey("rilasciato") Then
                            Immagine.Attributes.Add("title", Language.Item("rilasciato"))
                        Else
                            Immagine.Attributes.Add("title", "rilasciato")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "I"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonLoading")
                        If Language.ContainsKey("incorso") Then
                            Immagine.Attributes.Add("title", Language.Item("incorso"))
                        Else
                            Immagine.Attributes.Add("title", "incorso")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "P"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonPause")
                        If Language.ContainsKey("inpausa") Then
                            Immagine.Attributes.Add("title", Language.Item("inpausa"))
                        Else
                            Immagine.Attributes.Add("title", "inpausa")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "V"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonLoadingRed")
                        If Language.ContainsKey("inproduzione") Then
                            Immagine.Attributes.Add("title", Language.Item("inproduzione"))
                        Else
                            Immagine.Attributes.Add("title", "inproduzione")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "W"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonLoadingBlue")
                        If Language.ContainsKey("infaseprodprincipale") Then
                            Immagine.Attributes.Add("title", Language.Item("infaseprodprincipale"))
                        Else
                            Immagine.Attributes.Add("title", "infaseprodprincipale")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case "F"
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonTick")
                        If Language.ContainsKey("confermato") Then
                            Immagine.Attributes.Add("title", Language.Item("confermato"))
                        Else
                            Immagine.Attributes.Add("title", "confermato")
                        End If
                        Cella.Controls.Add(Immagine)

                    Case Else
                        Immagine = New HtmlControls.HtmlInputButton
                        Immagine.Attributes.Add("class", "ButtonClose")
                        If Language.ContainsKey("annullato") Then
                            Immagine.Attributes.Add("title", Language.Item("annullato"))
                        Else
                            Immagine.Attributes.Add("title", "annullato")
                        End If
                        Cella.Controls.Add(Immagine)

                End Select
                Cella.CssClass = "textTruncate"
                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(5)
                Cella.HorizontalAlign = HorizontalAlign.Right
                Cella.Attributes.Add("style", "margin-right:5px")
                ' Rounds to the class's NumeroDecimaliQuantita places using Math.Round's default
                ' midpoint-to-even rule. With 2 places, 12.3456 shows as 12.35.
                Cella.Text = Math.Round(SQLDR("QUANTITA"), NumeroDecimaliQuantita)
                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = SQLDR("UMPRODOTTO")
                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(9)
                Cella.CssClass = "textTruncate"
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' A DBNull date leaves the cell empty. Otherwise the text and the tooltip both
                ' show day, month, year, hours and minutes.
                If Not SQLDR("DATAINIZIO") Is System.DBNull.Value Then
                    DataOdierna = SQLDR("DATAINIZIO")
                    Cella.Text = DataOdierna.ToString("dd/MM/yyyy HH:mm")
                    Cella.ToolTip = DataOdierna.ToString("dd/MM/yyyy HH:mm")
                End If
                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(9)
                Cella.CssClass = "textTruncate"
                Cella.HorizontalAlign = HorizontalAlign.Center
                If Not SQLDR("DATAFINE") Is System.DBNull.Value Then
                    DataOdierna = SQLDR("DATAFINE")
                    Cella.Text = DataOdierna.ToString("dd/MM/yyyy HH:mm")
                    Cella.ToolTip = DataOdierna.ToString("dd/MM/yyyy HH:mm")
                End If
                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.CssClass = "textTruncate"
                Cella.Text = System.Web.HttpUtility.HtmlEncode(CStr(SQLDR("NOTA")))
                Cella.ToolTip = SQLDR("NOTA")
                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(22)
                ' The cell turns red when RISULTATO contains "er_" anywhere. The same test
                ' withholds the checkbox in the last cell.
                Cella.CssClass = "textTruncate " & If((SQLDR("RISULTATO") & "").trim.ToString.IndexOf("er_") <> -1, "RedCell", "")

                ' RISULTATO is a comma-separated list of message keys. Each key is translated when
                ' Language has it, then appended with a comma to the text and with a newline to
                ' the tooltip, and the trailing comma is trimmed. An empty RISULTATO splits into
                ' one empty item, which gives "," and then an empty cell.
                For Each RisultatoSplit As String In (SQLDR("RISULTATO") & "").trim.ToString.Split(",")
                    Cella.Text &= If(Language.ContainsKey(RisultatoSplit), Language.Item(RisultatoSplit), RisultatoSplit) & ","
                    Cella.ToolTip &= If(Language.ContainsKey(RisultatoSplit), Language.Item(RisultatoSplit), RisultatoSplit) & Environment.NewLine
                Next
                If Cella.Text.Trim.EndsWith(",") Then
                    Cella.Text = Cella.Text.Trim.TrimEnd(",")
                End If

                Riga.Cells.Add(Cella)


                Cella = New WebControls.TableCell
                Cella.Width = Unit.Percentage(3)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' A row can be selected only when its RISULTATO has no "er_" marker and TIPOAZIONE
                ' is not zero. The checkbox value is CHIAVE, which the footer's
                ' CheckedDataToString collects into listacheckbox.
                If ((SQLDR("RISULTATO") & "").trim.ToString.IndexOf("er_") = -1) AndAlso (SQLDR("TIPOAZIONE") & "").trim <> 0 Then

                    Dim Checkbox As New HtmlInputCheckBox
                    Checkbox.ID = "Check_" & SQLDR("CHIAVE")
                    Checkbox.Value = SQLDR("CHIAVE")
                    Checkbox.Attributes.Add("class", "inputcheck")
                    Cella.Controls.Add(Checkbox)

                End If
                Riga.Cells.Add(Cella)


                Tabella.Rows.Add(Riga)

            Next

            '*************************
            '* Ritorno la tabella
            '*************************
            GeneraWindowConfermaProgrammazione_Tabella_Body = Tabella


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a footer with two buttons. Both post the checked row keys as listacheckbox together
    ''' with azione2 and confermato=true, targeting the windowpianificazione popup. The red button
    ''' calls ralvonor_resetprogrammazioneproduzione, and the blue "Aggiungi" button repeats the
    ''' current azione.
    ''' </summary>
    Private Function GeneraWindowConfermaProgrammazione_Tabella_Footer(ByRef DBData As Odbc.OdbcConnection, ByVal Errore As String) As WebControls.Table

        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As WebControls.TableRow
            Dim Cella As WebControls.TableCell
            Riga = New WebControls.TableRow

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim Elimina As HtmlInputButton = New HtmlControls.HtmlInputButton
            Elimina.Attributes.Add("class", "ButtonRed")
            Elimina.Value = If(Language.ContainsKey("elimina"), Language.Item("elimina"), "elimina")
            Dim Url As String = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=ralvonor_resetprogrammazioneproduzione"
            Url = Url & "&azione2=" & Request("azione2")
            ' The fragment closes the JavaScript string literal, appends CheckedDataToString's
            ' result at click time and reopens the literal. The URL therefore works only when
            ' embedded in the single-quoted AjaxExecute argument built below.
            Url = Url & "&listacheckbox='+ CheckedDataToString('" & Me.ClientID & "_TabellaPianificazione','value') +'"
            Url = Url & "&confermato=true"
            GeneraUrl(Url, True, True, False)
            ' The keyboard lists for windowpianificazione are deactivated before posting, and the
            ' last AjaxExecute argument names the same popup.
            Elimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowpianificazione');DeActivateFunctionKeyList('toolwindowpianificazione');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowpianificazione');")
            Cella.Controls.Add(Elimina)

            Elimina = New HtmlControls.HtmlInputButton
            Elimina.Attributes.Add("class", "ButtonBlue")
            Elimina.Value = "Aggiungi"
            Url = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            ' The current azione is reposted with confermato=true. When that action reaches
            ' RALVONOR_PianificazioneProduzione while staged rows remain, it now takes the confirm
            ' branch.
            Url = Url & "&azione=" & Request("azione")
            Url = Url & "&azione2=" & Request("azione2")
            Url = Url & "&listacheckbox='+ CheckedDataToString('" & Me.ClientID & "_TabellaPianificazione','value') +'"
            Url = Url & "&confermato=true"
            GeneraUrl(Url, True, True, False)
            Elimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowpianificazione');DeActivateFunctionKeyList('toolwindowpianificazione');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowpianificazione');")
            Cella.Controls.Add(Elimina)


            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            '*************************
            '* Ritorno la tabella
            '*************************
            GeneraWindowConfermaProgrammazione_Tabella_Footer = Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
