' Edits an existing activity report through a web operation and validates the fields of one report
' time entry. ModifyActivityReport authenticates the request and checks the path key. It then
' loads the stored header, times and materials inside one ODBC transaction on the data connection
' and checks the caller's permissions. Next it applies header changes, time deletions, time
' additions, the material sync and an optional signature, reloads the report and commits. A
' signature commits early, then a PDF is generated and archived under a second transaction that
' the final commit closes. Any exception rolls back the open transaction and becomes an HTTP
' status plus a description in the returned result.
Imports System.Data.Odbc
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web.Security.AntiXss
Imports PWKernel
Imports ObnoNo
Imports PWReport
Imports TelnoVan
Imports TelnoVanWS
Imports TelnoVanWS.GestioneOrdiniProduzione
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.PegasoMobile

Partial Public Class PegasoMobile
    Implements IHumanResourcesAPI
    Implements TelnoVanWS.ActivityReport.IActivityReport
    Implements ComplaintPortal.ICommercialComplaintsAPI
    Implements IPegasoMobile


#Region "attributi"


#End Region

    ''' <summary>
    ''' Takes the report key as path text plus the edited report, and returns the reloaded report on
    ''' success or Nothing with a description on failure, setting the HTTP status code from the
    ''' exception.
    ''' </summary>
    Public Function ModifyActivityReport(StrKey As String, obj As ActivityReport.UpdateActivityReportObject) As GetResult(Of ActivityReport.ActivityReport) Implements ActivityReport.IActivityReport.ModifyActivityReport
        ' Read once up front; Nothing means materials are left untouched, while an empty list
        ' deletes every material of the report.
        Dim ListaMateriali = obj.materials

        ' Three connections play different roles: DBData carries the transaction for every write
        ' and reload, DBAzienda serves authentication and settings, and DBCicliLavoro opens the
        ' same database string outside the transaction for permission lookups and PDF data.
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the catch block only attempts a rollback once a transaction has
        ' actually been opened.
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DBCicliLavoro As New OdbcConnection
        Dim DBAzienda As New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)

            ' The settings connection must be open before request validation, which reads from it.
            DBAzienda.ConnectionString = Login.DBString
            DBAzienda.Open()

            'Autentica e fa il logout comunque
            Dim MobilePermessi = FunzioniWS.ValidaRequest(DBAzienda, ctx, Login)

            ' Created only after validation because it is built from the validated Login.
            Utility = New TelnoVan.TelnoVan(Login)

            Dim KeyActivityReport = 0
            ' The key must parse as a positive integer, e.g. "abc", "0" or "-3" give BadRequest
            ' before any data connection is opened.
            If Not Integer.TryParse(StrKey, KeyActivityReport) OrElse KeyActivityReport <= 0 Then Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "'{0}' is not a valid key", StrKey)
            ' The path key and body key must agree, e.g. path "12" with obj.key 13 is rejected, so
            ' later steps can use obj.key alone.
            If KeyActivityReport <> obj.key Then Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "key in path and object do not match", StrKey)

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBCicliLavoro.ConnectionString = Login.DBAziendaString
            DBCicliLavoro.Open()

            ' Every lookup and write below passes this transaction, so they all see each other's
            ' uncommitted changes.
            DBDataTran = DBData.BeginTransaction()

            'carico le funzioni associate
            Dim FunzioniDictionary = Utility.GetFunctions(DBAzienda, "GestioneRapportini", "", True, False)
            Dim Parametri = Utility.GetParameters(DBAzienda, "GestioneRapportini", "", True)

            Dim FunzioniHR As New PWKernel.FunzioniHR(Login)
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            Dim FunzioniRapportini As New PWKernel.FunzioniRapportini(Login)

            Dim ProjectObbl As Boolean
            ' TryParse writes into ProjectObbl itself, so the flag keeps the parsed value only
            ' when parsing succeeds; a missing, Nothing or non-boolean setting yields False.
            ProjectObbl = If(Parametri.ContainsKey("PROJECTOBBL") AndAlso Boolean.TryParse(If(Parametri("PROJECTOBBL"), "").Trim, ProjectObbl), ProjectObbl, False)
            Dim UsaAttivitaConclusa As Boolean = True
            ' Boolean.Parse throws on text other than true/false, which ends in the catch block as
            ' an error response rather than a default.
            If Parametri.ContainsKey("NASCONDIURGAOM") AndAlso Parametri("NASCONDIURGAOM").Trim <> "" AndAlso Boolean.Parse(Parametri("NASCONDIURGAOM").Trim) Then UsaAttivitaConclusa = False
            ' Privileged users may edit signed reports and receive wider permissions from the
            ' permission lookups below.
            Dim isAdmin As Boolean = FunzioniDictionary.GetFlag("UTENTEPRIVILEGI", False)

            ' Compared after Trim and ToUpper, so " project " also switches customer handling to
            ' project mode.
            Dim UsoCliente As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            '*****************************************************
            'carico testata rapportino esistente
            '*****************************************************
            Dim Rapportino As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBData, DBDataTran, obj.key, False)
            ' A key of zero or less on the loaded header is how a missing report shows up here.
            If Rapportino.Chiave <= 0 Then Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "No report found with key {0}", obj.key)

            'carico lista ore rapportino esistenti
            'lista ore esistenti
            Dim ListaOreDB As List(Of FunzioniRapportini.OraRapportino) = FunzioniRapportini.RecuperaOreRapportino(DBData, DBDataTran, obj.key)

            ' Nothing signals a load failure, while an empty list is valid and only matters for
            ' the time-count check below.
            If ListaOreDB Is Nothing Then Throw WSDescException.GenericError("er RecuperaOreRapportino {0}", obj.key)

            'carico liste materiale rapportino esistenti
            Dim ListaMaterialiDB As List(Of FunzioniRapportini.MaterialeRapportino) = FunzioniRapportini.RecuperaListaMaterialeRapportino(DBData, DBDataTran, obj.key)
            If ListaMaterialiDB Is Nothing Then Throw WSDescException.GenericError("er RecuperaListaMaterialeRapportino {0}", obj.key)
            '*****************************************************

            Dim PermessiSuRapportino As FunzioniRapportini.AzioniRapportino = FunzioniRapportini.RecuperaAzioniRapportino(DBAzienda, DBCicliLavoro, FunzioniHR, FunzioniPegasoWeb, Rapportino, Login.Utente, Login.DipendenteHR, Nothing, isAdmin, UsoCliente)

            ' Editing a signed report is reserved for admins.
            If Rapportino.Firmato AndAlso Not isAdmin Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, "cannot edit a signed report")
            End If

            ' Even an admin cannot sign a report a second time.
            If Rapportino.Firmato AndAlso obj.signature IsNot Nothing Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, "Report already signed")
            End If

            ' Counted before any deletion runs, e.g. 2 stored times with 0 added and 2 deleted
            ' gives 0 and is refused, so a report never ends up with no times.
            If (ListaOreDB.Count + If(obj.addedTimes?.Count, 0) - If(obj.deletedTimes?.Count, 0)) <= 0 Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, "Report must have at least one time")
            End If


            ' Without the modify flag the header changes are skipped silently rather than
            ' rejected; times and materials are still checked separately.
            If (PermessiSuRapportino And FunzioniRapportini.AzioniRapportino.Modificare) = FunzioniRapportini.AzioniRapportino.Modificare Then
                'test uguaglianza degli operatori: se diversi modifico il rapportino
                'il metodo va in errore se ce n'é più d'uno per codice
                Dim OperatoriInseriti = Rapportino.Ore.Select(Function(o) o.Operatore).Union(If(obj.addedTimes?.Select(Function(t) t.employee.code), Enumerable.Empty(Of String)())).Distinct.ToList

                ' The operator list joins operators from the stored times with employee codes of
                ' the added times, deduplicated, before rewriting the header with date, customer,
                ' notes and work order.
                If Not FunzioniRapportini.ModificaTestataRapportino(DBData, DBDataTran, obj.key, TelnoVan.Extensions.DateTimeExtensions.ToInt(obj.date), obj.customer, OperatoriInseriti, obj.note, obj.workOrder, obj.additionalNotes) Then Throw WSDescException.GenericError("er ModificaRapportino {0}", obj.key)
            End If

            '*********************************************************
            'cancella tutte le ore inserite
            '*********************************************************
            If obj.deletedTimes IsNot Nothing Then
                ' Each deleted key must belong to this report's loaded times; an unknown key
                ' aborts the whole request and rolls everything back.
                For Each DeletedTime In obj.deletedTimes
                    Dim OraDaEliminare As FunzioniRapportini.OraRapportino = ListaOreDB.FirstOrDefault(Function(t) t.Chiave = DeletedTime)
                    If OraDaEliminare Is Nothing Then Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "Activity time with key {0} does not exists", DeletedTime)

                    ' Time-level permissions are derived from the report-level ones plus the
                    ' specific time, so rights can differ per entry.
                    Dim PermessiSuOra = FunzioniRapportini.RecuperaAzioniOraRapportino(DBAzienda, DBData, FunzioniHR, FunzioniPegasoWeb, Rapportino, OraDaEliminare, Login.Utente, Login.DipendenteHR, Nothing, PermessiSuRapportino, isAdmin)

                    ' A time the caller may not delete is skipped without error; only a delete
                    ' that was allowed and then failed raises an error.
                    If (PermessiSuOra And FunzioniRapportini.AzioniOraRapportino.Eliminare) = FunzioniRapportini.AzioniOraRapportino.Eliminare AndAlso
                        Not FunzioniRapportini.EliminaOraRapportino(DBData, DBDataTran, DeletedTime) Then Throw WSDescException.GenericError("er EliminaOraRapportino {0}", DeletedTime)
                Next
            End If

            '*****************************************************
            'inserisce le nuove ore
            '*****************************************************
            If obj.addedTimes IsNot Nothing Then
                ' Checked once for the batch, so one missing right refuses all added times.
                If (PermessiSuRapportino And FunzioniRapportini.AzioniRapportino.AggiungiOraRapportino) <> FunzioniRapportini.AzioniRapportino.AggiungiOraRapportino Then
                    Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, "Cannot add activity time to this report")
                End If

                For Each NewTime In obj.addedTimes
                    ' Each new time takes the report date rather than a date of its own; durations
                    ' are passed as minutes, and a returned key of zero or less means the insert
                    ' failed.
                    If FunzioniRapportini.InserisciOraRapportino(DBData, DBDataTran, obj.key, TelnoVan.Extensions.DateTimeExtensions.ToInt(obj.date), NewTime.employee.code, NewTime.startTime, NewTime.endTime, NewTime.duration.TotalMinutes, NewTime.tripDuration.TotalMinutes, NewTime.tripLength, NewTime.note, NewTime.type, NewTime.urgent, NewTime.warranty, NewTime.project.Code, NewTime.freeExit, NewTime.activityEnded) <= 0 Then Throw WSDescException.GenericError("er InserisciOraRapportino {0}", obj.key)
                Next
            End If

            '*****************************************************
            'salvataggio materiali
            '*****************************************************
            If ListaMateriali IsNot Nothing Then
                ' Material edits require the same modify right as the header.
                If (PermessiSuRapportino And FunzioniRapportini.AzioniRapportino.Modificare) <> FunzioniRapportini.AzioniRapportino.Modificare Then
                    Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, "Cannot edit materials of this report")
                End If

                'cancello tutti i materiali non presenti
                Dim KeysMat = ListaMateriali.Select(Function(M) M.Key).Where(Function(K) K <> 0).ToList
                ' Deletes the report's materials whose keys are not in the request, e.g. keys 5, 0
                ' and 7 give NOT IN (5,7), and a request with only new materials deletes them all.
                Dim SqlDelMat As String = $"DELETE FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = {obj.key}{If(KeysMat.Count > 0, $" AND CHIAVE NOT IN ({String.Join(",", KeysMat)})", "")}"

                Dim OdbcCmd As New OdbcCommand(SqlDelMat, DBData, DBDataTran)
                OdbcCmd.ExecuteNonQuery()

                ' Runs after the delete, so the existence check below only finds rows that the
                ' request itself retained.
                For Each Materiale In ListaMateriali
                    ' A positive key updates a row; zero or a negative key falls to the insert
                    ' branch.
                    If Materiale.Key > 0 Then
                        Dim CmdMatRapportino As New OdbcCommand("SELECT COUNT(*) FROM dt_rapportini_mat WHERE CHIAVE = ? AND CHIAVERAPPORTINO = ?", DBData, DBDataTran)
                        CmdMatRapportino.Parameters.AddWithValue("CHIAVE", Materiale.Key)
                        CmdMatRapportino.Parameters.AddWithValue("CHIAVERAPPORTINO", obj.key)
                        ' Rejects a key that belongs to another report or to no row at all, so one
                        ' report cannot alter another report's materials.
                        If Convert.ToInt32(CmdMatRapportino.ExecuteScalar()) <= 0 Then Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "Material with key {0} is not in the report", Materiale.Key)
                        'modifica materiale
                        If Not FunzioniRapportini.ModificaMaterialeRapportino(DBData, DBDataTran, Materiale.Key, Materiale.Material, Materiale.SelectedQty, Materiale.SelectedUM, "", 0D, "") Then Throw WSDescException.GenericError("er ModificaMaterialeRapportino {0}", Materiale.Key)
                    Else
                        'e' nuovo: inserisco
                        If FunzioniRapportini.InserisciMaterialeRapportino(DBData, DBDataTran, obj.key, Materiale.Material, Materiale.SelectedQty, Materiale.SelectedUM, "", 0D, "") <= 0 Then Throw WSDescException.GenericError("er InserisciMaterialeRapportino {0}", obj.key)
                    End If
                Next
            End If

            '*****************************************************
            'gestione firma
            '*****************************************************
            If obj.signature IsNot Nothing Then
                ' The signature time is taken from the server clock and written in invariant
                ' format, independent of the client.
                Dim NowDateTime As Date = Now
                Dim SqlQueryFirma As String = "UPDATE dt_rapportini_head SET  " &
                                              "FIRMATO = 1, FIRMATARIO = ?, DATAFIRMA = '" & NowDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' WHERE CHIAVE = " & obj.key
                Dim cmdUpdateFirma As New OdbcCommand(SqlQueryFirma, DBData, DBDataTran)
                ' The signatory text is filtered by ValidateString before it is stored.
                cmdUpdateFirma.Parameters.AddWithValue("FIRMATARIO", Utility.ValidateString(obj.signature.Signatory, TelnoVan.TelnoVan.MatchType.TestoNormale))
                Dim intDaVersione = cmdUpdateFirma.ExecuteNonQuery()
                ' Exactly one header row must change; zero means the key vanished, and the error
                ' rolls back all edits made so far.
                If intDaVersione <> 1 Then Throw New Exception("er_FirmaRapportino_" & obj.key)

                'committo il procedimento
                DBDataTran.Commit()

                'preparazione oggetti e login per generazione pdf e archiviazione
                Login.SessionID = "WS_activityReports"

                Dim FunzioniElem As New PWKernel.FunzioniElementi(Login)
                Dim FunzioniDoc As New PWKernel.FunzioniDocumentale(Login)

                'recupero rapportino con firme e allegati
                Dim TestataRapportinoFirmato As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBData, DBDataTran, obj.key, False)
                ' The header is reloaded after the commit so the PDF is based on the signed state.
                If TestataRapportinoFirmato.Chiave < 0 Then Throw New Exception("er_RecuperaRapportino_" & obj.key)

                Dim Report As New PWReport.PWReport(Login, FunzioniDictionary, Parametri)
                'prelevo l'anagrafica dell'elemento
                Dim AnagElemTestata As FunzioniElementi.AnagraficaElementi = FunzioniElem.PrelevaAnagraficaElementi(DBCicliLavoro, TestataRapportinoFirmato.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrincipale, False, False, False, False, False)

                Try
                    'genero il pdf
                    Dim HtOpzioni As New Hashtable
                    HtOpzioni.Add("firma", obj.signature.SVGString)
                    HtOpzioni.Add("rotfirma", obj.signature.Rotations)
                    ' The signature SVG and its rotation travel in the options table; the file
                    ' name keeps only the report number as filtered by ValidateString in numeric
                    ' mode, and customer language and country come from the customer's main
                    ' address.
                    Dim FilePdfGenerato As String = Report.GeneraPDF(DBCicliLavoro, DBAzienda, PWReport.PWReport.TipoStampa.StampaRapportinoLavorazione, "Rapportino", AnagElemTestata.Lingua, AnagElemTestata.Nazione, Rapportino.Chiave, "Rapportino_" & Utility.ValidateString(Rapportino.Numero, TelnoVan.TelnoVan.MatchType.Numerico), False, HtOpzioni, "", "")
                    If FilePdfGenerato.IsEmpty Then
                        Throw New Exception("Errore generazione report")
                    End If

                    'reapro la transaction per archiviare l'allegato
                    DBDataTran = DBData.BeginTransaction()

                    'prima lo archivio
                    Dim DocArchiviato = FunzioniRapportini.ArchiviaDocRapportino(DBData, DBDataTran, obj.key, FilePdfGenerato)
                    ' A document key of zero or less means archiving failed.
                    If DocArchiviato <= 0 Then Throw New Exception("Errore archiviazione report")

                    'recupero le proprieta' per potermelo aggiungere al rapportino
                    Dim Propr = FunzioniDoc.ProprietaDocumento(DBData, DBDataTran, DocArchiviato)
                Catch ex As Exception
                    ' Any PDF or archive error is wrapped as a generic signature error, which the
                    ' outer catch then reports.
                    Throw WSDescException.GenericError("Firma rapportino", ex)
                End Try
            End If

            '*********************************************************
            'ricarico il rapportino con i nuovi dati
            '*********************************************************
            Dim TestataRapportinoMod As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBData, DBDataTran, obj.key, False)
            ' Zero or less means the reload found no header; the throw rolls back the open
            ' transaction.
            If TestataRapportinoMod.Chiave <= 0 Then Throw WSDescException.GenericError("er RecuperaTestataRapportino {0}", obj.key)

            Dim ListaMaterialiMod As List(Of FunzioniRapportini.MaterialeRapportino) = FunzioniRapportini.RecuperaListaMaterialeRapportino(DBData, DBDataTran, obj.key)
            If ListaMaterialiMod Is Nothing Then Throw WSDescException.GenericError("er RecuperaListaMaterialeRapportino {0}", obj.key)

            ' The report object starts with an empty user dictionary and reuses the admin and
            ' project-mode flags computed earlier.
            Dim rep = New ActivityReport.ActivityReport(TestataRapportinoMod, Login, Utility, DBCicliLavoro, DBAzienda, New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente), FunzioniPegasoWeb, ListaMaterialiMod,
                                                        isAdmin, UsoCliente)

            ' Commits either the single edit transaction or, after signing, the archive
            ' transaction.
            DBDataTran.Commit()

            DBData.Close()
            DBCicliLavoro.Close()
            DBAzienda.Close()

            Return New GetResult(Of ActivityReport.ActivityReport)(rep, "")

        Catch ex As Exception
            ' Rolls back only when a transaction was started; TryRollback is used so a rollback
            ' failure does not replace the original error.
            If DBDataTran IsNot Nothing Then TelnoVan.Extensions.TransactionExtensions.TryRollback(DBDataTran)

            Log(ex)
            ' The HTTP status comes from the exception, and the body carries its description with
            ' no report.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Return New GetResult(Of ActivityReport.ActivityReport)(Nothing, ex.Description())
        Finally
            ' Closes whichever connections are still open, covering failures before the explicit
            ' closes in the success path.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBCicliLavoro.State = ConnectionState.Closed Then DBCicliLavoro.Close()
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#Region "test campi insert o update"

    ''' <summary>
    ''' Checks one time entry rule by rule and returns the message of the first failure or Nothing
    ''' when all pass; missing ticket or element records throw instead, and Cliente may be filled in
    ''' from the ticket.
    ''' </summary>
    Private Function IsValidActivityReportData(DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction, Data As Integer, ByRef Cliente As String, Operatore As String, Tipo As PWKernel.FunzioniRapportini.TipoRapportino, Urgenza As Boolean, Garanzia As Boolean, Inizio As Decimal, Fine As Decimal, OraTotale As Decimal, Note As String, Inizio2 As Decimal, Fine2 As Decimal, OraTotale2 As Decimal, TotaleOre As Decimal, ChiaveTicket As Integer, OmaggioUscita As Boolean, AttivConcl As Boolean, ProjectObbl As Boolean, UsaUrGaOm As Boolean) As String
        Dim FunzioniTicket As New PWKernel.FunzioniTicket(Login, Nothing)
        Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)

        '***************** controllo compatibilita rapportino e ticket
        If String.IsNullOrWhiteSpace(Operatore) Then
            ' The basic required-field checks run in order, so only the first missing field is
            ' reported.
            Return "Operatore obbligatorio"
        ElseIf Not Utility.IsDate(Data) Then
            Return "Data obbligatoria"
        ElseIf Inizio <= 0 Then
            Return "Ora inizio obbligatoria"
        ElseIf Fine <= 0 Then
            Return "Ora fine obbligatoria"
        ElseIf ChiaveTicket <= 0 AndAlso ProjectObbl Then
            Return "Project obbligatorio"
        Else
            ' With a ticket the customer may come from the ticket's element; without one the
            ' caller must supply it.
            If ChiaveTicket > 0 Then
                Dim TestataTicket As PWKernel.FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
                If TestataTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

                ' A customer sent by the app takes precedence over the ticket's element.
                If String.IsNullOrWhiteSpace(Cliente) Then
                    'Se il cliente non è passato dall'app controlla che non sia vuoto.
                    If If(TestataTicket.CodiceElemento, "").Trim = "" Then
                        'Se il cliente è selezionato dal project bisogna avvalorare anche il cliente.
                        Return "Cliente obbligatorio"
                    Else
                        Dim AnagraficaElementoTicket As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, TestataTicket.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrincipale, False, False, False, False, False)
                        If AnagraficaElementoTicket.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataTicket.CodiceElemento)
                        'se il cliente non è un cliente metto errore
                        If AnagraficaElementoTicket.Tipo <> "CLIENTE" Then
                            Return "Cliente obbligatorio"
                        Else
                            ' Written back through the ByRef parameter so the caller receives the
                            ' resolved customer.
                            Cliente = AnagraficaElementoTicket.Codice
                        End If
                    End If
                End If
            Else
                If String.IsNullOrWhiteSpace(Cliente) Then Return "Cliente obbligatorio"
            End If

            ' The element is loaded once more here whether the customer was supplied directly or
            ' taken from the ticket, and it supplies the obsolescence data checked next.
            Dim AnagElemTestata As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrincipale, False, True, False, False, False)
            If AnagElemTestata.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Cliente)

            ' A customer is obsolete from its obsolescence date onward, inclusive; a substitute
            ' element code, when present, is added to the message.
            If Utility.IsDate(AnagElemTestata.AttributiFinanziari.DataObsolescenza) AndAlso Data >= AnagElemTestata.AttributiFinanziari.DataObsolescenza Then
                Return "Cliente Obsoleto" & If(AnagElemTestata.AttributiFinanziari.CodElemSost.IsNotEmpty, ", Elemento sostitutivo: " & AnagElemTestata.AttributiFinanziari.CodElemSost, "")
            End If

            ' Totals are HH.MM decimals turned into hours, e.g. 1.30 gives 1 + 0.30*100/60 = 1.5
            ' hours.
            Dim Durata As Double = Convert.ToDouble(Math.Truncate(OraTotale) \ 1 + (OraTotale Mod 1) * 100 / 60)
            Dim Durata2 As Double = Convert.ToDouble(Math.Truncate(OraTotale2) \ 1 + (OraTotale2 Mod 1) * 100 / 60)

            ' Start and end use the same HH.MM encoding, e.g. 14.45 splits into 14 hours and 45
            ' minutes.
            Dim OraInizioInt As Integer = CInt(Math.Truncate(Inizio) \ 1)
            Dim OraInizioMinuti As Integer = CInt((Inizio Mod 1) * 100)
            Dim OraFineInt As Integer = CInt(Math.Truncate(Fine) \ 1)
            Dim OraFineMinuti As Integer = CInt((Fine Mod 1) * 100)

            ' TimeSpan normalises extra minutes, so 8.75 becomes 9:15 rather than failing.
            Dim OraInizioFine As New TimeSpan(OraInizioInt, OraInizioMinuti, 0)
            Dim OraFineFine As New TimeSpan(OraFineInt, OraFineMinuti, 0)

            ' 864000000000 ticks is one day, so times beyond 24:00 are rejected.
            If OraInizioFine.Ticks < 0 OrElse OraInizioFine.Ticks > 864000000000 Then Return "Ora inizio non valida"
            If OraFineFine.Ticks < 0 OrElse OraFineFine.Ticks > 864000000000 Then Return "Ora fine non valida"
            ' End must fall strictly after start on the same day; equal times are refused.
            If OraFineFine <= OraInizioFine Then Return "Ora fine non puo' essere maggiore dell'ora inizio"
            ' Compares rounded minutes, e.g. 8.30 to 10.00 spans 90 minutes, so a total of 1.30
            ' (90) passes and 1.45 (105) fails.
            If Math.Round((OraFineFine - OraInizioFine).TotalHours * 60, 0) < Math.Round(Durata * 60, 0) Then Return "La durata non può essere maggiore delle ore effettive"

            Dim OraInizio2Int As Integer = CInt(Math.Truncate(Inizio2) \ 1)
            Dim OraInizio2Minuti As Integer = CInt((Inizio2 Mod 1) * 100)
            Dim OraFine2Int As Integer = CInt(Math.Truncate(Fine2) \ 1)
            Dim OraFine2Minuti As Integer = CInt((Fine2 Mod 1) * 100)
            ' The second interval is checked only when both its hours and its total are positive;
            ' a second start in hour 0 therefore counts as incomplete.
            If OraInizio2Int > 0 AndAlso OraInizio2Minuti >= 0 AndAlso OraFine2Int > 0 AndAlso OraFine2Minuti >= 0 AndAlso OraTotale2 > 0 Then
                Dim OraInizio2Fine As New TimeSpan(OraInizio2Int, OraInizio2Minuti, 0)
                Dim OraFine2Fine As New TimeSpan(OraFine2Int, OraFine2Minuti, 0)

                If OraInizio2Fine.Ticks < 0 OrElse OraInizio2Fine.Ticks > 864000000000 Then Return "Ora inizio 2 non valida"
                If OraFine2Fine.Ticks < 0 OrElse OraFine2Fine.Ticks > 864000000000 Then Return "Ora fine 2 non valida"
                If OraFine2Fine <= OraInizio2Fine Then Return "Ora fine 2 non puo' essere maggiore dell'ora inizio 2"
                If Math.Round((OraFine2Fine - OraInizio2Fine).TotalHours * 60, 0) < Math.Round(Durata2 * 60, 0) Then Return "La durata non può essere maggiore delle ore effettive"
                ' The second interval may not begin before the first one ends, though it may begin
                ' exactly at that end.
                If OraInizio2Fine < OraFineFine Then Return "Il primo orario deve essere precedente al secondo"
            Else
                ' A partly filled second interval is rejected rather than ignored.
                If OraInizio2Int > 0 OrElse OraInizio2Minuti > 0 OrElse OraFine2Int > 0 OrElse OraFine2Minuti > 0 OrElse OraTotale2 > 0 Then Return "Non tutti i dati sugli orari sono compilati"
            End If

            ' The urgency and free-of-charge rules apply only when the caller enables them.
            If UsaUrGaOm Then
                ' A concluded-activity entry allows neither urgency nor free-of-charge; with the
                ' flag off it falls to the final branch, which only forbids urgency.
                If Tipo = PWKernel.FunzioniRapportini.TipoRapportino.AttivitaConclusa AndAlso AttivConcl Then
                    If Urgenza Then Return "Tipo di rapportino non compatibile con il parametro urgenza"
                    If Garanzia Then Return "Tipo di rapportino non compatibile con il parametro Omaggio"
                ElseIf Tipo = PWKernel.FunzioniRapportini.TipoRapportino.NormaleInUrgenza OrElse Tipo = PWKernel.FunzioniRapportini.TipoRapportino.NormaleImmediata Then
                    If Garanzia Then Return "Tipo di rapportino non compatibile con il parametro Omaggio"
                Else
                    If Urgenza Then Return "Tipo di rapportino non compatibile con il parametro urgenza"
                End If
            End If

            ' Nothing is the success value, so callers test for a message rather than a boolean.
            Return Nothing
        End If
    End Function
#End Region
End Class
