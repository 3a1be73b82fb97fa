' Checks the label-printing form posted with the request and returns an empty string when printing
' may go ahead, or a message key when it may not. One ODBC connection to the company database is
' opened and shared by every lookup. Depending on the print mode, the code walks either the posted
' versamento keys or the posted order-row keys. For each key it loads the production order and its
' element record, fetches the matching print configurations, and reads the per-label request
' fields, named from the key, the configuration key and the label index.
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports System.Web.UI
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns "" when at least one label with a positive copy count is flagged to print. Returns
    ''' "at_palletid" or "at_selezionastampa" for input problems, and
    ''' "er_controlladatistampaetichetta" for any exception.
    ''' </summary>
    Private Function ControllaDatiStampaEtichetta() As String
        ' Created outside the Try so that the Finally block can check its state even when Open
        ' fails.
        Dim ConnessioneVar As New System.Data.Odbc.OdbcConnection
        Try
            ConnessioneVar.ConnectionString = Login.DBAziendaString
            ConnessioneVar.Open()

            Dim configurazioni As ArrayList = Nothing
            Dim ordine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim versamento As New PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione
            Dim programma As New PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
            Dim dettaglioordine As New PWKernel.FunzioniElementi.AnagraficaElementi
            ' qtacopie is reset for each label index. almenoUnaStampa accumulates across every key
            ' and configuration and alone decides the "at_selezionastampa" result at the end.
            Dim qtacopie As Integer = 0
            Dim almenoUnaStampa As Boolean = False
            ' Appending "" turns a missing request field into an empty string so Trim cannot fail.
            ' Any mode other than "versamenti", including a missing one, goes to the order-row
            ' branch.
            If (Request("modalitastampaetich") & "").Trim() = "versamenti" Then
                For Each chiaveuv As String In (Request("chiaviversamenti") & "").Trim() _
                    .ToString().Split(",")

                    versamento = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(ConnessioneVar, chiaveuv)
                    ' A Chiave of zero or less means the record was not found. The thrown message
                    ' is only logged; the caller receives the generic error key.
                    If versamento.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaVersamentoProduzione_" & chiaveuv)
                    Else
                        ' In "CaricoSettimanale" mode the order is reached through the
                        ' versamento's programma and its ChiaveOrdine. Otherwise it is read
                        ' directly from versamento.ChiaveOrdine.
                        If (Request("vaia") & "").Trim() <> "" AndAlso
                            (Request("vaia") & "").Trim() = "CaricoSettimanale" Then
                            programma = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(ConnessioneVar,
                                                                                        versamento.ChiaveProgramma)
                            If programma.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaProgrammaProduzione_" & versamento.ChiaveProgramma)
                            Else
                                ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneVar,
                                                                                            programma.ChiaveOrdine)
                                If ordine.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaRigaOrdineProduzione_" & programma.ChiaveOrdine)
                                End If
                            End If
                        Else
                            ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneVar, versamento.ChiaveOrdine)
                            If ordine.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & versamento.ChiaveOrdine)
                            End If
                        End If

                        dettaglioordine = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(ConnessioneVar,
                                                                                                   Nothing,
                                                                                                   ordine)

                        ' This branch asks for ProvaElettrica configurations, while the order-row
                        ' branch asks for EtichettaProdotto. Both filter by product, nation,
                        ' element code, user and the optional format and printer fields.
                        configurazioni = FunzioniStampe.RecuperaConfigurazioni(ConnessioneVar, PWKernel.FunzioniStampe.Tipologia.ProvaElettrica,
                                                                                        "", ordine.CodiceProdotto, dettaglioordine.Nazione,
                                                                                        (dettaglioordine.Codice & "").Trim(),
                                                                                        Login.Utente, (Request("findformato") & "").Trim(),
                                                                                        (Request("findstampante") & "").Trim())

                        ' The lookup result is tested against both Nothing and DBNull before its
                        ' Count is read.
                        If Not configurazioni Is Nothing AndAlso Not configurazioni Is DBNull.Value AndAlso
                                configurazioni.Count > 0 Then
                            For Each etich As PWKernel.FunzioniStampe.ConfigurazioneStampa In configurazioni
                                Dim numetichdastamp As Integer

                                ' A missing or non-numeric count makes Integer.Parse throw, which
                                ' ends in the error key. For example, numetichtostamp_12_3 = "2"
                                ' checks label indexes 1 and 2 for versamento 12 and configuration
                                ' 3, while "0" checks none.
                                numetichdastamp = Integer.Parse((Request("numetichtostamp_" & chiaveuv & "_" & etich.Chiave) & "").Trim())
                                For i As Integer = 1 To numetichdastamp
                                    qtacopie = 0
                                    ' A blank quantity leaves qtacopie at 0, so that label index
                                    ' is ignored.
                                    If (Request("qtaetich_" & chiaveuv & "_" & etich.Chiave & "_" & i) & "").Trim() <> "" Then
                                        qtacopie = Integer.Parse(Request("qtaetich_" & chiaveuv & "_" & etich.Chiave & "_" & i))
                                    End If
                                    If qtacopie > 0 Then
                                        ' The print flag is per key and configuration, not per
                                        ' index. Boolean.Parse accepts only "true" or "false" in
                                        ' any case, and anything else throws.
                                        If (Request("stampa_" & chiaveuv & "_" & etich.Chiave) & "").Trim() <> "" AndAlso
                                            Boolean.Parse((Request("stampa_" & chiaveuv & "_" & etich.Chiave) & "").Trim()) = True Then
                                            almenoUnaStampa = True
                                        End If
                                        ' A label with several copies must not carry a pallet id.
                                        ' For example, qtaetich_12_3_1 = "5" together with a
                                        ' non-blank palletid_12_3_1 returns "at_palletid" at once,
                                        ' and Finally closes the connection.
                                        If qtacopie > 1 Then
                                            If (Request("palletid_" & chiaveuv & "_" & etich.Chiave & "_" & i) & "").Trim() <> "" Then
                                                Return "at_palletid"
                                            End If
                                        End If
                                    End If

                                Next

                            Next
                        End If

                    End If
                Next
            Else
                ' Blank entries and the literal text "null" are skipped, so trailing commas in
                ' keyordini do no harm.
                For Each chiaveriga As String In (Request("keyordini") & "").Trim().Split(",")
                    If (chiaveriga & "").Trim() <> "" AndAlso
                        (chiaveriga & "").Trim() <> "null" Then
                        ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneVar, chiaveriga)
                        If ordine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineProduzione_" & chiaveriga)
                        Else
                            dettaglioordine = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(ConnessioneVar,
                                                                                                           Nothing,
                                                                                                           ordine)

                            configurazioni = FunzioniStampe.RecuperaConfigurazioni(ConnessioneVar, PWKernel.FunzioniStampe.Tipologia.EtichettaProdotto,
                                                                                        "", ordine.CodiceProdotto, dettaglioordine.Nazione,
                                                                                        (dettaglioordine.Codice & "").Trim(),
                                                                                        Login.Utente, (Request("findformato") & "").Trim(),
                                                                                        (Request("findstampante") & "").Trim())

                            If Not configurazioni Is Nothing AndAlso Not configurazioni Is DBNull.Value AndAlso
                                    configurazioni.Count > 0 Then
                                For Each etich As PWKernel.FunzioniStampe.ConfigurazioneStampa In configurazioni
                                    Dim numetichdastamp As Integer

                                    ' Field names here use the loaded ordine.Chiave rather than
                                    ' the raw posted text of chiaveriga.
                                    numetichdastamp = Integer.Parse((Request("numetichtostamp_" & ordine.Chiave & "_" & etich.Chiave) & "").Trim())
                                    For i As Integer = 1 To numetichdastamp
                                        qtacopie = 0
                                        If (Request("qtaetich_" & ordine.Chiave & "_" & etich.Chiave & "_" & i) & "").Trim() <> "" Then
                                            qtacopie = Integer.Parse(Request("qtaetich_" & ordine.Chiave & "_" & etich.Chiave & "_" & i))
                                        End If
                                        If qtacopie > 0 Then
                                            If (Request("stampa_" & ordine.Chiave & "_" & etich.Chiave) & "").Trim() <> "" AndAlso
                                                Boolean.Parse((Request("stampa_" & ordine.Chiave & "_" & etich.Chiave) & "").Trim()) = True Then
                                                almenoUnaStampa = True
                                                ' This leaves only the label-index loop. The
                                                ' remaining configurations are still read, so their
                                                ' count fields must still parse. This branch makes
                                                ' no pallet-id check.
                                                Exit For
                                            End If
                                        End If

                                    Next
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            ' Reached only when no pallet-id conflict returned earlier and no exception occurred.
            If Not almenoUnaStampa Then
                Return "at_selezionastampa"
            End If


            ConnessioneVar.Close()
            Return ""
        Catch ex As Exception
            ' The specific "er_..." message thrown above goes only into the log.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladatistampaetichetta"
        Finally
            ' Closes the connection when the success path did not, as after an early return or an
            ' exception.
            If ConnessioneVar.State <> ConnectionState.Closed Then
                ConnessioneVar.Close()
            End If
        End Try
    End Function
  End Class
