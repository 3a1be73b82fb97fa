' Deletes label rows and changes label quantities in response to an HTTP request, delegating every
' database change to FunzioniEtichette. Inputs come from the request values "chiave", "quantita",
' "rigariferimento", "tiporigariferimento" and "tabattuale". One group of methods works on the
' pending table and the other on the definitive table. Each method catches its own errors and
' reports them only through Utility.LogRecord with the logged-in user, so callers get no return
' value or exception. A kernel call that returns False is turned into an exception carrying a code
' string, so it reaches the same log. ModificaRiga opens its own ODBC connection and transaction,
' so its lookup and update commit or roll back together.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniEtichette
Imports PopUpRicerca
Imports System.Data.Odbc

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    'Dichiarazione oggetti globali di pagina

#Region "Metodi Tabella Sospesi"
    ''' <summary>
    ''' Deletes one pending label identified by "chiave". Appending "" turns a missing parameter
    ''' into an empty string, so the kernel call always receives a string rather than Nothing.
    ''' </summary>
    Public Sub EliminaRigaInSospeso()
        Try
            If Not FunzioniEtichette.EliminaEtichetta_InSospeso(Request("chiave") & "") Then
                ' The code string becomes the logged message, which lets the log tell a kernel
                ' refusal apart from a runtime error.
                Throw New Exception("er_EliminaEtichetta_InSospeso")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the pending labels of the current tab type that are linked to one reference row. A
    ''' blank or missing rigariferimento defaults to 0. Non-numeric text makes CType throw, so the
    ''' error is logged and nothing is deleted.
    ''' </summary>
    Public Sub EliminaTutteRigheInSospeso()
        Try
            Dim rigariferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then rigariferimento = CType(Request("rigariferimento"), Integer)

            Dim testatariferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then testatariferimento = CType(Request("testatariferimento"), Integer)

            ' tabattuale has no blank fallback. A missing or empty value makes Integer.Parse
            ' throw, which aborts the request before any delete. The parsed integer is assigned to
            ' the TipoEtichetta enum without a range check.
            Dim tabattuale As PWKernel.FunzioniEtichette.TipoEtichetta = Integer.Parse((Request("tabattuale") & "").Trim)
            ' The request value is compared with numeric codes, and each code selects one
            ' TipoRiferimento. For example, tiporigariferimento=3 deletes the row's labels under
            ' TipoRiferimento.DDT. A code that matches no case falls through the Select, so
            ' nothing is deleted and nothing is logged.
            Select Case Request("tiporigariferimento")
                Case 1
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.DDTFornitore, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 2
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.AllestimentiVendita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 3
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.DDT, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.PackingList, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 5
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.FatturaVendita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 6
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.ProduzioneInterna, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 7
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.Inventario, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 8
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.MovimentiMagazzino, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(TipoRiferimento.FatturaDifferita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the quantity of one pending label. A blank or missing quantita leaves 0.0, which is
    ''' passed on as the new quantity.
    ''' </summary>
    Public Sub ModificaRigaInSospeso()
        Try
            Dim quantita As Double = 0.0
            ' Commas are replaced with dots before parsing with FormatoDecimali, so "3,25" and
            ' "3.25" both reach Double.Parse as "3.25". Text that still cannot be parsed throws
            ' and is logged.
            If (Request("quantita") & "").Trim <> "" Then quantita = Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            ' The key is passed as text, exactly as in EliminaRigaInSospeso.
            If Not FunzioniEtichette.ModificaEtichetta_InSospeso(Request("chiave") & "", quantita) Then
                Throw New Exception("er_ModificaEtichetta_InSospeso")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Metodi Tabella definitiva"
    ''' <summary>
    ''' Counterpart of EliminaRigaInSospeso for the definitive table, using the same key handling
    ''' and the same failure path.
    ''' </summary>
    Public Sub EliminaRiga()
        Try
            If Not FunzioniEtichette.EliminaEtichetta(Request("chiave") & "") Then
                Throw New Exception("er_EliminaEtichetta")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of EliminaTutteRigheInSospeso for the definitive table. It parses the same
    ''' parameters and calls EliminaEtichetteTipo_DaRiferimento with the same reference row and tab
    ''' type.
    ''' </summary>
    Public Sub EliminaTutteRighe()
        Try
            Dim rigariferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then rigariferimento = CType(Request("rigariferimento"), Integer)

            Dim testatariferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then testatariferimento = CType(Request("testatariferimento"), Integer)

            Dim tabattuale As PWKernel.FunzioniEtichette.TipoEtichetta = Integer.Parse((Request("tabattuale") & "").Trim)

            ' The code-to-TipoRiferimento mapping matches the pending version, so a new reference
            ' type has to be added in every bulk-delete method.
            Select Case Request("tiporigariferimento")
                Case 1
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.DDTFornitore, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 2
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.AllestimentiVendita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 3
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.DDT, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.PackingList, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 5
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.FatturaVendita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 6
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.ProduzioneInterna, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 7
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.Inventario, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 8
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.MovimentiMagazzino, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichetteTipo_DaRiferimento(TipoRiferimento.FatturaDifferita, rigariferimento, tabattuale) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Changes a definitive label's quantity inside one ODBC transaction on the company database.
    ''' It first loads the label and then updates it using the loaded ChiaveQr, so the update
    ''' depends on the read.
    ''' </summary>
    Public Sub ModificaRiga()
        Dim cn As New OdbcConnection
        ' t starts as Nothing so the Catch can tell whether BeginTransaction was reached. If Open
        ' fails, there is no transaction to roll back.
        Dim t As OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            t = cn.BeginTransaction
            Dim quantita As Double = 0.0
            ' Same parsing as ModificaRigaInSospeso: a blank value yields 0.0, and commas become
            ' dots.
            If (Request("quantita") & "").Trim <> "" Then quantita = Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)


            ' The lookup uses the same connection and transaction as the update, so the ChiaveQr
            ' it returns is read inside the transaction the update commits.
            Dim er As PWKernel.FunzioniEtichette.Etichetta = FunzioniEtichette.RecuperaEtichetta(cn, t, Request("chiave"))
            ' A returned Chiave of zero or less is treated as a failed lookup. The message
            ' includes the requested key, for example "er_RecuperaEtichetta_57", and the Catch
            ' rolls the transaction back.
            If er.Chiave <= 0 Then
                Throw New Exception("er_RecuperaEtichetta_" & Request("chiave"))
            End If

            ' ModificaEtichetta receives the key, the new quantity and the looked-up ChiaveQr. A
            ' False return becomes an exception, so the read and the update are undone as one
            ' unit.
            If Not FunzioniEtichette.ModificaEtichetta(cn, t, Request("chiave") & "", quantita, er.ChiaveQr) Then
                Throw New Exception("er_ModificaEtichetta_" & Request("chiave"))
            End If

            ' Commit happens only after both calls succeed. The connection is closed here, and
            ' Finally checks the state again.
            t.Commit()
            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only when the transaction was actually begun, and only after the error
            ' has been logged.
            If Not t Is Nothing Then
                t.Rollback()
            End If
        Finally
            ' Closes the connection on every failure path, including after a rollback. The state
            ' check avoids a second Close after the success path has already closed it.
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes pending labels linked to a reference row, as EliminaTutteRigheInSospeso does, but it
    ''' never reads tabattuale. The kernel call therefore receives only the reference type and row,
    ''' and a blank tabattuale does not stop it.
    ''' </summary>
    Public Sub EliminaSospesi()
        Try
            Dim rigariferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then rigariferimento = CType(Request("rigariferimento"), Integer)

            Dim testatariferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then testatariferimento = CType(Request("testatariferimento"), Integer)

            ' Uses the same numeric code mapping as the other bulk deletes, and a value outside
            ' the listed codes deletes nothing silently.
            Select Case Request("tiporigariferimento")
                Case 1
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.DDTFornitore, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 2
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.AllestimentiVendita, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If

                Case 3
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.DDT, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.PackingList, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 5
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.FatturaVendita, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 6
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.ProduzioneInterna, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 7
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.Inventario, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 8
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.MovimentiMagazzino, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
                Case 4
                    If Not FunzioniEtichette.EliminaEtichette_InSospeso_DaRiferimento(TipoRiferimento.FatturaDifferita, rigariferimento) Then
                        Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    End If
            End Select

        Catch ex As Exception
            ' Any failure ends here, including a non-numeric rigariferimento or a kernel refusal.
            ' The caller receives no signal that the delete did not happen.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
