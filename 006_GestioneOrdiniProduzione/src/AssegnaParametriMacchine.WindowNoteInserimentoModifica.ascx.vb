' Builds and drives the notes window of a press, mold and compound combination, all from request
' values (app, page, azione, chiavecombinazione, chiavenota, nota, container2). The azione value
' picks the layout: the note list gets edit and delete buttons only outside the modificanota and
' visualizzanote modes, and the input row shows a save button in modificanota mode and an add
' button in gestionenote mode. Every button posts a query string back through AjaxExecute into the
' container2 element. InserisciNota, ModificaNota and EliminaNota persist the change, then always
' call RicaricaWindowNote. That method emits a script which reloads the window in gestionenote
' mode, so the list is rebuilt after both success and failure.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PopUpRicerca
Imports ControlliGrafici
Imports PWReport
Imports System.Collections
Imports System.Net.Mail
Imports Siberix.ReportWriter
Imports Newtonsoft.Json
Imports PWKernel.FunzioniOrdiniProduzione
Imports OnBarcode.Barcode.WinForms
Imports System.Web
Imports System.Web.HttpRequest

Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

#Region "Variabili"

#End Region

#Region "Gestione Note"

#Region "Visualizza"

    ''' <summary>
    ''' Codifica un valore da inserire in una stringa JavaScript
    ''' </summary>
    Private Shared Function CodificaJs(ByVal valore As String) As String
        ' Values pass through here because they end up inside single-quoted JavaScript literals in
        ' onclick attributes. Without it, a quote in a request value would break the generated
        ' call.
        Return System.Web.HttpUtility.JavaScriptStringEncode(valore)
    End Function

    ''' <summary>
    ''' Genera la tabella dei dati delle note attive sulla combinazione
    ''' </summary>
    ''' <param name="DBData">Database</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowNote_Tabella_Dati(ByRef DBData As OdbcConnection, ByVal Combinazine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole)

        Try
            Dim TableNote As New Table

            'imposto le proprietà grafiche della tabella
            TableNote.CssClass = "CoolGrid"
            TableNote.Width = Unit.Percentage(100)
            TableNote.CellPadding = 0
            TableNote.CellSpacing = 0

            ' Notes are looked up by the chiavecombinazione request value, with extended data, so
            ' CampiCodice holds the modification user and date read below.
            Dim myNote As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescole(DBData, Request("chiavecombinazione"), FunzioniCommenti.ModalitaRestituzioneNota.NotaEDatiEstesi)

            For Each MyNota As FunzioniCommenti.Nota In myNote
                ' In modificanota mode the note being edited is left out of the list, so its text
                ' appears only in the edit box. Integer.Parse throws when chiavenota is not
                ' numeric; the catch then returns Nothing.
                If Not (Request("azione") = "modificanota" AndAlso MyNota.Chiave = Integer.Parse(Request("chiavenota"))) Then
                    Dim cellLeft As TableCell
                    Dim cellRight As TableCell

                    Dim tableRow As New TableRow
                    cellLeft = New TableCell
                    cellLeft.Width = Unit.Percentage(84)
                    ' Cell Text is written out as raw HTML, so the note text is encoded. Only the
                    ' fixed markup appended below is left unencoded.
                    cellLeft.Text = System.Web.HttpUtility.HtmlEncode(MyNota.Nota)

                    ' The audit line appears only when a modifying user is recorded. The user code
                    ' is resolved in an_utenti by CODICE to name and surname, and the result is
                    ' encoded too.
                    If MyNota.CampiCodice("UTENTEMODIFICA") <> "" Then
                        cellLeft.Text &= "<br/> <br/> <i style='font-size:10px'>" & System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(Login.DBString, "an_utenti", MyNota.CampiCodice("UTENTEMODIFICA"), "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "")) & " - " & System.Web.HttpUtility.HtmlEncode(MyNota.CampiCodice("DATAMODIFICA")) & "</i>"
                    End If

                    tableRow.Cells.Add(cellLeft)

                    cellRight = New TableCell
                    cellRight.Width = Unit.Percentage(6)
                    cellRight.HorizontalAlign = HorizontalAlign.Center
                    ' The read-only view gets no buttons, and neither does the list shown while a
                    ' note is being edited. The right cell is still added, so every row keeps its
                    ' 6% column.
                    If Not Request("azione") = "modificanota" AndAlso Not Request("azione") = "visualizzanote" Then
                        Dim button As New HtmlInputButton
                        button.Attributes.Add("class", "ButtonModify")
                        Dim filtri As String = "app=" & CodificaJs(Request("app"))
                        filtri &= "&page=" & CodificaJs(Request("page"))
                        filtri &= "&azione=" & "modificanota"
                        GeneraUrl(filtri, True, True, True, True)
                        filtri &= "&chiavecombinazione=" & CodificaJs(Request("chiavecombinazione"))
                        ' The note key is an integer, so it is appended without JavaScript
                        ' encoding.
                        filtri &= "&chiavenota=" & MyNota.Chiave
                        ' The click first deactivates the action keys of the window and the
                        ' function keys of its toolbar. It then posts the query string into
                        ' container2, passing 'windownote' as the last argument.
                        button.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & filtri & "','" & CodificaJs(Request("container2")) & "','POST','windownote');")
                        cellRight.Controls.Add(button)

                        button = New HtmlInputButton
                        button.Attributes.Add("class", "ButtonDelete")
                        filtri = "app=" & CodificaJs(Request("app"))
                        filtri &= "&page=" & CodificaJs(Request("page"))
                        filtri &= "&azione=" & "eliminanota"
                        GeneraUrl(filtri, True, True, True, True)
                        filtri &= "&chiavecombinazione=" & CodificaJs(Request("chiavecombinazione"))
                        filtri &= "&chiavenota=" & MyNota.Chiave

                        ' The delete button differs from the edit button only in
                        ' azione=eliminanota. No confirmation parameter is added, so one click
                        ' goes straight to EliminaNota.
                        button.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & filtri & "','" & CodificaJs(Request("container2")) & "','POST','windownote');")
                        cellRight.Controls.Add(button)
                        cellRight.VerticalAlign = VerticalAlign.Top
                    End If

                    tableRow.Cells.Add(cellRight)
                    TableNote.Rows.Add(tableRow)
                End If
            Next

            Return TableNote

        Catch ex As Exception
            ' On any exception the error is logged and the caller gets Nothing instead of a
            ' partial table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Inserisci"

    ''' <summary>
    ''' Disegna la tabella di inserimento di una nota
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowNote_Tabella_Inserisci() As Table
        ' The header and the input row are built as separate tables, each nested in its own row of
        ' a one-column outer table.
        Try
            Dim table As New Table
            table.Width = Unit.Percentage(100)
            table.CellPadding = 0
            table.CellSpacing = 0

            Dim Tr As TableRow

            Tr = New TableRow
            Dim td As TableCell
            td = New TableCell
            td.Controls.Add(GeneraWindowNote_Tabella_Inserisci_Header)
            Tr.Cells.Add(td)
            table.Rows.Add(Tr)


            Tr = New TableRow
            td = New TableCell
            td.Controls.Add(GeneraWindowNote_Tabella_Inserisci_Dati)
            Tr.Cells.Add(td)
            table.Rows.Add(Tr)


            Return table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Disegnamo l'header della tabella dell'inserimento della nota
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowNote_Tabella_Inserisci_Header() As Table
        Try
            Dim table As New Table
            table.Width = Unit.Percentage(100)
            table.CellPadding = 0
            table.CellSpacing = 0
            table.CssClass = "HeaderTable"

            Dim Tr As TableRow
            Dim th As TableHeaderCell
            Tr = New TableRow
            Tr.CssClass = "HeaderRow"

            th = New TableHeaderCell
            th.Width = Unit.Percentage(84)
            ' The label comes from the Language dictionary when the key exists; otherwise the key
            ' itself is shown.
            If Language.ContainsKey("nota") Then
                th.Text = Language("nota")
            Else
                th.Text = "nota"
            End If
            Tr.Cells.Add(th)

            ' This empty cell keeps the same 6% width as the button column of the note rows, so
            ' the columns line up.
            th = New TableHeaderCell
            th.Width = Unit.Percentage(6)
            th.Text = ""
            Tr.Cells.Add(th)

            table.Rows.Add(Tr)

            Return table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Disegniamo la tabella dell'inserimento della nota
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowNote_Tabella_Inserisci_Dati() As Table
        Try
            Dim table As New Table
            table.Width = Unit.Percentage(100)
            table.CellPadding = 0
            table.CellSpacing = 0
            table.CssClass = "InTable"
            Dim Nt As FunzioniCommenti.Nota = New FunzioniCommenti.Nota

            ' In edit mode the stored note is loaded. A key of zero or less counts as not found:
            ' the thrown exception is logged and the method returns Nothing.
            If Request("azione") = "modificanota" AndAlso (Request("chiavenota") & "").Trim <> "" Then
                Nt = FunzioniOrdiniProduzione.RecuperaNotaCombinazionePresseStampiMescole(Request("chiavenota"), FunzioniCommenti.ModalitaRestituzioneNota.SoloNota)

                If Nt.Chiave <= 0 Then
                    Throw New Exception("er_ RecuperaNotaCombinazionePresseStampiMescole")
                End If
            End If

            Dim Tr As TableRow
            Tr = New TableRow


            Dim td As TableCell
            Dim TextNota As TextBox
            Dim Button As HtmlInputButton

            td = New TableCell
            td.Width = Unit.Percentage(78)
            TextNota = New TextBox
            ' The client script finds this box as ClientID & "_TextNota", so the ID must not
            ' change.
            TextNota.ID = "TextNota"
            TextNota.CssClass = "WhiteTable"
            TextNota.Width = Unit.Percentage(98)
            TextNota.TextMode = TextBoxMode.MultiLine
            TextNota.Rows = 4
            Utility.AssegnaAttributiTextNota(TextNota)
            ' Text posted in the nota parameter wins over the stored text, so a reloaded form
            ' keeps what the user typed. Outside edit mode Nt is a new empty Nota.
            If (Request("nota") & "").Trim <> "" Then
                TextNota.Text = Request("nota")
            Else
                If (Request("chiavenota") & "").Trim <> "" Then
                    TextNota.Text = Nt.Nota
                End If
            End If
            td.Controls.Add(TextNota)
            Tr.Cells.Add(td)

            td = New TableCell
            td.Width = Unit.Percentage(6)
            td.HorizontalAlign = HorizontalAlign.Center


            If Request("azione") = "modificanota" Then
                Button = New HtmlInputButton
                Button.Attributes.Add("class", "ButtonModify")

                Dim Azione As String

                Azione = "app=" & CodificaJs(Request("app"))
                Azione &= "&page=" & CodificaJs(Request("page"))
                Azione &= "&azione=" & CodificaJs(Request("azione"))
                ' confermato=true is sent with the save request.
                Azione &= "&confermato=true"
                GeneraUrl(Azione, True, True, True, True)
                Azione &= "&chiavecombinazione=" & CodificaJs(Request("chiavecombinazione"))
                Azione &= "&chiavenota=" & CodificaJs(Request("chiavenota"))
                ' The string literal is closed, the live textarea value is concatenated in, and
                ' the literal is reopened. The value goes through encodeURIComponent and then
                ' escape, so "a&b" becomes "a%2526b". The handlers apply UrlDecode to the nota
                ' value they read.
                Azione &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"

                Button.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Azione & "','" & CodificaJs(Request("container2")) & "','POST','windownote');")

                td.Controls.Add(Button)
            Else
                ' Only gestionenote mode shows the add button. Any other azione leaves the cell
                ' empty and the text box has no submit action.
                If Request("azione") = "gestionenote" Then
                    Button = New HtmlInputButton
                    Button.Attributes.Add("class", "ButtonAdd")


                    Dim Azione As String

                    Azione = "app=" & CodificaJs(Request("app"))
                    Azione &= "&page=" & CodificaJs(Request("page"))
                    Azione &= "&azione=" & "inseriscinota"
                    GeneraUrl(Azione, True, True, True, True)
                    Azione &= "&chiavecombinazione=" & CodificaJs(Request("chiavecombinazione"))
                    Azione &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"

                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');AjaxExecute('" & Azione & "','" & CodificaJs(Request("container2")) & "','POST','windownote');")

                    td.Controls.Add(Button)
                End If
            End If


            Tr.Cells.Add(td)
            table.Rows.Add(Tr)
            Return table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Funzioni di gestione delle note"


#Region "Inserisci"

    ''' <summary>
    ''' Ricarica la window delle note
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RicaricaWindowNote()
        Try
            ' The script element is added to this control's output. When rendered, it reloads
            ' container2 with azione=gestionenote for the same combination, without the
            ' 'windownote' argument used by the buttons.
            Dim scriptContainer2 As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Azione As String
            Azione = "app=" & CodificaJs(Request("app"))
            Azione &= "&page=" & CodificaJs(Request("page"))
            Azione &= "&azione=" & "gestionenote"
            Azione &= "&chiavecombinazione=" & CodificaJs(Request("chiavecombinazione"))
            GeneraUrl(Azione, True, True, True, True)
            scriptContainer2.InnerHtml = "AjaxExecute('" & Azione & "','" & CodificaJs(Request("container2")) & "','POST');"
            Me.Controls.Add(scriptContainer2)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserisce una nota
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciNota()
        Try
            ' A single timestamp is taken so the creation and modification fields get the same
            ' value.
            Dim dataOperazione As DateTime = DateTime.Now

            Dim Inserimento As Boolean

            ' The current user is passed both as creator and as last modifier. The note text is
            ' URL-decoded once more before it is stored.
            Inserimento = FunzioniOrdiniProduzione.InserisciNotaCombinazionePresseStampiMescole(Request("chiavecombinazione"), System.Web.HttpUtility.UrlDecode(Request("nota")), Login.Utente, dataOperazione, Login.Utente, dataOperazione)

            ' A false result is turned into an exception so it takes the same logging path as a
            ' thrown error.
            If Not Inserimento Then
                Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescole")
            Else
                RicaricaWindowNote()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The window is reloaded on failure too, so the user goes back to the list instead of
            ' a stale form.
            RicaricaWindowNote()
            Exit Sub
        End Try
    End Sub

#End Region

#Region "Modifica"

    ''' <summary>
    ''' Modifica una nota
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModificaNota()
        Try
            ' The note is found by chiavenota alone. The new text, the current user and the
            ' current time are stored as the modification data.
            Dim modificato As Boolean = FunzioniOrdiniProduzione.ModificaNotaCombinazionePresseStampiMescole(Request("chiavenota"), System.Web.HttpUtility.UrlDecode(Request("nota")), Login.Utente, DateTime.Now)
            ' A false return is raised as an exception so it is logged. Both outcomes reload the
            ' window.
            If Not modificato Then
                Throw New Exception("er_ModificaNotaCombinazionePresseStampiMescole")
            Else
                RicaricaWindowNote()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowNote()
            Exit Sub
        End Try
    End Sub

#End Region

#Region "elimina"

    ''' <summary>
    ''' Elimina una nota
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EliminaNota()
        Try
            Dim cancellato As Boolean

            ' Deletion is keyed by chiavenota only; chiavecombinazione is used only for the reload
            ' that follows.
            cancellato = FunzioniOrdiniProduzione.EliminaNotaCombinazionePresseStampiMescole(Request("chiavenota"))

            If Not cancellato Then
                Throw New Exception("er_EliminaNotaCombinazionePresseStampiMescole")
            Else
                RicaricaWindowNote()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The window is reloaded whether or not the deletion succeeded, so the list always
            ' shows what remains stored.
            RicaricaWindowNote()
            Exit Sub
        End Try
    End Sub


#End Region

#End Region

#End Region
End Class
