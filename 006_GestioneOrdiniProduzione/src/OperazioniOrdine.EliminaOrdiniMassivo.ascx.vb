' Deletes production orders in bulk from a comma-separated key list in the request, then builds a
' popup window for a new combination. Each order is read without a transaction, checked, and
' deleted inside its own pair of transactions on the company and archive connections. Per-order
' failures are collected in a dictionary keyed by order key, and the page is then sent to order
' search and, if any failed, to an error window. A failure outside the per-order handler stops the
' remaining keys, but orders already committed stay deleted.
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports WebWindow
Imports ControlliGrafici

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Eliminazione massiva ordini produzione"
    'gestione eliminazione
    Private Sub EliminaOrdiniMassivo()
        ' Two separate company connections: cnz serves reads outside any transaction, and cn
        ' carries the company-side deletion transaction.
        Dim cn, cnz, cna As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Dim trz As OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            cnz.ConnectionString = Login.DBAziendaString
            cnz.Open()
            cna.ConnectionString = Login.DBArchivioString
            cna.Open()
            Dim Ordine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim LogEliminazione As New Dictionary(Of String, String)
            'eliminzione richiesta ordine produzione
            'tramite chiave
            If (Request("keyordini") Is Nothing OrElse Request("keyordini").Trim = "") = False Then
                Dim UsaNumOrdProdComeNumLotto As Boolean = False
                If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) Then
                    UsaNumOrdProdComeNumLotto = True
                End If
                ' A non-numeric entry makes CInt throw outside the per-order handler, so it aborts
                ' the remaining keys through the outer catch.
                Dim keyordine As String() = Request("keyordini").Trim.Split(CChar(","))
                For Each k In keyordine
                    Ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cnz, CInt(k), False, Nothing)
                    ' A key that finds no order throws here, also outside the per-order handler,
                    ' which ends the whole batch rather than logging only that key.
                    If Ordine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & k)
                    End If
                    ' Orders in this state are skipped silently and not reported in the error
                    ' list.
                    If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.RecuperoOrdine Then
                        Continue For
                    End If
                    Try
                        tr = cn.BeginTransaction
                        trz = cna.BeginTransaction
                        Dim ControllaListeMovimentazioneAperte As Boolean
                        ' A missing or blank parameter disables the check; any other value must
                        ' parse as a Boolean or the exception is logged for this order.
                        If ListaParametri.ContainsKey("CONTROLLALISTEMOVAPERTE") AndAlso (ListaParametri("CONTROLLALISTEMOVAPERTE") Is Nothing OrElse ListaParametri("CONTROLLALISTEMOVAPERTE").Trim = "") = False Then
                            ControllaListeMovimentazioneAperte = Boolean.Parse(ListaParametri("CONTROLLALISTEMOVAPERTE"))
                        Else
                            ControllaListeMovimentazioneAperte = False
                        End If
                        If ControllaListeMovimentazioneAperte Then
                            If FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(cn, tr, Ordine.Chiave, True, True).Count > 0 Then
                                Throw New Exception("at_listeaperte")
                            End If
                        End If

                        ' Counts rows in dt_ordprz_vers for this order; any row blocks the
                        ' deletion.
                        If Utility.GetCodeValue(cnz, "dt_ordprz_vers", Ordine.Chiave, "CHIAVEORDINE", "COUNT(*)", True, Nothing, "", -1) > 0 Then
                            Throw New Exception("at_presentiversamenti")
                        End If
                        If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pausa Then
                            Throw New Exception("at_ordineinpausa")
                        End If
                        ' The deletion gets both connections and both transactions, so its writes
                        ' commit or roll back with this order's pair.
                        Dim Disponibilita As Boolean = FunzioniOrdiniProduzione.EliminaOrdineProduzione(cnz, cn, tr, cna, trz, Ordine.Chiave)
                        If Not Disponibilita Then
                            Throw New Exception("er_eliminaordineproduzione")
                        End If
                        ' The two transactions commit one after the other, company first, not as
                        ' one atomic unit.
                        tr.Commit()
                        ' Clearing each transaction after its commit keeps the catch from rolling
                        ' back work already committed; if trz.Commit fails, only trz is rolled
                        ' back.
                        tr = Nothing
                        trz.Commit()
                        trz = Nothing
                    Catch ex As Exception
                        If tr IsNot Nothing Then
                            tr.Rollback()
                        End If
                        If trz IsNot Nothing Then
                            trz.Rollback()
                        End If
                        ' Reset so the next order and the outer handler never touch a finished
                        ' transaction.
                        tr = Nothing
                        trz = Nothing
                        Utility.LogRecord(ex, Login.Utente)
                        ' Dictionary.Add throws on a repeated key, so a key appearing twice in the
                        ' list with two failures escapes to the outer handler.
                        LogEliminazione.Add(Ordine.Chiave, ex.Message)
                    End Try

                Next
            End If

            cn.Close()
            cnz.Close()
            cna.Close()
            VaiRicercaOrdine("")
            If LogEliminazione.Count > 0 Then
                VaiFinestraErroriOpMassive(LogEliminazione)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Reached when the per-order catch itself fails or a lookup throws; rolls back any
            ' transaction still open.
            If tr IsNot Nothing Then
                tr.Rollback()
            End If
            If trz IsNot Nothing Then
                trz.Rollback()
            End If
            VaiRicercaOrdine("er_eliminazioneordini")
        Finally
            ' Closes whatever the normal path or an exception left open.
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
            If cnz.State <> ConnectionState.Closed Then
                cnz.Close()
            End If
            If cna.State <> ConnectionState.Closed Then
                cna.Close()
            End If
        End Try
    End Sub
#End Region

#Region "Finestra report nuova combinazione"
    Private Sub GeneraWindowNuovaCombinazione()
        Try
            ' Shows a titled window sized 650 by 350, with its contents filled by
            ' GeneraWindowNuovaCombinazione_Tabella.
            Dim Finestra As New WebWindow.WebWindow(Login, "windownuovacombinazione", True, Request("container2"))
            ' Falls back to the raw key as title when no translation exists.
            If Language.ContainsKey("nuovacombinazione") Then
                Finestra.Title = Language("nuovacombinazione")
            Else
                Finestra.Title = "nuovacombinazione"
            End If
            Finestra.Width = 650
            Finestra.Height = 350
            GeneraWindowNuovaCombinazione_Tabella(Finestra)

            ' The ids deactivated on close must match the ids given to the two keyboard managers
            ' below.
            Finestra.OnCloseWindow &= "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');"
            Me.Controls.Add(Finestra)
            Dim ActionKeys As New KeyboardManager.KeyboardButtonsListAction
            ' Enter is routed to the element whose id is the control's ClientID followed by
            ' _ButtonConferma.
            ActionKeys.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKeysList As New KeyboardManager(Login, ActionKeys, "windownuovacombinazione")
            Me.Controls.Add(ActionKeysList)

            Dim FunctionKeysListTool As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindownuovacombinazione")
            Me.Controls.Add(FunctionKeysListTool)
            Dim CNT As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            CNT.ID = "Container4"
            Me.Controls.Add(CNT)
            CNT = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            CNT.ID = "Container5"
            Me.Controls.Add(CNT)
        Catch ex As Exception
            ' Errors are only logged, so a failure leaves the window partly built or absent
            ' without telling the user.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
