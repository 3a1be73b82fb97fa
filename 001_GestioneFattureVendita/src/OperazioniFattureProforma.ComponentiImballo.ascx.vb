' Handles packaging components attached to a pro-forma invoice row, driven by request fields:
' editing a component, deleting one, and checking the row's packaging total. Edit and delete pass
' the change to FunzioniFattureProforma and then reload the row's packaging window whether the
' call succeeded or failed, logging any exception against the logged-in user. The check opens its
' own ODBC connection to the company database, loads the row and its packaging entries, and adds a
' warning window when their total differs from the row quantity.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports PWKernel.FunzioniFattureProforma
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniFinanziarie
Imports PWKernel.FunzioniContabiliClienti
Imports PWKernel.FunzioniContabiliFornitori
Imports PWKernel.FunzioniParametriAzienda
Imports PWReport.PWReport
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports Siberix.ReportWriter
Imports System.Globalization

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ' oggetto stringa di connessione
    ' oggetto utility

    ' oggetto contenente le etichette selezionate nella lingua appropriata

    ' oggetto contenente le funzioni associate al profilo dell'utente

    ' oggetto funzioni fatture proforma

    ' oggetto funzioni anagrafiche

    ' formato decimali

#Region "FUNZIONI COMPONENTE IMBALLO"

    ' funzione per la modifica di un componente imballo associato all'imballo
    Private Sub ModificaComponenteImballo()

        Try
            Dim Quantita As Decimal = 0
            ' A missing or blank field leaves the quantity at zero; appending "" turns a missing
            ' request value into an empty string before Trim.
            If Not String.IsNullOrEmpty((Request("quantitacomponente") & "").Trim()) Then
                ' Commas become dots so "2,5" parses as 2.5 under FormatoDecimali; text that fails
                ' to parse throws, so nothing is updated and the error is logged.
                Quantita = Decimal.Parse(Request("quantitacomponente").Replace(",", "."), Me.FormatoDecimali)
            End If

            Dim Scarico As PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NoScarico
            ' Any code other than N, S or V keeps the NoScarico default set above.
            Select Case Request("scarico") & ""
                Case "N"
                    Scarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NoScarico
                Case "S"
                    Scarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.ScaricoComponente
                Case "V"
                    Scarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.ScaricoContenuto
            End Select

            Dim TipoComponente As PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi
            ' This variable has no explicit default, so an unrecognized code leaves it at the
            ' enum's zero value.
            Select Case Request("tipocomponente") & ""
                Case "N"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonEspresso
                Case "E"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Espresso
                Case "I"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Incluso
            End Select

            ' A False result is raised as an exception so it follows the same logging path as a
            ' runtime error.
            If Not Me.FunzioniFattureProforma.ModificaComponenteImballoRigaFattura(Request("chiavecomponenteimballo"), Quantita, Scarico, TipoComponente) Then Throw New Exception("er_ModificaComponenteImballoRigaFattura")

            Me.RicaricaWindowImballiRiga()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The window is reloaded on failure too, so the page keeps showing the stored state.
            Me.RicaricaWindowImballiRiga()
        End Try

    End Sub

    ' funzione per l'eliminazione di un componente imballo associato all'imballo
    Private Sub EliminaComponenteImballo()

        Try

            If Not Me.FunzioniFattureProforma.EliminaComponenteImballoRigaFattura(Request("chiavecomponenteimballo")) Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")

            Me.RicaricaWindowImballiRiga()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Me.RicaricaWindowImballiRiga()
        End Try

    End Sub

    ' funzione di controllo della quantità associata al documento
    Private Sub ControllaImballiRiga()

        Dim Conn As New OdbcConnection

        Try

            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()

            ' recupero informazione riga
            Dim ParametriRiga As RigaFatturaProforma = Me.FunzioniFattureProforma.RecuperaRigaFatturaProforma(Conn, Request("chiaveriga"), False)
            ' A key of zero or less is taken to mean the row was not found.
            If ParametriRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))

            ' recupero informazioni imballi
            Dim ListaImballi As ArrayList = Me.FunzioniFattureProforma.RecuperaImballiRigaFattura(Conn, ParametriRiga.Chiave)
            If ListaImballi.Count > 0 Then

                ' totale imballi
                Dim QuantitaImballi As Decimal = 0
                For Each RigaImballi As ImballoRigaFattura In ListaImballi

                    ' Only entries with a blank component code are summed, so component lines do
                    ' not count. For example, packages of 4 and 6 plus one component line give a
                    ' total of 10.
                    If (RigaImballi.CodiceComponente & "").Trim() = "" Then QuantitaImballi += RigaImballi.QuantitaAssegnata

                Next

                ' For example, a row quantity of 12 against a total of 10 adds the warning window.
                ' With no packaging entries, the check is skipped entirely.
                If QuantitaImballi <> ParametriRiga.Quantita Then Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_quantitaassociataimballi", Request))

            End If

            Conn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        Finally
            ' Closes the connection if an exception skipped the Close call above.
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()

        End Try

    End Sub

#End Region

End Class
