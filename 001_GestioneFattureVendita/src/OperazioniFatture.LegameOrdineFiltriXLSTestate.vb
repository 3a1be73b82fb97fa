' Links sales invoices to orders and holds the filter set for the invoice-header export. The
' request keys chiavefattura and chiaveordine drive checking, inserting and deleting a link. The
' check returns a message code instead of throwing. Insert and delete then emit a browser script
' that reloads either the link list or the insert window through AjaxExecute, passing the outcome
' code as informazioni. Every method catches its own exceptions, logs them with the current user
' and turns them into codes rather than rethrowing.
Imports TelnoVan
Imports PWKernel
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Runtime.Serialization

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Legami ordini"
    ''' <summary>
    ''' Returns an empty string when the link may be made, an "at_" code for a user warning, or an
    ''' "er_" code when any step throws.
    ''' </summary>
    Private Function ControllaDatiLegameOrdine() As String
        Try
            ' If(..., "") turns a missing request value into an empty string before Trim, and the
            ' key "0" also counts as no order chosen.
            If If(Request("chiaveordine"), "").Trim() = "" OrElse
                If(Request("chiaveordine"), "").Trim() = "0" Then
                Return "at_ordinevuoto"
            End If

            ' CInt throws on a missing or non-numeric invoice key, which lands in the Catch and
            ' yields the error code.
            Dim testataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CInt(Request("chiavefattura")))
            ' A key of zero or less means the invoice was not found, so it is thrown to be logged
            ' rather than silently accepted.
            If testataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If
            ' Stops the same order from being linked twice to one invoice.
            If testataFattura.ListaOrdini.Contains(Request("chiaveordine")) Then
                Return "at_chiaveordineutilizzato"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaPrezziProdotto"
        End Try
    End Function

    ''' <summary>
    ''' Both success and failure reload the link list window; only the informazioni code differs.
    ''' </summary>
    Private Sub EliminaLegameOrdine()
        Try
            If Not FunzioniFattureVendita.EliminaLegameOrdine(CInt(Request("chiavefattura")), CInt(Request("chiaveordine"))) Then Throw New Exception("er_EliminaAcconto")
            VaiWindowLegamiOrdini("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiWindowLegamiOrdini("er_eliminalegameordine")
        End Try
    End Sub

    ''' <summary>
    ''' On success the link list is shown; on failure the insert window is reopened with
    ''' "er_inseriscilegame" so the user stays on the form.
    ''' </summary>
    Private Sub InserisciLegame()
        Dim wObjRecordConn As New System.Data.Odbc.OdbcConnection
        Dim wObjRecordTransaction As OdbcTransaction = Nothing
        Try
            wObjRecordConn.ConnectionString = Login.DBAziendaString
            wObjRecordConn.Open()
            ' The transaction is handed to InserisciLegameOrdine so its writes are committed or
            ' rolled back as one unit.
            wObjRecordTransaction = wObjRecordConn.BeginTransaction()
            If Not FunzioniFattureVendita.InserisciLegameOrdine(wObjRecordConn, wObjRecordTransaction, CInt(Request("chiavefattura")), CInt(Request("chiaveordine"))) Then
                Throw New Exception("er_InserisciLegameOrdine_" & Request("chiavefattura") & "_" & Request("chiaveordine"))
            End If
            wObjRecordTransaction.Commit()
            wObjRecordConn.Close()
            VaiWindowLegamiOrdini("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only when one was started.
            If Not wObjRecordTransaction Is Nothing Then wObjRecordTransaction.Rollback()
            VaiWindowInserisciLegamiOrdini("er_inseriscilegame")
        Finally
            ' After a commit the connection is already closed; this covers the failure path, which
            ' leaves it open.
            If wObjRecordConn.State <> ConnectionState.Closed Then wObjRecordConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the gestionelegamiordine request and a script that disables the windowordini key
    ''' handlers before AjaxExecute posts into the container named by container2.
    ''' </summary>
    Private Sub VaiWindowLegamiOrdini(ByVal Informazioni As String)
        Try
            Dim ValoreScript As New HtmlGenericControl("SCRIPT")
            Dim wUrl As String = "app=" & Request("app")
            wUrl &= "&page=" & Request("page")
            wUrl &= "&azione=gestionelegamiordine"
            wUrl &= "&informazioni=" & Informazioni
            GeneraUrl(wUrl, False, False, True)
            ' The URL's GeneraUrl fragments run in the browser; JavaScriptStringEncode stops quotes or
            ' backslashes in the container name from closing the quoted JavaScript string literal early.
            ValoreScript.InnerHtml = "DeActivateActionKeyList('windowordini');DeActivateFunctionKeyList('toolwindowordini');AjaxExecute('" & wUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowordini')"
            Controls.Add(ValoreScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as VaiWindowLegamiOrdini, but it targets the inseriscilegameordine action and
    ''' the windowinseriscilegameordine window.
    ''' </summary>
    Private Sub VaiWindowInserisciLegamiOrdini(ByVal Informazioni As String)
        Try
            Dim ValoreScript As New HtmlGenericControl("SCRIPT")
            Dim wUrl As String = "app=" & Request("app")
            wUrl &= "&page=" & Request("page")
            wUrl &= "&azione=inseriscilegameordine"
            wUrl &= "&informazioni=" & Informazioni
            GeneraUrl(wUrl, False, False, True)
            ValoreScript.InnerHtml = "DeActivateActionKeyList('windowinseriscilegameordine');DeActivateFunctionKeyList('toolwindowinseriscilegameordine');AjaxExecute('" & wUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowinseriscilegameordine')"
            Controls.Add(ValoreScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Private variables"

    ''' <summary>
    ''' With EmitDefaultValue False, any field left as Nothing is omitted from the serialized form,
    ''' so only the filters that were set are written.
    ''' </summary>
    <DataContract()>
    Public Structure FiltriXLSTestateFatt
        <DataMember(EmitDefaultValue:=False)> Dim OrdinamentoDettaglio As String
        <DataMember(EmitDefaultValue:=False)> Dim OrdinamentoVerso As String
        <DataMember(EmitDefaultValue:=False)> Dim Numero As String
        <DataMember(EmitDefaultValue:=False)> Dim Causale As String
        <DataMember(EmitDefaultValue:=False)> Dim Intestatario As String
        <DataMember(EmitDefaultValue:=False)> Dim ClieFatt As String
        <DataMember(EmitDefaultValue:=False)> Dim ClieSped As String
        <DataMember(EmitDefaultValue:=False)> Dim DataDocIni As String
        <DataMember(EmitDefaultValue:=False)> Dim DataDocFine As String
        <DataMember(EmitDefaultValue:=False)> Dim DataCreazione As String
        <DataMember(EmitDefaultValue:=False)> Dim UtenteCreazione As String
        <DataMember(EmitDefaultValue:=False)> Dim FindItaEst As String
        <DataMember(EmitDefaultValue:=False)> Dim FindIndSped As String
        <DataMember(EmitDefaultValue:=False)> Dim FindDocArch As String
        <DataMember(EmitDefaultValue:=False)> Dim FindinvioMail As String
        <DataMember(EmitDefaultValue:=False)> Dim FindStatoPagamento As String
        <DataMember(EmitDefaultValue:=False)> Dim FindEsitoPagamento As String
        <DataMember(EmitDefaultValue:=False)> Dim FindStatoFattele As String
        <DataMember(EmitDefaultValue:=False)> Dim FindStatoCont As String
        <DataMember(EmitDefaultValue:=False)> Dim ListaChiaviFatture As String
        <DataMember(EmitDefaultValue:=False)> Dim FindAssociazione As String
    End Structure

    ''' <summary>
    ''' The explicit values start at 1, so a variable left at its default of 0 matches neither
    ''' member.
    ''' </summary>
    Private Enum TipoRicerca
        Chiave = 1
        Data = 2
    End Enum

#End Region

End Class
