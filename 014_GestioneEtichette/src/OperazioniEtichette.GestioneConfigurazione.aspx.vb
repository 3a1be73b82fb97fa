' Manages label-printing configurations in a user control: it builds the header of the
' configuration window, checks posted form fields, and inserts, updates, cancels, restores or
' deletes a configuration through FunzioniStampe. Insert and update open an ODBC connection to the
' company database and run the kernel call inside a transaction. They commit on success; on any
' exception they show the message in a PWWindow, log it and roll back. Cancel, restore and delete
' use only the "chiave" request value and only log failures. RicaricaPrincipale emits a script
' that reloads the main page into the container named by the request.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniStampe
Imports System.Drawing.Printing

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl


#Region "Funzioni Config"
    ''' <summary>
    ''' Builds a one-row table with a 60-pixel icon cell and a text cell, then appends it to Window.
    ''' The text depends on whether azione is "modificaconfig". Errors are only logged, so the
    ''' window can be left without this header.
    ''' </summary>
    Private Sub GeneraWindowConfig_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)

            Dim IconContainer As New HtmlControls.HtmlGenericControl("DIV")
            IconContainer.Attributes.Add("Class", "IconDiv Barcode")
            Cella.Controls.Add(IconContainer)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            ' Request returns Nothing for a missing key, and If(...,"") turns that into an empty
            ' string so Trim cannot fail. Any other action, including none, gets the "add"
            ' explanation.
            If (If(Request("azione"), "").Trim = "modificaconfig") Then
                ' When the translation is missing, the key itself is shown as the text.
                Cella.Text = If(Language.ContainsKey("spiegazionemodificaconfig"), Language("spiegazionemodificaconfig"), "spiegazionemodificaconfig")
            Else
                Cella.Text = If(Language.ContainsKey("spiegazioneaggiungiconfig"), Language("spiegazioneaggiungiconfig"), "spiegazioneaggiungiconfig")
            End If

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order and returns the key of the first one that fails, so only
    ''' one message appears at a time. For example, if both tipologia and stampante are blank, it
    ''' returns "at_tipologia". An empty string means every check passed.
    ''' </summary>
    Private Function ControllaDatiConfigurazione() As String
        Try
            If If(Request("tipologia"), "").Trim = "" Then
                Return "at_tipologia"
            ElseIf If(Request("stampante"), "").Trim = "" Then
                Return "at_stampante"
            ElseIf If(Request("formato"), "").Trim = "" Then
                Return "at_formato"
            Else
                Dim Copie As Integer = 0
                ' copie must parse as an integer greater than zero: "3" passes, while "0", "-2",
                ' "abc" and "2.5" all return "at_copie".
                If If(Request("copie"), "").Trim = "" OrElse Integer.TryParse(If(Request("copie"), "").Trim, Copie) = False OrElse Copie <= 0 Then Return "at_copie"
                Return ""
            End If
        Catch ex As Exception
            ' On an exception it returns an error key instead of an empty string, so the caller
            ' does not treat the data as valid.
            Return "er_ControllaDatiConfigurazione"
        End Try
    End Function

    ''' <summary>
    ''' Reads the posted fields, converts them to kernel types and inserts a new configuration
    ''' inside a transaction on the company database.
    ''' </summary>
    Private Sub InserisciConfigurazione()
        Dim DBAzienda As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTransaction = DBAzienda.BeginTransaction()

            ' An optional enum field stays 0 when it is blank. Non-numeric text makes CInt throw
            ' into the catch. "2" becomes enum value 2 without any check that the value is
            ' defined.
            Dim Tip As PWKernel.FunzioniStampe.Tipologia = 0
            If If(Request("tipologia"), "").Trim <> "" Then Tip = CType(CInt(If(Request("tipologia"), "").Trim), PWKernel.FunzioniStampe.Tipologia)

            Dim ModCopie As PWKernel.FunzioniStampe.enumModalitaCopie = 0
            If If(Request("modcopie"), "").Trim <> "" Then ModCopie = CType(CInt(If(Request("modcopie"), "").Trim), PWKernel.FunzioniStampe.enumModalitaCopie)

            Dim Sovrascrivi As PWKernel.FunzioniStampe.SovrascriviDefault = 0
            If If(Request("sovrascrivi"), "").Trim <> "" Then Sovrascrivi = CType(CInt(If(Request("sovrascrivi"), "").Trim), PWKernel.FunzioniStampe.SovrascriviDefault)

            Dim AutoStampa As PWKernel.FunzioniStampe.EnumAutoStampa = 0
            If If(Request("autostampa"), "").Trim <> "" Then AutoStampa = CType(CInt(If(Request("autostampa"), "").Trim), PWKernel.FunzioniStampe.EnumAutoStampa)

            Dim IncrementaEtich As Boolean = False
            ' Boolean.Parse accepts "true" or "false" in any letter case; any other text throws
            ' and aborts the insert.
            If If(Request("incrementaetich"), "").Trim <> "" Then IncrementaEtich = Boolean.Parse(If(Request("incrementaetich"), "").Trim)

            Dim UtilizzaPalletID As Boolean = False
            If If(Request("utilizzapalletid"), "").Trim <> "" Then UtilizzaPalletID = Boolean.Parse(If(Request("utilizzapalletid"), "").Trim)

            Dim RichiediElemento As Boolean = False
            If If(Request("richiedielemento"), "").Trim <> "" Then RichiediElemento = Boolean.Parse(If(Request("richiedielemento"), "").Trim)

            ' Integer.Parse throws on a blank or non-numeric copie, so ControllaDatiConfigurazione
            ' needs to have passed first.
            Dim Copie As Integer = Integer.Parse(If(Request("copie"), "").Trim)
            Dim Naz As Integer = 0
            If If(Request("nazione"), "").Trim <> "" Then Naz = Integer.Parse(If(Request("nazione"), "").Trim)

            ' The kernel reports failure by returning False. That result is turned into an
            ' exception carrying a message key, so the catch block shows it and rolls back. Text
            ' fields are passed trimmed and may be empty.
            If FunzioniStampe.InserisciConfigurazione(DBAzienda, DBTransaction, If(Request("causale"), "").Trim, Tip, If(Request("prodotto"), "").Trim, If(Request("formato"), "").Trim, If(Request("stampante"), "").Trim, If(Request("loghi"), "").Trim, Naz, If(Request("elemento"), "").Trim, CInt(If(Request("copie"), "").Trim), If(Request("utente"), "").Trim, ModCopie, Sovrascrivi, AutoStampa, If(Request("codastampa"), "").Trim, _
                                                            IncrementaEtich, UtilizzaPalletID, RichiediElemento) = False Then
                Throw New Exception("er_InserisciConfigurazione")
            Else
                ' The commit must happen before the connection closes; otherwise the insert would
                ' not be kept.
                DBTransaction.Commit()
                DBAzienda.Close()
            End If
        Catch ex As Exception
            ' ex.Message, either a key such as "er_InserisciConfigurazione" or a framework
            ' message, becomes the text of the error window.
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ex.Message, Request, "", "", "", "", "", ""))

            Utility.LogRecord(ex, Login.Utente)
            ' DBTransaction is set only after BeginTransaction succeeds, so a failure while
            ' opening the connection skips the rollback.
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()

        Finally
            ' Closes the connection when an error left it open, for example after a rollback.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the configuration identified by chiave, using the same field conversions as the
    ''' insert and passing them as one ConfigurazioneStampa value.
    ''' </summary>
    Private Sub ModificaConfigurazione()
        Dim DBAzienda As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            Dim Chiave As Integer = 0
            ' chiave is parsed before the connection is opened, so a non-numeric key fails without
            ' touching the database.
            If Integer.TryParse(If(Request("chiave"), "").Trim, Chiave) = False Then Throw New Exception("er_ChiaveConfigurazione")

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTransaction = DBAzienda.BeginTransaction()

            Dim Copie As Integer = Integer.Parse(If(Request("copie"), "").Trim)

            Dim Tip As PWKernel.FunzioniStampe.Tipologia = 0
            If If(Request("tipologia"), "").Trim <> "" Then Tip = CType(CInt(If(Request("tipologia"), "").Trim), PWKernel.FunzioniStampe.Tipologia)

            Dim ModCopie As PWKernel.FunzioniStampe.enumModalitaCopie = 0
            If If(Request("modcopie"), "").Trim <> "" Then ModCopie = CType(CInt(If(Request("modcopie"), "").Trim), PWKernel.FunzioniStampe.enumModalitaCopie)

            Dim Sovrascrivi As PWKernel.FunzioniStampe.SovrascriviDefault = 0
            If If(Request("sovrascrivi"), "").Trim <> "" Then Sovrascrivi = CType(CInt(If(Request("sovrascrivi"), "").Trim), PWKernel.FunzioniStampe.SovrascriviDefault)

            Dim AutoStampa As PWKernel.FunzioniStampe.EnumAutoStampa = 0
            If If(Request("autostampa"), "").Trim <> "" Then AutoStampa = CType(CInt(If(Request("autostampa"), "").Trim), PWKernel.FunzioniStampe.EnumAutoStampa)

            Dim IncrementaEtich As Boolean = False
            If If(Request("incrementaetich"), "").Trim <> "" Then IncrementaEtich = Boolean.Parse(If(Request("incrementaetich"), "").Trim)

            Dim UtilizzaPalletID As Boolean = False
            If If(Request("utilizzapalletid"), "").Trim <> "" Then UtilizzaPalletID = Boolean.Parse(If(Request("utilizzapalletid"), "").Trim)

            Dim RichiediElemento As Boolean = False
            If If(Request("richiedielemento"), "").Trim <> "" Then RichiediElemento = Boolean.Parse(If(Request("richiedielemento"), "").Trim)

            Dim Naz As Integer = 0
            If If(Request("nazione"), "").Trim <> "" Then Naz = Integer.Parse(If(Request("nazione"), "").Trim)

            Dim Dati As PWKernel.FunzioniStampe.ConfigurazioneStampa = Nothing

            Dati.Causale = If(Request("causale"), "").Trim
            Dati.Tipologia = Tip
            Dati.Prodotto = If(Request("prodotto"), "").Trim
            Dati.Formato = If(Request("formato"), "").Trim
            Dati.Stampante = If(Request("stampante"), "").Trim
            Dati.Loghi = If(Request("loghi"), "").Trim
            Dati.Nazione = Naz
            Dati.Elemento = If(Request("elemento"), "").Trim
            Dati.Copie = Copie
            Dati.utente = If(Request("utente"), "").Trim
            Dati.modCopie = ModCopie
            Dati.Sovrascrivi = Sovrascrivi
            Dati.AutoStampa = AutoStampa
            Dati.CodaStampa = If(Request("codastampa"), "").Trim
            Dati.IncrementaEtich = IncrementaEtich
            Dati.UtilizzaPalletID = UtilizzaPalletID
            Dati.RichiediElemento = RichiediElemento

            ' A False result is raised as "er_ModificaConfigurazione", which leads to the error
            ' window, the log entry and a rollback.
            If FunzioniStampe.ModificaConfigurazione(DBAzienda, DBTransaction, Chiave, Dati) = False Then
                Throw New Exception("er_ModificaConfigurazione")
            Else
                DBTransaction.Commit()
                DBAzienda.Close()
            End If
        Catch ex As Exception
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ex.Message, Request, "", "", "", "", "", ""))

            Utility.LogRecord(ex, Login.Utente)
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()

        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the raw, trimmed key string to the kernel. A blank key or a False result raises an
    ''' exception that is only logged: no window is shown and the caller is not told.
    ''' </summary>
    Private Sub AnnullaConfig()
        Try
            If If(Request("chiave"), "").Trim = "" Then
                Throw New Exception("er_annullaconfig")
            Else
                Dim result As Boolean = FunzioniStampe.AnnullaConfig(If(Request("chiave"), "").Trim)
                If result = False Then
                    ' The key is appended to the message, so the log shows which configuration
                    ' failed, for example "er_AnnullaConfig_15".
                    Throw New Exception("er_AnnullaConfig_" & If(Request("chiave"), "").Trim)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as AnnullaConfig. A blank key reuses the "er_annullaconfig" message.
    ''' </summary>
    Private Sub RipristinaConfig()
        Try
            If If(Request("chiave"), "").Trim = "" Then
                Throw New Exception("er_annullaconfig")
            Else
                Dim result As Boolean = FunzioniStampe.RipristinaConfig(If(Request("chiave"), "").Trim)
                If result = False Then
                    Throw New Exception("er_RipristinaConfig_" & If(Request("chiave"), "").Trim)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as AnnullaConfig. A blank key also logs "er_annullaconfig".
    ''' </summary>
    Private Sub EliminaConfig()
        Try
            If If(Request("chiave"), "").Trim = "" Then
                Throw New Exception("er_annullaconfig")
            Else
                Dim result As Boolean = FunzioniStampe.EliminaConfig(If(Request("chiave"), "").Trim)
                If result = False Then
                    Throw New Exception("er_EliminaConfig_" & If(Request("chiave"), "").Trim)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Emits a script that reloads the main list in its container. With elimina True, the query
    ''' also carries elimina=true.
    ''' </summary>
    Private Sub RicaricaPrincipale(Optional ByVal elimina As Boolean = False)
        'Ricarico il Main
        Try
            Dim ScriptExe As New HtmlControls.HtmlGenericControl("SCRIPT")

            ' The query starts from the current app, with page=6 and an empty azione. It is handed
            ' to GeneraUrl before the optional elimina flag is appended.
            Dim Qs As String = "app=" & Request("app")
            Qs += "&page=6"
            Qs += "&azione="
            GeneraUrl(Qs, True, True, True, True)
            If elimina = True Then
                Qs &= "&elimina=true"
            End If

            ' JavaScriptStringEncode escapes quotes and backslashes, so neither the query nor
            ' container1 can close the single-quoted script literals early.
            ScriptExe.InnerHtml = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Qs) & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(ScriptExe)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Requires exactly one of lotto or checkfittizio. A lotto together with checkfittizio "true"
    ''' returns "at_sel1opzione", and so does a blank lotto with checkfittizio blank or "false". Any
    ''' other combination returns an empty string.
    ''' </summary>
    Private Function ControllaDatiEtichettaLottoProdotto() As String
        Try
            ' checkfittizio is parsed only when both fields are filled. For example, lotto="L1"
            ' with checkfittizio="True" gives ck=True. Text that is not a boolean throws and
            ' returns "er_controlladati".
            Dim ck As Boolean = If(If(Request("lotto"), "").Trim <> "" AndAlso If(Request("checkfittizio"), "").Trim <> "", Boolean.Parse(If(Request("checkfittizio"), "").Trim), False)
            If ck = True Then
                Return "at_sel1opzione"
            ElseIf If(Request("lotto"), "").Trim = "" AndAlso ((If(Request("checkfittizio"), "").Trim = "") OrElse ((If(Request("checkfittizio"), "").Trim <> "") AndAlso (If(Request("checkfittizio"), "").Trim = "false"))) Then
                Return "at_sel1opzione"
            Else
                Return ""
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladati"
        End Try
    End Function

End Class
