' Serves, as a per-call WCF service, the production-order operations of shop-floor devices:
' finding the order in progress at the caller's plant, checking serials, opening and closing a
' serial's time detection, storing tightening results, reworking rejected serials and writing
' recipe files. The constructor builds Login from web.config and the pw-user and Language headers,
' then creates the kernel helpers that the operations share. Each operation opens its own ODBC
' connections, throws coded exceptions when a record is missing, and catches them to log and
' return a GetResult carrying a translated message or er_ws_generico. Database writes run under a
' transaction that is committed at the end and rolled back on error.
Imports System.Data.Odbc
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Runtime.Caching
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text
Imports TelnoVanWS
Imports TelnoVanWS.ProductionOrder
Imports TelnoVanWS.TelnoVanWS
Imports PWKernel.FunzioniParametriAggiuntivi
Imports TelnoVan.TelnoVan

''' <summary>
''' PerCall makes WCF build a new instance, and so run the constructor, for every request; the
''' fields below hold only the current request's headers and configuration and are not shared
''' between requests.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class ProductionOrder
    Implements IProductionOrder

    ''' <summary>
    ''' Built twice during initialisation: first around an empty login only to read the
    ''' configuration, then again around the completed Login so that its later calls see the
    ''' request's user and language.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Starts from the web.config appSettings, then takes user and language from the request
    ''' headers; every kernel helper receives it at construction, so it must be complete before they
    ''' are built.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim PWPassMan As PWPasswordManager.PWPasswordManager
    ''' <summary>
    ''' Parameters of the GestioneOrdiniProduzione application; GetDeviceInfo reads
    ''' APP_PASSWORDMANUALE from it and PrintLabel hands it to the report generator. The internal
    ''' SaveScrewInfo declares a local ArrayList with the same name, which hides this field inside
    ''' that method.
    ''' </summary>
    Dim ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Together with SharedSecret forms the expected Basic credential in CheckAuthentication, which
    ''' compares the caller's token with the Base64 text of "Username:SharedSecret".
    ''' </summary>
    Dim Username As String
    Dim SharedSecret As String
    Dim Version As String

    ''' <summary>
    ''' Used by SetSuccessfulReworking to intercept the request before any database work starts.
    ''' </summary>
    Dim FunzioniWS As FunzioniAccessiWS

    ''' <summary>
    ''' Maps message keys to text in the request language; every error path looks a key up and, when
    ''' the key is absent, returns the key itself, so callers still receive a stable code.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Captured once at construction and read later for the is-rework and pw-user headers; it stays
    ''' valid because the instance lives for a single request.
    ''' </summary>
    Dim ctx As WebOperationContext

    ''' <summary>
    ''' Runs once per request because of the PerCall behaviour; an exception from initialisation
    ''' propagates, so the requested operation is not executed.
    ''' </summary>
    Public Sub New()
        InizializzaValori()
    End Sub

    ''' <summary>
    ''' Fills Login before creating the helpers, because each helper takes Login in its constructor;
    ''' a failure is logged against the request user and rethrown so the call fails instead of
    ''' running with half-built state.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            Version = My.Application.Info.Version.ToString

            ' WebOperationContext.Current gives the context of the incoming HTTP request, which
            ' exists only while a request is being served.
            ctx = WebOperationContext.Current
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            Login = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
            ' Concatenating with "" turns a missing header (Nothing) into an empty string before
            ' Trim, so a request without pw-user leaves Login.Utente empty instead of throwing.
            Login.Utente = (ctx.IncomingRequest.Headers("pw-user") & "").Trim
            ' A missing or blank Language header falls back to "IT"; for example a header value "
            ' en " becomes "en".
            Login.Lingua = If((ctx.IncomingRequest.Headers("Language") & "").Trim <> "", (ctx.IncomingRequest.Headers("Language") & "").Trim, "IT")
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            PWPassMan = New PWPasswordManager.PWPasswordManager(Login)
            ' Recreated around the final Login so that the dictionary and parameter loading below,
            ' and every later call, use the request user and language.
            Utility = New TelnoVan.TelnoVan(Login)

            ' Loads the message file for the request language from the application dictionary
            ' folder; its keys feed all user-facing error messages.
            Language = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneOrdiniProduzione\Dictionary", "application")

            ListaParametri = Utility.GetParameters("GestioneOrdiniProduzione", "", True)
            FunzioniWS = New FunzioniAccessiWS(Login)
        Catch ex As Exception
            ' Rethrowing after logging lets WCF report the failure, so the operation method is not
            ' run on a partially initialised instance.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Finds the order being worked at the caller's plant: the plant comes from the user, the query
    ''' returns storage phases of orders tied to that plant, and the open detection with the
    ''' earliest start among those phases selects the order. The reply combines that order with its
    ''' production line, the plant's assigned phase and the order's phase for that code; when no
    ''' detection is open it returns no order with the er_noordine message.
    ''' </summary>
    Function GetProductionOrderStarted(ByVal userCode As String) As GetResult(Of Order) Implements IProductionOrder.GetProductionOrderStarted
        ' db points to the company database and dbData to the system database (Login.DBString);
        ' they are passed to RecuperaImpiantoDaUtente as system connection first, company
        ' connection second.
        Dim db As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim err As String = ""
        Try
            Dim result As New Order
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Dim DicOrdini As New Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
            dbData.ConnectionString = Login.DBString
            dbData.Open()
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            ' err is passed ByRef so RecuperaImpiantoDaUtente can store a translated message,
            ' which the catch keeps in place of the generic one when the empty code below triggers
            ' the throw.
            Dim ImpiantoProduzione = RecuperaImpiantoDaUtente(dbData, db, err, userCode)
            If (ImpiantoProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoDaUtente_" & userCode)
            End If

            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' Selects storage phases (STOCCAGGIO = 1) of orders that have a storage phase in state
            ' I, P, V or W and also some phase planned on this plant's work centre; rows with
            ' empty or NULL DITTA or STATO count as belonging to the company and active. The plant
            ' code passes through ValidateString before being quoted into the text.
            Dim st As String = "SELECT CHIAVEORDINE, CHIAVE FROM dt_ordprz_fasi " &
                              "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "AND CODICEFASE IN ( " &
                              "    SELECT CODICE FROM an_prz_fasi " &
                              "    WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "    AND STOCCAGGIO = 1 " &
                              ") " &
                              "AND CHIAVEORDINE IN ( " &
                              "  SELECT CHIAVE FROM dt_ordprz " &
                              "  WHERE (DITTA Is NULL Or DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "  AND CHIAVE IN ( " &
                              "    SELECT CHIAVEORDINE FROM dt_ordprz_fasi " &
                              "    WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "    AND CODICEFASE IN ( " &
                              "        SELECT CODICE FROM an_prz_fasi " &
                              "        WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "        AND STOCCAGGIO = 1 " &
                              "    ) " &
                              "    AND CHIAVEORDINE IN ( " &
                              "      SELECT CHIAVEORDINE FROM dt_ordprz_fasi " &
                              "      WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "      AND CENTRODILAVOROPREVISTO = '" & Utility.ValidateString((ImpiantoProduzione.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "' " &
                              "    ) " &
                              "    AND STATOFASE IN ('I', 'P', 'V', 'W') " &
                              "  ) " &
                              ")"

            Dim adrOda As IEnumerator(Of DataRow)
            ' Each DataRow of the query on the company connection yields one phase key and its
            ' order key.
            adrOda = Utility.GetIEnumerator(db, st, Nothing)

            ' The loop below treats Chiave = 0 on this instance as "no open detection chosen yet".
            Dim Rilevazione As New PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
            Dim ListaRilevazioni As List(Of PWKernel.FunzioniOrdiniProduzione.RilevazioneOre) = Nothing

            While adrOda.MoveNext
                Dim ChiaveOrdine As Integer = adrOda.Current("CHIAVEORDINE")
                Dim ChiaveFase As Integer = adrOda.Current("CHIAVE")

                ' Caches each order row so an order with several matching phases is read from the
                ' database once; an order that cannot be loaded aborts the whole call.
                If Not DicOrdini.TryGetValue(ChiaveOrdine, OrdineProduzione) Then
                    OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(db, ChiaveOrdine, False, Nothing)
                    If Not OrdineProduzione.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
                    DicOrdini.Add(ChiaveOrdine, OrdineProduzione)
                End If

                ' All detections of this phase; Nothing means the lookup failed, while an empty
                ' list simply contributes no candidate.
                ListaRilevazioni = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveFase(db, ChiaveFase)
                If ListaRilevazioni Is Nothing Then Throw New Exception("er_RecuperaRilevazioniDaChiaveOrdine_" & ChiaveFase)

                For Each ril As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In ListaRilevazioni
                    ' A detection is open when it has a start time and its end is still
                    ' DateTime.MinValue, the value StartDetection writes as the end.
                    If ril.DataOraInizio <> DateTime.MinValue AndAlso ril.DataOraFine = DateTime.MinValue Then
                        ' Keeps the earliest start over all phases: with open detections started
                        ' at 08:00 and 09:30 the 08:00 one wins; the first open detection found is
                        ' taken directly because Chiave is still 0.
                        If Rilevazione.Chiave = 0 OrElse Rilevazione.DataOraInizio > ril.DataOraInizio Then
                            Rilevazione = ril
                        End If
                    End If
                Next
            End While

            ' Takes the order of the chosen detection from the cache, which holds the order of
            ' every phase row visited; with no open detection a blank order is used, so the check
            ' below returns er_noordine.
            If Rilevazione.Chiave > 0 Then OrdineProduzione = DicOrdini(Rilevazione.ChiaveOrdine) Else OrdineProduzione = New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            If Not OrdineProduzione.Chiave > 0 Then
                ' Returned directly instead of thrown, so nothing is logged; Finally still closes
                ' both connections.
                err = If(Language.ContainsKey("er_noordine"), Language("er_noordine"), "er_noordine")
                Return New GetResult(Of Order)(Nothing, err)
            End If

            Dim LineaProduzione As PWKernel.FunzioniAnagrafiche.LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(db, OrdineProduzione.LineaProduzione)
            If (LineaProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione_" & OrdineProduzione.LineaProduzione)
            End If

            ' The phase reported is the one assigned to the plant, which need not be the phase
            ' that owns the open detection.
            Dim FaseProduzione As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(db, ImpiantoProduzione.FaseAssegnata)
            If (FaseProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & ImpiantoProduzione.FaseAssegnata)
            End If

            ' The order's own phase for that code supplies the planned and produced quantities and
            ' the instruction text.
            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(db, OrdineProduzione.Chiave, FaseProduzione.Codice)
            If Not Fase.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzioneDaOrdineECodiceFase_" & OrdineProduzione.Chiave & "_" & FaseProduzione.Codice)
            End If

            result.Key = OrdineProduzione.Chiave
            result.Number = OrdineProduzione.NumeroOrdine
            result.ProductCode = OrdineProduzione.CodiceProdotto
            result.ProductDescription = OrdineProduzione.DescProd
            result.ProductionLine = OrdineProduzione.LineaProduzione
            result.ProductionLineDescription = LineaProduzione.Descrizione
            result.ProductionPhase = FaseProduzione.Codice
            result.ProductionPhaseDescription = FaseProduzione.Descrizione
            result.OrderDate = OrdineProduzione.DataOrdine
            result.WarehouseCode = OrdineProduzione.Magazzino
            ' The order stores only the warehouse code; its description is looked up by code in
            ' an_magazzini and trimmed.
            result.WarehouseDescription = (Utility.GetCodeValue(db, "an_magazzini", OrdineProduzione.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").trim
            result.Quantity = Fase.Quantita
            result.QuantityProduced = Fase.QuantitaProdotta

            ' Istruzioni holds up to three ";"-separated parts tagged PRG:, OK: and KO:; for
            ' example "PRG:12;OK:5;KO:7" gives Program "12", ProgramOK "5" and ProgramKO "7",
            ' while "PRG:12" alone sets only Program. Replace removes the tag wherever it appears
            ' in the part.
            If (Fase.Istruzioni & "").Trim <> "" Then
                Dim PartiIstruzioni As String() = Fase.Istruzioni.Split(";")
                result.Program = PartiIstruzioni(0).Replace("PRG:", "")
                If PartiIstruzioni.Length > 1 Then result.ProgramOK = PartiIstruzioni(1).Replace("OK:", "")
                If PartiIstruzioni.Length > 2 Then result.ProgramKO = PartiIstruzioni(2).Replace("KO:", "")
            End If

            ' Closed explicitly on success; Finally tests the state, so the connections are not
            ' closed twice.
            dbData.Close()
            db.Close()

            Return New GetResult(Of Order)(result, "")
        Catch ex As Exception
            ' Logged with "WebService" as the user, unlike initialisation failures, which use
            ' Login.Utente.
            Utility.LogRecord(ex, "WebService")
            ' A message already set by a lookup, such as the plant lookup, takes precedence over
            ' the generic one.
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Order)(Nothing, err)
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the serials that can be worked in the given phase: those whose row in the immediately
    ''' preceding phase ended Concluso or Anomalia, minus those whose row in this phase is already
    ''' Concluso, Rifiutato or Anomalia. An empty list is a valid result; a missing phase or
    ''' preceding phase produces the generic error.
    ''' </summary>
    Function GetSerialNumbers(ByVal OrderKey As Integer, ByVal ProductionPhase As String) As GetResult(Of List(Of SerialNumber)) Implements IProductionOrder.GetSerialNumbers
        Dim db As New OdbcConnection
        Dim err As String = ""
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim Lista As New List(Of SerialNumber)

            Dim FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(db, OrderKey, ProductionPhase)
            If Not FaseProduzione.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzioneDaOrdineECodiceFase_" & OrderKey & "_" & ProductionPhase)
            End If

            ' Picks the phase with the highest SEQUENZA below the current one, limited to one row
            ' by SQL_Paginate; with sequences 10, 20 and 30 and a current phase at 30 it returns
            ' the phase at 20.
            Dim st As String = "SELECT COALESCE(CHIAVE, 0) AS CHIAVE FROM dt_ordprz_fasi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            st &= " AND CHIAVEORDINE = " & OrderKey
            st &= " AND SEQUENZA < " & FaseProduzione.Sequenza
            st &= " ORDER BY SEQUENZA DESC"
            st &= Utility.SQL_Paginate(0, 1)
            Dim cmd As New OdbcCommand(st, db)
            ' With no preceding phase ExecuteScalar returns Nothing, which converts to 0 and
            ' triggers the throw, so the first phase of an order cannot list serials.
            Dim ChiaveFase As Integer = cmd.ExecuteScalar
            If Not ChiaveFase > 0 Then
                Throw New Exception("er_dt_ordprz FASE_PRECEDENTE_" & OrderKey)
            End If

            ' The enum members are concatenated as their numeric values, so the query filters
            ' STATORILEVAZIONE by number.
            st = "SELECT * FROM dt_ordprz_sn WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            st &= " AND CHIAVEORDINE =" & OrderKey
            st &= " AND CHIAVEFASE =" & ChiaveFase
            st &= " AND STATORILEVAZIONE IN (" & PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Concluso & "," & PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Anomalia & ")"

            Utility.GetIEnumerator(db, Nothing, st, Nothing)
            Dim adrSN As IEnumerator(Of DataRow) = Utility.GetIEnumerator(db, Nothing, st, Nothing)

            While adrSN.MoveNext
                Dim CanShow = True
                Dim ControlloPrecedente As Boolean = False
                ' Looks up the same serial code in the current phase; ExecuteScalar returns
                ' Nothing when there is no row, which converts to state 0.
                st = "SELECT COALESCE(STATORILEVAZIONE, 0) AS STATORILEVAZIONE FROM dt_ordprz_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
                st &= " AND CHIAVEFASE = " & FaseProduzione.Chiave
                st &= " AND CHIAVEORDINE = " & OrderKey
                st &= " AND CODICESERIALE = '" & Utility.ValidateString(adrSN.Current("CODICESERIALE"), TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'"
                cmd = New OdbcCommand(st, db)
                Dim StatoSeriale As PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione = cmd.ExecuteScalar()
                ' Only these three states hide the serial; any other state, including 0 for a
                ' serial with no row in this phase yet, keeps it in the list.
                Select Case StatoSeriale
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Concluso
                        CanShow = False
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rifiutato
                        CanShow = False
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Anomalia
                        CanShow = False
                End Select

                If CanShow Then
                    Dim serial As New SerialNumber
                    ' The keys come from the preceding phase's row, so Key, DetectionKey and
                    ' PhaseKey refer to that phase, while SerialState is the state found in the
                    ' current phase.
                    serial.Key = adrSN.Current("CHIAVE")
                    serial.DetectionKey = adrSN.Current("CHIAVERILEVAZIONE")
                    serial.ProgramKey = adrSN.Current("CHIAVEPROGRAMMA")
                    serial.PhaseKey = adrSN.Current("CHIAVEFASE")
                    serial.ProductionOrderKey = adrSN.Current("CHIAVEORDINE")
                    serial.SerialNumber = adrSN.Current("CODICESERIALE")
                    serial.SerialState = StatoSeriale
                    Lista.Add(serial)
                End If
            End While
            db.Close()

            Return New GetResult(Of List(Of SerialNumber))(Lista, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of List(Of SerialNumber))(Nothing, err)
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the serial detection row for an order, a phase code and a serial, validating the
    ''' order and the phase first; a missing serial row yields the er_recuperoseriale message rather
    ''' than the generic one.
    ''' </summary>
    Function GetDetenctionStarted(ByVal OrderKey As Integer, ByVal ProductionPhase As String, ByVal SerialNumber As String) As GetResult(Of SerialNumber) Implements IProductionOrder.GetDetenctionStarted
        Dim db As New OdbcConnection
        Dim err As String = ""

        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim ChiaveRilevazione As Integer = 0
            Dim OrderP = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(db, OrderKey, False, Nothing)
            If OrderP.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & OrderKey)
            End If

            Dim FasePR = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(db, OrderP.Chiave, ProductionPhase)
            If FasePR.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzioneDaOrdineECodiceFase_" & OrderP.Chiave & "_" & ProductionPhase)
            End If

            Dim SerialeRil = FunzioniOrdiniProduzione.RecuperaSerialeRilevazioneDaOrdineFaseSeriale(db, OrderP.Chiave, FasePR.Chiave, SerialNumber)
            If SerialeRil.Chiave <= 0 Then
                ' err is set before throwing, so the catch returns this specific message instead
                ' of er_ws_generico.
                err = If(Language.ContainsKey("er_recuperoseriale"), Language("er_recuperoseriale"), "er_recuperoseriale")
                Throw New Exception("er_RecuperaSerialeRilevazioneDaOrdineFaseSeriale_" & OrderP.Chiave & "_" & FasePR.Chiave & "_" & SerialNumber)
            End If


            Dim serial As New SerialNumber
            serial.Key = SerialeRil.Chiave
            serial.DetectionKey = SerialeRil.ChiaveRilevazione
            serial.ProgramKey = SerialeRil.ChiaveProgramma
            serial.PhaseKey = SerialeRil.ChiaveFase
            serial.ProductionOrderKey = SerialeRil.ChiaveOrdine
            serial.SerialNumber = SerialeRil.CodiceSeriale
            serial.SerialState = SerialeRil.StatoRilevazione

            db.Close()
            Return New GetResult(Of SerialNumber)(serial, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of SerialNumber)(Nothing, err)
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the serial detection row identified by serial code and detection key and returns it
    ''' together with its stored error text in ErrorMessage.
    ''' </summary>
    Function GetSerialInfo(ByVal DetenctionKey As Integer, ByVal SerialCode As String) As GetResult(Of SerialNumber) Implements IProductionOrder.GetSerialInfo
        Dim db As New OdbcConnection
        Dim err As String = ""
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            Dim SerialeRil = FunzioniOrdiniProduzione.RecuperaSerialeRilevazioneDaRilevazione(db, SerialCode, DetenctionKey)
            If Not SerialeRil.Chiave > 0 Then
                Throw New Exception("er_RecuperaSerialeRilevazioneDaRilevazione_" & DetenctionKey)
            End If

            Dim result As New SerialNumber
            result.Key = SerialeRil.Chiave
            result.DetectionKey = SerialeRil.ChiaveRilevazione
            result.ProgramKey = SerialeRil.ChiaveProgramma
            result.PhaseKey = SerialeRil.ChiaveFase
            result.ProductionOrderKey = SerialeRil.ChiaveOrdine
            result.SerialNumber = SerialeRil.CodiceSeriale
            result.SerialState = SerialeRil.StatoRilevazione
            result.ErrorMessage = SerialeRil.Errore

            db.Close()
            Return New GetResult(Of SerialNumber)(result, "")

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of SerialNumber)(Nothing, err)
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports a serial's quality-control data: the serial header found by product and serial code,
    ''' then the lot it belongs to for the internal and external lot codes. A missing serial or lot
    ''' sets a specific message before the throw.
    ''' </summary>
    Function CheckSerialNumber(ByVal ProductCode As String, ByVal SerialCode As String) As GetResult(Of SerialNumberInformation) Implements IProductionOrder.CheckSerialNumber
        Dim db As New OdbcConnection
        Dim err As String = ""
        Try
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            Dim ObjSerTst = FunzioniControlloQualita.RecuperaTestataSerialeLottoDaProdottoSeriale(db, ProductCode, SerialCode)
            If ObjSerTst.Chiave <= 0 Then
                err = If(Language.ContainsKey("er_serialenontrovato"), Language("er_serialenontrovato"), "er_serialenontrovato")
                Throw New Exception("er_RecuperaTestataSerialeLottoDaProdottoSeriale_" & ProductCode & "_" & SerialCode)
            End If

            Dim ObjTstLot = FunzioniControlloQualita.RecuperaTestataLotto(db, ObjSerTst.ChiaveTestataLotto)
            If ObjTstLot.Chiave <= 0 Then
                err = If(Language.ContainsKey("er_lottoassociato"), Language("er_lottoassociato"), "er_lottoassociato")
                Throw New Exception("er_RecuperaTestataLotto_" & ObjSerTst.ChiaveTestataLotto)
            End If

            Dim result As New SerialNumberInformation
            result.SerialNumber = ObjSerTst.Seriale
            result.SerialState = ObjSerTst.StatoSeriale
            result.ProductCode = ObjSerTst.CodiceProdotto
            result.InternalLotCode = ObjTstLot.LottoInterno
            result.ExternalLotCode = ObjTstLot.LottoEsterno

            db.Close()
            Return New GetResult(Of SerialNumberInformation)(result, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of SerialNumberInformation)(Nothing, err)
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a serial fits an order with two counts, one in the lot serials table for any
    ''' product and one in the order's serial rows for any phase. The result starts as True and each
    ''' failed check replaces it; when both fail, the second message
    ''' er_serialeassociatoaltroprodotto is the one returned.
    ''' </summary>
    Function CheckCorrectSerialNumber(ByVal OrderKey As Integer, ByVal SerialNumber As String) As GetResult(Of Boolean) Implements IProductionOrder.CheckCorrectSerialNumber
        Dim db As New OdbcConnection
        Dim err As String = ""
        Try
            Dim result As New GetResult(Of Boolean)(True, "")
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            db.ConnectionString = Login.DBAziendaString
            db.Open()

            ' COALESCE keeps the scalar numeric; the comparison with 0 below is late-bound on the
            ' returned Object.
            Dim st As String = "SELECT COALESCE(COUNT(*), 0) AS C FROM dt_lotti_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            st &= " AND SERIALE = '" & Utility.ValidateString(SerialNumber, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'"
            Dim cmd As New OdbcCommand(st, db)

            If cmd.ExecuteScalar() <= 0 Then
                result = New GetResult(Of Boolean)(False, If(Language.ContainsKey("er_serialenonpresente"), Language("er_serialenonpresente"), "er_serialenonpresente"))
            End If

            st = "SELECT COALESCE(COUNT(*), 0) AS C FROM dt_ordprz_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            st &= " AND CHIAVEORDINE = " & OrderKey
            st &= " AND CODICESERIALE = '" & Utility.ValidateString(SerialNumber, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'"
            cmd = New OdbcCommand(st, db)

            If cmd.ExecuteScalar() <= 0 Then
                result = New GetResult(Of Boolean)(False, If(Language.ContainsKey("er_serialeassociatoaltroprodotto"), Language("er_serialeassociatoaltroprodotto"), "er_serialeassociatoaltroprodotto"))
            End If

            db.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Boolean)(False, err)
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the device settings of the caller's plant: when the plant has MES enabled, the task
    ''' code and the two address and port pairs come from its automation configuration, otherwise
    ''' they keep their defaults. ManualPassword is filled in either case from the application
    ''' parameters.
    ''' </summary>
    Function GetDeviceInfo(ByVal UserCode As String) As GetResult(Of MESConfig) Implements IProductionOrder.GetDeviceInfo
        Dim dbSys As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim err As String = ""
        Try
            Dim result As New MESConfig
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            dbSys.ConnectionString = Login.DBString
            dbSys.Open()
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim ImpiantoProduzione = RecuperaImpiantoDaUtente(dbSys, dbData, err, UserCode)
            If (ImpiantoProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoDaUtente_" & UserCode)
            End If

            If ImpiantoProduzione.AbilitaMES Then
                Dim ConfigImpianto As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto = FunzioniAnagrafiche.RecuperaConfigImpiantoAutoDaImpianto(dbData, ImpiantoProduzione.Codice)
                If (ConfigImpianto.CodiceImpianto & "").Trim = "" Then
                    Throw New Exception("er_RecuperaConfigImpiantoAutoDaImpianto_" & ImpiantoProduzione.Codice)
                End If

                result.TaskCode = ConfigImpianto.CodiceTask
                result.IP = ConfigImpianto.IP
                result.Port = ConfigImpianto.Porta
                result.IP2 = ConfigImpianto.IP2
                result.Port2 = ConfigImpianto.Porta2
            End If

            ' ContainsKey guards against the parameter being absent, which yields an empty
            ' password instead of an exception.
            result.ManualPassword = If(ListaParametri.ContainsKey("APP_PASSWORDMANUALE"), ListaParametri("APP_PASSWORDMANUALE"), "")

            dbSys.Close()
            dbData.Close()
            Return New GetResult(Of MESConfig)(result, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of MESConfig)(Nothing, err)
        Finally
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts work on a serial: it validates order and phase, rejects a serial already recorded in
    ''' this phase, then opens a detection on the first program of the phase that still has quantity
    ''' to make and records the serial as InLavorazione. When no program has room, it first creates
    ''' one for the phase's unprogrammed quantity. Reads run on dbSys outside the transaction,
    ''' inserts on dbData inside it; the new detection key is returned.
    ''' </summary>
    Function StartDetection(ByVal Search As Search) As GetResult(Of Integer) Implements IProductionOrder.StartDetection
        Dim dbSys As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim err As String = ""
        Try
            ' Both connections reach the company database; dbSys serves plain reads while dbData
            ' carries the transaction for the inserts.
            dbSys.ConnectionString = Login.DBAziendaString
            dbSys.Open()
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            dbDataTran = dbData.BeginTransaction()
            Dim ChiaveRilevazione As Integer = 0

            ' Stays empty; it is passed as the picking warehouse of the new detection.
            Dim MagazzinoPrelievo As String = ""
            Dim ObjOrd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(dbSys, Search.OrderKey, False, Nothing)
            If ObjOrd.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Search.OrderKey)
            End If

            Dim ObjFse = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(dbSys, ObjOrd.Chiave, Search.ProductionPhase)
            If ObjFse.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzioneDaOrdineECodiceFase_" & ObjOrd.Chiave & "_" & Search.ProductionPhase)
            End If

            ' Any row of this serial in this phase, in any state, blocks a second start.
            Dim st As String = "SELECT COALESCE(COUNT(*), 0) AS C FROM dt_ordprz_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            st &= " AND CHIAVEFASE = " & ObjFse.Chiave
            st &= " AND CHIAVEORDINE = " & Search.OrderKey
            st &= " AND CODICESERIALE = '" & Utility.ValidateString(Search.SerialNumber, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'"
            Dim cmd As New OdbcCommand(st, dbSys)

            If cmd.ExecuteScalar() <> 0 Then
                Throw New Exception("er_seriale_già_lavorato")
            End If

            'Recupera il programma che si può iniziare
            Dim IsStartedProduce = False 'Flag che mi serve per capire se ho trovato un programma iniziabile 
            'Recupero il programma produzione
            Dim LstProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(dbSys, ObjFse.Chiave)
            If LstProgrammaProduzione Is Nothing Then
                Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveFase_" & ObjFse.Chiave)
            End If

            ' Uses the first program in list order with quantity left; with programs (10 planned,
            ' 10 produced) and (5 planned, 2 produced) the second one is chosen.
            For Each o As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In LstProgrammaProduzione
                If o.Quantita > o.QuantitaProdotta Then
                    ' Date.MinValue as the end leaves the detection open, which is what
                    ' GetProductionOrderStarted looks for.
                    ChiaveRilevazione = FunzioniOrdiniProduzione.InserisciRilevazioneOre(dbData, dbDataTran, o.ChiaveOrdine, o.ChiaveFase, o.Chiave, o.CodiceProdotto, Date.Now, Date.MinValue, MagazzinoPrelievo, o.Impianto, "", o.NumeroOperai, 0, 0, 0, o.LineaProduzione, o.Reparto, o.NumeroMacchine, ObjFse.CodiceCommessa, True, True, True)
                    If ChiaveRilevazione <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOre")
                    End If

                    Dim ChiaveSeriale As Integer = FunzioniOrdiniProduzione.InserisciSerialeProduzione(dbData, dbDataTran, ChiaveRilevazione, o.Chiave, o.ChiaveFase, o.ChiaveOrdine, Search.SerialNumber, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.InLavorazione)
                    If ChiaveSeriale <= 0 Then
                        Throw New Exception("er_InserisciSerialeProduzione_" & o.Chiave & "_" & Search.SerialNumber)
                    End If

                    IsStartedProduce = True
                    ' Exit For limits each call to one detection and one serial row.
                    Exit For
                End If
            Next

            If Not IsStartedProduce Then
                ' The new program covers the phase quantity not yet programmed; for a phase of 100
                ' with 80 already programmed it is created for 20, dated today and in state
                ' Aperto.
                Dim ProgrammaProduzione = FunzioniOrdiniProduzione.InserisciProgrammaProduzione(dbSys, dbData, dbDataTran, ObjOrd.Chiave, ObjFse.Chiave, ObjOrd.CodiceProdotto, ObjOrd.UnitaMisura, ObjFse.Quantita - ObjFse.QuantitaProgrammata, ObjFse.CentroDiLavoroPrevisto, ObjOrd.LineaProduzione, ObjFse.Reparto, Date.Today, Date.Today, "", 0, ObjFse.NumeroMacchine, "", False, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Aperto, False, False, False, 1)
                ' The key returned by the program insert becomes the program of the new detection
                ' and of the serial row.
                ChiaveRilevazione = FunzioniOrdiniProduzione.InserisciRilevazioneOre(dbData, dbDataTran, ObjOrd.Chiave, ObjFse.Chiave, ProgrammaProduzione, ObjOrd.CodiceProdotto, Date.Now, Date.MinValue, MagazzinoPrelievo, ObjFse.CentroDiLavoroPrevisto, "", ObjFse.NumeroOperai, 0, 0, 0, ObjFse.LineaProduzione, ObjFse.Reparto, ObjFse.NumeroMacchine, ObjFse.CodiceCommessa, True, True, True)
                If ChiaveRilevazione <= 0 Then
                    Throw New Exception("er_InserisciRilevazioneOre")
                End If

                Dim ChiaveSeriale As Integer = FunzioniOrdiniProduzione.InserisciSerialeProduzione(dbData, dbDataTran, ChiaveRilevazione, ProgrammaProduzione, ObjFse.Chiave, ObjOrd.Chiave, Search.SerialNumber, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.InLavorazione)
                If ChiaveSeriale <= 0 Then
                    Throw New Exception("er_InserisciSerialeProduzione_" & ProgrammaProduzione & "_" & Search.SerialNumber)
                End If
            End If

            ' Committing only after both inserts means a failure in either one rolls back both
            ' rows.
            dbDataTran.Commit()
            dbData.Close()
            dbSys.Close()
            Return New GetResult(Of Integer)(ChiaveRilevazione, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' The transaction exists only once BeginTransaction has succeeded, hence the Nothing
            ' check before Rollback.
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Integer)(0, err)
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Closes the detection of a serial: it sets the end time to now with one piece, records a
    ''' defect and marks the serial Rifiutato when the product is discarded or marks it Concluso
    ''' otherwise, and stores tightening data when the request carries it. That first transaction is
    ''' committed before a second one inserts the production deposit, so a failing deposit leaves
    ''' the closed detection and the serial state in place.
    ''' </summary>
    Function EndDetection(ByVal Search As Search) As GetResult(Of Boolean) Implements IProductionOrder.EndDetection
        Dim dbSys As New OdbcConnection
        Dim dbDataRead As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim err As String = ""
        Try
            ' dbDataRead uses the system database; it is handed to SaveScrewInfo in the
            ' system-connection position, while dbSys there serves as the company read connection.
            dbDataRead.ConnectionString = Login.DBString
            dbDataRead.Open()
            dbSys.ConnectionString = Login.DBAziendaString
            dbSys.Open()
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            Dim ObjRil = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(dbSys, Search.DetectionKey)
            If ObjRil.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & Search.DetectionKey)
            End If

            Dim ObjSer = FunzioniOrdiniProduzione.RecuperaSerialeRilevazioneDaRilevazione(dbSys, Search.SerialNumber, ObjRil.Chiave)
            If ObjSer.Chiave <= 0 Then
                Throw New Exception("er_RecuperaSerialeRilevazioneDaRilevazione_" & Search.SerialNumber & "_" & ObjRil.Chiave)
            End If

            ' Read through the write connection and its transaction rather than through the plain
            ' read connection.
            Dim ObjOrd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(dbData, dbDataTran, ObjRil.ChiaveOrdine, False, Nothing)
            If ObjOrd.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ObjRil.ChiaveOrdine)
            End If

            Dim DataOraInizio As DateTime = ObjRil.DataOraInizio
            Dim DataOraFine As DateTime = Date.Now
            Dim NumeroPersone As Integer = Convert.ToInt32(ObjRil.NumDipendenti)
            ' One serial counts as one piece; a discard turns that piece into one defective piece.
            Dim QtaVersata As Decimal = 1
            Dim QtaDifettosita As Decimal = 0
            Dim MotivoDifettosita As String = ""

            If Search.DiscardProduct Then
                MotivoDifettosita = Search.DiscardNote
                QtaDifettosita = 1
            End If

            Dim QtaImballi As Decimal = 0

            ' The detection is updated with its start unchanged, end now, QtaVersata in two
            ' quantity positions and no packages; the defect reason is empty unless the product
            ' was discarded.
            If Not FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(dbSys, dbData, dbDataTran, ObjRil.Chiave, ObjRil.DataOraInizio, Date.Now, NumeroPersone, ObjRil.CodiceDipendente, QtaVersata, QtaImballi, QtaVersata, MotivoDifettosita, ObjRil.NumeroMacchine, False, False, False, 0) Then
                Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause_" & ObjRil.Chiave)
            End If

            If Search.DiscardProduct Then
                ' Records one defective piece under the fixed code "ME24" for the serial's order,
                ' phase, program and detection.
                Dim ChiaveDifettosita = FunzioniOrdiniProduzione.InserisciDifettosita(dbData, dbDataTran, ObjSer.ChiaveOrdine, ObjSer.ChiaveFase, ObjSer.ChiaveProgramma, ObjSer.ChiaveRilevazione, "ME24", Convert.ToInt32(QtaDifettosita), False)
                If ChiaveDifettosita <= 0 Then
                    Throw New Exception("er_InserisciDifettosita_" & ObjSer.ChiaveOrdine)
                End If

                If Not FunzioniOrdiniProduzione.SettaStatoSeriale(dbData, dbDataTran, ObjSer.Chiave, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rifiutato, MotivoDifettosita) Then
                    Throw New Exception("er_SettaStatoSeriale_" & PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rifiutato & "_" & ObjSer.Chiave)
                End If
            Else
                If Not FunzioniOrdiniProduzione.SettaStatoSeriale(dbData, dbDataTran, ObjSer.Chiave, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Concluso, "") Then
                    Throw New Exception("er_SettaStatoSeriale_" & PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Concluso & "_" & ObjSer.Chiave)
                End If
            End If

            ' Tightening data is optional; it is saved only when present and carrying a positive
            ' cellID.
            If Search.ScrewInfo.HasValue AndAlso Search.ScrewInfo.Value.cellID > 0 Then
                If Not SaveScrewInfo(dbDataRead, dbSys, dbData, dbDataTran, Search.ScrewInfo.Value, ObjRil, ObjSer, ObjOrd.CodiceProdotto, False) Then
                    Throw New Exception("er_SaveScrewInfo_" & ObjRil.Chiave)
                End If
            End If

            ' Committing here and beginning a new transaction makes the deposit below atomic only
            ' with itself; from this point the catch rolls back the second transaction.
            dbDataTran.Commit()
            dbDataTran = dbData.BeginTransaction()

            ' The good quantity is 1 − QtaDifettosita: 1 for an accepted piece and 0 for a
            ' discarded one, whose piece is passed as the defective quantity instead.
            Dim ChiaveVersamento As Integer = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(dbData, dbDataTran, ObjRil.Chiave, QtaVersata - QtaDifettosita, 0, QtaDifettosita, New Hashtable(), New Hashtable(), True, True, True, False, False, Nothing)
            If ChiaveVersamento <= 0 Then
                Throw New Exception("er_InserisciVersamentoProduzione")
            End If

            dbDataTran.Commit()

            dbData.Close()
            dbSys.Close()
            dbDataRead.Close()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Boolean)(False, err)
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores one tightening result. With a detection key it takes detection, serial row and order
    ''' from that key; without one it works in rework mode, takes the product from the payload,
    ''' finds the order in progress for the user and, when the serial's lot originates from that
    ''' order, links the record to that order and the plant's phase. The write is delegated to the
    ''' overload below inside a transaction on dbData1.
    ''' </summary>
    Function SaveScrewInfo(ByVal ScrewInfo As ScrewInfo) As GetResult(Of Boolean) Implements IProductionOrder.SaveScrewInfo
        Dim dbSys As New OdbcConnection
        Dim dbData As New OdbcConnection
        ' dbData1 owns the transaction; dbData serves reads outside it.
        Dim dbData1 As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim err As String = ""
        Try
            dbSys.ConnectionString = Login.DBString
            dbSys.Open()

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            dbData1.ConnectionString = Login.DBAziendaString
            dbData1.Open()
            dbDataTran = dbData1.BeginTransaction

            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            ' In rework mode these keep their freshly created values, apart from the order and
            ' phase keys that the lot check below may set.
            Dim ObjRil As New PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
            Dim ObjSer As New PWKernel.FunzioniOrdiniProduzione.SerialeRilevazione

            Dim CodiceProdotto As String = ""
            Dim Rilavorazione As Boolean = False

            If ScrewInfo.DetectionKey > 0 Then
                ObjRil = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(dbData, ScrewInfo.DetectionKey)
                If ObjRil.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRilevazioneOre_" & ScrewInfo.DetectionKey)
                End If

                ObjSer = FunzioniOrdiniProduzione.RecuperaSerialeRilevazioneDaRilevazione(dbData, ScrewInfo.iDCode, ObjRil.Chiave)
                If ObjSer.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaSerialeRilevazioneDaRilevazione_" & ScrewInfo.iDCode & "_" & ObjRil.Chiave)
                End If

                Dim ObjOrd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(dbData1, dbDataTran, ObjRil.ChiaveOrdine, False, Nothing)
                If ObjOrd.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ObjRil.ChiaveOrdine)
                End If

                CodiceProdotto = ObjOrd.CodiceProdotto
            Else
                Rilavorazione = True
                CodiceProdotto = ScrewInfo.productCode
                ' Calls the public operation in-process; it opens its own connections, and its
                ' error flag marks a failure to find an order in progress.
                Dim OrderProduction As GetResult(Of Order) = GetProductionOrderStarted(Login.Utente)

                If OrderProduction.error Then
                    Throw New Exception("er_GetProductionOrderStarted_" & Login.Utente)
                End If

                Dim ObjSerTst = FunzioniControlloQualita.RecuperaTestataSerialeLottoDaProdottoSeriale(dbData, ScrewInfo.productCode, ScrewInfo.iDCode)
                If ObjSerTst.Chiave <= 0 Then
                    err = If(Language.ContainsKey("er_serialenontrovato"), Language("er_serialenontrovato"), "er_serialenontrovato")
                    Throw New Exception("er_RecuperaTestataSerialeLottoDaProdottoSeriale_" & ScrewInfo.productCode & "_" & ScrewInfo.serialNumber)
                End If

                Dim ObjTstLot = FunzioniControlloQualita.RecuperaTestataLotto(dbData, ObjSerTst.ChiaveTestataLotto)
                If ObjTstLot.Chiave <= 0 Then
                    err = If(Language.ContainsKey("er_lottoassociato"), Language("er_lottoassociato"), "er_lottoassociato")
                    Throw New Exception("er_RecuperaTestataLotto_" & ObjSerTst.ChiaveTestataLotto)
                End If

                ' Only a lot whose origin reference equals the order in progress links the record
                ' to that order; otherwise the order and phase keys keep their initial values.
                If ObjTstLot.ChiaveTestataRiferimentoOrigine = OrderProduction.result.Key Then
                    Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = RecuperaImpiantoDaUtente(dbSys, dbData, err, Login.Utente)
                    If (Impianto.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaImpiantoDaUtente_" & Login.Utente)
                    End If

                    Dim FaseProduzione As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(dbData, Impianto.FaseAssegnata)
                    If (FaseProduzione.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & Impianto.FaseAssegnata)
                    End If

                    Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(dbData, OrderProduction.result.Key, FaseProduzione.Codice)
                    ' Copies the order and phase keys into ObjRil, so the stored record references
                    ' them even though no detection exists in rework mode.
                    ObjRil.ChiaveOrdine = OrderProduction.result.Key
                    ObjRil.ChiaveFase = Fase.Chiave
                End If
            End If

            ' The argument order maps dbSys to the system connection, dbData to the read
            ' connection and dbData1 with its transaction to the write connection.
            If Not SaveScrewInfo(dbSys, dbData, dbData1, dbDataTran, ScrewInfo, ObjRil, ObjSer, CodiceProdotto, Rilavorazione) Then
                Throw New Exception("er_SaveScrewInfo_" & ObjRil.Chiave)
            End If

            dbDataTran.Commit()
            dbData1.Close()
            dbData.Close()
            dbSys.Close()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If

            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Boolean)(False, err)
        Finally
            If dbData1.State <> ConnectionState.Closed Then dbData1.Close()
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one tightening record into the plant's additional-parameter table, creating the table
    ''' and its pw_pa_conf field definitions inside the caller's transaction when the table does not
    ''' exist yet. Each configured field then receives a value from the tightening data, the
    ''' detection or the serial, and the rows are inserted keyed by the detection key. Errors are
    ''' logged and turned into False, which both callers convert into an exception and a rollback.
    ''' </summary>
    Function SaveScrewInfo(ByRef DBsys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                           ByVal ScrewInfo As ScrewInfo, ByVal ObjDet As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre,
                           ByVal ObjSer As PWKernel.FunzioniOrdiniProduzione.SerialeRilevazione, ByVal CodiceProdotto As String, ByVal Rilavorazione As Boolean) As Boolean


        Try
            Dim FunzioniParametriAggiuntivi As New PWKernel.FunzioniParametriAggiuntivi(Login)
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)
            ' The user comes from the pw-user header, read again through GetDataFromHeaders, not
            ' from Login.Utente.
            Dim CodiceUtente As String = (TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user") & "").Trim
            Dim err As String = ""
            Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = RecuperaImpiantoDaUtente(DBsys, DBDataRead, err, CodiceUtente)
            If (Impianto.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoDaUtente_" & CodiceUtente)
            End If

            ' The quality-control serial header supplies CHIAVETESTATASERIALE; a serial unknown
            ' for the product stops the save.
            Dim ObjSerTst = FunzioniControlloQualita.RecuperaTestataSerialeLottoDaProdottoSeriale(DBDataRead, CodiceProdotto, ScrewInfo.iDCode)
            If ObjSerTst.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataSerialeLottoDaProdottoSeriale_" & CodiceProdotto & "_" & ScrewInfo.iDCode)
            End If

            ' For a plant coded "AV01" the table is dt_ordprz_fasi_AV01_pa, so each plant keeps
            ' its own table.
            Dim NomeTabellaPA As String = "dt_ordprz_fasi_" & Impianto.Codice & "_pa"

            ' This one list drives table creation, the pw_pa_conf rows and the values below; a new
            ' field needs a matching Case in the value mapping, and a table that already exists is
            ' not altered, since creation happens only when the table is missing. Tipo codes map b
            ' to bit, i to int, l to bigint, d to decimal(Lunghezza), s to varchar(Lunghezza) and
            ' dt to datetime.
            Dim ConfigTabellaPA As New List(Of ConfigurazioneParametroAgg) From {
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVERILEVAZIONE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVEPROGRAMMA", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVEFASE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVEORDINE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVETESTATASERIALE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHIAVESERIALEPRODUZIONE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "RILAVORAZIONE", .Tipo = "b", .Lunghezza = "1"},
                New ConfigurazioneParametroAgg With {.Campo = "CELLID", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CHANNELID", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "CONTROLLERNAME", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "SERIALE", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "JOBNUMBER", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "TIGHTENINGPROGRAMNUMBER", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "OKCOUNTERLIMIT", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "OKCOUNTERVALUE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "TIGHTENINGSTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "TORQUESTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "ANGLESTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "MINTORQUELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MAXTORQUELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "TARGETTORQUE", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "TORQUE", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MINANGLELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MAXANGLELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "TARGETANGLE", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "ANGLE", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "TIMESTAMP", .Tipo = "dt"},
                New ConfigurazioneParametroAgg With {.Campo = "LASTCHANGE", .Tipo = "dt"},
                New ConfigurazioneParametroAgg With {.Campo = "COUNTERSTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "TIGHTENINGID", .Tipo = "s", .Lunghezza = "20"},
                New ConfigurazioneParametroAgg With {.Campo = "TOTALANGLESTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "POWERREDUNDANCYSTATUS", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "TIGHTENINGERROR", .Tipo = "s", .Lunghezza = "1024"},
                New ConfigurazioneParametroAgg With {.Campo = "MINTOTALANGLELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MAXTOTALANGLELIMIT", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "TOTALANGLE", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MINPOWERREDUNDANCY", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "MAXPOWERREDUNDANCY", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "POWERREDUNDANCY", .Tipo = "d", .Lunghezza = "16,6"},
                New ConfigurazioneParametroAgg With {.Campo = "SYNCID", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "SERIALNUMBER", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "TIGHTENINGPROGRAMNAME", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "TORQUEUNIT", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "RESULTTYPE", .Tipo = "i", .Lunghezza = "11"},
                New ConfigurazioneParametroAgg With {.Campo = "IDCODE2", .Tipo = "s", .Lunghezza = "255"},
                New ConfigurazioneParametroAgg With {.Campo = "IDCODE3", .Tipo = "s", .Lunghezza = "255"}
            }

            ' Existence is checked through the read connection, while creation goes through the
            ' write connection and its transaction.
            If Not Utility.DoesTableExists(DBDataRead, NomeTabellaPA, False) Then
                ' Fixed bookkeeping columns come first, then one NOT NULL column per configured
                ' field, with primary key (CHIAVE, NUMRIGAVALORE); for example MINTORQUELIMIT with
                ' Tipo d and Lunghezza "16,6" becomes " MINTORQUELIMIT decimal(16,6) NOT NULL".
                Dim TableSql = "CREATE TABLE " & NomeTabellaPA & " (  INUSE bit NOT NULL,  USERINUSE varchar(20) NOT NULL,  PRGINUSE varchar(50) NOT NULL,  PWDATA datetime NOT NULL DEFAULT CURRENT_TIMESTAMP,  PWUTENTE varchar(10) NOT NULL,  PWPROGRAMMA varchar(50) NOT NULL,  DITTA varchar(10) NOT NULL,  STATO varchar(1) NOT NULL,  CHIAVE int NOT NULL,  NUMRIGAVALORE int NOT NULL,  UTENTECREAZIONE varchar(10) NOT NULL,  DATACREAZIONE datetime NOT NULL," &
                    String.Join(",", ConfigTabellaPA.Select(Function(f)
                                                                Dim TipoSql As String = ""
                                                                Select Case f.Tipo
                                                                    Case "b"
                                                                        TipoSql = "bit"
                                                                    Case "i"
                                                                        TipoSql = "int"
                                                                    Case "l"
                                                                        TipoSql = "bigint"
                                                                    Case "d"
                                                                        TipoSql = "decimal(" & f.Lunghezza & ")"
                                                                    Case "s"
                                                                        TipoSql = "varchar(" & f.Lunghezza & ")"
                                                                    Case "dt"
                                                                        TipoSql = "datetime"
                                                                End Select
                                                                ' Only the six listed codes produce a SQL type; for
                                                                ' dt the absent Lunghezza is not used.
                                                                Return " " & f.Campo & " " & TipoSql & " NOT NULL"
                                                            End Function).ToArray()) &
                    ",  PRIMARY KEY(CHIAVE, NUMRIGAVALORE))"

                Dim cmd As New OdbcCommand(TableSql, DBData, DBDataTran)
                cmd.ExecuteNonQuery()

                ' Passed ByRef through the lambda to InsertPWPAConf, which increments it, so
                ' ToArray, enumerating in list order, numbers ORDINE 1, 2, 3 and so on.
                Dim Order As Integer = 1
                ' One multi-row INSERT; the column list must stay in the same order as the tuple
                ' built by InsertPWPAConf.
                Dim sqlconf As String = "INSERT INTO pw_pa_conf (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, NOMETABELLA, CAMPO, TIPO, LUNGHEZZA, OBBLIGATORIO, VALOREDEFAULT, LISTAVALORI, DBRIF, TABRIF, CODRIF" &
                                        ", DESCRIF, CONDIZIONI, ORDINE, USASTAT, OPZIONI, PERCDIMENSIONICELLAVIDEO, USAFILTRO, SEPARATORESEELENCO, SOLALETTURA) VALUES" & String.Join(",", ConfigTabellaPA.Select(Function(f) InsertPWPAConf(NomeTabellaPA, f.Campo, f.Tipo, f.Lunghezza, False, "", "", "", "", "", "", "", Order, False, "", 0, False, "", True)).ToArray())

                cmd = New OdbcCommand(sqlconf, DBData, DBDataTran)
                cmd.ExecuteNonQuery()
            End If

                ' Local list with the same name as the class field; inside this method
                ' ListaParametri refers to this ArrayList.
                Dim ListaParametri As New ArrayList
                For Each campo In ConfigTabellaPA
                    Dim SingoloParametro As New PWKernel.FunzioniParametriAggiuntivi.SingoloParametro
                    SingoloParametro.Campo = campo.Campo
                    SingoloParametro.Tipo = campo.Tipo
                    ' Field names are matched trimmed and upper-cased; the status, unit, error and
                    ' tightening ID members are stored through ToString, the rest as their own
                    ' values.
                    Select Case (campo.Campo & "").Trim.ToUpper
                        Case "CHIAVERILEVAZIONE"
                            SingoloParametro.Valore = ObjDet.Chiave
                        Case "CHIAVEPROGRAMMA"
                            SingoloParametro.Valore = ObjDet.ChiaveProgramma
                        Case "CHIAVEFASE"
                            SingoloParametro.Valore = ObjDet.ChiaveFase
                        Case "CHIAVEORDINE"
                            SingoloParametro.Valore = ObjDet.ChiaveOrdine
                        Case "CHIAVETESTATASERIALE"
                            SingoloParametro.Valore = ObjSerTst.Chiave
                        Case "CHIAVESERIALEPRODUZIONE"
                            SingoloParametro.Valore = ObjSer.Chiave
                        Case "RILAVORAZIONE"
                            SingoloParametro.Valore = Rilavorazione
                        Case "CELLID"
                            SingoloParametro.Valore = ScrewInfo.cellID
                        Case "CHANNELID"
                            SingoloParametro.Valore = ScrewInfo.channelID
                        Case "CONTROLLERNAME"
                            SingoloParametro.Valore = ScrewInfo.controllerName
                        Case "SERIALE"
                            SingoloParametro.Valore = ScrewInfo.iDCode
                        Case "JOBNUMBER"
                            SingoloParametro.Valore = ScrewInfo.jobNumber
                        Case "TIGHTENINGPROGRAMNUMBER"
                            SingoloParametro.Valore = ScrewInfo.tighteningProgramNumber
                        Case "OKCOUNTERLIMIT"
                            SingoloParametro.Valore = ScrewInfo.oKCounterLimit
                        Case "OKCOUNTERVALUE"
                            SingoloParametro.Valore = ScrewInfo.oKCounterValue
                        Case "TIGHTENINGSTATUS"
                            SingoloParametro.Valore = ScrewInfo.tighteningStatus.ToString()
                        Case "TORQUESTATUS"
                            SingoloParametro.Valore = ScrewInfo.torqueStatus.ToString()
                        Case "ANGLESTATUS"
                            SingoloParametro.Valore = ScrewInfo.angleStatus.ToString()
                        Case "MINTORQUELIMIT"
                            SingoloParametro.Valore = ScrewInfo.minTorqueLimit
                        Case "MAXTORQUELIMIT"
                            SingoloParametro.Valore = ScrewInfo.maxTorqueLimit
                        Case "TARGETTORQUE"
                            SingoloParametro.Valore = ScrewInfo.targetTorque
                        Case "TORQUE"
                            SingoloParametro.Valore = ScrewInfo.torque
                        Case "MINANGLELIMIT"
                            SingoloParametro.Valore = ScrewInfo.minAngleLimit
                        Case "MAXANGLELIMIT"
                            SingoloParametro.Valore = ScrewInfo.maxAngleLimit
                        Case "TARGETANGLE"
                            SingoloParametro.Valore = ScrewInfo.targetAngle
                        Case "ANGLE"
                            SingoloParametro.Valore = ScrewInfo.angle
                        Case "TIMESTAMP"
                            SingoloParametro.Valore = ScrewInfo.timeStamp
                        Case "LASTCHANGE"
                            SingoloParametro.Valore = ScrewInfo.lastChange
                        Case "COUNTERSTATUS"
                            SingoloParametro.Valore = ScrewInfo.counterStatus.ToString()
                        Case "TIGHTENINGID"
                            SingoloParametro.Valore = ScrewInfo.tighteningID.ToString()
                        Case "TOTALANGLESTATUS"
                            SingoloParametro.Valore = ScrewInfo.totalAngleStatus.ToString()
                        Case "POWERREDUNDANCYSTATUS"
                            SingoloParametro.Valore = ScrewInfo.powerRedundancyStatus.ToString()
                        Case "TIGHTENINGERROR"
                            SingoloParametro.Valore = ScrewInfo.tighteningError.ToString()
                        Case "MINTOTALANGLELIMIT"
                            SingoloParametro.Valore = ScrewInfo.minTotalAngleLimit
                        Case "MAXTOTALANGLELIMIT"
                            SingoloParametro.Valore = ScrewInfo.maxTotalAngleLimit
                        Case "TOTALANGLE"
                            SingoloParametro.Valore = ScrewInfo.totalAngle
                        Case "MINPOWERREDUNDANCY"
                            SingoloParametro.Valore = ScrewInfo.minPowerRedundancy
                        Case "MAXPOWERREDUNDANCY"
                            SingoloParametro.Valore = ScrewInfo.maxPowerRedundancy
                        Case "POWERREDUNDANCY"
                            SingoloParametro.Valore = ScrewInfo.powerRedundancy
                        Case "SYNCID"
                            SingoloParametro.Valore = ScrewInfo.syncID
                        Case "SERIALNUMBER"
                            SingoloParametro.Valore = ScrewInfo.serialNumber
                        Case "TIGHTENINGPROGRAMNAME"
                            SingoloParametro.Valore = ScrewInfo.tighteningProgramName
                        Case "TORQUEUNIT"
                            SingoloParametro.Valore = ScrewInfo.torqueUnit.ToString()
                        Case "RESULTTYPE"
                            SingoloParametro.Valore = ScrewInfo.resultType
                        Case "IDCODE2"
                            SingoloParametro.Valore = ScrewInfo.iDCode2
                        Case "IDCODE3"
                            SingoloParametro.Valore = ScrewInfo.iDCode3
                    End Select
                    ' Lunghezza is copied as configured, so fields of Tipo dt carry no length.
                    SingoloParametro.Lunghezza = campo.Lunghezza
                    ListaParametri.Add(SingoloParametro)
                Next

                ' Rows are keyed by the detection key with keyType.Chiave; the insert reports
                ' failure through its return value, which is turned into an exception here.
                If Not FunzioniParametriAggiuntivi.InserisciParametriAgg(DBData, DBDataTran, NomeTabellaPA, PWKernel.FunzioniParametriAggiuntivi.keyType.Chiave, ObjDet.Chiave, ListaParametri, True) Then
                    Throw New Exception("er_InserisciParametriAgg_" & ObjDet.Chiave)
                End If

            ' Reaching this point means every write succeeded; committing is left to the caller.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one VALUES tuple for pw_pa_conf: blank in-use and user columns with
    ''' CURRENT_TIMESTAMP, then table, field, type and length, followed by the remaining options
    ''' with booleans turned into integers by Convert_BooleanToInt. For example field CELLID with
    ''' Tipo i, length 11 and Ordine 3 produces a tuple containing 'CELLID', 'i', '11' and ORDINE 3,
    ''' and leaves Ordine at 4.
    ''' </summary>
    Private Function InsertPWPAConf(ByVal NomeTabellaPA As String, ByVal Campo As String, ByVal Tipo As String, ByVal Lunghezza As String, ByVal Obbligatorio As Boolean, ByVal ValoreDefault As String, ByVal ListaValori As String, ByVal DBRif As String, ByVal TabRif As String, ByVal CodRif As String, ByVal DescRif As String, ByVal Condizioni As String, ByRef Ordine As Integer, ByVal UsaStat As Boolean, ByVal Opzioni As String, ByVal PercDimCellaVideo As Integer, ByVal UsaFiltro As Boolean, ByVal SeparatoreElenco As String, ByVal SolaLettura As Boolean) As String
        Dim sql = "(0, '', '', CURRENT_TIMESTAMP, '', '', '', '', '" & NomeTabellaPA & "', '" & Campo & "', '" & Tipo & "', '" & Lunghezza & "', " & Utility.Convert_BooleanToInt(Obbligatorio) & ", '" & ValoreDefault & "', '" & ListaValori & "', '" & DBRif & "', '" & TabRif & "', '" & CodRif & "', '" & DescRif & "', '" & Condizioni & "', " & Ordine & ", " & Utility.Convert_BooleanToInt(UsaStat) & ", '" & Opzioni & "', " & PercDimCellaVideo & ", " & Utility.Convert_BooleanToInt(UsaFiltro) & ", '" & SeparatoreElenco & "', " & Utility.Convert_BooleanToInt(SolaLettura) & ")"
        ' The increment reaches the caller because Ordine is ByRef, which keeps ORDINE unique
        ' across the tuples of one INSERT.
        Ordine = Ordine + 1
        Return sql
    End Function

    ''' <summary>
    ''' Restores a rejected serial after rework: it finds the serial's lot and the order the lot
    ''' originates from, refuses a closed order, resolves plant, assigned phase, order phase and
    ''' plant configuration, and requires the serial row in that phase to be Rifiutato. One
    ''' transaction then replaces the deposits and defects of the serial's detection with a deposit
    ''' of the full quantity and sets the serial row to Anomalia. Stagna plants also mark the
    ''' quality serial Rilavorato and run UpdateOrder; other plants mark it Disponibile.
    ''' </summary>
    Private Function SetSuccessfulReworking(ByVal ScrewInfo As Temp) As GetResult(Of Boolean) Implements IProductionOrder.SetSuccessfulReworking
        Dim dbSys As New OdbcConnection
        Dim dbDataRead As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim err As String = ""
        Try
            ' Runs before any connection is opened; an exception here is caught and returned as
            ' the generic error.
            FunzioniWS.InterceptRequest(ctx)
            dbSys.ConnectionString = Login.DBString
            dbSys.Open()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Dim ObjSerTst As PWKernel.FunzioniControlloQualita.TestataSerialeLotto = FunzioniControlloQualita.RecuperaTestataSerialeLottoDaProdottoSeriale(dbDataRead, ScrewInfo.ProductCode, ScrewInfo.SerialNumber)
            If Not ObjSerTst.Chiave > 0 Then
                err = If(Language.ContainsKey("er_serialenontrovato"), Language("er_serialenontrovato"), "er_serialenontrovato")
                Throw New Exception("er_RecuperaTestataSerialeLottoDaProdottoSeriale_" & ScrewInfo.ProductCode & "_" & ScrewInfo.SerialNumber)
            End If

            Dim ObjTstLot As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(dbDataRead, ObjSerTst.ChiaveTestataLotto)
            If Not ObjTstLot.Chiave > 0 Then
                err = If(Language.ContainsKey("er_lottoassociato"), Language("er_lottoassociato"), "er_lottoassociato")
                Throw New Exception("er_RecuperaTestataLotto_" & ObjSerTst.ChiaveTestataLotto)
            End If

            ' The lot's origin reference is used as the production order key.
            Dim ObjOrd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(dbDataRead, ObjTstLot.ChiaveTestataRiferimentoOrigine, False, Nothing)
            If Not ObjOrd.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ObjTstLot.ChiaveTestataRiferimentoOrigine)
            End If

            ' A closed order is refused with a specific message and no log, before any transaction
            ' exists.
            If ObjOrd.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                err = If(Language.ContainsKey("er_serialenoninordineaperto"), Language("er_serialenoninordineaperto"), "er_serialenoninordineaperto")
                Return New GetResult(Of Boolean)(False, err)
            End If

            ' The plant is resolved from Login.Utente, that is from the pw-user header read at
            ' construction.
            Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = RecuperaImpiantoDaUtente(dbSys, dbData, err, Login.Utente)
            If (Impianto.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoDaUtente_" & Login.Utente)
            End If

            Dim FaseProduzione As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(dbData, Impianto.FaseAssegnata)
            If (FaseProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & Impianto.FaseAssegnata)
            End If

            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneDaOrdineECodiceFase(dbData, ObjOrd.Chiave, FaseProduzione.Codice)
            If Not Fase.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzioneDaOrdineECodiceFase_" & ObjOrd.Chiave & "_" & FaseProduzione.Codice)
            End If

            Dim ConfigImpianto As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto = FunzioniAnagrafiche.RecuperaConfigImpiantoAutoDaImpianto(dbData, Impianto.Codice)
            If (ConfigImpianto.CodiceImpianto & "").Trim = "" Then
                Throw New Exception("er_RecuperaConfigImpiantoAutoDaImpianto_" & Impianto.Codice)
            End If

            ' The serial's row in the plant's phase of the order; its state decides whether the
            ' rework is allowed.
            Dim ObjSer As PWKernel.FunzioniOrdiniProduzione.SerialeRilevazione = FunzioniOrdiniProduzione.RecuperaSerialeRilevazioneDaOrdineFaseSeriale(dbDataRead, ObjOrd.Chiave, Fase.Chiave, ScrewInfo.SerialNumber)
            If Not ObjSer.Chiave > 0 Then
                err = If(Language.ContainsKey("er_serialenonrecuperabile"), Language("er_serialenonrecuperabile"), "er_serialenonrecuperabile")
                Throw New Exception("er_RecuperaSerialeRilevazioneDaOrdineFaseSeriale_" & ObjOrd.Chiave & "_" & Fase.Chiave & "_" & ScrewInfo.SerialNumber)
            End If

            ' Only a Rifiutato serial can be restored; any other state returns False with
            ' er_serialenonrecuperabile without raising an exception.
            If Not ObjSer.StatoRilevazione = PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rifiutato Then
                err = If(Language.ContainsKey("er_serialenonrecuperabile"), Language("er_serialenonrecuperabile"), "er_serialenonrecuperabile")
                Return New GetResult(Of Boolean)(False, err)
            End If

            ' The detection that produced the serial row; its deposits and defects are replaced
            ' below.
            Dim ObjRil As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(dbDataRead, ObjSer.ChiaveRilevazione)
            If Not ObjRil.Chiave > 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & ObjSer.ChiaveRilevazione)
            End If

            ' Deposits and defects are read before the transaction starts, so the deletions below
            ' work from a fixed list.
            Dim ListaVersamenti As ArrayList = FunzioniOrdiniProduzione.RecuperaVersamentiRilevazioneOre(dbDataRead, ObjRil.Chiave)
            If ListaVersamenti Is Nothing Then
                Throw New Exception("er_RecuperaVersamentiRilevazioneOre_" & ObjRil.Chiave)
            End If

            Dim ListaDifettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(dbDataRead, ObjRil.Chiave)
            If ListaDifettosita Is Nothing Then
                Throw New Exception("er_RecuperaDifettositaRilevazione_" & ObjRil.Chiave)
            End If

            ' The transaction begins only after every lookup and check has passed, so early
            ' refusals leave nothing to roll back.
            dbDataTran = dbData.BeginTransaction

            Dim ChiaveVersamento As Integer
            For Each Versamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione In ListaVersamenti
                ' Each deposit removal runs under the transaction; the first failure aborts and
                ' rolls back the whole rework.
                If Not FunzioniOrdiniProduzione.EliminaVersamentoProduzione(dbDataRead, dbData, dbDataTran, Versamento.Chiave, False, False, False) Then
                    Throw New Exception("er_EliminaVersamentoProduzione_" & Versamento.Chiave)
                End If
            Next

            For Each Difetto As PWKernel.FunzioniOrdiniProduzione.Difettosita In ListaDifettosita
                ' Defects are removed the same way, so the piece no longer counts as defective.
                If Not FunzioniOrdiniProduzione.EliminaDifettosita(dbData, dbDataTran, Difetto.Chiave, True) Then
                    Throw New Exception("er_EliminaDifettosita_" & Difetto.Chiave)
                End If
            Next

            ' Replaces the removed deposits with one for the detection's full quantity and no
            ' defects; for a one-piece detection that EndDetection closed as discarded (0 good, 1
            ' defective) the new deposit is 1 good and 0 defective.
            ChiaveVersamento = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(dbData, dbDataTran, ObjRil.Chiave, ObjRil.Quantita, ObjRil.Quantita, 0, New Hashtable(), New Hashtable(), True, True, True, False, False, Nothing)
            If Not ChiaveVersamento > 0 Then
                Throw New Exception("er_InserisciVersamentoProduzione")
            End If

            ' Anomalia is one of the two preceding-phase states GetSerialNumbers accepts, and it
            ' also hides the serial from the current phase's list; the stored error text is kept.
            If Not FunzioniOrdiniProduzione.SettaStatoSeriale(dbData, dbDataTran, ObjSer.Chiave, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Anomalia, ObjSer.Errore) Then
                Throw New Exception("er_SettaStatoSeriale_" & PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rifiutato & "_" & ObjSer.Chiave)
            End If

            ' Only Stagna plants also advance the order through UpdateOrder, inside the same
            ' transaction.
            If ConfigImpianto.Task = PWKernel.FunzioniAnagrafiche.TipoTask.Stagna Then
                If Not FunzioniControlloQualita.AggiornaStatoSeriale(dbData, dbDataTran, ObjSerTst.Chiave, PWKernel.FunzioniControlloQualita.StatoSeriale.Rilavorato) Then
                    Throw New Exception("er_AggiornaStatoSeriale_Testata_" & ObjSerTst.Chiave)
                End If

                If Not UpdateOrder(dbSys, dbDataRead, dbData, dbDataTran, ObjOrd, ConfigImpianto, ObjRil, Fase) Then
                    Throw New Exception("er_UpdateOrder_" & ObjOrd.Chiave)
                End If
            Else
                ' Other tasks only make the quality-control serial available again, without
                ' touching the order's progress.
                If Not FunzioniControlloQualita.AggiornaStatoSeriale(dbData, dbDataTran, ObjSerTst.Chiave, PWKernel.FunzioniControlloQualita.StatoSeriale.Disponibile) Then
                    Throw New Exception("er_AggiornaStatoSeriale_Testata_" & ObjSerTst.Chiave)
                End If
            End If

            ' One commit covers the deletions, the new deposit, both state changes and any order
            ' update.
            dbDataTran.Commit()
            dbData.Close()
            dbDataRead.Close()
            dbSys.Close()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If

            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Boolean)(False, err)
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Advances the order after a successful rework, inside the caller's transaction. If the
    ''' plant's open detection belongs to the same order, it adds one piece to that detection's
    ''' program and, whenever a full pack is reached, deposits it, prints its label and opens a new
    ''' detection. Otherwise it records one recovered piece on the highest-sequence later phase
    ''' through a closed detection noted "Recupero" and a deposit of 1. Any error is logged and
    ''' yields False.
    ''' </summary>
    Private Function UpdateOrder(ByRef DBSys As OdbcConnection, ByRef DBDataread As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjOrdPrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjConfig As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ByVal ObjRilOrigine As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre, ByVal ObjProdPhase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
        Try
            'Se l'ultima rivelazione aperta è della fase di tester rilavorazione faccio l'update della fase corrente e testata
            Dim MagazzinoPrelievo As String = ""
            Dim HashOrdPrz As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.OrdineProduzione) = Nothing
            Dim ListaOrdChiusi As List(Of Integer) = Nothing
            ' HashOrdPrz and ListaOrdChiusi are Nothing, so the lookup does not skip closed
            ' orders.
            Dim ObjRil = GetMotorTesterRelevation(DBData, DBDataTran, ObjConfig, MagazzinoPrelievo, HashOrdPrz, ListaOrdChiusi)

            ' The plant's open detection must belong to the reworked serial's order; otherwise the
            ' Else branch records the piece as a recovery.
            If ObjRil.Chiave > 0 AndAlso ObjRil.ChiaveOrdine = ObjOrdPrz.Chiave Then
                Dim ProgrammaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, DBDataTran, ObjRil.ChiaveProgramma)

                If Not ProgrammaProduzione.Chiave > 0 Then
                    Throw New Exception("er_RecuperaProgrammaProduzione_" & ObjRil.ChiaveProgramma)
                End If

                ' One more piece on the program; CQ scales the detection weight by produced over
                ' planned quantity, for example Peso 50, QtaProdotta 4 and Quantita 10 give 20,
                ' and a Quantita of 0 is treated as 1.
                Dim QtaProdotta As Decimal = ProgrammaProduzione.QuantitaProdotta + 1
                Dim CQ As Decimal = ObjRil.Peso * (QtaProdotta / Math.Max(ObjRil.Quantita, 1))

                ' The product supplies the pieces per pack and is passed on to label printing.
                Dim ParentProduct As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBDataread, ObjOrdPrz.CodiceProdotto, False, False)
                If (ParentProduct.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaProdotto_" & ObjOrdPrz.CodiceProdotto)
                End If

                ' A pack holds PezziConf pieces when that is above 1, otherwise one; ImballoMobile
                ' is now when QtaProdotta completes a pack and the default date otherwise, so with
                ' PezziConf 6 a count of 12 completes a pack and 13 does not.
                Dim PezziPerPallet As Decimal = If(ParentProduct.PezziConf > 1, ParentProduct.PezziConf, 1)
                Dim ImballoMobile As Date = If(QtaProdotta Mod PezziPerPallet = 0, Date.Now, Nothing)

                ' ImballoMobile sits in the end-time position that EndDetection fills with the
                ' current time, so the detection closes only when a pack completes and otherwise
                ' stays open.
                If Not FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(DBDataread, DBData, DBDataTran, ObjRil.Chiave, ObjRil.DataOraInizio, ImballoMobile, ObjRil.NumDipendenti, ObjRil.CodiceDipendente, QtaProdotta, 0, ObjRil.QuantitaControllata, ObjRilOrigine.Nota, ObjRilOrigine.NumeroMacchine, True, True, True, CQ) Then
                    Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause " & ObjRil.Chiave)
                End If

                Dim ChiaveVersamento As Integer = 0
                If QtaProdotta Mod PezziPerPallet = 0 Then
                    ' The deposit covers the program's whole produced count, QtaProdotta.
                    ChiaveVersamento = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(DBData, DBDataTran, ObjRil.Chiave, QtaProdotta, 0, 0, New Hashtable, New Hashtable, False, False, False, False, False, Nothing)
                    If ChiaveVersamento <= 0 Then
                        Throw New Exception("er_InserisciVersamentoProduzione_" & ObjRil.Chiave)
                    End If

                    ' Printing runs inside the same transaction, so a print failure also undoes
                    ' the deposit.
                    Dim esito As Boolean = PrintLabel(DBSys, DBDataread, DBData, DBDataTran, ChiaveVersamento, ObjOrdPrz, ParentProduct)
                    If Not esito Then
                        Throw New Exception("er_StampaEtichetta")
                    End If

                    ' A fresh open detection on the same order, phase and program takes the
                    ' following pieces.
                    Dim ChiaveRilevazioneNuova As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOre(DBData, DBDataTran, DBDataread, ObjRil.ChiaveOrdine, ObjRil.ChiaveFase, ObjRil.ChiaveProgramma, ObjRil.CodiceProdotto, Date.Now, Date.MinValue, ObjRil.CodiceDipendente, ObjRil.CentroDiLavoro, ObjRil.Nota, ObjRil.NumDipendenti, 0, 0, 0, ObjRil.LineaProduzione, ObjRil.Reparto, ObjRil.NumeroMacchine, ObjRil.CodiceCommessa, True, True, True)
                    If ChiaveRilevazioneNuova <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOre")
                    End If
                End If
            Else
                Dim IdFaseRecupero As Integer = 0
                ' SEQUENZA above the current phase, sorted descending, returns the highest later
                ' sequence first; with the current phase at 20 and later phases at 30 and 40, the
                ' phase at 40 is used.
                Dim st As String = "SELECT CHIAVE FROM dt_ordprz_fasi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
                st &= " AND CHIAVEORDINE = " & ObjOrdPrz.Chiave
                st &= " AND SEQUENZA > " & ObjProdPhase.Sequenza
                st &= " ORDER BY SEQUENZA DESC"
                Dim cmd As New OdbcCommand(st, DBData, DBDataTran)
                Dim k As Object = cmd.ExecuteScalar

                ' Rejects DBNull, no row at all (Nothing fails TryParse) and non-positive keys.
                If Not (k IsNot DBNull.Value AndAlso Int32.TryParse(k, IdFaseRecupero)) OrElse IdFaseRecupero <= 0 Then
                    Throw New Exception("er_dt_ordprz FASE_PRECEDENTE_" & ObjOrdPrz.Chiave)
                End If

                Dim FaseRecuperoPR As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, DBDataTran, IdFaseRecupero)
                If Not FaseRecuperoPR.Chiave > 0 Then
                    Throw New Exception("er_RecuperaFasediProduzione_" & IdFaseRecupero)
                End If

                ' A missing or empty program list aborts, because the recovery detection needs a
                ' program.
                Dim ListaProgrammiPR As ArrayList = FunzioniOrdiniProduzione.RecuperaListaProgrammiDaChiaveOrdine(DBData, DBDataTran, ObjOrdPrz.Chiave, FaseRecuperoPR.Chiave)

                If ListaProgrammiPR Is Nothing OrElse ListaProgrammiPR.Count = 0 Then
                    Throw New Exception("er_RecuperaListaProgrammiDaChiaveOrdine" & "_" & ObjOrdPrz.Chiave & "_" & FaseRecuperoPR.Chiave)
                End If

                Dim ProgrammaPRR As New PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
                Dim NuovaChiaveRilevazioneRecupero As Integer = 0
                ' Takes the first program with quantity left and resets ProgrammaPRR so the block
                ' below is skipped; when none has room, ProgrammaPRR still holds the last program
                ' and the block below uses it, so one detection is inserted either way.
                For Each programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammiPR
                    ProgrammaPRR = programma
                    If programma.QuantitaProdotta < programma.Quantita Then
                        ' Start and end are both now, so the recovery detection is created already
                        ' closed, with "Recupero" as its note.
                        NuovaChiaveRilevazioneRecupero = FunzioniOrdiniProduzione.InserisciRilevazioneOre(DBData, DBDataTran, DBDataread, FaseRecuperoPR.ChiaveOrdine, FaseRecuperoPR.Chiave, ProgrammaPRR.Chiave, FaseRecuperoPR.CodiceProdotto, Date.Now, Date.Now, "", FaseRecuperoPR.Reparto, "Recupero", ProgrammaPRR.NumeroOperai, 0, 0, 0, ObjOrdPrz.LineaProduzione, FaseRecuperoPR.Reparto, FaseRecuperoPR.NumeroMacchine, FaseRecuperoPR.CodiceCommessa, True, True, True)
                        If NuovaChiaveRilevazioneRecupero <= 0 Then
                            Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                        ProgrammaPRR = New PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
                        Exit For
                    End If
                Next

                If ProgrammaPRR.Chiave > 0 Then
                    NuovaChiaveRilevazioneRecupero = FunzioniOrdiniProduzione.InserisciRilevazioneOre(DBData, DBDataTran, DBDataread, FaseRecuperoPR.ChiaveOrdine, FaseRecuperoPR.Chiave, ProgrammaPRR.Chiave, FaseRecuperoPR.CodiceProdotto, Date.Now, Date.Now, "", FaseRecuperoPR.Reparto, "Recupero", ProgrammaPRR.NumeroOperai, 0, 0, 0, ObjOrdPrz.LineaProduzione, FaseRecuperoPR.Reparto, FaseRecuperoPR.NumeroMacchine, FaseRecuperoPR.CodiceCommessa, True, True, True)
                    If NuovaChiaveRilevazioneRecupero <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOre")
                    End If
                End If

                ' Reloaded by key so the update below starts from the stored start time and staff
                ' values.
                ObjRil = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBData, DBDataTran, NuovaChiaveRilevazioneRecupero)
                If Not ObjRil.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRilevazioneOre_" & NuovaChiaveRilevazioneRecupero)
                End If

                ' Updates the recovery detection with end now and 1 in the two quantity positions
                ' where EndDetection passes the deposited quantity.
                If Not FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(DBDataread, DBData, DBDataTran, ObjRil.Chiave, ObjRil.DataOraInizio, Date.Now, ObjRil.NumDipendenti, ObjRil.CodiceDipendente, 1, 0, 1, ObjRilOrigine.Nota, ObjRilOrigine.NumeroMacchine, True, True, True, 0) Then
                    Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause " & ObjRil.Chiave)
                End If

                ' Deposits the single recovered piece.
                Dim ChiaveVersamentoBB As Integer = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(DBData, DBDataTran, ObjRil.Chiave, 1, 0, 0, New Hashtable, New Hashtable, False, False, False, False, False, Nothing)
                If ChiaveVersamentoBB <= 0 Then
                    Throw New Exception("er_InserisciVersamentoProduzione_" & ObjRil.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the open detection with the earliest start among the storage phases of orders linked
    ''' to the plant in ObjConfig, reading through the caller's transaction. The query matches the
    ''' one in GetProductionOrderStarted, adds MAGAZZINOPRELIEVO and, for tasks other than Stagna,
    ''' requires an empty AVANZAMENTO on the plant's phase. When both ByRef collections are supplied
    ''' it caches orders and skips closed ones, collecting their keys; an error returns Nothing.
    ''' </summary>
    Private Function GetMotorTesterRelevation(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjConfig As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ByRef MagazzinoPrelievo As String, ByRef HashOrdPrz As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.OrdineProduzione), ByRef ListaOrdChiusi As List(Of Integer)) As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
        Try
            Dim st = "SELECT CHIAVEORDINE, CHIAVE, MAGAZZINOPRELIEVO FROM dt_ordprz_fasi " &
                              "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "AND CODICEFASE IN ( " &
                              "    SELECT CODICE FROM an_prz_fasi " &
                              "    WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "    AND STOCCAGGIO = 1 " &
                              ") " &
                              "AND CHIAVEORDINE IN ( " &
                              "  SELECT CHIAVE FROM dt_ordprz " &
                              "  WHERE (DITTA Is NULL Or DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "  AND CHIAVE IN ( " &
                              "    SELECT CHIAVEORDINE FROM dt_ordprz_fasi " &
                              "    WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "    AND CODICEFASE IN ( " &
                              "        SELECT CODICE FROM an_prz_fasi " &
                              "        WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "        AND STOCCAGGIO = 1 " &
                              "    ) " &
                              "    AND CHIAVEORDINE IN ( " &
                              "      SELECT CHIAVEORDINE FROM dt_ordprz_fasi " &
                              "      WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " &
                              "AND (STATO IS NULL OR STATO = '') " &
                              "      AND CENTRODILAVOROPREVISTO = '" & Utility.ValidateString((ObjConfig.CodiceImpianto & "").Trim, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'" & If(ObjConfig.Task = PWKernel.FunzioniAnagrafiche.TipoTask.Stagna, "", "       AND AVANZAMENTO = ''") &
                              "     )     AND STATOFASE IN ('I', 'P', 'V', 'W')   ) )"

            ' Runs through the caller's transaction, so it sees rows written earlier in that
            ' transaction.
            Dim adrOda As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, st, Nothing)
            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim ListaRilevazioni As List(Of PWKernel.FunzioniOrdiniProduzione.RilevazioneOre) = Nothing
            Dim Rilevazione As New PWKernel.FunzioniOrdiniProduzione.RilevazioneOre

            While adrOda.MoveNext
                Dim ChiaveOrdine As Integer = adrOda.Current("CHIAVEORDINE")
                Dim ChiaveFase As Integer = adrOda.Current("CHIAVE")
                ' Overwritten for every row, so the caller receives the picking warehouse of the
                ' last phase row read.
                MagazzinoPrelievo = adrOda.Current("MAGAZZINOPRELIEVO")

                ' Both collections must be provided; UpdateOrder passes Nothing for both, which
                ' disables the cache and the closed-order filter.
                If HashOrdPrz IsNot Nothing AndAlso ListaOrdChiusi IsNot Nothing Then
                    If Not HashOrdPrz.TryGetValue(ChiaveOrdine, OrdineProduzione) Then
                        OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, DBDataTran, ChiaveOrdine, False, Nothing)
                        If Not OrdineProduzione.Chiave > 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
                        End If
                        HashOrdPrz.Add(ChiaveOrdine, OrdineProduzione)
                    End If

                    ' Detections of closed orders are skipped and the order key is added to the
                    ' list, once per phase row of that order.
                    If OrdineProduzione.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                        ListaOrdChiusi.Add(OrdineProduzione.Chiave)
                        Continue While
                    End If
                End If

                ListaRilevazioni = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveFase(DBData, DBDataTran, ChiaveFase)
                If ListaRilevazioni Is Nothing Then
                    Throw New Exception("er_RecuperaRilevazioniDaChiaveOrdine_" & ChiaveFase)
                End If

                For Each ril As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In ListaRilevazioni
                    If ril.DataOraInizio <> DateTime.MinValue AndAlso ril.DataOraFine = DateTime.MinValue Then
                        If Rilevazione.Chiave = 0 OrElse Rilevazione.DataOraInizio > ril.DataOraInizio Then
                            Rilevazione = ril
                        End If
                    End If
                Next
            End While

            ' With no open detection this is still the untouched new instance, which callers test
            ' through its Chiave.
            Return Rilevazione
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prints labels for a production deposit. It finds the order's lot when the product's quality
    ''' parameters require it, reuses the first existing label for that lot and product or creates
    ''' one, then processes each label print configuration for product and customer. Per
    ''' configuration it loads the sheet format, cached by code, and either queues a single document
    ''' with parameters (MAGE, DRWE) or generates and queues one PDF per pack (GSIE). Errors are
    ''' logged and return False.
    ''' </summary>
    Private Function PrintLabel(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveVersamento As Integer, ByVal ObjOrdPrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjProd As PWKernel.FunzioniProdotti.Prodotto) As Boolean
        Try
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzioniStampe As New PWKernel.FunzioniStampe(Login)
            Dim FunzioniEtichette As New PWKernel.FunzioniEtichette(Login)


            Dim CodiceUtente As String = ""
            ' Counts GSIE labels across all configurations; added to the label's Progressivo it
            ' numbers each PDF.
            Dim NumeroMinimoRipetizioniEtichetteStamp As Integer = 0
            Dim TipoEtich As PWKernel.FunzioniEtichette.TipoEtichetta = PWKernel.FunzioniEtichette.TipoEtichetta.EtichOrdProd
            Dim TipoRiferimento As PWKernel.FunzioniEtichette.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Prelievo

            'per stampa etichetta 
            Dim AnagraficaElementi As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(DBData, Nothing, ObjOrdPrz, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Vuoto, False, False, False, False, False, False)
            Dim ObjVersamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBData, DBDataTran, ChiaveVersamento)
            If Not ObjVersamento.Chiave > 0 Then
                Throw New Exception("er_RecuperaVersamentoProduzione_" & ChiaveVersamento)
            End If

            ' The product's quality parameters decide whether a lot must be found for the deposit.
            Dim ObjParamControllo As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, (ObjProd.Codice & "").Trim)
            Dim ChiaveTestataLotto As Integer = 0

            ' A lot is required only when the product has quality parameters with traceability or
            ' incoming control; otherwise the lot key stays 0.
            If ObjParamControllo.Chiave > 0 AndAlso (ObjParamControllo.Tracciabilita OrElse ObjParamControllo.controllaIngresso) Then
                Dim ListaLotti As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBData, DBDataTran, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Generico, 0, ObjOrdPrz.Chiave)
                If ListaLotti Is Nothing Then
                    Throw New Exception("er_RecuperaTestateLottiDaOrigine_KOrd_" & ObjOrdPrz.Chiave)
                End If

                If ListaLotti.Count > 0 Then
                    ' The first lot originating from the order is used.
                    ChiaveTestataLotto = ListaLotti(0).chiave
                End If

                'ChiaveRifTstLot è la chiave della fase, quindi devo cercare il lotto in Testata Lotto con Lottoesterno paria a Numero Ordine produzione 
                If ChiaveTestataLotto = 0 Then
                    ' Fallback: a production lot of the product whose external code equals the
                    ' order number.
                    Dim ObjTstLot As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, ObjProd.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.Produzione, ObjOrdPrz.NumeroOrdine, "")
                    If ObjTstLot.Chiave > 0 Then
                        ChiaveTestataLotto = ObjTstLot.Chiave
                    End If
                End If

                ' When a lot is required and neither lookup found one, the deposit cannot be
                ' labelled and printing fails.
                If ChiaveTestataLotto = 0 Then
                    Throw New Exception("ER_NO_LOTTO_VERSAMENTO")
                End If
            End If

            Dim ChiaveEtichetta As Integer = 0
            Dim Progressivo As Integer = 0
            ' Nothing means the lookup failed; an empty list leads to creating a label below.
            Dim ListaEtichette As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBData, DBDataTran, ChiaveTestataLotto, (ObjProd.Codice & "").Trim)
            If ListaEtichette Is Nothing Then
                Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif_" & ChiaveTestataLotto & "_" & ObjProd.Codice)
            End If

            ' Only the first label is used, giving both the key and the starting Progressivo.
            For Each eti As PWKernel.FunzioniEtichette.Etichetta In ListaEtichette
                ChiaveEtichetta = eti.Chiave
                Progressivo = eti.Progressivo
                Exit For
            Next

            If Not ChiaveEtichetta > 0 Then
                ' A new label covers the deposit quantity and references the order key.
                ChiaveEtichetta = FunzioniEtichette.InserisciEtichetta(DBData, DBDataTran, PWKernel.FunzioniEtichette.TipoEtichetta.EtichOrdProd, ObjProd.Codice, ChiaveTestataLotto, "NR", ObjVersamento.Quantita, TipoRiferimento, 0, ObjOrdPrz.Chiave, "", "", "")
                If Not ChiaveEtichetta > 0 Then
                    Throw New Exception("er_inserisciEtichetta_KOrdineProd_" & ObjOrdPrz.Chiave)
                End If
            End If

            ' CodiceUtente is passed empty alongside Login.Utente when selecting the
            ' configurations.
            Dim ListaConfigurazioniSel = FunzioniStampe.RecuperaConfigurazioni(DBData, DBDataTran, PWKernel.FunzioniStampe.Tipologia.Etichette, CodiceUtente, ObjProd.Codice, AnagraficaElementi.Nazione, (AnagraficaElementi.Codice & "").Trim, Login.Utente, "", "")

            If Not ListaConfigurazioniSel Is Nothing AndAlso Not ListaConfigurazioniSel Is DBNull.Value Then
                If ListaConfigurazioniSel.Count > 0 Then
                    Dim Formato As New PWKernel.FunzioniStampe.FormatoFoglio
                    Dim DicFormati As New Hashtable
                    For Each ConfigurazioneS As PWKernel.FunzioniStampe.ConfigurazioneStampa In ListaConfigurazioniSel
                        ' Caches sheet formats by trimmed code, so configurations sharing a format
                        ' load it once.
                        If Not DicFormati.ContainsKey((ConfigurazioneS.Formato & "").Trim) Then
                            DicFormati.Add((ConfigurazioneS.Formato & "").Trim, FunzioniStampe.RecuperaFormatoFoglio(DBDataRead, (ConfigurazioneS.Formato & "").Trim))
                        End If

                        Formato = DicFormati((ConfigurazioneS.Formato & "").Trim)
                        If (Formato.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & ConfigurazioneS.Chiave)
                        End If

                        ' The label count is the deposit quantity divided by pieces per pack,
                        ' rounded with Math.Round's default to-even rule: 12 pieces with PezziConf
                        ' 6 give 2, 15 give 2 because 2.5 rounds to 2, and 3 give 0, so nothing is
                        ' printed.
                        Dim NrEtich As Decimal = ObjVersamento.Quantita
                        Dim NrEtichMultiple As Decimal = Math.Round(NrEtich / If(ObjProd.PezziConf > 1, ObjProd.PezziConf, 1), 0)
                        If NrEtich > 0 AndAlso NrEtichMultiple > 0 Then
                            Select Case Formato.Software
                                ' No label software: nothing is queued for this configuration.
                                Case PWKernel.FunzioniStampe.SoftwareEtichetta.NESSUNO

                                Case PWKernel.FunzioniStampe.SoftwareEtichetta.MAGE, PWKernel.FunzioniStampe.SoftwareEtichetta.DRWE
                                    '//MAGE EAN GENERATION
                                    Dim ParamStampa As String = ""
                                    ' A single queued document carries NrEtich and the pack-label
                                    ' count, with the layout parameters built here and no file.
                                    If Not FunzioniStampe.CostruisciParametriStampa(DBSys, DBData, DBDataTran, ObjOrdPrz, ObjVersamento, Nothing, Nothing, Nothing, ObjProd, NrEtich, ChiaveTestataLotto, PWKernel.FunzioniEtichette.AzionePalletID.nessuna, "", False, "GestioneOrdiniProduzione", NumeroMinimoRipetizioniEtichetteStamp, Progressivo, ParamStampa, 0, "", "", Nothing) Then
                                        Throw New Exception("er_CostruisciParametriStampa_" & ChiaveVersamento)
                                    End If
                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, "", ConfigurazioneS.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichette, NrEtich, ChiaveVersamento, ConfigurazioneS.Chiave, CInt(NrEtichMultiple), ChiaveEtichetta, ConfigurazioneS.CodaStampa, ConfigurazioneS.IncrementaEtich, ParamStampa) Then
                                        Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveVersamento)
                                    End If
                                Case PWKernel.FunzioniStampe.SoftwareEtichetta.GSIE
                                    Dim ParamStampa As String = ""
                                    Dim filename As String = ""
                                    Dim LabelPallet As New PWKernel.FunzioniEtichette.LabelPallet
                                    Dim paz As PWKernel.FunzioniEtichette.AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.nessuna
                                    ' One pass per pack label; each pass generates its own PDF and
                                    ' queues it as one copy.
                                    For NumeroEtichetta As Integer = 0 To NrEtichMultiple - 1
                                        NumeroMinimoRipetizioniEtichetteStamp += 1
                                        ParamStampa = ""
                                        filename = ""
                                        LabelPallet = New PWKernel.FunzioniEtichette.LabelPallet
                                        paz = PWKernel.FunzioniEtichette.AzionePalletID.nessuna

                                        Dim FilePdf As String = ""
                                        Select Case ConfigurazioneS.Formato
                                            ' The ETICHETTAORDINE format uses the dedicated
                                            ' order-label report; other formats render through the
                                            ' report engine with the print parameters. The label
                                            ' number is NumeroMinimoRipetizioniEtichetteStamp +
                                            ' Progressivo, so with Progressivo 5 the third label
                                            ' is number 8.
                                            Case "ETICHETTAORDINE"
                                                '//GENERO IL FILE PDF
                                                Dim EtichettaOrdine As New GestioneOrdiniProduzione.VELVORO_EtichettaOrdine(Login)
                                                ' Writes the generated file's path into FilePdf; an
                                                ' empty path after the call counts as failure.
                                                EtichettaOrdine.GeneraReportPDF_VELVORO(DBDataRead, DBSys, Login.RootPath & "Applications\GestioneOrdiniProduzione\Dictionary", FilePdf, ObjOrdPrz, ObjVersamento, Nothing, Nothing, Nothing, ObjProd, NrEtich, NumeroMinimoRipetizioniEtichetteStamp + Progressivo, ChiaveTestataLotto, ParamStampa, False, "GestioneOrdiniProduzione")
                                                If FilePdf.Trim = "" Then
                                                    Throw New Exception("er_GeneraReportPDF_VELVORO_" & ObjVersamento.Chiave)
                                                End If
                                            Case Else
                                                Dim ParametriStampa As String = ""
                                                ' Builds the print parameters under the program name
                                                ' GestioneProdotti and hands them to the report as
                                                ' parametristampa.
                                                If Not FunzioniStampe.CostruisciParametriStampa(DBSys, DBData, DBDataTran, ObjOrdPrz, ObjVersamento, Nothing, Nothing, Nothing, ObjProd, NrEtich, ChiaveTestataLotto, PWKernel.FunzioniEtichette.AzionePalletID.nessuna, "", False, "GestioneProdotti", NumeroMinimoRipetizioniEtichetteStamp, Progressivo, ParametriStampa, 0, "", "", Nothing) Then
                                                    Throw New Exception("er_CostruisciParametriStampa_" & ObjProd.Codice)
                                                End If

                                                Dim param As New Hashtable
                                                param.Add("parametristampa", ParametriStampa)

                                                Dim Report As New PWReport.PWReport(Login, New Dictionary(Of String, String), ListaParametri)
                                                FilePdf = Report.GeneraPDF(PWReport.PWReport.TipoStampa.PROLABEL, Formato.NomeFile,
                                                                                        Login.Lingua, Login.NazioneAzienda, ChiaveEtichetta,
                                                                                        "EtichProd_" & ObjProd.Codice & "_" & (NumeroMinimoRipetizioniEtichetteStamp + Progressivo), False, param, "", "")

                                                If (FilePdf & "").Trim = "" Then
                                                    Throw New Exception("er_GeneraPDF_EtichProd")
                                                End If
                                        End Select

                                        ' Queued as one copy per PDF, all linked to the same
                                        ' deposit, configuration and label.
                                        If FilePdf <> "" Then
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, DBDataTran, FilePdf, ConfigurazioneS.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichette, 1, ChiaveVersamento, ConfigurazioneS.Chiave, 1, ChiaveEtichetta, ConfigurazioneS.CodaStampa, ConfigurazioneS.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveVersamento)
                                            End If

                                            ' When the configuration increments labels, one
                                            ' printed label is recorded per PDF.
                                            If ConfigurazioneS.IncrementaEtich Then
                                                If Not FunzioniEtichette.SettaEtichetteStampate(DBData, DBDataTran, ChiaveEtichetta, 1) Then
                                                    Throw New Exception("er_SettaEtichetteStampate_" & ChiaveEtichetta)
                                                End If
                                            End If
                                        End If
                                    Next
                            End Select
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops a recipe file into the plant's folder for a serial: it resolves plant and
    ''' configuration, serial header, lot and product, then, while impersonating the account from
    ''' the plant configuration, writes &lt;product&gt;.RRC into the Ricette subfolder if no .RRC
    ''' file is there. An existing recipe returns False with er_ricettapresente; an unknown serial
    ''' or lot returns False with er_serialenonpresente.
    ''' </summary>
    Private Function WriteAlrorenEOL(ByVal ScrewInfo As ScrewInfo) As GetResult(Of Boolean) Implements IProductionOrder.WriteAlrorenEOL
        Dim dbSys As New OdbcConnection
        Dim dbData As New OdbcConnection
        Dim dbData1 As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim err As String = ""
        Try
            dbSys.ConnectionString = Login.DBString
            dbSys.Open()

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            dbData1.ConnectionString = Login.DBAziendaString
            dbData1.Open()

            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = RecuperaImpiantoDaUtente(dbSys, dbData1, err, Login.Utente)
            If (Impianto.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoDaUtente_" & Login.Utente)
            End If

            ' The plant configuration supplies the folder, the address, the credentials and the
            ' task type used below.
            Dim ConfigImpianto As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto = FunzioniAnagrafiche.RecuperaConfigImpiantoAutoDaImpianto(dbData1, Impianto.Codice)
            If (ConfigImpianto.CodiceImpianto & "").Trim = "" Then
                Throw New Exception("er_RecuperaConfigImpiantoAutoDaImpianto_" & Impianto.Codice)
            End If

            ' Unknown serials are refused with a message and without logging.
            Dim SerTestata As PWKernel.FunzioniControlloQualita.TestataSerialeLotto = FunzioniControlloQualita.RecuperaTestataSerialeLottoDaProdottoSeriale(dbData, ScrewInfo.productCode, ScrewInfo.serialNumber)
            If Not SerTestata.Chiave > 0 Then
                err = If(Language.ContainsKey("er_serialenonpresente"), Language("er_serialenonpresente"), "er_serialenonpresente")
                Return New GetResult(Of Boolean)(False, err)
            End If

            ' The lot's internal code goes into the recipe.
            Dim TestLot As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(dbData, SerTestata.ChiaveTestataLotto)
            If Not TestLot.Chiave > 0 Then
                err = If(Language.ContainsKey("er_serialenonpresente"), Language("er_serialenonpresente"), "er_serialenonpresente")
                Return New GetResult(Of Boolean)(False, err)
            End If

            ' The product supplies the file name and the EAN written into the recipe.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(dbData, SerTestata.CodiceProdotto, False, False)
            If (Prodotto.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & SerTestata.CodiceProdotto)
            End If

            ' Example: a folder "//host/share/" becomes "//host/share", then
            ' "//host/share/Ricette", and finally "\\host\share\Ricette".
            Dim PathTaglio As String = ConfigImpianto.PercorsoCartella
            If PathTaglio.EndsWith("/") Then PathTaglio = PathTaglio.TrimEnd("/")
            PathTaglio &= "/Ricette"
            PathTaglio = PathTaglio.Replace("/", "\")

            Dim Imp As New ClsAuthenticator
            If ConfigImpianto.Username.IndexOf("\") = -1 Then
                If Not Imp.Impersonator(ConfigImpianto.IP, ConfigImpianto.Username, Utility.DecryptData(ConfigImpianto.Password)) Then Throw New Exception("er_Impersonate_" & ConfigImpianto.IP)
            Else
                If Not Imp.Impersonator(ConfigImpianto.Username.Split("\")(0), ConfigImpianto.Username.Split("\")(1), Utility.DecryptData(ConfigImpianto.Password)) Then Throw New Exception("er_Impersonate_" & ConfigImpianto.IP)
            End If

            Try
            ' Any .RRC file already present blocks writing, and the message er_ricettapresente
            ' turns the reply into False.
            Dim FilesInDirectory = IO.Directory.GetFiles(PathTaglio, "*.RRC")
            If FilesInDirectory.Count = 0 Then
                Dim ifRework As Boolean = False
                ' The optional is-rework header is parsed with Boolean.Parse, which accepts "true"
                ' or "false" in any case; other text throws and reaches the outer catch, since the
                ' inner Try has only a Finally.
                If (ctx.IncomingRequest.Headers("is-rework") & "").Trim <> "" Then
                    ifRework = Boolean.Parse((ctx.IncomingRequest.Headers("is-rework") & "").Trim)
                End If

                ' The file is built locally first; an empty path means generation failed.
                Dim FilePath As String = GeneraFileRicetta(ConfigImpianto.Task, Prodotto.Codice, TestLot.LottoInterno, Prodotto.Ean13, SerTestata.Seriale, ifRework)
                If (FilePath & "").Trim = "" Then
                    Throw New Exception("er_GeneraFileRicetta_" & Prodotto.Codice)
                End If

                ' File.Copy without overwrite; the target is named after the product code.
                File.Copy(FilePath, PathTaglio & "\" & Prodotto.Codice & ".RRC")
            Else
                err = If(Language.ContainsKey("er_ricettapresente"), Language("er_ricettapresente"), "er_ricettapresente")
            End If

            Finally
                ' Ending impersonation in Finally keeps it from outliving the file access, even
                ' when that access fails.
                Imp.Undo()
            End Try

            dbData1.Close()
            dbData.Close()
            dbSys.Close()
            ' Success only when no message was set, so an existing recipe returns False with
            ' er_ricettapresente.
            Return New GetResult(Of Boolean)(If((err & "").Trim() = "", True, False), err)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If

            If (err & "").Trim = "" Then
                err = If(Language.ContainsKey("er_ws_generico"), Language("er_ws_generico"), "er_ws_generico")
            End If
            Return New GetResult(Of Boolean)(False, err)
        Finally
            If dbData1.State <> ConnectionState.Closed Then dbData1.Close()
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbSys.State <> ConnectionState.Closed Then dbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the recipe lines to &lt;product&gt;.RRC in the application data path and returns that
    ''' path, or "" after logging on error. Stagna tasks get "1" as second line and a Matricola
    ''' line, other tasks "A" and no serial; a rework prefixes the lot with "REWORK ". Example for
    ''' Stagna, lot L1, EAN 8001234, serial S9, rework: "P1RT Rel3 Code", "1", "Lotto;REWORK L1",
    ''' "EAN;0000008001234", "Matricola;S9".
    ''' </summary>
    Private Function GeneraFileRicetta(ByVal Task As PWKernel.FunzioniAnagrafiche.TipoTask, ByVal CodiceProdotto As String, ByVal CodiceLotto As String, ByVal CodiceEan As String, ByVal CodiceSeriale As String, ByVal ifRework As Boolean) As String
        Try
            Dim righe As New List(Of String)
            righe.Add("P1RT Rel3 Code")
            righe.Add(If(Task = PWKernel.FunzioniAnagrafiche.TipoTask.Stagna, "1", "A"))
            righe.Add("Lotto;" & If(ifRework = True, "REWORK ", "") & CodiceLotto)
            ' PadLeft fills to 13 characters with leading zeros; a longer code is left unchanged.
            righe.Add("EAN;" & CodiceEan.PadLeft(13, "0"c))

            ' StringLines is the same list as righe, so the Matricola line lands in that list.
            Dim StringLines As List(Of String) = righe
            If Task = PWKernel.FunzioniAnagrafiche.TipoTask.Stagna Then StringLines.Add("Matricola;" & CodiceSeriale)

            ' One file per product code in the GENERIC application data folder, replaced on each
            ' call.
            Dim PercorsoFileRicetta As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootApplicationsData, "GENERIC", "", "", 0, "") & CodiceProdotto & ".RRC"

            ' AppendAllLines appends to an existing file, so the old file is deleted first to
            ' write the recipe fresh.
            If File.Exists(PercorsoFileRicetta) Then File.Delete(PercorsoFileRicetta)

            File.AppendAllLines(PercorsoFileRicetta, StringLines.AsEnumerable)

            Return PercorsoFileRicetta
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Splits a header value "scheme token" at spaces and checks the first two parts; "Basic dTpw"
    ''' becomes scheme "Basic" and token "dTpw". A value without a space leaves both empty, which
    ''' fails the scheme check.
    ''' </summary>
    Private Function CheckAuthentication(ByVal userpwd As String) As Boolean
        Try
            Dim user As String = ""
            Dim pw As String = ""
            If (userpwd & "").Trim() <> "" Then
                If userpwd.IndexOf(" ") <> -1 Then
                    user = (userpwd.Split(" ")(0) & "").Trim
                    pw = (userpwd.Split(" ")(1) & "").Trim
                End If
            End If
            Return CheckAuthentication(user, pw)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only the exact scheme "Basic" after trimming and a token equal to the Base64 of the
    ''' UTF-8 text "Username:SharedSecret"; with Username "u" and SharedSecret "p" the expected
    ''' token is "dTpw". A mismatch is logged and returns False.
    ''' </summary>
    Private Function CheckAuthentication(ByVal scheme As String, ByVal userpwd As String) As Boolean
        Try
            If (scheme & "").Trim() <> "Basic" Then
                Throw New Exception("er_Scheme_" & scheme)
            End If

            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(Username & ":" & SharedSecret)
            Dim AuthToken = Convert.ToBase64String(byteArray)

            If (userpwd & "").Trim() <> (AuthToken & "").Trim() Then
                Throw New Exception("er_Parameter")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a user to a production plant: user record on the system database, first element linked
    ''' to the user, that element's record, the work centre assigned to the element in
    ''' an_prz_impianti_daut, and finally the plant record. The cases a user can correct set a
    ''' translated message in Errore; every failure is logged and returns Nothing, so callers test
    ''' Codice after the call.
    ''' </summary>
    Private Function RecuperaImpiantoDaUtente(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef Errore As String, ByVal UserCode As String) As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
        Try
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)

            Dim Utente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(DBSys, UserCode)
            If (Utente.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaUtente_" & UserCode)
            End If
            ' Nothing signals a failed lookup; an empty list means the user has no linked element,
            ' which gets er_utente_elemento.
            Dim tmp As ArrayList = FunzioniPegasoWeb.RecuperaElementiLegatiAUtente(DBSys, Login.Azienda, Utente.Codice, PWKernel.FunzioniPegasoWeb.TipoEleCollegato.Elementi)
            If tmp Is Nothing Then
                Throw New Exception("er_RecuperaElementiLegatiAUtente_" & Utente.Codice & "_" & PWKernel.FunzioniPegasoWeb.TipoEleCollegato.Elementi)
            End If
            If tmp.Count = 0 Then
                Errore = If(Language.ContainsKey("er_utente_elemento"), Language("er_utente_elemento"), "er_utente_elemento")
                Throw New Exception("er_RecuperaElementiLegatiAUtente_noResult_" & Utente.Codice & "_" & PWKernel.FunzioniPegasoWeb.TipoEleCollegato.Elementi)
            End If
            ' Only the first linked element is used.
            Dim ElementoProduzione As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, tmp(0), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Vuoto, False, False, False, False, False)
            If (ElementoProduzione.Codice & "").Trim = "" Then
                Errore = If(Language.ContainsKey("er_utente_elemento"), Language("er_utente_elemento"), "er_utente_elemento")
                Throw New Exception("er_PrelevaAnagraficaElementi_" & tmp(0))
            End If


            Dim st As String = "SELECT COALESCE(CODICECENTRODILAVORO, '') AS CODICECENTRODILAVORO FROM an_prz_impianti_daut WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            st &= " AND CODICEDIPENDENTE = '" & Utility.ValidateString(ElementoProduzione.Codice, TelnoVan.TelnoVan.MatchType.No_punteggiatura) & "'"
            Dim cmd As New OdbcCommand(st, DBData)
            ' No row gives Nothing, which the concatenation with "" turns into an empty code and
            ' the er_elemento_impianto message; COALESCE covers a NULL column.
            Dim CodiceImpianto As String = cmd.ExecuteScalar()
            If (CodiceImpianto & "").Trim = "" Then
                Errore = If(Language.ContainsKey("er_elemento_impianto"), Language("er_elemento_impianto"), "er_elemento_impianto")
                Throw New Exception("er_RecuperaCodiceImpianto_" & ElementoProduzione.Codice)
            End If

            ' The plant record is read by the work-centre code; an empty code afterwards means it
            ' does not exist.
            Dim ImpiantoProduzione As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, CodiceImpianto)
            If (ImpiantoProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoProduzione_" & CodiceImpianto)
            End If


            Return ImpiantoProduzione
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function
End Class
