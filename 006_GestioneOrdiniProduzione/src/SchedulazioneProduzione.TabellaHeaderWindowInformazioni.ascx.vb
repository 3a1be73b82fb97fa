' Builds the production schedule's calendar header, shows a localized information, warning or
' error window, and appends the current request's filter values to a URL. The header method lays
' out one 24-column block per day, with a day-title row and an hour row in a scrollable panel, and
' puts a matching hour row into the caller's background table. Working-hour and pause boundaries
' are drawn as CSS classes and percentage CSS variables. All three methods share the Language
' dictionary for labels with Italian-key fallback. Each one logs any exception through
' Utility.LogRecord with Login.Utente instead of letting it propagate.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports Newtonsoft.Json

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl


#Region "Header"
    ''' <summary>
    ''' Returns a panel that holds only the day/hour header table, but also writes the background
    ''' hour row into TabellaBG as a side effect. On any exception it logs and returns Nothing, so
    ''' callers must handle a Nothing result.
    ''' </summary>
    Private Function StampaTabella_Header(ByRef DBData As System.Data.Odbc.OdbcConnection, InfoSched As StatoSched, ByRef OreTotali As Integer, TabellaBG As WebControls.Table) As WebControls.WebControl
        Try
            Dim RigaBG As New WebControls.TableRow
            ' The background row is attached first and filled with 24 cells per day inside the
            ' loop below. Its cells line up one-to-one with the header's hour row.
            TabellaBG.Rows.Add(RigaBG)

            Dim Contenitore As New WebControls.Panel
            Dim Header As New WebControls.Table
            Dim RigaGiorni As New WebControls.TableRow
            Dim RigaOre As New WebControls.TableRow
            Contenitore.ID = "ProdScrollContCalend"
            Contenitore.CssClass = "ProdScrollContCalend"
            Header.Rows.Add(RigaGiorni)
            Header.Rows.Add(RigaOre)
            'Background Grande
            TabellaBG.CssClass = "WhiteTable TabellaBG HeaderTableSched"
            Header.CssClass = "WhiteTable HeaderTableSched"

            RigaGiorni.CssClass = "HeaderTableSchedGiorno"
            RigaOre.CssClass = "HeaderTableSchedOre"
            RigaBG.CssClass = "HeaderTableSchedOre"

            ' Indexed by DayOfWeek, where Sunday is 0, so the array must start with domenica. A
            ' missing translation falls back to the key itself.
            Dim nomiGiorni As String() = {
                If(Language.ContainsKey("domenica"), Language("domenica"), "domenica"),
                If(Language.ContainsKey("lunedi"), Language("lunedi"), "lunedi"),
                If(Language.ContainsKey("martedi"), Language("martedi"), "martedi"),
                If(Language.ContainsKey("mercoledi"), Language("mercoledi"), "mercoledi"),
                If(Language.ContainsKey("giovedi"), Language("giovedi"), "giovedi"),
                If(Language.ContainsKey("venerdi"), Language("venerdi"), "venerdi"),
                If(Language.ContainsKey("sabato"), Language("sabato"), "sabato")
            }

            For Each giorno In InfoSched.Giorni
                ' For example, a date in March gives the key "mese03". The same key-or-fallback
                ' lookup is used for the title and the tooltip.
                Dim keyMese = "mese" & giorno.ObjData.Month.ToString("00")
                Dim CellGiorno As New WebControls.TableCell
                CellGiorno.ColumnSpan = 24
                Dim ContGiorno As New WebControls.Panel With {
                    .CssClass = "ContTitoloGiorno"
                }
                With ContGiorno.Controls
                    Dim TitoloGiorno As New WebControls.Label
                    TitoloGiorno.CssClass = "TitoloGiorno"
                    ' The visible title omits the year. The tooltip below adds it, and base-title
                    ' keeps a copy of the tooltip.
                    TitoloGiorno.Text = String.Format("{0} {1} {2} W.{3}",
                                                  nomiGiorni(giorno.ObjData.DayOfWeek),
                                                  giorno.ObjData.Day,
                                                  If(Language.ContainsKey(keyMese), Language(keyMese), keyMese),
                                                  Utility.WeekOfYear(giorno.ObjData))
                    .Add(TitoloGiorno)
                End With
                CellGiorno.ToolTip = String.Format("{0} {1} {2} {3} W.{4}",
                                                  nomiGiorni(giorno.ObjData.DayOfWeek),
                                                  giorno.ObjData.Day,
                                                  If(Language.ContainsKey(keyMese), Language(keyMese), keyMese),
                                                  giorno.ObjData.Year,
                                                  Utility.WeekOfYear(giorno.ObjData))
                CellGiorno.Attributes("base-title") = CellGiorno.ToolTip


                Dim spanNomiImp As New WebControls.Panel With {
                    .CssClass = "ProdContEff"
                }
                ContGiorno.Controls.Add(spanNomiImp)
                With spanNomiImp.Controls
                    .Add(New WebControls.Literal With {
                         .Text = "Eff.&nbsp;"
                     })

                    ' In edit mode the efficiency is an editable textbox that reports changes to
                    ' the client. Otherwise it is a read-only label.
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                        Dim txtOrderNumb As New WebControls.TextBox With {
                        .ID = "TextEff_" & giorno.Data,
                        .CssClass = "InputWhite InputEff"
                    }
                        txtOrderNumb.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                        ' Used when no Effi entry starts on or before this day. The read-only
                        ' label has no such default and stays empty.
                        txtOrderNumb.Text = "100"
                        txtOrderNumb.Attributes("giorno") = giorno.Data
                        ' The client function receives the schedule container id, the day value
                        ' and the textbox's current value, looked up by ClientID plus "_TextEff_"
                        ' plus the day.
                        txtOrderNumb.Attributes("onchange") = "ProdSchedAggiornaEfficienza('" & ClientID & "_ContSched'," & giorno.Data & ",$('" & ClientID & "_TextEff_" & giorno.Data & "').value);"

                        ' Every entry whose DataDa is on or before the day overwrites the text, so
                        ' the last match in list order wins. If Effi is sorted by DataDa
                        ' ascending, the result is the most recent applicable efficiency.
                        For Each e In InfoSched.Effi
                            If e.DataDa <= giorno.Data Then
                                txtOrderNumb.Text = e.Eff
                            End If
                        Next
                        spanNomiImp.Controls.Add(txtOrderNumb)
                    Else
                        Dim textEff As New WebControls.Label
                        For Each e In InfoSched.Effi
                            If e.DataDa <= giorno.Data Then
                                textEff.Text = e.Eff
                            End If
                        Next
                        spanNomiImp.Controls.Add(textEff)
                    End If
                    spanNomiImp.Controls.Add(New WebControls.Literal With {
                             .Text = "%"
                         })
                End With

                CellGiorno.Controls.Add(ContGiorno)
                ' Festivo takes precedence over a zero-hour day.
                If giorno.Festivo Then
                    CellGiorno.CssClass = "Fest"
                ElseIf giorno.OreLavorative = 0 Then
                    CellGiorno.CssClass = "NoLav"
                End If
                RigaGiorni.Cells.Add(CellGiorno)

                ' These arrays keep each hour's cells by index so the pause pass below can restyle
                ' them after creation.
                Dim CellArrayInizi(0 To 23) As WebControls.TableCell
                Dim CellArrayFini(0 To 23) As WebControls.TableCell
                For i As Integer = 0 To 23
                    Dim CellaI As New WebControls.TableCell
                    CellaI.Text = i.ToString("00")
                    CellaI.Attributes("dt-ora") = i
                    Dim CellaJ As New WebControls.TableCell
                    If giorno.OreLavorative > 0 Then
                        ' Inizio and Fine are minutes from midnight. Example with Inizio 450 and
                        ' Fine 1050: hours 0-6 get NoLav, hour 7 gets LavPar with --dt-minlavin
                        ' 30/60*100 = 50%, hours 8-16 get no class, and hour 17 gets LavPar with
                        ' --dt-minlavfin 50%.
                        If i = giorno.Inizio \ 60 AndAlso (giorno.Inizio Mod 60) <> 0 Then
                            CellaI.CssClass &= "LavPar"
                            CellaI.Style("--dt-minlavin") = ((giorno.Inizio Mod 60) / 60 * 100).ToString("0") & "%"
                        ElseIf i * 60 < giorno.Inizio Then
                            CellaI.CssClass &= "NoLav"
                        End If
                        ' The end hour is partial only when Fine is not on the hour. With Fine
                        ' 1020, hour 17 fails 1020 < 1020 and gets NoLav instead.
                        If i * 60 < giorno.Fine Then
                            If i = giorno.Fine \ 60 Then
                                CellaI.CssClass &= "LavPar"
                                CellaI.Style("--dt-minlavfin") = ((giorno.Fine Mod 60) / 60 * 100).ToString("0") & "%"
                            End If
                        Else
                            CellaI.CssClass &= "NoLav"
                        End If
                    End If

                    ' The day-level state is appended with a space after any working-hour class,
                    ' so both can apply to one cell.
                    If giorno.Festivo Then
                        CellaI.CssClass = CellaI.CssClass & " Fest"
                    ElseIf giorno.OreLavorative = 0 Then
                        CellaI.CssClass = CellaI.CssClass & " NoLav"
                    End If
                    CellArrayInizi(i) = CellaI
                    RigaOre.Cells.Add(CellaI)

                    ' The background cell repeats exactly the same classification as the header
                    ' cell, so both rows shade identical hours.
                    If giorno.OreLavorative > 0 Then
                        If i = giorno.Inizio \ 60 AndAlso (giorno.Inizio Mod 60) <> 0 Then
                            CellaJ.CssClass &= "LavPar"
                            CellaJ.Style("--dt-minlavin") = ((giorno.Inizio Mod 60) / 60 * 100).ToString("0") & "%"
                        ElseIf i * 60 < giorno.Inizio Then
                            CellaJ.CssClass &= "NoLav"
                        End If

                        If i * 60 < giorno.Fine Then
                            If i = giorno.Fine \ 60 Then
                                CellaJ.CssClass &= "LavPar"
                                CellaJ.Style("--dt-minlavfin") = ((giorno.Fine Mod 60) / 60 * 100).ToString("0") & "%"
                            End If
                        Else
                            CellaJ.CssClass &= "NoLav"
                        End If
                    End If

                    If giorno.Festivo Then
                        CellaJ.CssClass = CellaJ.CssClass & " Fest"
                    ElseIf giorno.OreLavorative = 0 Then
                        CellaJ.CssClass = CellaJ.CssClass & " NoLav"
                    End If
                    CellaJ.Attributes("dt-ora") = i
                    CellArrayFini(i) = CellaJ
                    RigaBG.Cells.Add(CellaJ)
                Next

                'div Assenze - Pause
                Dim infoAssenze = From a In InfoSched.Pause Where DateDiff(DateInterval.Day, giorno.ObjData, a.InizioObj) <= 0 AndAlso DateDiff(DateInterval.Day, giorno.ObjData, a.FineObj) >= 0
                ' The query above keeps pauses that start on or before this day and end on or
                ' after it. Their Inizio and Fine minutes are then applied to this day's 24 cells.
                For Each item In infoAssenze
                    Dim VisInizio = CInt((item.Inizio \ 60))
                    Dim VisInizioMin = item.Inizio Mod 60
                    Dim VisFine = CInt((item.Fine \ 60))
                    Dim VisFineMin = item.Fine Mod 60
                    ' Hours strictly between the start and end hours are fully paused. For a pause
                    ' from 750 to 840 (12:30 to 14:00), only hour 13 is marked here.
                    For i As Integer = (VisInizio + 1) To (VisFine - 1)
                        CellArrayInizi(i).CssClass &= " Pausa"
                        CellArrayFini(i).CssClass &= " Pausa"
                    Next


                    'se l'inizio e la fine non sono nella stessa ora
                    If VisInizio <> VisFine Then
                        ' A start on the hour marks the whole start cell. Otherwise the cell gets
                        ' PausPar, with the start offset as a percentage; for 12:30 that is 50%.
                        If VisInizioMin = 0 Then
                            CellArrayInizi(VisInizio).CssClass &= " Pausa"
                            CellArrayFini(VisInizio).CssClass &= " Pausa"
                        Else
                            CellArrayInizi(VisInizio).CssClass &= " PausPar"
                            CellArrayInizi(VisInizio).Style("--dt-minlavin") = (VisInizioMin / 60 * 100).ToString("0") & "%"
                            CellArrayFini(VisInizio).CssClass &= " PausPar"
                            CellArrayFini(VisInizio).Style("--dt-minlavin") = (VisInizioMin / 60 * 100).ToString("0") & "%"
                        End If

                        ' An end on the hour, as in 14:00, leaves the end cell untouched because
                        ' the pause stops at its left edge.
                        If VisFineMin <> 0 Then
                            CellArrayInizi(VisFine).CssClass &= " PausPar"
                            CellArrayInizi(VisFine).Style("--dt-minlavfin") = (VisFineMin / 60 * 100).ToString("0") & "%"
                            CellArrayFini(VisFine).CssClass &= " PausPar"
                            CellArrayFini(VisFine).Style("--dt-minlavfin") = (VisFineMin / 60 * 100).ToString("0") & "%"
                        End If
                    Else
                        ' When the pause starts and ends within one hour, that single cell carries
                        ' both the start and end percentages.
                        CellArrayInizi(VisInizio).CssClass &= " PausPar"
                        CellArrayFini(VisInizio).CssClass &= " PausPar"
                        CellArrayInizi(VisInizio).Style("--dt-minlavin") = (VisInizioMin / 60 * 100).ToString("0") & "%"
                        CellArrayFini(VisInizio).Style("--dt-minlavin") = (VisInizioMin / 60 * 100).ToString("0") & "%"
                        CellArrayInizi(VisFine).Style("--dt-minlavfin") = (VisFineMin / 60 * 100).ToString("0") & "%"
                        CellArrayFini(VisFine).Style("--dt-minlavfin") = (VisFineMin / 60 * 100).ToString("0") & "%"
                    End If
                Next
            Next

            ' Only the header table goes in the returned panel. The background row already lives
            ' in TabellaBG.
            Contenitore.Controls.Add(Header)

            Return Contenitore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Classifies the message by marker text, decides whether to show it, and adds a sized, titled
    ''' InfoWindow to this control.
    ''' </summary>
    Private Sub GeneraWindowInformazioni(Informazioni As String)
        Try
            Dim Tipo As String = "informazioni"
            ' A Nothing message is treated as empty and stays informational. "at_" is checked
            ' first, so a message that contains both markers becomes a warning.
            If If(Informazioni, "").ToString.IndexOf("at_") <> -1 Then
                Tipo = "attenzione"
            ElseIf If(Informazioni, "").ToString.IndexOf("er_") <> -1 Then
                Tipo = "errore"
            End If

            Dim ShowWindow As Boolean = False
            If Tipo = "informazioni" Then
                ' Plain information windows appear only when the MESSAGGIOCONFERMA function flag
                ' parses as True. Warnings and errors are always shown. A flag value that
                ' Boolean.Parse rejects throws, is logged, and no window is shown.
                If ListaFunzioni.ContainsKey("MESSAGGIOCONFERMA") Then
                    If Boolean.Parse(ListaFunzioni("MESSAGGIOCONFERMA")) = True Then ShowWindow = True
                End If
            Else
                ShowWindow = True
            End If

            If ShowWindow Then
                Dim WindowInformazioni As New WebWindow.InfoWindow(Login, "WindowInformazioni")
                WindowInformazioni.Width = 350
                WindowInformazioni.Height = 100

                If Tipo = "informazioni" Then
                    WindowInformazioni.Icon = WebWindow.InfoWindow.IconType.Information
                    WindowInformazioni.Title = If(Language.ContainsKey("informazioni"), Language("informazioni"), "informazioni")
                ElseIf Tipo = "attenzione" Then
                    WindowInformazioni.Icon = WebWindow.InfoWindow.IconType.Warning
                    WindowInformazioni.Title = If(Language.ContainsKey("attenzione"), Language("attenzione"), "attenzione")
                ElseIf Tipo = "errore" Then
                    WindowInformazioni.Icon = WebWindow.InfoWindow.IconType.[Error]
                    WindowInformazioni.Title = If(Language.ContainsKey("errore"), Language("errore"), "errore")
                End If

                ' When the message text is itself a Language key, the translation is shown.
                ' Otherwise the raw text is used. Either way it is appended to whatever Message
                ' the window already holds.
                If Language.ContainsKey(If(Informazioni, "")) Then
                    WindowInformazioni.Message = WindowInformazioni.Message & Language(If(Informazioni, ""))
                Else
                    WindowInformazioni.Message = WindowInformazioni.Message & Informazioni
                End If

                Me.Controls.Add(WindowInformazioni)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends request parameters to Url in place. Container values come before filter values. If
    ''' an exception occurs, it is logged and Url keeps whatever was appended before the failure.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, Container As Boolean, Optional Filtri As Boolean = True)
        Try
            If Container Then
                ' Container values get only JavaScript string encoding and no URL encoding.
                Url &= "&container1=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1"))
                Url &= "&container2=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))
                Url &= "&container3=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container3"))
            End If
            If Filtri Then
                ' Each fragment closes and reopens a single-quoted JavaScript string around
                ' encodeURIComponent, so Url must end up inside a single-quoted literal in client
                ' script. The value is JavaScript-escaped on the server and URL-encoded in the
                ' browser.
                Url &= "&cercaimpianto=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("cercaimpianto")) & "') + '"
                Url &= "&visdataprogda=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("visdataprogda")) & "') + '"
                Url &= "&visdataproga=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("visdataproga")) & "') + '"
                Url &= "&vissettlav=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("vissettlav")) & "') + '"
                Url &= "&visspantemp=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("visspantemp")) & "') + '"
                Url &= "&textfiltro=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("textfiltro")) & "') + '"
                Url &= "&infosched=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("infosched")) & "') + '"
                Url &= "&cercadataprodda=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("cercadataprodda")) & "') + '"
                Url &= "&cercadataproda=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("cercadataproda")) & "') + '"
                Url &= "&cercalineeprod=' + encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("cercalineeprod")) & "') + '"
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
