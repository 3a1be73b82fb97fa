' Receives warehouse picking lists and inventory counts over WCF and writes them, through the
' PWKernel helpers, into the company database over ODBC. Every request gets a new instance, and
' its constructor checks the Basic Authorization header, reads the Company header and builds the
' per-company helpers. SendPickingList and SendPickingList_STR open one transaction and hand the
' list to one of two processors, chosen by the MODALITASECOM parameter. They commit only when the
' list's ErrorType is still NoError. SendInventory adds counted rows to the last open inventory
' and keeps the rows that succeed, even when others fail.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Security.Cryptography
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Xml.Serialization
Imports System.Text
Imports System.Data.Odbc
Imports System.Configuration
Imports PWKernel
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniControlloQualita
Imports System.Threading

''' <summary>
''' PerCall makes WCF create a new instance for every request, so the constructor, with its
''' authentication and company lookup, runs on every call and instance fields are never shared
''' between requests. Single concurrency therefore only limits one instance. AddressFilterMode.Any
''' lets a message match the endpoint whatever address it was sent to.
''' </summary>
<ServiceBehaviorAttribute(AddressFilterMode:=AddressFilterMode.Any, ConcurrencyMode:=ConcurrencyMode.[Single], InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class WarehousePicking
    Implements IWarehousePicking

#Region "Variabili globali"
    Private Utility As TelnoVan.TelnoVan                          'Definisce la classe Utility (contenuta nel namespace TelnoVan) che servirà per effettuare diverse operazioni frequentemente richieste nelle varie form
    Private Login As TelnoVan.TelnoVan.StrutturaLogin             'Definisce e rende valida (grazie all'attributo PUBLIC o GLOBAL) la struttura che dovrà contenere i vari dati di Login dell'utente
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb         'Definisce la classe FunzioniPegasoWeb che contiene le varie funzioni comuni scritte inizialmente per Web (contenuta nel namespace PWKernel)
    Private FunzioniMagazzino As PWKernel.FunzioniMagazzino         'Definisce la classe FunzioniMagazzino che contiene le funzioni per la gestione del magazzino (contenuta nel namespace PWKernel)
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita   'Definisce la classe FunzioniControlloQualita che contiene le funzioni per la gestione del controllo di qualità (contenuta nel namespace PWKernel)
    Private FunzioniProdotti As PWKernel.FunzioniProdotti           'Definisce la classe FunzioniProdotti che contiene le varie funzioni per la gestione dei prodotti (contenuta nel namespace PWKernel)
    Private FunzioniParametriAggiuntivi As PWKernel.FunzioniParametriAggiuntivi 'Definisce e rende valida (grazie all'attributo PUBLIC o GLOBAL) la classe FunzioniConfigurazioniParametriAggiuntivi che contiene le varie funzioni per la gestione dei parametri aggiuntivi (contenuta nel namespace PWKernel)
    ''' <summary>
    ''' Print helper, created in InizializzaValori from the final company login like the other
    ''' PWKernel helper classes.
    ''' </summary>
    Private FunzioniStampe As PWKernel.FunzioniStampe
    ''' <summary>
    ''' Length of the all-zero lot number that marks a dummy (Fittizio) lot. Every check builds the
    ''' marker as "".PadLeft(LunghezzaNumeroLotto, "0"c), so the default 6 gives "000000" and 8
    ''' gives "00000000". It is read from the company parameter WCF_LUNGHEZZANUMEROLOTTO by implicit
    ''' conversion, so a non-numeric value throws during setup and lands in the general catch of
    ''' InizializzaValori.
    ''' </summary>
    Private LunghezzaNumeroLotto As Integer
    ''' <summary>
    ''' Read from WCF_INCLUDILOTTIFITTIZI with Boolean.Parse, so only "True" or "False" in any
    ''' letter case is accepted. A missing parameter, an empty value or no parameter table gives
    ''' False.
    ''' </summary>
    Private IncludiLottiFittizi As Boolean
    ''' <summary>
    ''' Username and SharedSecret are joined as "Username:SharedSecret", encoded as UTF-8 and then
    ''' as Base64. The result is the only Basic credential that CheckAuthentication accepts.
    ''' </summary>
    Private Username As String
    ''' <summary>
    ''' Taken from the configured password for the Warehouse scheme. When that password is empty it
    ''' becomes a new GUID for each instance, so the expected credential then changes on every call.
    ''' </summary>
    Private SharedSecret As String
#End Region

#Region "Funzioni WCF"

    ''' <summary>
    ''' WCF runs this once per request because of PerCall, and all setup happens in
    ''' InizializzaValori. A WebFaultException rethrown there stops the request with HTTP 401 before
    ''' any operation runs.
    ''' </summary>
    Public Sub New()
        InizializzaValori()
    End Sub

    ''' <summary>
    ''' The order of the steps matters. Credentials are read first. A provisional empty Login lets
    ''' Utility exist so the catch blocks can log. Then the header is checked and the Company header
    ''' selects the connection settings. Only after that are Login and Utility rebuilt and every
    ''' helper created from the final Login. A failed authentication is rethrown. Any other
    ''' exception is only logged, so the instance is still built with the fields set before the
    ''' failure, and validLicense stays unset.
    ''' </summary>
    Private Sub InizializzaValori()
        Dim StrCodiceAzienda As String
        Try
            'Inizializza le rotine di login
            Dim Cred = TelnoVanWS.TelnoVanWS.AuthCred(TelnoVanWS.TelnoVanWS.AuthSchema.Warehouse)
            Me.Username = Cred.Username
            ' An empty configured password is replaced by a new random GUID, so the value that
            ' CheckAuthentication compares against then differs for each instance.
            Me.SharedSecret = If(Cred.Password = "", Guid.NewGuid().ToString(), Cred.Password)
            Me.Login = New TelnoVan.TelnoVan.StrutturaLogin()
            ' Built on an empty login only so that Utility exists for LogRecord in the catch
            ' blocks if a later step fails. It is replaced once the company login is loaded.
            Me.Utility = New TelnoVan.TelnoVan(Me.Login)

            'Controlla il token e recupera il codice dell'azienda
            Dim request = WebOperationContext.Current
            ' Appending "" turns a missing header (Nothing) into an empty string. The string
            ' overload of CheckAuthentication then finds no space, gets an empty scheme and
            ' returns False.
            Dim userpwd As String = request.IncomingRequest.Headers("Authorization") & ""
            ' An Unauthorized WebFaultException becomes an HTTP 401 reply. It is the one error
            ' type that the first catch below logs and rethrows instead of swallowing.
            If CheckAuthentication(userpwd) = False Then Throw New WebFaultException(Of String)("er_CheckAuthentication", System.Net.HttpStatusCode.Unauthorized)
            ' The custom Company header carries the company code. It selects, from appSettings,
            ' the login and the connection strings that every later database call uses.
            StrCodiceAzienda = request.IncomingRequest.Headers("Company") & ""

            'Se il codice dell'azienda non è stato passato allora da errore
            If (StrCodiceAzienda & "").Trim = "" Then Throw New Exception("er_company_empty")

            'recupera la stringa di connessione in base al codice dell'azienda passato come parametro
            Me.Login = Me.Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, StrCodiceAzienda)
            ' Rebuilt so that Utility, with its GetParameters and GetCodeValue calls, works on the
            ' company login and its connection strings instead of the empty provisional one.
            Me.Utility = New TelnoVan.TelnoVan(Me.Login)

            'Inizializza le classi
            Me.FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)
            ' These helpers, like FunzioniProdotti above, all receive the same Login, so every one
            ' of them reads and writes the company database chosen by the Company header.
            Me.FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Me.Login)
            Me.FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Me.Login)
            Me.FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Me.Login)
            Me.FunzioniParametriAggiuntivi = New PWKernel.FunzioniParametriAggiuntivi(Me.Login)
            Me.FunzioniStampe = New PWKernel.FunzioniStampe(Me.Login)

            ' A missing parameter table, a missing key or an empty value all give the default 6.
            ' Otherwise the text is converted implicitly to Integer, so "8" makes the dummy-lot
            ' marker "00000000". Non-numeric text throws here.
            If Me.Login.ParametriAziendali IsNot Nothing AndAlso Me.Login.ParametriAziendali.ContainsKey("WCF_LUNGHEZZANUMEROLOTTO") AndAlso Me.Login.ParametriAziendali("WCF_LUNGHEZZANUMEROLOTTO") <> "" Then
                LunghezzaNumeroLotto = Me.Login.ParametriAziendali("WCF_LUNGHEZZANUMEROLOTTO")
            Else
                LunghezzaNumeroLotto = 6
            End If

            ' Boolean.Parse throws on any text other than True or False. The general catch below
            ' then only logs it, and the license flag at the end of the Try is not set.
            If Me.Login.ParametriAziendali IsNot Nothing AndAlso Me.Login.ParametriAziendali.ContainsKey("WCF_INCLUDILOTTIFITTIZI") AndAlso Me.Login.ParametriAziendali("WCF_INCLUDILOTTIFITTIZI") <> "" Then
                IncludiLottiFittizi = Boolean.Parse(Me.Login.ParametriAziendali("WCF_INCLUDILOTTIFITTIZI"))
            Else
                IncludiLottiFittizi = False
            End If

            'controllo avvenuto con successo quindi licenza verificata
            Me.Login.validLicense = True

        Catch ex As WebFaultException(Of String)
            ' Logged under the login's user and then rethrown, so WCF sends the 401 fault to the
            ' client.
            Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        Catch ex As Exception
            ' Other failures, for example an empty Company header, are only logged. The
            ' constructor returns normally, and the operations run with whatever fields were set
            ' before the failure.
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the processing on a pool thread with a 10-second token and waits for it. The same list
    ''' object is always returned. Its ErrorType is NoError only when the processor returned True,
    ''' left the list at NoError and the transaction committed. Any failure, including one inside
    ''' the task, sets ErrorType to CreateList and rolls back. The row and withdrawal codes set by
    ''' the processor stay in the returned list so the client can see what failed.
    ''' </summary>
    Public Function SendPickingList(ByVal PickingList As PickingList) As PickingList Implements IWarehousePicking.SendPickingList
        ' Disposed in the outer Finally. The source and its token are also passed to
        ' SendPickingList_OBJ.
        Dim ctx As New CancellationTokenSource()
        ' Declared outside the lambda so the task can use the connection and transaction, and so
        ' its own Finally can close the connection whatever happened.
        Dim cn As New OdbcConnection()
        Dim tr As OdbcTransaction = Nothing
        Dim Parameters As Dictionary(Of String, String)

        Try
            ' The token is cancelled ten seconds after this line. Task.Run checks the token only
            ' before the delegate starts. If it is already cancelled then, the task is cancelled,
            ' Wait throws, and the outer catch turns that into CreateList. Once the delegate is
            ' running, cancellation does not interrupt it.
            ctx.CancelAfter(New TimeSpan(0, 0, 10))
            ' Read once before the task, from the GestioneMagazzino section. The lambda takes
            ' MODALITASECOM from this dictionary to choose the processor.
            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            ' Wait blocks the request thread until the delegate ends. The delegate catches its own
            ' exceptions, so Wait throws only when the task was cancelled before it started or
            ' when something in the delegate's catch or Finally itself fails.
            Task.Run(Sub()
                         Try
                             'Registrazione TOKEN DI CANCELLAZIONE
                             Dim ct = ctx.Token
                             ct.Register(Function() New OperationCanceledException())

                             'Apre la connessione al database
                             cn.ConnectionString = Me.Login.DBAziendaString
                             ' The connection is opened and the transaction begun inside the task.
                             ' Every row, withdrawal, lot and stock record written for this list
                             ' goes through this single transaction, while the processors also
                             ' open a second connection of their own for lookups.
                             cn.Open()
                             tr = cn.BeginTransaction()

                             ' Reset before processing. The processors only raise this value, and
                             ' the check after them treats anything other than NoError as a
                             ' failure that must be rolled back.
                             PickingList.ErrorType = ErrorTypeList.NoError

                             ' MODALITASECOM selects Pelteza_SendPickingList_OBJ instead of
                             ' SendPickingList_OBJ, and a missing key means the standard
                             ' procedure. Boolean.Parse accepts only "True" or "False" in any
                             ' letter case. Other text throws, which marks the list CreateList
                             ' and rolls back.
                             If (Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) = True) Then
                                 'Chiama la procedura prevista per la PELTEZA
                                 If Not Pelteza_SendPickingList_OBJ(cn, tr, PickingList) Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Description)
                             Else
                                 'Chiama la procedura standard
                                 If Not SendPickingList_OBJ(cn, tr, PickingList, ct, ctx) Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Description)
                             End If

                             ' A processor can return True and still have recorded an error on the
                             ' list, for example from a failed withdrawal insert that it caught.
                             ' This check is what finally decides between commit and rollback.
                             If PickingList.ErrorType <> ErrorTypeList.NoError Then Throw New Exception("er_SendPickingList_OBJ_" & PickingList.Key)

                             ' Reached only with a clean list. The commit makes everything written
                             ' by the processor permanent at once.
                             tr.Commit()
                             cn.Close()

                         Catch ex As Exception
                             Me.Utility.LogRecord(ex, "WebService")
                             ' CreateList overwrites any list-level code the processor set, so a
                             ' client sees CreateList for every rolled-back call. The row and
                             ' withdrawal codes stay as the processor left them.
                             PickingList.ErrorType = ErrorTypeList.CreateList
                             ' tr is still Nothing when Open or BeginTransaction failed, and then
                             ' there is nothing to roll back.
                             If tr IsNot Nothing Then tr.Rollback()
                         Finally
                             ' Closes the connection on every path out of the task, after the
                             ' commit or after the rollback.
                             If cn.State <> ConnectionState.Closed Then cn.Close()
                         End Try
                     End Sub, ctx.Token).Wait()

            ' Reached when the task ran to the end, whether it committed or rolled back. ErrorType
            ' tells the caller which one happened.
            Return PickingList

        Catch ex As Exception
            ' Reached when Wait throws because the token was cancelled before the task started, or
            ' when reading the parameters fails. The list is returned with CreateList and nothing
            ' is written.
            Me.Utility.LogRecord(ex, "WebService")
            PickingList.ErrorType = ErrorTypeList.CreateList
            Return PickingList

        Finally
            Try
                ' Dispose is wrapped so that a failure here is only logged and cannot replace the
                ' list already being returned.
                ctx.Dispose()
            Catch oEx As Exception
                Me.Utility.LogRecord(oEx, "WebService")
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as SendPickingList, but runs synchronously on the request thread
    ''' without a time limit and takes the list as JSON text. The connection and transaction are
    ''' opened before the JSON is read, so invalid JSON is logged and rolled back. The caller then
    ''' gets the empty starting PickingList back with ErrorType CreateList. SendPickingList_OBJ
    ''' receives Nothing for its token arguments.
    ''' </summary>
    Public Function SendPickingList_STR(ByVal SerializedPickingList As String) As PickingList Implements IWarehousePicking.SendPickingList_STR
        Dim DBData As OdbcConnection = New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim StrErrore As String = ""
        ' Starts as an empty PickingList because Json_ReadToObject uses the runtime type of this
        ' object to deserialize. It then replaces the variable with the new instance through its
        ' ByRef argument.
        Dim PickingListObj As PickingList = New PickingList()
        Dim Parameters As Dictionary(Of String, String)

        Try
            'Apre la connessione al database
            DBData.ConnectionString = Me.Login.DBAziendaString()
            ' Opened on the company database selected by the Company header in the constructor.
            DBData.Open()

            'Inizia la transazione
            DBDataTran = DBData.BeginTransaction()

            'Recupera i parametri
            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            'Deserializza l'oggetto e controlla che non ci siano errori
            If Not Json_ReadToObject(SerializedPickingList, PickingListObj) Then Throw New Exception("er_ReadToObject_JSON " & SerializedPickingList)
            ' Reset after reading, so an ErrorType that came in the JSON does not count as a
            ' failure of this call.
            PickingListObj.ErrorType = ErrorTypeList.NoError
            ' Boolean.Parse throws on anything other than True or False. The catch below then
            ' rolls the whole call back as CreateList.
            If Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) Then
                If Not Pelteza_SendPickingList_OBJ(DBData, DBDataTran, PickingListObj) Then Throw New Exception("er_SendPickingList_OBJ_" & PickingListObj.Description)
            ElseIf Not SendPickingList_OBJ(DBData, DBDataTran, PickingListObj, Nothing, Nothing) Then
                Throw New Exception("er_SendPickingList_OBJ_" & PickingListObj.Description)
            End If
            ' Same rule as SendPickingList: a True result with an error recorded on the list still
            ' rolls back.
            If PickingListObj.ErrorType <> ErrorTypeList.NoError Then Throw New Exception("er_SendPickingList_OBJ_" & PickingListObj.Key)

            'Esegue il commit e chiude la connessione al database
            DBDataTran.Commit()
            DBData.Close()

            'Restituisce il PickingListObj
            Return PickingListObj
        Catch ex As Exception
            ' Logged and rolled back. The list is then returned with CreateList, and rows and
            ' withdrawals keep the codes the processor gave them.
            Me.Utility.LogRecord(ex, "WebService")

            'Controlla se ci sono delle transazioni aperte e le cancella
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            'Valorizza l'errore nel PickingList di ritorno
            PickingListObj.ErrorType = ErrorTypeList.CreateList

            'Restituisce un messaggio di errore
            Return PickingListObj
        Finally
            ' Closes the connection on every path. On failure the rollback above has already run.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Single-pass variant of the standard processor. When PickingList.Key is 0 or less it creates
    ''' the list first. For each row it then deletes the row's earlier withdrawals and resolves the
    ''' product, each withdrawal's lot header and stock record, and the warehouses and locations.
    ''' Withdrawals with the same eleven-part key are summed in HT_Prelievi. Rows with Key 0 are
    ''' inserted, and completed quantities and the list's state and date are updated. Lot lookups
    ''' and dummy-lot creation use the caller's transaction; product, warehouse and location reads
    ''' use a second connection.
    ''' </summary>
    Private Function SendPickingList_OBJ_OLD(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef PickingList As PickingList, ByRef cancToken As CancellationToken, ByRef cancTokenSrc As CancellationTokenSource) As Boolean
        ' Second connection used for read-only lookups of configuration, products, warehouses and
        ' locations. It runs outside the caller's transaction and is closed in Finally.
        Dim DBDataInternal As OdbcConnection = New OdbcConnection()
        Dim ListaMagazzinoDefaultConf As ListaMagazzinoDefault
        Dim ControllQualitaLotti As ControlloQualitaLotti
        Dim HT_Magazzini As Hashtable               'Variabili introdotta per aumentare le prestazioni dell'applicazione, evitando di richiamare la procedura per il recupero del dato e ottenendo così una risposta più rapida con conseguente aumento delle prestazioni
        Dim HT_Ubicazioni As Hashtable
        Dim HT_Prodotti As Hashtable
        Dim HT_ParaQUBI As Hashtable
        Dim RigaListaInserita As Boolean
        Dim IDListaMovimentazione As Integer
        Dim Parameters As Dictionary(Of String, String)
        Dim StructProduct As Prodotto
        Dim StructUbicazione As Ubicazione
        Dim StructUbicazioneOrigine As Ubicazione
        Dim StructUbicazioneDestinazione As Ubicazione
        Dim StrMagazzinoOrigineByRow As String
        Dim StrMagazzinoDestinazioneByRow As String
        Dim IDRigaListaMagazzinoOrigineByRow As Integer
        Dim HT_Prelievi As Hashtable
        Dim StrMagazzinoOrigineByWithdrawal As String
        Dim RowWithdrawals As List(Of PickingList_Row_Withdrawal)
        Dim ParaQUBI As ParametriControlloQualita
        Dim RigaListaMovimentazione As RigaListaMovimentazione
        Dim WithdrawalRows As PickingList_Row_Withdrawal
        Dim OriginSite As String
        Dim TestataLottoKey As Integer
        Dim GiacenzaLottoKey As Integer
        Dim DestinationSite As String
        Dim StructGiacenzaLotto As GiacenzaLotto
        Dim StructTestataLotto As TestataLotto
        Dim StructMagazzino As Magazzino


        Try
            'Apre la connessione al database interno (se tutto verrà eseguito con successo processo di commit)
            DBDataInternal.ConnectionString = Me.Login.DBAziendaString
            DBDataInternal.Open()

            'hashtable utilizzate per evitare lo spreco di risorse nella procedura di GetBalance (tali informazioni vengono cercate una volta sola e salvate nella hashtable)
            HT_Magazzini = New Hashtable
            ' These caches live only for this call and are keyed by product code, warehouse Codice
            ' and location Codice, so rows that repeat a product or warehouse do not repeat the
            ' lookup.
            HT_Ubicazioni = New Hashtable
            HT_Prodotti = New Hashtable
            HT_ParaQUBI = New Hashtable

            ' A Key above 0 means the list already exists and rows are attached to it. 0 or less
            ' makes the method create a new list below, before any row is processed.
            IDListaMovimentazione = PickingList.Key
            RigaListaInserita = False
            StructProduct = New Prodotto
            ControllQualitaLotti = New ControlloQualitaLotti
            StructUbicazione = New Ubicazione
            StructUbicazioneOrigine = New Ubicazione
            StructUbicazioneDestinazione = New Ubicazione

            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            'Recupera la parametrizzazione di default per le liste di movimentazione
            ListaMagazzinoDefaultConf = New ListaMagazzinoDefault
            ' Without a configuration code the defaults stay empty: no default locations,
            ' BloccaFittizio and UtilizzaPeso False, and empty default warehouses for a new list.
            If (PickingList.ConfigurationCode & "").Trim <> "" Then
                'Chiama la funzione per il recupero della parametrizzazione di default per la lista di movimentazione
                ListaMagazzinoDefaultConf = Me.FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBDataInternal, PickingList.ConfigurationCode)
                ' An unknown configuration code makes the method return False before anything is
                ' written.
                If (ListaMagazzinoDefaultConf.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & PickingList.ConfigurationCode)

                'Controllo che sia stata valorizzata la lista con l'ubicazione di origine di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneOrigine & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di origine di default
                    StructUbicazioneOrigine = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneOrigine)
                    ' A configured default location that cannot be found also returns False. These
                    ' two locations are the last fallback for withdrawal sites further down.
                    If (StructUbicazioneOrigine.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneOrigine)
                End If

                'Controllo che sia stata valorizzata la lista con l'ubicazione di destinazione di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneDestinazione & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di destinazione di default
                    StructUbicazioneDestinazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                    If (StructUbicazioneDestinazione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                End If
            End If

            'Controlla se è stata passata o meno una lista di movimentazione
            If IDListaMovimentazione <= 0 Then
                Dim StrMagazzinoOrigine As String
                Dim StrMagazzinoDestinazione As String

                'Seleziona il magazzino di origine
                StrMagazzinoOrigine = ""
                ' The new list's warehouses come from the request first and from the configuration
                ' second. For example, a blank OriginWarehouse with MagazzinoOrigine "M1" gives
                ' "M1".
                If (PickingList.OriginWarehouse & "").Trim <> "" Then
                    StrMagazzinoOrigine = PickingList.OriginWarehouse
                Else
                    StrMagazzinoOrigine = (ListaMagazzinoDefaultConf.MagazzinoOrigine & "").Trim()
                End If

                'Seleziona il magazzino di destinazione
                StrMagazzinoDestinazione = ""
                If (PickingList.DestinationWarehouse & "").Trim <> "" Then
                    StrMagazzinoDestinazione = PickingList.DestinationWarehouse
                Else
                    StrMagazzinoDestinazione = (ListaMagazzinoDefaultConf.MagazzinoDestinazione & "").Trim()
                End If

                'Richiede alla procedura il il prossimo numero per la lista di movimentazione
                Dim ProgressivoListaMovimentazione As Integer = FunzioniMagazzino.RecuperaProssimoNumeroLista(DBData, DBDataTran, ListaMagazzinoDefaultConf.CodiceContatore, True)
                If (ProgressivoListaMovimentazione & "").Trim() = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & ListaMagazzinoDefaultConf.CodiceContatore)

                'Inserisce il nuovo record relativo alla lista di movimentazione
                IDListaMovimentazione = Me.FunzioniMagazzino.InserisciListaMovimentazione(DBData, DBDataTran, ProgressivoListaMovimentazione, Date.Now.ToString("yyyyMMdd"), PickingList.Description, PickingList.Type, StrMagazzinoOrigine, StrMagazzinoDestinazione, PickingList.User, "", PickingList.Entity, PickingList.ConfigurationCode, 0, 0, ListaMagazzinoDefaultConf.TipoRiaperturaListeDerivate, 0, 0)         '0 perché il documento iniziale non esiste
                ' The new list id must be positive. Otherwise the list is marked CreateList and
                ' the outer catch returns False.
                If IDListaMovimentazione <= 0 Then
                    PickingList.ErrorType = ErrorTypeList.CreateList
                    Throw New Exception("er_InserisciListaMovimentazione_" & PickingList.Number)
                End If
                RigaListaInserita = True
            End If

            'Raggruppa i prelievi all'interno di ogni riga
            Dim RowsListConWithdrawals As New List(Of PickingList_Row)
            ' Each row runs in its own Try. A failure marks that row, and usually the list, then
            ' processing moves on to the next row. Every row is still added to the list that is
            ' returned.
            For Each currRow As PickingList_Row In PickingList.RowsList
                currRow.ErrorType = ErrorTypeRow.NoError

                Try
                    'Inizializza le variabili locali
                    StrMagazzinoOrigineByRow = currRow.OriginWarehouse
                    StrMagazzinoDestinazioneByRow = currRow.DestinationWarehouse

                    'Recupera i vari dati contenuti nella riga della payload inviata
                    If currRow.Key > 0 Then
                        'Recupera la singola riga inviata al momento dell'ordine e legata alla riga in input
                        RigaListaMovimentazione = FunzioniMagazzino.RecuperaRigaListaMovimentazione(DBData, DBDataTran, currRow.Key)
                        ' A Key that no longer matches a stored list row is marked RowNotFound on
                        ' the row and GenericError on the list.
                        If (RigaListaMovimentazione.Chiave <= 0) Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            currRow.ErrorType = ErrorTypeRow.RowNotFound
                            Throw New Exception("er_RecuperaRigaListaMovimentazione_" & currRow.Key)
                        End If

                        'Elimina tutti i prelievi precedentemente inseriti in ordine
                        If Me.FunzioniMagazzino.EliminaPrelieviRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False) = False Then
                            ' The delete runs inside the caller's transaction, so a later rollback
                            ' brings the deleted withdrawals back.
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            currRow.ErrorType = ErrorTypeRow.DeleteWithdrawal
                            Throw New Exception("er_EliminaPrelieviRigaListaMovimentazione_" & currRow.Key)
                        End If
                    End If

                    'Inizializza la variabile relativa ai prelievi all'interno di ogni riga
                    HT_Prelievi = New Hashtable

                    'Effettua il ciclo per il controllo innanzitutto dei rowcode contenuti nell'hashtable creata poco sopra
                    If HT_Prodotti.ContainsKey((currRow.ProductCode & "").Trim) Then
                        ' A hit reuses the product read for an earlier row. Lookup and storage
                        ' both use the trimmed code.
                        StructProduct = HT_Prodotti((currRow.ProductCode & "").Trim)
                    Else
                        'Recupera le informazioni sul prodotto
                        StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBDataInternal, (currRow.ProductCode & "").Trim, False, False)
                        ' An empty Codice from PrelevaProdotto is treated as not found and marks
                        ' the row ProductNotFound.
                        If (StructProduct.Codice & "").Trim = "" Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            currRow.ErrorType = ErrorTypeRow.ProductNotFound
                            Throw New Exception("er_PrelevaProdotto_" & currRow.ProductCode)
                        End If
                        HT_Prodotti.Add((StructProduct.Codice & "").Trim, StructProduct)
                    End If

                    'Controlla i vari parametri del controllo di qualità richiesti dalla funzione
                    ParaQUBI = Me.FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataInternal, StructProduct.Codice)

                    ' Rebuilt for each row, so the returned row lists its withdrawals with their
                    ' new ErrorType and resolved warehouses.
                    RowWithdrawals = New List(Of PickingList_Row_Withdrawal)

                    'Effettua un ciclo sulla rowcode contenente i vari prelievi da effettuare sia sul magazzino di origine che su quello di destinazione
                    For Each WithdrawalRows In currRow.WithdrawalsList
                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError

                        ' Each withdrawal has its own Try. Its failure is logged and marked on the
                        ' withdrawal and the list, and the loop moves on to the next withdrawal.
                        Try
                            'Inizializza le variabili locali
                            TestataLottoKey = 0
                            ' Reset for each withdrawal, so a key from the previous withdrawal
                            ' never carries over into this one's grouping key.
                            GiacenzaLottoKey = 0

                            'Recupera l'informazione relativa al lotto e relativa ai record padre e figlio ad esso associati
                            If (WithdrawalRows.LotNumber & "").Trim <> "" AndAlso WithdrawalRows.LotNumber.Trim <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                                'Recupera tutti i dati della testata del lotto
                                StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBData, DBDataTran, WithdrawalRows.LotNumber.Trim, "")
                                ' Lot lookup order: the internal lot number first, then the
                                ' external lot number for the row's product and the list's Entity.
                                ' When neither is found the withdrawal is marked InvalidLot.
                                If StructTestataLotto.Chiave <= 0 Then
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, currRow.ProductCode, TipoLotto.Esistente, WithdrawalRows.LotNumber.Trim, PickingList.Entity)
                                    If StructTestataLotto.Chiave <= 0 Then
                                        'Effettua un ulteriore controllo sulla lista di movimentazione che è stata passata alla procedura
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                        Throw New Exception("er_RecuperaTestataLotto_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber.Trim)
                                    End If

                                    If StructTestataLotto.Chiave <= 0 Then
                                        'se non ho trovato il lotto potrebbe essere un fittizio
                                        StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, currRow.ProductCode, TipoLotto.Fittizio, "", "")
                                        If StructTestataLotto.Chiave <= 0 Then
                                            'Effettua un ulteriore controllo sulla lista di movimentazione che è stata passata alla procedura
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            currRow.ErrorType = ErrorTypeRow.GenericError
                                            WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                            Throw New Exception("er_RecuperaTestataLotto_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber & "_fittizio")
                                        End If
                                    End If
                                End If

                                ' A lot found by its internal number may belong to another
                                ' product. The trimmed codes are compared, and a mismatch is
                                ' InvalidLot.
                                If Not StructTestataLotto.CodiceProdotto.Trim = currRow.ProductCode.Trim Then
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                    Throw New Exception("er_lotto_" & StructTestataLotto.LottoInterno & "_nonAssociatoAProdotto_" & currRow.ProductCode.Trim)
                                End If

                                'Controllo se è stata selezionata l'opzione su Pegaso gasw per bloccare l'utilizzo dei lotti fittizi
                                If ListaMagazzinoDefaultConf.BloccaFittizio = True And StructTestataLotto.TipoLotto = TipoLotto.Fittizio Then
                                    ' Reached when the configuration blocks dummy lots and the lot
                                    ' found is of type Fittizio, even though it was named
                                    ' explicitly.
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                    Throw New Exception("er_Fittizio_non_consentito_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber)
                                End If

                                'Recupera la chiave del lotto richiesto
                                TestataLottoKey = StructTestataLotto.Chiave

                                'Recupera le informazioni del lotto
                                If PickingList.Type = ListType.Logistic Then
                                    'Controlla che l'informazione sul lotto non sia già stata valorizzata
                                    If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                        ' Logistic lists take the origin warehouse from the lot
                                        ' first, then from the product's default picking
                                        ' warehouse, then from the company parameter
                                        ' MAGAZZINOPRINCIPALE. With none of these the list gets
                                        ' NoDefaultWarehouse. For example, a lot without
                                        ' MagazzinoOrigine and a product default "M2" give "M2".
                                        StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                    Else
                                        If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                        Else
                                            If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                            Else
                                                PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                                Throw New Exception("er_nomagadefalut")
                                            End If
                                        End If
                                    End If

                                    'Recupera il magazzino abbinato al magazzino cliente contenuto nel prodotto per quanto riguarda l'origine
                                    Dim MagazzinoTmp As Magazzino
                                    ' The destination is the origin warehouse's MagazzinoLE when
                                    ' it is set. Otherwise RecuperaMagazzinoDaMagazzinoLE is asked
                                    ' with the origin code. If it returns a warehouse, that
                                    ' warehouse becomes the origin and its MagazzinoLE the
                                    ' destination; if not, the destination stays as it was.
                                    MagazzinoTmp = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, StrMagazzinoOrigineByRow)
                                    If (MagazzinoTmp.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaInformazioniMazzinoOrigine_" & currRow.OriginWarehouse)
                                    If (MagazzinoTmp.MagazzinoLE & "").Trim <> "" Then
                                        StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                    Else
                                        MagazzinoTmp = FunzioniMagazzino.RecuperaMagazzinoDaMagazzinoLE(DBDataInternal, MagazzinoTmp.Codice)
                                        If (MagazzinoTmp.Codice & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = MagazzinoTmp.Codice
                                            StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                        End If
                                    End If

                                    ' Written back so the caller sees the warehouses that were
                                    ' actually used for this withdrawal.
                                    WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                                    WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow
                                End If

                                ' The row's warehouses are overwritten with the values resolved
                                ' for this withdrawal. The warehouse and location checks further
                                ' down read them.
                                currRow.OriginWarehouse = StrMagazzinoOrigineByRow
                                currRow.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                                'Recupera la chiave della giacenza relativa al lotto
                                GiacenzaLottoKey = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow).Chiave
                            Else
                                'Controlla se la riga è stata valorizzata con lotto fittizio
                                If (WithdrawalRows.LotNumber & "").Trim = "".PadLeft(LunghezzaNumeroLotto, "0"c) AndAlso ParaQUBI.Tracciabilita = True Then
                                    'Controlla se è stata selezionata l'opzione su Pegaso gasw per bloccare l'utilizzo dei lotti fittizi
                                    If ListaMagazzinoDefaultConf.BloccaFittizio = True Then
                                        ' In this branch the lot number is the all-zero marker and
                                        ' the product is tracked. The configuration can forbid the
                                        ' dummy lot outright.
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                        Throw New Exception("er_Fittizio_non_consentito_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber)
                                    End If

                                    'Recupera il lotto fittizio in modo da effettuare su di esso il prelievo
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, StructProduct.Codice, TipoLotto.Fittizio, "", "")
                                    ' No dummy header exists yet for the product. One is created
                                    ' in the caller's transaction with today's date as yyyyMMdd
                                    ' and this withdrawal's quantity, then read back to get its
                                    ' full record.
                                    If StructTestataLotto.Chiave <= 0 Then
                                        TestataLottoKey = Me.FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Fittizio, "", "", StructProduct.Codice, currRow.OriginWarehouse, Date.Now.ToString("yyyyMMdd"), 0, WithdrawalRows.Quantity,
                                                                                                           TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        If TestataLottoKey <= 0 Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciTestataLotto_Fittizio_" & StructProduct.Codice)
                                        End If

                                        StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, TestataLottoKey)
                                        If StructTestataLotto.Chiave <= 0 Then
                                            Throw New Exception("er_RecuperaTestataLotto_Nuovo_" & TestataLottoKey & "_" & StructProduct.Codice)
                                        End If
                                    End If

                                    'Recupera le informazioni del lotto
                                    If PickingList.Type = ListType.Logistic Then
                                        'Recupera l'informazione relativa al lotto e relativa al record padre associato
                                        If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                        Else
                                            If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                            Else
                                                If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                                    StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                                Else
                                                    PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                                    Throw New Exception("er_nomagadefalut")
                                                End If
                                            End If
                                        End If

                                        'Recupera il magazzino abbinato al magazzino cliente contenuto nel prodotto per quanto riguarda l'origine
                                        Dim MagazzinoTmp As Magazzino
                                        MagazzinoTmp = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, StrMagazzinoOrigineByRow)
                                        If (MagazzinoTmp.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaInformazioniMazzinoOrigine_" & currRow.OriginWarehouse)
                                        If (MagazzinoTmp.MagazzinoLE & "").Trim <> "" Then
                                            StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                        Else
                                            MagazzinoTmp = FunzioniMagazzino.RecuperaMagazzinoDaMagazzinoLE(DBDataInternal, MagazzinoTmp.Codice)
                                            If (MagazzinoTmp.Codice & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = MagazzinoTmp.Codice
                                                StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                            End If
                                        End If
                                    End If

                                    WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                                    WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                                    'Rimpiazza la chiave del lotto con quella del lotto fittizio
                                    TestataLottoKey = StructTestataLotto.Chiave
                                    currRow.OriginWarehouse = StrMagazzinoOrigineByRow
                                    currRow.DestinationWarehouse = StrMagazzinoDestinazioneByRow
                                    ' A dummy lot needs a stock record in the origin warehouse.
                                    ' When missing it is created, so past this point the key is
                                    ' positive or the withdrawal has failed.
                                    StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow)
                                    If (StructGiacenzaLotto.Chiave <= 0) Then
                                        GiacenzaLottoKey = Me.FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLotto.Chiave, StructTestataLotto.TipoLotto, StructTestataLotto.LottoInterno,
                                                                                                              StructTestataLotto.LottoEsterno, StructTestataLotto.CodiceProdotto, StrMagazzinoOrigineByRow)
                                        If (GiacenzaLottoKey <= 0) Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLotto.Chiave & "_" & StrMagazzinoOrigineByRow)
                                        End If
                                    Else
                                        GiacenzaLottoKey = StructGiacenzaLotto.Chiave
                                    End If
                                End If
                            End If

                            'Gestisce l'impossibilità di iserimento lotto nonostante previsto parametro in anagrafica prodotto
                            If TestataLottoKey = 0 AndAlso ParaQUBI.Tracciabilita = True Then
                                ' Reached for a tracked product whose lot could not be resolved,
                                ' for example a blank lot number.
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                currRow.ErrorType = ErrorTypeRow.GenericError
                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.LotNumberRequired
                                Throw New Exception("er_lotto_richiest_" & StructProduct.Codice)
                            End If

                            'Partendo dall'ubicazione di origine passata in input definisce quella del magazzino di origine
                            OriginSite = WithdrawalRows.OriginSite.ToUpper()
                            ' Site fallback: the withdrawal's own site, then the list's
                            ' OriginSiteDefault, then the configured default location, all
                            ' upper-cased. For example, a blank withdrawal site with list default
                            ' "a01" gives "A01".
                            If (OriginSite & "").Trim() = "" Then OriginSite = PickingList.OriginSiteDefault.ToUpper()
                            If (OriginSite & "").Trim = "" Then OriginSite = (StructUbicazioneOrigine.Codice & "").Trim.ToUpper()

                            'Partendo dall'ubicazione di destinazione passata in input definisce quella del magazzino di destinazione
                            DestinationSite = WithdrawalRows.DestinationSite.ToUpper()
                            If (DestinationSite & "").Trim() = "" Then DestinationSite = PickingList.DestinationSiteDefault.ToUpper()
                            If (DestinationSite & "").Trim = "" Then DestinationSite = (StructUbicazioneDestinazione.Codice & "").Trim.ToUpper()

                            'Controlla che il magazzino di origine sia stato indicato
                            If Not currRow.OriginWarehouse = "" Then
                                'Controlla che il magazzino di origine sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                ' Warehouses are read once per call and kept by their Codice. The
                                ' row's warehouse code is used for both the cache check and the
                                ' read.
                                If HT_Magazzini.ContainsKey(currRow.OriginWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.OriginWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.OriginWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.OriginWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Se il magazzino di origine non prevede le ubicazioni, lascia i vari riferimenti vuoti
                                If StructMagazzino.Ubicazioni = False Then
                                    ' A warehouse without locations ignores any site that was
                                    ' sent, so an empty site goes into the grouping key.
                                    OriginSite = ""
                                Else
                                    'Controlla che il magazzino di origine prevede le ubicazioni e che siano stati indicati i riferimenti
                                    If StructMagazzino.Ubicazioni = True AndAlso (OriginSite & "").Trim = "" Then
                                        ' A warehouse with locations requires a site after all the
                                        ' fallbacks above.
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                        Throw New Exception("er_ubicazione_origine_richiesta")
                                    End If

                                    'Controlla che l'ubicazione di origine sia presente all'interno della lista, altrimenti procede a reperirla
                                    If Not HT_Ubicazioni.ContainsKey(OriginSite.ToUpper) Then
                                        ' Only checks that the location exists. Its record is
                                        ' cached but its data is not used further here.
                                        StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, OriginSite)
                                        If (StructUbicazione.Codice & "").Trim = "" Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            currRow.ErrorType = ErrorTypeRow.GenericError
                                            WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                            Throw New Exception("er_RecuperaUbicazione_" & DestinationSite)
                                        End If
                                        'Inserisce il record all'interno dell'hashatble
                                        HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                    End If
                                End If
                            End If

                            'Controlla che il magazzino di destinazione sia stato indicato
                            If Not currRow.DestinationWarehouse = "" Then
                                'Controlla che il magazzino di destinazione sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                If HT_Magazzini.ContainsKey(currRow.DestinationWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.DestinationWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.DestinationWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.DestinationWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Se il magazzino di destinazione non prevede le ubicazioni, lascia i vari riferimenti vuoti
                                If StructMagazzino.Ubicazioni = False Then
                                    DestinationSite = ""
                                Else
                                    'Controlla che il magazzino di destinazione prevede le ubicazioni e che siano stati indicati i riferimenti
                                    If StructMagazzino.Ubicazioni = True AndAlso (DestinationSite & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                        Throw New Exception("er_ubicazione_destinazione_richiesta")
                                    End If

                                    'Controlla che l'ubicazione di destinazione sia presente all'interno della lista, altrimenti procede a reperirla
                                    If Not HT_Ubicazioni.ContainsKey(DestinationSite.ToUpper) Then
                                        StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, DestinationSite)
                                        If (StructUbicazione.Codice & "").Trim = "" Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            currRow.ErrorType = ErrorTypeRow.GenericError
                                            WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                            Throw New Exception("er_RecuperaUbicazione_" & DestinationSite)
                                        End If
                                        'Inserisce il record all'interno dell'hashatble
                                        HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                    End If
                                End If
                            End If

                            'Recupera le informazioni sul prelievo
                            StrMagazzinoOrigineByWithdrawal = TestataLottoKey & ";" & GiacenzaLottoKey & ";" & OriginSite & ";" & DestinationSite & ";" & WithdrawalRows.SerialLabelNumber & ";" & StrMagazzinoOrigineByRow & ";" & StrMagazzinoDestinazioneByRow

                            'Controlla se è stato chiesto di utilizzare il peso
                            If ListaMagazzinoDefaultConf.UtilizzaPeso = True Then
                                ' Weight is handled only when the configuration asks for it. A
                                ' positive weight keeps its own unit, or the product's unit when
                                ' that is blank. Otherwise the product's unit and weight are used.
                                ' Without the option the key ends in ";0;0".
                                If WithdrawalRows.Weight > 0 Then
                                    If Not (WithdrawalRows.UMWeight & "").Trim = "" Then
                                        StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & WithdrawalRows.UMWeight
                                    Else
                                        StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.UnitaMisuraPeso
                                    End If
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & WithdrawalRows.Weight
                                Else
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.UnitaMisuraPeso
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.Peso
                                End If
                            Else
                                StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";0;0"
                            End If


                            Dim intParcels As Integer = 0
                            Dim intPallets As Integer = 0
                            ' TryParse leaves 0 when Pallet or Parcels is blank or not a number,
                            ' so such values group together with an explicit 0.
                            Integer.TryParse(WithdrawalRows.Pallet, intPallets)
                            Integer.TryParse(WithdrawalRows.Parcels, intParcels)
                            StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & intPallets & ";" & intParcels

                            'Controlla se il prelievo è già stato inserito all'interno dell'hashtable, altrimenti lo prende in considerazione
                            If HT_Prelievi.ContainsKey(StrMagazzinoOrigineByWithdrawal) Then
                                With HT_Prelievi
                                    ' Withdrawals with the same key are summed. For example, two
                                    ' withdrawals of 3 and 4 with the same lot, stock, sites,
                                    ' label, warehouses, weight, pallets and parcels give one
                                    ' entry of 7.
                                    .Item(StrMagazzinoOrigineByWithdrawal) += WithdrawalRows.Quantity
                                End With
                            Else
                                HT_Prelievi.Add(StrMagazzinoOrigineByWithdrawal, WithdrawalRows.Quantity)
                            End If
                        Catch ex As Exception
                            Utility.LogRecord(ex, "WebService")
                            ' Keeps a specific code set before the throw and falls back to
                            ' GenericError otherwise. The list is handled the same way.
                            If WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError Then WithdrawalRows.ErrorType = ErrorTypeWithdrawal.GenericError
                            If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
                        End Try
                        ' Failed withdrawals stay in the returned row so the caller can read their
                        ' codes.
                        RowWithdrawals.Add(WithdrawalRows)
                    Next
                    currRow.WithdrawalsList = RowWithdrawals

                    'Scorre i prelievi raggruppati della riga
                    If RigaListaInserita = False Then
                        Dim enumeratore As IEnumerator = HT_Prelievi.GetEnumerator
                        While enumeratore.MoveNext
                            Dim PalletsPrelievo As Integer = 0
                            Dim ColliPrelievo As Integer = 0
                            Dim ChiavePrelievo As String = CStr(enumeratore.Current.key)
                            Dim QuantitaPrelievo As Decimal = CDec(enumeratore.Current.value)
                            Dim TestataLottoPrelievo As Integer = CInt(ChiavePrelievo.Split(";"c)(0))
                            Dim GiacenzaLottoPrelievo As Integer = CInt(ChiavePrelievo.Split(";"c)(1))
                            Dim UbicazioneOriginePrelievo As String = ChiavePrelievo.Split(";"c)(2)
                            Dim UbicazioneDestinazionePrelievo As String = ChiavePrelievo.Split(";"c)(3)
                            Dim EtichettaPrelievo As String = ChiavePrelievo.Split(";"c)(4)
                            Dim MagazzinoOriginePrelievo As String = ChiavePrelievo.Split(";"c)(5)
                            Dim MagazzinoDestinazionePrelievo As String = ChiavePrelievo.Split(";"c)(6)
                            Dim UMPesoPrelievo As String = ChiavePrelievo.Split(";"c)(7)
                            Dim PesoPrelievo As String = ChiavePrelievo.Split(";"c)(8)
                            Integer.TryParse(ChiavePrelievo.Split(";"c)(9), PalletsPrelievo)
                            Integer.TryParse(ChiavePrelievo.Split(";"c)(10), ColliPrelievo)
                        End While
                    End If

                    If currRow.Key > 0 Then
                        ' For an existing row only the completed quantity is recalculated, by the
                        ' helper, inside the transaction.
                        If FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False, Date.Now) = False Then
                            Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & currRow.Key)
                        End If
                    ElseIf currRow.Key = 0 Then
                        'Partendo dall'ubicazione di origine passata in input definisce quella del magazzino di origine
                        If (currRow.OriginSiteCode & "").Trim = "" Then currRow.OriginSiteCode = StructUbicazioneOrigine.Codice

                        'Partendo dall'ubicazione di destinazione passata in input definisce quella del magazzino di destinazione
                        If (currRow.DestinationSiteCode & "").Trim = "" Then currRow.DestinationSiteCode = StructUbicazioneDestinazione.Codice

                        ' The ordered quantity of a new row is the requested Quantity for purchase
                        ' receipts and the CompletedQuantity for every other list type.
                        Dim OrdinatoByRow As Decimal = 0
                        If PickingList.Type = ListType.PurchaseRecive Then
                            OrdinatoByRow = currRow.Quantity
                        Else
                            OrdinatoByRow = currRow.CompletedQuantity
                        End If

                        'Esegue l'inserimento della singola riga all'interno della lista movimentazione
                        IDRigaListaMagazzinoOrigineByRow = Me.FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, currRow.ProductCode, StructProduct.UnitaMisura, OrdinatoByRow, PickingList.Type,
                                                                                                                  0, "", 0, currRow.LotKey, False, currRow.OriginSiteCode, currRow.DestinationSiteCode, currRow.OriginWarehouse, 0)
                        ' The new row id must be positive. It is then the row whose completed
                        ' quantity is updated below.
                        If IDRigaListaMagazzinoOrigineByRow <= 0 Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            Throw New Exception("er_InserisciRigaListaMovimentazione_" & currRow.ProductCode)
                        End If

                        Dim enumeratore As IEnumerator = HT_Prelievi.GetEnumerator
                        While enumeratore.MoveNext
                            Dim PalletsPrelievo As Integer = 0
                            Dim ColliPrelievo As Integer = 0
                            Dim ChiavePrelievo As String = CStr(enumeratore.Current.key)
                            Dim QuantitaPrelievo As Decimal = CDec(enumeratore.Current.value)
                            Dim TestataLottoPrelievo As Integer = CInt(ChiavePrelievo.Split(";"c)(0))
                            Dim GiacenzaLottoPrelievo As Integer = CInt(ChiavePrelievo.Split(";"c)(1))
                            Dim UbicazioneOriginePrelievo As String = ChiavePrelievo.Split(";"c)(2)
                            Dim UbicazioneDestinazionePrelievo As String = ChiavePrelievo.Split(";"c)(3)
                            Dim EtichettaPrelievo As String = ChiavePrelievo.Split(";"c)(4)
                            Dim MagazzinoOriginePrelievo As String = ChiavePrelievo.Split(";"c)(5)
                            Dim MagazzinoDestinazionePrelievo As String = ChiavePrelievo.Split(";"c)(6)
                            Dim UMPesoPrelievo As String = ChiavePrelievo.Split(";"c)(7)
                            Dim PesoPrelievo As String = ChiavePrelievo.Split(";"c)(8)
                            Integer.TryParse(ChiavePrelievo.Split(";"c)(9), PalletsPrelievo)
                            Integer.TryParse(ChiavePrelievo.Split(";"c)(10), ColliPrelievo)
                        End While

                        'Aggiorna il campo QUANTITACOMPLETATA
                        If FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, IDRigaListaMagazzinoOrigineByRow, False, Date.Now) = False Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & IDRigaListaMagazzinoOrigineByRow)
                        End If
                    End If

                Catch ex As Exception
                    Utility.LogRecord(ex, "WebService")
                    ' A row failure keeps any specific row code already set, and the row is still
                    ' returned.
                    If currRow.ErrorType = ErrorTypeRow.NoError Then currRow.ErrorType = ErrorTypeRow.GenericError
                End Try
                'Aggiunge la rowcode alla lista
                RowsListConWithdrawals.Add(currRow)
            Next
            ' The returned list carries its rows in input order, each with its code and rebuilt
            ' withdrawals.
            PickingList.RowsList = RowsListConWithdrawals

            'Setta lo stato della lista
            If FunzioniMagazzino.SettaStatoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, StatoListaMovimentazione.MovimentiRilevati) = False Then
                ' The state and date updates run even when some rows failed. A False result from
                ' either update makes the method return False, and the caller then rolls back.
                Throw New Exception("er_SettaStatoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Aggiorna la data dell'ultimo aggiornamento della lista
            If FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, Date.Now()) = False Then
                Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Chiude la connessione al database
            DBDataInternal.Close()

            Return True
        Catch ex As Exception
            ' Keeps a more specific list code if one was set, otherwise GenericError. The caller
            ' then rolls back.
            If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            ' Closes the lookup connection on every path.
            If DBDataInternal.State <> ConnectionState.Closed Then DBDataInternal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Two-pass processor for the standard mode. The first pass only reads and checks. For every
    ''' row and withdrawal it resolves product, quality parameters, lot header and stock keys,
    ''' warehouses and locations through a second connection, stores the keys on each withdrawal and
    ''' records errors. The second pass runs only when the list is still NoError. It creates the
    ''' list if needed, deletes or inserts rows, fills in missing stock records and inserts one
    ''' withdrawal record per input withdrawal. It returns False on a failure it does not catch, and
    ''' the callers also check ErrorType.
    ''' </summary>
    Private Function SendPickingList_OBJ(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef PickingList As PickingList, ByRef cancToken As CancellationToken, ByRef cancTokenSrc As CancellationTokenSource) As Boolean
        ' Lookups in the first pass go through this connection rather than DBData, so they run
        ' outside the caller's transaction.
        Dim DBDataInternal As OdbcConnection = New OdbcConnection()
        Dim ListaMagazzinoDefaultConf As ListaMagazzinoDefault
        Dim ControllQualitaLotti As ControlloQualitaLotti
        Dim HT_Magazzini As Hashtable               'Variabili introdotta per aumentare le prestazioni dell'applicazione, evitando di richiamare la procedura per il recupero del dato e ottenendo così una risposta più rapida con conseguente aumento delle prestazioni
        Dim HT_Ubicazioni As Hashtable
        Dim HT_Prodotti As Hashtable
        Dim HT_ParaQUBI As Hashtable
        Dim RigaListaInserita As Boolean
        Dim IDListaMovimentazione As Integer
        Dim Parameters As Dictionary(Of String, String)
        Dim RowsList As New List(Of PickingList_Row)
        Dim StructProduct As Prodotto
        Dim StructUbicazione As Ubicazione
        Dim StructUbicazioneOrigine As Ubicazione
        Dim StructUbicazioneDestinazione As Ubicazione
        Dim StrMagazzinoOrigineByRow As String
        Dim StrMagazzinoDestinazioneByRow As String
        Dim IDRigaListaMagazzinoOrigineByRow As Integer
        Dim HT_Prelievi As Hashtable
        Dim RowWithdrawals As List(Of PickingList_Row_Withdrawal)
        Dim ParaQUBI As ParametriControlloQualita
        Dim RigaListaMovimentazione As RigaListaMovimentazione
        Dim WithdrawalRows As PickingList_Row_Withdrawal
        Dim OriginSite As String
        ' The second pass's lot header key for the current withdrawal, taken from the
        ' ChiaveTestataLotto stored by the first pass.
        Dim LottoInternoKey As Integer
        Dim TestataLottoKey As Integer
        Dim GiacenzaLottoKey As Integer
        Dim DestinationSite As String
        Dim StructGiacenzaLotto As GiacenzaLotto
        Dim StructTestataLotto As TestataLotto
        Dim StructMagazzino As Magazzino
        ' Id returned for each inserted withdrawal. 0 or less counts as a failure.
        Dim IDPrelievo As Integer


        Try
            'Apre la connessione al database interno (se tutto verrà eseguito con successo processo di commit)
            DBDataInternal.ConnectionString = Me.Login.DBAziendaString
            DBDataInternal.Open()

            'hashtable utilizzate per evitare lo spreco di risorse nella procedura di GetBalance (tali informazioni vengono cercate una volta sola e salvate nella hashtable)
            HT_Magazzini = New Hashtable
            ' These caches live for this call. HT_Prodotti and HT_ParaQUBI are also read back in
            ' the second pass, which relies on the first pass having filled them for every row
            ' that reaches it.
            HT_Ubicazioni = New Hashtable
            HT_Prodotti = New Hashtable
            HT_ParaQUBI = New Hashtable

            ' A Key of 0 or less means the list is created in the second pass, after everything
            ' has been validated, so nothing is written to the database in the first pass.
            IDListaMovimentazione = PickingList.Key
            RigaListaInserita = False
            StructProduct = New Prodotto
            ControllQualitaLotti = New ControlloQualitaLotti
            ParaQUBI = New ParametriControlloQualita
            StructUbicazione = New Ubicazione
            StructUbicazioneOrigine = New Ubicazione
            StructUbicazioneDestinazione = New Ubicazione
            ' Starts empty and is reset for each withdrawal. In the second pass it still holds the
            ' last header read, which is why that pass reloads the header when the keys differ.
            StructTestataLotto = New TestataLotto
            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            'Recupera la parametrizzazione di default per le liste di movimentazione
            ListaMagazzinoDefaultConf = New ListaMagazzinoDefault
            ' Same configuration lookup as the other processors. An unknown code or a missing
            ' default location returns False before any write.
            If (PickingList.ConfigurationCode & "").Trim <> "" Then
                'Chiama la funzione per il recupero della parametrizzazione di default per la lista di movimentazione
                ListaMagazzinoDefaultConf = Me.FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBDataInternal, PickingList.ConfigurationCode)
                If (ListaMagazzinoDefaultConf.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & PickingList.ConfigurationCode)

                'Controllo che sia stata valorizzata la lista con l'ubicazione di origine di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneOrigine & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di origine di default
                    StructUbicazioneOrigine = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneOrigine)
                    If (StructUbicazioneOrigine.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneOrigine)
                End If

                'Controllo che sia stata valorizzata la lista con l'ubicazione di destinazione di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneDestinazione & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di destinazione di default
                    StructUbicazioneDestinazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                    If (StructUbicazioneDestinazione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                End If
            End If

            'Raggruppa i prelievi all'interno di ogni riga
            Dim RowsListConWithdrawals As New List(Of PickingList_Row)
            ' First pass, with no writes. Each row and withdrawal gets an ErrorType, and every
            ' withdrawal failure also marks the list, which stops the second pass.
            For Each currRow As PickingList_Row In PickingList.RowsList
                currRow.ErrorType = ErrorTypeRow.NoError

                Try
                    'Inizializza le variabili locali
                    StrMagazzinoOrigineByRow = currRow.OriginWarehouse
                    StrMagazzinoDestinazioneByRow = currRow.DestinationWarehouse

                    'Recupera i vari dati contenuti nella riga della payload inviata
                    If currRow.Key > 0 Then
                        'Recupera la singola riga inviata al momento dell'ordine e legata alla riga in input
                        RigaListaMovimentazione = FunzioniMagazzino.RecuperaRigaListaMovimentazione(DBDataInternal, currRow.Key)
                        ' The row is only checked for existence here, on the lookup connection.
                        ' Deleting its withdrawals waits for the second pass.
                        If (RigaListaMovimentazione.Chiave <= 0) Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            currRow.ErrorType = ErrorTypeRow.RowNotFound
                            Throw New Exception("er_RecuperaRigaListaMovimentazione_" & currRow.Key)
                        End If
                    End If

                    'Inizializza la variabile relativa ai prelievi all'interno di ogni riga
                    HT_Prelievi = New Hashtable

                    'Effettua il ciclo per il controllo innanzitutto dei rowcode contenuti nell'hashtable creata poco sopra
                    If HT_Prodotti.ContainsKey((currRow.ProductCode & "").Trim) Then
                        ' A hit reuses the product read for an earlier row. The trimmed code is
                        ' the key.
                        StructProduct = HT_Prodotti((currRow.ProductCode & "").Trim)
                    Else
                        'Recupera le informazioni sul prodotto
                        StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBDataInternal, (currRow.ProductCode & "").Trim, False, False)
                        If (StructProduct.Codice & "").Trim = "" Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            currRow.ErrorType = ErrorTypeRow.ProductNotFound
                            Throw New Exception("er_PrelevaProdotto_" & currRow.ProductCode)
                        End If
                        HT_Prodotti.Add((StructProduct.Codice & "").Trim, StructProduct)
                    End If

                    'Controlla se il prodotto è stato chiesto o meno all'interno della HashTable, altrimenti lo reperisce dalle funzioni - ParaQUBI
                    If HT_ParaQUBI.ContainsKey(StructProduct.Codice) Then
                        ' Quality parameters are cached by product code. Their Tracciabilita flag
                        ' decides whether a lot is required and how the all-zero marker is
                        ' treated.
                        ParaQUBI = HT_ParaQUBI(StructProduct.Codice)
                    Else
                        'Se non ha mai richiesto le parametrizzazioni dematerializzazione per questo prodotto invoca la funzione
                        ParaQUBI = Me.FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataInternal, StructProduct.Codice)
                        'Inserisce il record all'interno dell'hashatble
                        HT_ParaQUBI.Add(StructProduct.Codice, ParaQUBI)
                    End If

                    RowWithdrawals = New List(Of PickingList_Row_Withdrawal)

                    'Effettua un ciclo sulla rowcode contenente i vari prelievi da effettuare sia sul magazzino di origine che su quello di destinazione
                    For Each WithdrawalRows In currRow.WithdrawalsList
                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError
                        ' Reset for each withdrawal, so a header found for the previous withdrawal
                        ' is never reused by mistake.
                        StructTestataLotto = New TestataLotto

                        Try
                            'Inizializza le variabili locali
                            TestataLottoKey = 0
                            GiacenzaLottoKey = 0

                            'Recupera l'informazione relativa al lotto e relativa ai record padre e figlio ad esso associati
                            If (WithdrawalRows.LotNumber & "").Trim <> "" AndAlso WithdrawalRows.LotNumber.Trim <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                                'Recupera tutti i dati della testata del lotto
                                StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBDataInternal, WithdrawalRows.LotNumber.Trim, "")
                                ' Internal lot number first, then the external lot number for the
                                ' product and the list's Entity. When neither is found the
                                ' withdrawal is marked InvalidLot.
                                If StructTestataLotto.Chiave <= 0 Then
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataInternal, currRow.ProductCode, TipoLotto.Esistente, WithdrawalRows.LotNumber.Trim, PickingList.Entity)
                                    If StructTestataLotto.Chiave <= 0 Then
                                        'Effettua un ulteriore controllo sulla lista di movimentazione che è stata passata alla procedura
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                        Throw New Exception("er_RecuperaTestataLotto_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber.Trim)
                                    End If
                                End If

                                ' The lot must belong to the row's product. The trimmed codes are
                                ' compared, and a mismatch is InvalidLot.
                                If Not StructTestataLotto.CodiceProdotto.Trim = currRow.ProductCode.Trim Then
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                    Throw New Exception("er_lotto_" & StructTestataLotto.LottoInterno & "_nonAssociatoAProdotto_" & currRow.ProductCode.Trim)
                                End If

                                'Controllo se è stata selezionata l'opzione su Pegaso gasw per bloccare l'utilizzo dei lotti fittizi
                                If ListaMagazzinoDefaultConf.BloccaFittizio = True And StructTestataLotto.TipoLotto = TipoLotto.Fittizio Then
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                    Throw New Exception("er_Fittizio_non_consentito_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber)
                                End If

                                'Recupera la chiave del lotto richiesto
                                TestataLottoKey = StructTestataLotto.Chiave

                                'Recupera le informazioni del lotto
                                If PickingList.Type = ListType.Logistic Then
                                    'Controlla che l'informazione sul lotto non sia già stata valorizzata
                                    If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                        ' Logistic lists take the origin from the lot, then the
                                        ' product's default picking warehouse, then
                                        ' MAGAZZINOPRINCIPALE. With none of these the list gets
                                        ' NoDefaultWarehouse. For example, a lot without
                                        ' MagazzinoOrigine and no product default fall back to the
                                        ' company parameter.
                                        StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                    Else
                                        If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                        Else
                                            If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                            Else
                                                PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                                Throw New Exception("er_nomagadefalut")
                                            End If
                                        End If
                                    End If

                                    'Recupera il magazzino abbinato al magazzino cliente contenuto nel prodotto per quanto riguarda l'origine
                                    Dim MagazzinoTmp As Magazzino
                                    ' The destination is the origin warehouse's MagazzinoLE when
                                    ' it is set. Otherwise RecuperaMagazzinoDaMagazzinoLE is asked
                                    ' with the origin code, and a warehouse it returns becomes the
                                    ' origin, with its MagazzinoLE as the destination.
                                    MagazzinoTmp = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, StrMagazzinoOrigineByRow)
                                    If (MagazzinoTmp.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaInformazioniMazzinoOrigine_" & currRow.OriginWarehouse)
                                    If (MagazzinoTmp.MagazzinoLE & "").Trim <> "" Then
                                        StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                    Else
                                        MagazzinoTmp = FunzioniMagazzino.RecuperaMagazzinoDaMagazzinoLE(DBDataInternal, MagazzinoTmp.Codice)
                                        If (MagazzinoTmp.Codice & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = MagazzinoTmp.Codice
                                            StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                        End If
                                    End If

                                    WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                                    WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow
                                End If

                                ' The row's warehouses take the values resolved for this
                                ' withdrawal. They feed the warehouse and location checks below
                                ' and the insert of a new row in the second pass.
                                currRow.OriginWarehouse = StrMagazzinoOrigineByRow
                                currRow.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                                'Recupera la chiave della giacenza relativa al lotto
                                GiacenzaLottoKey = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBDataInternal, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow).Chiave
                            Else
                                'Controlla se la riga è stata valorizzata con lotto fittizio
                                If (WithdrawalRows.LotNumber & "").Trim = "".PadLeft(LunghezzaNumeroLotto, "0"c) AndAlso ParaQUBI.Tracciabilita = True Then
                                    'Recupera tutti i dati della testata del lotto
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataInternal, currRow.ProductCode, TipoLotto.Esistente, WithdrawalRows.LotNumber.Trim, PickingList.Entity)

                                    'Controlla se è stata selezionata l'opzione su Pegaso gasw per bloccare l'utilizzo dei lotti fittizi
                                    If ListaMagazzinoDefaultConf.BloccaFittizio = True Then
                                        ' The lot number is the all-zero marker on a tracked
                                        ' product. With BloccaFittizio set, the withdrawal is
                                        ' rejected before any warehouse work.
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                        Throw New Exception("er_Fittizio_non_consentito_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber)
                                    End If


                                    'Recupera le informazioni del lotto
                                    If PickingList.Type = ListType.Logistic Then
                                        'Recupera l'informazione relativa al lotto e relativa al record padre associato
                                        If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                        Else
                                            If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                            Else
                                                If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                                    StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                                Else
                                                    PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                                    Throw New Exception("er_nomagadefalut")
                                                End If
                                            End If
                                        End If

                                        'Recupera il magazzino abbinato al magazzino cliente contenuto nel prodotto per quanto riguarda l'origine
                                        Dim MagazzinoTmp As Magazzino
                                        MagazzinoTmp = FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, StrMagazzinoOrigineByRow)
                                        If (MagazzinoTmp.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaInformazioniMazzinoOrigine_" & currRow.OriginWarehouse)
                                        If (MagazzinoTmp.MagazzinoLE & "").Trim <> "" Then
                                            StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                        Else
                                            MagazzinoTmp = FunzioniMagazzino.RecuperaMagazzinoDaMagazzinoLE(DBDataInternal, MagazzinoTmp.Codice)
                                            If (MagazzinoTmp.Codice & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = MagazzinoTmp.Codice
                                                StrMagazzinoDestinazioneByRow = MagazzinoTmp.MagazzinoLE
                                            End If
                                        End If
                                    End If

                                    WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                                    WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                                    'Rimpiazza la chiave del lotto con quella del lotto recuperato
                                    TestataLottoKey = StructTestataLotto.Chiave
                                    ' The marker is looked up as an existing external lot. When
                                    ' none carries it, the key stays 0 and the traceability check
                                    ' below rejects the withdrawal with LotNumberRequired.
                                    currRow.OriginWarehouse = StrMagazzinoOrigineByRow
                                    currRow.DestinationWarehouse = StrMagazzinoDestinazioneByRow
                                    StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBDataInternal, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow)
                                    ' Can be 0 when the lot has no stock record in that warehouse
                                    ' yet. The second pass then finds or creates it inside the
                                    ' transaction.
                                    GiacenzaLottoKey = StructGiacenzaLotto.Chiave
                                End If
                            End If

                            ' As in Pelteza_SendPickingList_OBJ, a blank withdrawal warehouse takes the row's, where the
                            ' lot's stock was looked up above and is made below when missing.
                            If (WithdrawalRows.OriginWarehouse & "").Trim = "" Then WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                            If (WithdrawalRows.DestinationWarehouse & "").Trim = "" Then WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                            'Gestisce l'impossibilità di iserimento lotto nonostante previsto parametro in anagrafica prodotto
                            If TestataLottoKey = 0 AndAlso ParaQUBI.Tracciabilita = True Then
                                ' Reached for a tracked product without a resolved lot header, for
                                ' example a blank lot number.
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                currRow.ErrorType = ErrorTypeRow.GenericError
                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.LotNumberRequired
                                Throw New Exception("er_lotto_richiest_" & StructProduct.Codice)
                            End If

                            'Partendo dall'ubicazione di origine passata in input definisce quella del magazzino di origine
                            OriginSite = WithdrawalRows.OriginSite.ToUpper()
                            ' Site fallback: the withdrawal's site, then the list default, then
                            ' the configured default location, all upper-cased. The resolved site
                            ' is used only for the checks here; the second pass inserts the
                            ' withdrawal's own site text in upper case.
                            If (OriginSite & "").Trim() = "" Then OriginSite = PickingList.OriginSiteDefault.ToUpper()
                            If (OriginSite & "").Trim = "" Then OriginSite = (StructUbicazioneOrigine.Codice & "").Trim.ToUpper()

                            'Partendo dall'ubicazione di destinazione passata in input definisce quella del magazzino di destinazione
                            DestinationSite = WithdrawalRows.DestinationSite.ToUpper()
                            If (DestinationSite & "").Trim() = "" Then DestinationSite = PickingList.DestinationSiteDefault.ToUpper()
                            If (DestinationSite & "").Trim = "" Then DestinationSite = (StructUbicazioneDestinazione.Codice & "").Trim.ToUpper()

                            'Controlla che il magazzino di origine sia stato indicato
                            If Not currRow.OriginWarehouse = "" Then
                                'Controlla che il magazzino di origine sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                ' Warehouses are read once per call and kept by their Codice.
                                If HT_Magazzini.ContainsKey(currRow.OriginWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.OriginWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.OriginWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.OriginWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Se il magazzino di origine non prevede le ubicazioni, lascia i vari riferimenti vuoti
                                If StructMagazzino.Ubicazioni = False Then
                                    ' A warehouse without locations needs no site, so the checks
                                    ' below are skipped for it.
                                    OriginSite = ""
                                Else
                                    'Controlla che il magazzino di origine prevede le ubicazioni e che siano stati indicati i riferimenti
                                    If StructMagazzino.Ubicazioni = True AndAlso (OriginSite & "").Trim = "" Then
                                        ' A warehouse with locations requires a site after all
                                        ' fallbacks, and that site must exist as a location.
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                        Throw New Exception("er_ubicazione_origine_richiesta")
                                    End If

                                    'Controlla che l'ubicazione di origine sia presente all'interno della lista, altrimenti procede a reperirla
                                    If Not HT_Ubicazioni.ContainsKey(OriginSite.ToUpper) Then
                                        StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, OriginSite)
                                        If (StructUbicazione.Codice & "").Trim = "" Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            currRow.ErrorType = ErrorTypeRow.GenericError
                                            WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                            Throw New Exception("er_RecuperaUbicazione_" & DestinationSite)
                                        End If
                                        'Inserisce il record all'interno dell'hashatble
                                        HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                    End If
                                End If
                            End If

                            'Controlla che il magazzino di destinazione sia stato indicato
                            If Not currRow.DestinationWarehouse = "" Then
                                'Controlla che il magazzino di destinazione sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                If HT_Magazzini.ContainsKey(currRow.DestinationWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.DestinationWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.DestinationWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.DestinationWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Se il magazzino di destinazione non prevede le ubicazioni, lascia i vari riferimenti vuoti
                                If StructMagazzino.Ubicazioni = False Then
                                    DestinationSite = ""
                                Else
                                    'Controlla che il magazzino di destinazione prevede le ubicazioni e che siano stati indicati i riferimenti
                                    If StructMagazzino.Ubicazioni = True AndAlso (DestinationSite & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                        Throw New Exception("er_ubicazione_destinazione_richiesta")
                                    End If

                                    'Controlla che l'ubicazione di destinazione sia presente all'interno della lista, altrimenti procede a reperirla
                                    If Not HT_Ubicazioni.ContainsKey(DestinationSite.ToUpper) Then
                                        StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, DestinationSite)
                                        If (StructUbicazione.Codice & "").Trim = "" Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            currRow.ErrorType = ErrorTypeRow.GenericError
                                            WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                            Throw New Exception("er_RecuperaUbicazione_" & DestinationSite)
                                        End If
                                        'Inserisce il record all'interno dell'hashatble
                                        HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                    End If
                                End If
                            End If
                            ' The first pass hands its results to the second pass on the
                            ' withdrawal itself. ChiaveLotto holds the stock record key and
                            ' ChiaveTestataLotto the lot header key, both 0 when no lot applies.
                            WithdrawalRows.ChiaveLotto = GiacenzaLottoKey
                            WithdrawalRows.ChiaveTestataLotto = TestataLottoKey
                        Catch ex As Exception
                            Utility.LogRecord(ex, "WebService")
                            ' Any withdrawal failure also marks the list unless it already has a
                            ' code, so the second pass is skipped and the caller rolls back.
                            If WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError Then WithdrawalRows.ErrorType = ErrorTypeWithdrawal.GenericError
                            If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
                        End Try
                        RowWithdrawals.Add(WithdrawalRows)
                    Next
                    currRow.WithdrawalsList = RowWithdrawals
                Catch ex As Exception
                    Utility.LogRecord(ex, "WebService")
                    ' A row-level failure marks only the row. If the list itself was not marked,
                    ' the second pass reaches this row, throws er_riga, and the method returns
                    ' False.
                    If currRow.ErrorType = ErrorTypeRow.NoError Then currRow.ErrorType = ErrorTypeRow.GenericError
                End Try
                RowsListConWithdrawals.Add(currRow)
            Next
            ' The list keeps its rows in input order, each with the rebuilt withdrawal list
            ' carrying the stored keys.
            PickingList.RowsList = RowsListConWithdrawals

            ' Second pass, run only when the first pass left no list-level error. Every write goes
            ' through DBData in the caller's transaction.
            If PickingList.ErrorType = ErrorTypeList.NoError Then

                'Controlla se la lista è stata passata o meno dal chiamante e caso contrario la crea
                If IDListaMovimentazione <= 0 Then
                    ' The list is created only here, after validation, with the same warehouse
                    ' fallbacks as the other processors: the request first, then the
                    ' configuration.
                    Dim StrMagazzinoOrigine As String
                    Dim StrMagazzinoDestinazione As String

                    'Seleziona il magazzino di origine
                    StrMagazzinoOrigine = ""
                    ' For example, OriginWarehouse "M1" in the request wins over any
                    ' MagazzinoOrigine in the configuration.
                    If (PickingList.OriginWarehouse & "").Trim <> "" Then
                        StrMagazzinoOrigine = PickingList.OriginWarehouse
                    Else
                        StrMagazzinoOrigine = (ListaMagazzinoDefaultConf.MagazzinoOrigine & "").Trim()
                    End If

                    'Seleziona il magazzino di destinazione
                    StrMagazzinoDestinazione = ""
                    If (PickingList.DestinationWarehouse & "").Trim <> "" Then
                        StrMagazzinoDestinazione = PickingList.DestinationWarehouse
                    Else
                        StrMagazzinoDestinazione = (ListaMagazzinoDefaultConf.MagazzinoDestinazione & "").Trim()
                    End If

                    'Richiede alla procedura il il prossimo numero per la lista di movimentazione
                    Dim ProgressivoListaMovimentazione As Integer = FunzioniMagazzino.RecuperaProssimoNumeroLista(DBData, DBDataTran, ListaMagazzinoDefaultConf.CodiceContatore, True)
                    If (ProgressivoListaMovimentazione & "").Trim() = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & ListaMagazzinoDefaultConf.CodiceContatore)

                    'Inserisce il nuovo record relativo alla lista di movimentazione
                    IDListaMovimentazione = Me.FunzioniMagazzino.InserisciListaMovimentazione(DBData, DBDataTran, ProgressivoListaMovimentazione, Date.Now.ToString("yyyyMMdd"), PickingList.Description, PickingList.Type, StrMagazzinoOrigine, StrMagazzinoDestinazione, PickingList.User, "", PickingList.Entity, PickingList.ConfigurationCode, 0, 0, ListaMagazzinoDefaultConf.TipoRiaperturaListeDerivate, 0, 0)         '0 perché il documento iniziale non esiste
                    ' A non-positive id marks CreateList, and the outer catch returns False.
                    If IDListaMovimentazione <= 0 Then
                        PickingList.ErrorType = ErrorTypeList.CreateList
                        Throw New Exception("er_InserisciListaMovimentazione_" & PickingList.Number)
                    End If
                    RigaListaInserita = True
                End If

                For Each currRow As PickingList_Row In PickingList.RowsList
                    ' This check is outside the row's Try, so a row that failed in the first pass
                    ' ends the whole second pass. The outer catch returns False and the caller
                    ' rolls back.
                    If Not (currRow.ErrorType = ErrorTypeRow.NoError) Then Throw New Exception("er_riga")

                    Try
                        ' For an existing row its Key is where the withdrawals go. For a new row
                        ' the inserted id below replaces it.
                        IDRigaListaMagazzinoOrigineByRow = currRow.Key

                        'Recupera il prodotto e i parametri del controllo di qualità dalle HashTable
                        StructProduct = HT_Prodotti(currRow.ProductCode)
                        ParaQUBI = HT_ParaQUBI(StructProduct.Codice)

                        'Elimina i prelievi della riga esistente oppure inserisce la nuova riga
                        If (currRow.Key > 0) Then
                            ' The old withdrawals of an existing row are deleted before the new
                            ' ones are inserted, so resending a row replaces its withdrawals
                            ' instead of adding to them.
                            If Me.FunzioniMagazzino.EliminaPrelieviRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False) = False Then
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                currRow.ErrorType = ErrorTypeRow.DeleteWithdrawal
                                Throw New Exception("er_EliminaPrelieviRigaListaMovimentazione_" & currRow.Key)
                            End If
                        Else
                            'Partendo dall'ubicazione di origine passata in input definisce quella del magazzino di origine
                            If (currRow.OriginSiteCode & "").Trim = "" Then currRow.OriginSiteCode = StructUbicazioneOrigine.Codice

                            'Partendo dall'ubicazione di destinazione passata in input definisce quella del magazzino di destinazione
                            If (currRow.DestinationSiteCode & "").Trim = "" Then currRow.DestinationSiteCode = StructUbicazioneDestinazione.Codice

                            ' The ordered quantity of a new row is Quantity for purchase receipts
                            ' and CompletedQuantity for every other list type.
                            Dim OrdinatoByRow As Decimal = 0
                            If PickingList.Type = ListType.PurchaseRecive Then
                                OrdinatoByRow = currRow.Quantity
                            Else
                                OrdinatoByRow = currRow.CompletedQuantity
                            End If

                            'Esegue l'inserimento della singola riga all'interno della lista movimentazione
                            IDRigaListaMagazzinoOrigineByRow = Me.FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, currRow.ProductCode, StructProduct.UnitaMisura, OrdinatoByRow, PickingList.Type,
                                                                                                                      0, "", 0, currRow.LotKey, False, currRow.OriginSiteCode, currRow.DestinationSiteCode, currRow.OriginWarehouse, 0)
                            ' A new row id must be positive, because every withdrawal of the row
                            ' is attached to it.
                            If IDRigaListaMagazzinoOrigineByRow <= 0 Then
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                Throw New Exception("er_InserisciRigaListaMovimentazione_" & currRow.ProductCode)
                            End If
                        End If

                        'Effettua un ciclo sulla rowcode contenente i vari prelievi da effettuare sia sul magazzino di origine che su quello di destinazione
                        For Each WithdrawalRows In currRow.WithdrawalsList
                            If Not WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError Then Throw New Exception("er_prel")

                            Try
                                ' The keys stored on the withdrawal by the first pass.
                                LottoInternoKey = WithdrawalRows.ChiaveTestataLotto
                                GiacenzaLottoKey = WithdrawalRows.ChiaveLotto

                                'Controlla se è stato inviato il testata lotto, altrimenti ne prova a generare uno di tipo fittizio
                                If (LottoInternoKey <= 0 And (WithdrawalRows.LotNumber & "").Trim = "".PadLeft(LunghezzaNumeroLotto, "0"c)) Then
                                    If (ParaQUBI.Tracciabilita = True) Then
                                        LottoInternoKey = Me.FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Fittizio, "", "", StructProduct.Codice, currRow.OriginWarehouse, Date.Now.ToString("yyyyMMdd"), 0, WithdrawalRows.Quantity,
                                                                                                            TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        If LottoInternoKey <= 0 Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciTestataLotto_Fittizio_" & StructProduct.Codice)
                                        End If
                                        StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, LottoInternoKey)
                                        If StructTestataLotto.Chiave <= 0 Then
                                            Throw New Exception("er_RecuperaTestataLotto_Nuovo_" & LottoInternoKey & "_" & StructProduct.Codice)
                                        End If
                                    End If
                                End If

                                'Verifica che non esista la chiave della giacenza selezionata e tenta di recuperarla attraverso l'inserimento del record
                                If (GiacenzaLottoKey <= 0) Then
                                    ' The withdrawal's own lot header: the first pass leaves the last one it read.
                                    If StructTestataLotto.Chiave <> LottoInternoKey Then StructTestataLotto = If(LottoInternoKey > 0, Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, LottoInternoKey), New TestataLotto)
                                    'Controlla l'esistenza della giacenza un'ulteriore volta andando a testare il lotto nel magazzino di origine 
                                    StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLotto.Chiave, WithdrawalRows.OriginWarehouse)
                                    ' Checked again inside the transaction in the withdrawal's
                                    ' origin warehouse. When no record exists, one is inserted
                                    ' from the header's type, lot numbers and product.
                                    If StructGiacenzaLotto.Chiave <= 0 Then
                                        GiacenzaLottoKey = Me.FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLotto.Chiave, StructTestataLotto.TipoLotto, StructTestataLotto.LottoInterno,
                                                                                                              StructTestataLotto.LottoEsterno, StructTestataLotto.CodiceProdotto, WithdrawalRows.OriginWarehouse)
                                        If GiacenzaLottoKey <= 0 Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLotto.Chiave & "_" & WithdrawalRows.OriginWarehouse)
                                        End If
                                    Else
                                        GiacenzaLottoKey = StructGiacenzaLotto.Chiave
                                    End If
                                End If


                                'Inserisce il prelievo con relativa lista
                                Dim StrWithdrawalUM As String = ""
                                Dim StrWithdrawalWeight As Decimal = 0

                                If ListaMagazzinoDefaultConf.UtilizzaPeso = True Then
                                    If WithdrawalRows.Weight > 0 Then
                                        StrWithdrawalUM = WithdrawalRows.UMWeight
                                        StrWithdrawalWeight = WithdrawalRows.Weight
                                    Else
                                        StrWithdrawalUM = StructProduct.UnitaMisuraPeso
                                        StrWithdrawalWeight = StructProduct.Peso
                                    End If
                                End If

                                ' One record per withdrawal. Equal withdrawals are not summed,
                                ' unlike in Pelteza_SendPickingList_OBJ. The lot keys come
                                ' from the first pass, the sites are upper-cased and the date
                                ' is today's yyyyMMdd text.
                                IDPrelievo = Me.FunzioniMagazzino.InserisciPrelievoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, IDRigaListaMagazzinoOrigineByRow, Date.Now.ToString("yyyyMMdd"),
                                                                                          WithdrawalRows.Quantity, False, LottoInternoKey, GiacenzaLottoKey, WithdrawalRows.OriginWarehouse,
                                                                                          WithdrawalRows.DestinationWarehouse, WithdrawalRows.OriginSite.ToUpper(),
                                                                                          WithdrawalRows.DestinationSite.ToUpper, False, OrigineRiga.Picking,
                                                                                          WithdrawalRows.SerialLabelNumber, WithdrawalRows.UMWeight, WithdrawalRows.Weight,
                                                                                          WithdrawalRows.Pallet, WithdrawalRows.Parcels, (WithdrawalRows.SerialCodeNumber & "").Trim)
                                ' A non-positive id marks the list. After this method returns, the
                                ' caller's ErrorType check rolls everything back.
                                If IDPrelievo <= 0 Then
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    Throw New Exception("er_InserisciPrelievoListaMovimentazione")
                                End If

                            Catch ex As Exception
                                Utility.LogRecord(ex, "WebService")
                                ' Logged and marked, and the loop continues. A list error set here
                                ' still makes the caller roll back.
                                If WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError Then WithdrawalRows.ErrorType = ErrorTypeWithdrawal.GenericError
                                If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
                            End Try
                        Next

                        ' For an existing row the completed quantity is recalculated by the helper
                        ' inside the transaction.
                        If currRow.Key > 0 Then
                            If Me.FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False, Date.Now) = False Then
                                Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & currRow.Key)
                            End If
                        End If

                    Catch ex As Exception
                        ' Keeps any specific row code and falls back to GenericError.
                        Utility.LogRecord(ex, "WebService")
                        If currRow.ErrorType = ErrorTypeRow.NoError Then currRow.ErrorType = ErrorTypeRow.GenericError
                    End Try
                    RowsList.Add(currRow)
                    'Aggiorna il campo QUANTITACOMPLETATA
                    If FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, IDRigaListaMagazzinoOrigineByRow, False, Date.Now) = False Then
                        ' This update is outside the row's Try, so a False result is not handled
                        ' per row and ends the method with False.
                        Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & currRow.Key)
                    End If
                Next
            End If

            'Setta lo stato della lista
            If FunzioniMagazzino.SettaStatoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, StatoListaMovimentazione.MovimentiRilevati) = False Then
                ' Setting the state to MovimentiRilevati and updating the date run once for the
                ' whole list. Failure of either returns False.
                Throw New Exception("er_SettaStatoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Aggiorna la data dell'ultimo aggiornamento della lista
            If FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, Date.Now()) = False Then
                Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Chiude la connessione al database
            DBDataInternal.Close()

            Return True
        Catch ex As Exception
            ' Keeps a more specific list code if one was set, otherwise GenericError. The callers
            ' then roll back.
            If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            ' Closes the lookup connection on every path.
            If DBDataInternal.State <> ConnectionState.Closed Then DBDataInternal.Close()
        End Try
    End Function


    ''' <summary>
    ''' Processor used when MODALITASECOM is True. It works in one pass inside the caller's
    ''' transaction. The list is created first when needed, existing rows lose their earlier
    ''' withdrawals, and quantities are summed per lot number over the whole list before any lot is
    ''' created. Products are found by code or, failing that, through a BARCODE field in an_prod_pa,
    ''' and input rows for the same product share one list row. Withdrawals are grouped by an
    ''' eleven-part key, one withdrawal record is inserted per group, and then the row's completed
    ''' quantity is updated.
    ''' </summary>
    Private Function Pelteza_SendPickingList_OBJ(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef PickingList As PickingList) As Boolean
        ' Second connection for product, warehouse and location lookups, outside the caller's
        ' transaction.
        Dim DBDataInternal As OdbcConnection = New OdbcConnection()
        Dim ListaMagazzinoDefaultConf As ListaMagazzinoDefault
        Dim HT_Magazzini As Hashtable               'Variabili introdotta per aumentare le prestazioni dell'applicazione, evitando di richiamare la procedura per il recupero del dato e ottenendo così una risposta più rapida con conseguente aumento delle prestazioni
        Dim HT_Ubicazioni As Hashtable
        Dim HT_Prodotti As Hashtable
        Dim RigaListaInserita As Boolean
        Dim IDListaMovimentazione As Integer
        Dim Parameters As Dictionary(Of String, String)
        Dim RowsList As List(Of PickingList_Row)
        Dim StructProduct As Prodotto
        Dim StructUbicazione As Ubicazione
        Dim StructUbicazioneOrigine As Ubicazione
        Dim StructUbicazioneDestinazione As Ubicazione
        Dim StrMagazzinoOrigineByRow As String
        Dim StrMagazzinoDestinazioneByRow As String
        Dim HT_Prelievi As Hashtable
        Dim StrMagazzinoOrigineByWithdrawal As String
        Dim RowWithdrawals As List(Of PickingList_Row_Withdrawal)
        Dim ParaQUBI As ParametriControlloQualita
        Dim RigaListaMovimentazione As RigaListaMovimentazione
        Dim WithdrawalRows As PickingList_Row_Withdrawal
        Dim OriginSite As String
        Dim DestinationSite As String
        Dim StructGiacenzaLotto As GiacenzaLotto
        Dim StructTestataLotto As TestataLotto
        Dim StructMagazzino As Magazzino
        Dim HT_Prelievi_Pelteza As Hashtable          'Hashtable contenente per ogni prodotto la chiave della riga lista
        Dim LottoKey As Integer
        Dim HT_RigaListaMag As Hashtable            'Hashtable di appoggio contenente l'associazione chiave riga lista ubicazione
        Dim StrCommand As String
        Dim Command As OdbcCommand
        ' Product code found through a BARCODE field when the row's code is not itself a product
        ' code.
        Dim strProvvisorio As String
        ' Id of the list row just inserted. 0 or less is a failure.
        Dim EsitoOperazione As Integer

        Try
            'Apre la connessione al database interno (se tutto verrà eseguito con successo processo di commit)
            DBDataInternal.ConnectionString = Me.Login.DBAziendaString
            DBDataInternal.Open()

            'hashtable utilizzate per evitare lo spreco di risorse (tali informazioni vengono cercate una volta sola e salvate nella hashtable)
            HT_Magazzini = New Hashtable
            HT_Ubicazioni = New Hashtable
            HT_RigaListaMag = New Hashtable

            ' A Key above 0 attaches the rows to an existing list. 0 or less creates one just
            ' below.
            IDListaMovimentazione = PickingList.Key
            RigaListaInserita = False
            StructUbicazioneOrigine = New Ubicazione
            StructUbicazioneDestinazione = New Ubicazione
            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            'Recupera la parametrizzazione di default per le liste di movimentazione
            ListaMagazzinoDefaultConf = New ListaMagazzinoDefault
            If (PickingList.ConfigurationCode & "").Trim <> "" Then
                'Chiama la funzione per il recupero della parametrizzazione di default per la lista di movimentazione
                ListaMagazzinoDefaultConf = Me.FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBDataInternal, PickingList.ConfigurationCode)
                If (ListaMagazzinoDefaultConf.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & PickingList.ConfigurationCode)

                'Controllo che sia stata valorizzata la lista con l'ubicazione di origine di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneOrigine & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di origine di default
                    StructUbicazioneOrigine = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneOrigine)
                    If (StructUbicazioneOrigine.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneOrigine)
                End If

                'Controllo che sia stata valorizzata la lista con l'ubicazione di destinazione di default e recupero l'ubicazione
                If (ListaMagazzinoDefaultConf.UbicazioneDestinazione & "").Trim <> "" Then
                    'Richiama la procedura per il recupero dell'ubicazione di destinazione di default
                    StructUbicazioneDestinazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                    If (StructUbicazioneDestinazione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUbicazione_" & ListaMagazzinoDefaultConf.UbicazioneDestinazione)
                End If
            End If

            'Controlla se è stata passata o meno una lista di movimentazione
            If IDListaMovimentazione <= 0 Then
                Dim StrMagazzinoOrigine As String
                Dim StrMagazzinoDestinazione As String

                'Seleziona il magazzino di origine
                StrMagazzinoOrigine = ""
                If (PickingList.OriginWarehouse & "").Trim <> "" Then
                    StrMagazzinoOrigine = PickingList.OriginWarehouse
                Else
                    StrMagazzinoOrigine = (ListaMagazzinoDefaultConf.MagazzinoOrigine & "").Trim()
                End If

                'Seleziona il magazzino di destinazione
                StrMagazzinoDestinazione = ""
                If (PickingList.DestinationWarehouse & "").Trim <> "" Then
                    StrMagazzinoDestinazione = PickingList.DestinationWarehouse
                Else
                    StrMagazzinoDestinazione = (ListaMagazzinoDefaultConf.MagazzinoDestinazione & "").Trim()
                End If

                'Richiede alla procedura il il prossimo numero per la lista di movimentazione
                Dim ProgressivoListaMovimentazione As Integer = FunzioniMagazzino.RecuperaProssimoNumeroLista(DBData, DBDataTran, ListaMagazzinoDefaultConf.CodiceContatore, True)
                If (ProgressivoListaMovimentazione & "").Trim() = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & ListaMagazzinoDefaultConf.CodiceContatore)

                'Inserisce il nuovo record relativo alla lista di movimentazione
                IDListaMovimentazione = Me.FunzioniMagazzino.InserisciListaMovimentazione(DBData, DBDataTran, ProgressivoListaMovimentazione, Date.Now.ToString("yyyyMMdd"), PickingList.Description, PickingList.Type, StrMagazzinoOrigine, StrMagazzinoDestinazione, PickingList.User, "", PickingList.Entity, PickingList.ConfigurationCode, 0, 0, ListaMagazzinoDefaultConf.TipoRiaperturaListeDerivate, 0, 0)         '0 perché il documento iniziale non esiste
                If IDListaMovimentazione <= 0 Then
                    PickingList.ErrorType = ErrorTypeList.CreateList
                    Throw New Exception("er_InserisciListaMovimentazione_" & PickingList.Number)
                End If
                ' Set only when the list is created in this call. It skips loading existing rows
                ' below and, at the end of each row, makes every row's QUANTITA equal its
                ' completed quantity.
                RigaListaInserita = True
            End If

            '=================================================
            'definita hashTable per l'associazione prodotto riga lista
            HT_Prelievi_Pelteza = New Hashtable
            ' For an existing list, each product code is mapped to its list row key, so input rows
            ' for a product already on the list attach to that row. Hashtable.Add throws on a
            ' second stored row with the same product code, and the whole call then returns False.
            If Not RigaListaInserita Then
                'uso una collection di righe lista: prendo quelle presenti in lista (quelle generate da anagrafica articoli)
                Dim records As ArrayList = FunzioniMagazzino.RecuperaRigheListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, False, "CHIAVE", Nothing)
                ' Nothing from the helper counts as a failure. An empty list simply leaves the
                ' table empty.
                If records Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & IDListaMovimentazione)
                For Each riga As RigaListaMovimentazione In records
                    HT_Prelievi_Pelteza.Add(riga.CodiceProdotto, riga.Chiave)
                Next
            End If

            RowsList = New List(Of PickingList_Row)
            ' This loop runs before any lot or withdrawal work, outside any per-row Try. A missing
            ' row or a failed delete here makes the method return False.
            For Each currRow As PickingList_Row In PickingList.RowsList
                If currRow.Key > 0 Then
                    'Recupera la singola riga inviata al momento dell'ordine e legata alla riga in input
                    RigaListaMovimentazione = FunzioniMagazzino.RecuperaRigaListaMovimentazione(DBData, DBDataTran, currRow.Key)
                    If (RigaListaMovimentazione.Chiave <= 0) Then
                        PickingList.ErrorType = ErrorTypeList.GenericError
                        currRow.ErrorType = ErrorTypeRow.RowNotFound
                        Throw New Exception("er_RecuperaRigaListaMovimentazione_" & currRow.Key)
                    End If

                    'Elimina tutti i prelievi precedentemente inseriti in ordine
                    If Me.FunzioniMagazzino.EliminaPrelieviRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False) = False Then
                        PickingList.ErrorType = ErrorTypeList.GenericError
                        currRow.ErrorType = ErrorTypeRow.DeleteWithdrawal
                        Throw New Exception("er_EliminaPrelieviRigaListaMovimentazione_" & currRow.Key)
                    End If

                    ' Remembers, once per row key, the destination location stored on that list
                    ' row.
                    If Not HT_RigaListaMag.ContainsKey(currRow.Key) Then
                        'non l'ho ancora inserita
                        HT_RigaListaMag.Add(currRow.Key, RigaListaMovimentazione.UbicazioneDestinazione)
                    End If
                End If
            Next

            'ora gestiamo i totali per lotto
            'qua conteggio i singoli lotti
            Dim HT_Lotto_Provv As New Hashtable 'questa hastable serve per accumulare il totale fisico degli articoli prelevati del lotto
            ' Totals per lot number text across all rows. For example, lot "L7" in withdrawals of
            ' 3 and 2 gives 5, and that becomes the quantity of a newly created lot header. The
            ' keys are the lot number exactly as sent.
            For Each currRow As PickingList_Row In PickingList.RowsList
                With currRow
                    For Each wd As PickingList_Row_Withdrawal In .WithdrawalsList
                        If (wd.LotNumber & "").Trim <> "" Then

                            If HT_Lotto_Provv.ContainsKey(wd.LotNumber) Then
                                HT_Lotto_Provv(wd.LotNumber) += wd.Quantity
                            Else
                                HT_Lotto_Provv.Add(wd.LotNumber, wd.Quantity)
                            End If

                        End If
                    Next
                End With
            Next
            'abbiamo la somma di tutti i lotti per articolo
            For Each currRow As PickingList_Row In PickingList.RowsList
                Try 'messo il try per gestire gli errori all'interno delle deviazioni standard

                    ' Cleared for each row, so only failures in this call mark it.
                    currRow.ErrorType = ErrorTypeRow.NoError ' ERRORE standard, da modificare lato riga in caso di problemi

                    'Inizializza le variabili locali
                    StrMagazzinoOrigineByRow = currRow.OriginWarehouse
                    StrMagazzinoDestinazioneByRow = currRow.DestinationWarehouse
                    StructProduct = New Prodotto

                    'Inizializza le variabili relative ai prodotti e ai prelievi all'interno di ogni riga
                    HT_Prodotti = New Hashtable
                    HT_Prelievi = New Hashtable

                    'Effettua il ciclo per il controllo innanzitutto dei rowcode contenuti nell'hashtable creata poco sopra
                    If HT_Prodotti.ContainsKey(currRow.ProductCode) Then
                        StructProduct = HT_Prodotti(currRow.ProductCode)
                    Else
                        'Recupera le informazioni sul prodotto
                        StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBDataInternal, currRow.ProductCode, False, False)

                        ' When the row's code is not a product code, the configured additional
                        ' parameters of an_prod_pa whose field starts with "BARCODE" are tried in
                        ' order. The first non-empty answer gives the product code. If no
                        ' parameters are configured at all, the row fails.
                        If (StructProduct.Codice & "").Trim = "" Then

                            Dim strArwhdefault As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(DBDataInternal, "an_prod_pa", True)
                            If (strArwhdefault.Count <= 0) Then
                                Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                            Else
                                strProvvisorio = ""
                                For Each istanza As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In strArwhdefault
                                    If istanza.Campo.StartsWith("BARCODE") Then
                                        ' GetCodeValue is asked for the CODICE column of the
                                        ' parameter's table, given the trimmed row code and the
                                        ' field name. A non-empty answer ends the search.
                                        strProvvisorio = Utility.GetCodeValue(Me.Login.DBAziendaString, istanza.NomeTabella, currRow.ProductCode.Trim, istanza.Campo, "CODICE", True, Nothing, "")
                                        If (strProvvisorio & "").Trim <> "" Then
                                            Exit For
                                        End If

                                    End If
                                Next
                            End If

                            'questa è un'estensione di codPrd 
                            StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, (strProvvisorio & "").Trim, False, False)
                            ' When no barcode matched, strProvvisorio is empty, the lookup finds
                            ' nothing, and the row is marked ProductNotFound.
                            If (StructProduct.Codice & "").Trim = "" Then
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                currRow.ErrorType = ErrorTypeRow.ProductNotFound
                                Throw New Exception("er_PrelevaProdotto_" & (strProvvisorio & "").Trim)
                            End If
                            HT_Prodotti.Add(StructProduct.Codice, StructProduct)
                        End If
                    End If
                    ' A product already on the list, loaded above or inserted for an earlier input
                    ' row, gives this row that row's key, so its withdrawals go to the same list
                    ' row.
                    If HT_Prelievi_Pelteza.ContainsKey(StructProduct.Codice) Then
                        currRow.Key = HT_Prelievi_Pelteza(StructProduct.Codice)
                    End If
                    'FINE GESTIONE PRODOTTO

                    'Controlla i vari parametri del controllo di qualità richiesti dalla funzione
                    ParaQUBI = Me.FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, DBDataTran, StructProduct.Codice)

                    'Inizializza le variabili locali
                    StructTestataLotto = New TestataLotto

                    'CONTIENE I PRELIEVI DELLA SINGOLA LISTA
                    RowWithdrawals = New List(Of PickingList_Row_Withdrawal)
                    'inizio gestione Lotto
                    For Each WithdrawalRows In currRow.WithdrawalsList
                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError
                        ' Each withdrawal's failure is caught here and marks only the withdrawal.
                        ' The row and list codes change only where a step set them before
                        ' throwing.
                        Try
                            'Inizializza le variabili locali
                            Dim IdTestataLotto As Integer = 0
                            Dim IdGiacenzaLotto As Integer = 0

                            'Recupera l'informazione relativa al lotto e relativa ai record padre e figlio ad esso associati
                            If (WithdrawalRows.LotNumber & "").Trim <> "" AndAlso WithdrawalRows.LotNumber <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                                'Recupera le informazioni sulla testata del lotto (per verificare se esiste, se esiste lo utilizzo; altrimenti lo creo)
                                'CONTROLLO IL PARAMETRO DI TRACCIABILITà
                                If Not ParaQUBI.Tracciabilita Then
                                    ' A real lot number on a product without traceability is
                                    ' rejected.
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.ProductNotFound
                                    Throw New Exception("er_lottosegnatosuprodottonontracciato_" & currRow.ProductCode)
                                End If

                                StructTestataLotto = New TestataLotto
                                ' Lookup by internal lot number, then by external number for the
                                ' product and the list's Entity. A miss on both leads to the lot
                                ' being created below.
                                StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBData, DBDataTran, WithdrawalRows.LotNumber, "")
                                If StructTestataLotto.Chiave <= 0 Then
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, StructProduct.Codice, TipoLotto.Esistente, WithdrawalRows.LotNumber, PickingList.Entity)

                                    If StructTestataLotto.Chiave <= 0 Then
                                        'Controllo sulla data del lotto se è corretta 
                                        If StructTestataLotto.Chiave <= 0 OrElse StructTestataLotto.LottoEsterno.Trim <> WithdrawalRows.LotNumber.Trim Then
                                            ' Dates must be in dd/MM/yy form: for example LotDate
                                            ' "05/03/24" becomes "20240305". Text in another form
                                            ' makes ParseExact throw, which the withdrawal catch
                                            ' reports as GenericError.
                                            If WithdrawalRows.LotDate = "" OrElse Not Utility.IsDate(Date.ParseExact(WithdrawalRows.LotDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd")) Then
                                                PickingList.ErrorType = ErrorTypeList.GenericError
                                                currRow.ErrorType = ErrorTypeRow.GenericError
                                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLotDate
                                                Throw New Exception("er_datalottononvalida_" & currRow.ProductCode & "_" & WithdrawalRows.LotDate)
                                            Else
                                                ' The expiry must parse too and must not fall before
                                                ' the lot date. The yyyyMMdd strings compare in date
                                                ' order, so "20240301" < "20240305" gives
                                                ' InvalidLotDateExp.
                                                If WithdrawalRows.LotExpDate = "" OrElse Not Utility.IsDate(Date.ParseExact(WithdrawalRows.LotExpDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd")) OrElse
                                                    Date.ParseExact(WithdrawalRows.LotExpDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd") < Date.ParseExact(WithdrawalRows.LotDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd") Then
                                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLotDateExp
                                                    Throw New Exception("er_datalottoscadenzanonvalida_" & currRow.ProductCode & "_" & WithdrawalRows.LotDate)
                                                End If
                                            End If

                                            'CREA IL LOTTO CON LA QUANTITA TOTALE PRELEVATA DEL LOTTO
                                            Dim ValoreQuantitaLotto As Decimal = HT_Lotto_Provv(WithdrawalRows.LotNumber)
                                            LottoKey = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Esistente, WithdrawalRows.LotNumber,
                                                PickingList.Entity, StructProduct.Codice, PickingList.OriginWarehouse, Date.ParseExact(WithdrawalRows.LotDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"), Date.ParseExact(WithdrawalRows.LotExpDate, "dd/MM/yy", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"), ValoreQuantitaLotto, TipoRiferimentoOrigineLotto.NumeroLibero, 0, 0, "")
                                            If LottoKey <= 0 Then
                                                PickingList.ErrorType = ErrorTypeList.GenericError
                                                currRow.ErrorType = ErrorTypeRow.GenericError
                                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.LotCreation
                                                Throw New Exception("er_InserisciTestataLotto_" & WithdrawalRows.LotNumber)
                                            End If

                                            ' Read back to get the full header record. A failure
                                            ' marks LotCreation.
                                            StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, LottoKey)
                                            If StructTestataLotto.Chiave <= 0 Then
                                                PickingList.ErrorType = ErrorTypeList.GenericError
                                                currRow.ErrorType = ErrorTypeRow.GenericError
                                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.LotCreation
                                                Throw New Exception("er_RecuperaTestataLotto_" & StructTestataLotto.Chiave & "_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber & "_fittizio")
                                            End If
                                        End If
                                    End If

                                End If


                                ' A lot belonging to another product is rejected. This throw sets
                                ' no codes, so only the withdrawal gets GenericError from the
                                ' catch.
                                If StructTestataLotto.CodiceProdotto.Trim <> StructProduct.Codice.Trim Then
                                    Throw New Exception("er_lotto_" & StructTestataLotto.Chiave & "nonAssociatoAProdotto_" & currRow.ProductCode.Trim)
                                End If

                                ' Key of the lot header that goes into the grouping key and then
                                ' into the inserted withdrawal.
                                IdTestataLotto = StructTestataLotto.Chiave

                                'verifico le informazioni di lotto
                                If PickingList.Type = ListType.Logistic Then
                                    'Recupera l'informazione relativa al lotto e relativa al record padre associato
                                    If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                        ' Logistic lists take the origin from the lot, then the
                                        ' product's default picking warehouse, then
                                        ' MAGAZZINOPRINCIPALE. With none of these the list gets
                                        ' NoDefaultWarehouse.
                                        StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                    Else
                                        If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                        Else
                                            If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                                StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                            Else
                                                PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                                Throw New Exception("er_nomagadefalut")
                                            End If
                                        End If
                                    End If
                                End If
                                ' Blank withdrawal warehouses take the row's values. Values sent
                                ' by the client are kept.
                                If (WithdrawalRows.OriginWarehouse & "").Trim = "" Then WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                                If (WithdrawalRows.DestinationWarehouse & "").Trim = "" Then WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                                ' Only the row's origin is overwritten here. Its destination stays
                                ' as it was sent.
                                currRow.OriginWarehouse = StrMagazzinoOrigineByRow

                                'devo creare la giacenza strutturale se non esiste
                                StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow)
                                ' A missing stock record for the lot in the origin warehouse is
                                ' created, so the withdrawal gets a positive stock key or fails.
                                If StructGiacenzaLotto.Chiave <= 0 Then
                                    IdGiacenzaLotto = Me.FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLotto.Chiave, StructTestataLotto.TipoLotto, StructTestataLotto.LottoInterno,
                                     StructTestataLotto.LottoEsterno, StructTestataLotto.CodiceProdotto, StrMagazzinoOrigineByRow)
                                    If (IdGiacenzaLotto <= 0) Then
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLotto.Chiave & "_" & StrMagazzinoOrigineByRow)
                                    End If
                                Else
                                    IdGiacenzaLotto = StructGiacenzaLotto.Chiave
                                End If
                            Else
                                'controllo se il prodotto tracciato ha il lotto fittizio
                                If WithdrawalRows.LotNumber = "".PadLeft(LunghezzaNumeroLotto, "0"c) AndAlso ParaQUBI.Tracciabilita = True Then
                                    'recuperare il lotto fittizio per poter dare la QUANTITA
                                    StructTestataLotto = New TestataLotto
                                    ' Dummy lot: there is one header per product, found by type
                                    ' Fittizio. When it is missing it is created with today's date
                                    ' and this withdrawal's quantity.
                                    StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBData, DBDataTran, StructProduct.Codice, TipoLotto.Fittizio, "", "")

                                    'lotto fittizio
                                    If StructTestataLotto.Chiave <= 0 Then
                                        'CREO TestataLotto
                                        IdTestataLotto = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Fittizio, "", "", StructProduct.Codice,
                                            currRow.OriginWarehouse, Date.Now.ToString("yyyyMMdd"), 0, WithdrawalRows.Quantity, TipoRiferimentoOrigineLotto.Nessuno,
                                            0, 0, "")
                                        If IdTestataLotto <= 0 Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciTestataLotto_Fittizio_" & StructProduct.Codice)
                                        End If

                                        StructTestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, IdTestataLotto)
                                        If StructTestataLotto.Chiave <= 0 Then
                                            Throw New Exception("er_RecuperaTestataLotto_Nuovo_" & IdTestataLotto & "_" & StructProduct.Codice)
                                        End If
                                    End If

                                    'Rimpiazza la chiave del lotto con quella del lotto fittizio
                                    IdTestataLotto = StructTestataLotto.Chiave

                                    'recupero giacenza 
                                    StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLotto.Chiave, StrMagazzinoOrigineByRow)
                                    ' A dummy lot also needs a stock record in the origin
                                    ' warehouse. It is created when missing.
                                    If (StructGiacenzaLotto.Chiave <= 0) Then
                                        IdGiacenzaLotto = Me.FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLotto.Chiave, StructTestataLotto.TipoLotto, StructTestataLotto.LottoInterno, StructTestataLotto.LottoEsterno, StructTestataLotto.CodiceProdotto, StrMagazzinoOrigineByRow)
                                        If (IdGiacenzaLotto <= 0) Then
                                            PickingList.ErrorType = ErrorTypeList.GenericError
                                            Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLotto.Chiave & "_" & StrMagazzinoOrigineByRow)
                                        End If
                                    Else
                                        IdGiacenzaLotto = StructGiacenzaLotto.Chiave
                                    End If
                                Else
                                    'il prodotto tracciato richiede il lotto
                                    If ParaQUBI.Tracciabilita = True Then
                                        ' A tracked product sent without any lot number is
                                        ' rejected with LotNumberRequired.
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.LotNumberRequired
                                        Throw New Exception("er_lottoassente_" & currRow.ProductCode)
                                    End If
                                End If
                            End If


                            'se parametrizzato il blocco ai lotti fittizi verifica la violazione del blocco
                            If ListaMagazzinoDefaultConf.BloccaFittizio AndAlso ParaQUBI.Tracciabilita AndAlso (StructTestataLotto.Chiave <= 0 OrElse StructTestataLotto.TipoLotto = TipoLotto.Fittizio) Then
                                PickingList.ErrorType = ErrorTypeList.GenericError
                                currRow.ErrorType = ErrorTypeRow.GenericError
                                WithdrawalRows.ErrorType = ErrorTypeWithdrawal.InvalidLot
                                Throw New Exception("er_Fittizio_non_consentito_" & currRow.ProductCode & "_" & WithdrawalRows.LotNumber)
                            End If


                            'si deve verificare che il magazzino non sia vuoto
                            If PickingList.Type = ListType.Logistic Then
                                'Recupera l'informazione relativa al lotto e relativa al record padre associato
                                If StructTestataLotto.Chiave > 0 AndAlso (StructTestataLotto.MagazzinoOrigine & "").Trim <> "" Then
                                    ' Repeated after the lot step so that withdrawals without a
                                    ' lot also get an origin warehouse on logistic lists.
                                    StrMagazzinoOrigineByRow = StructTestataLotto.MagazzinoOrigine
                                Else
                                    If (StructProduct.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                        StrMagazzinoOrigineByRow = StructProduct.MagazzinoPrelievoDefault
                                    Else
                                        If Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                                            StrMagazzinoOrigineByRow = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                                        Else
                                            PickingList.ErrorType = ErrorTypeList.NoDefaultWarehouse
                                            Throw New Exception("er_nomagadefalut")
                                        End If
                                    End If
                                End If
                            End If
                            'COMUNQUE SE PRESENTE LASCIAMO IL VALORE INIZIALE
                            If (WithdrawalRows.OriginWarehouse & "").Trim = "" Then WithdrawalRows.OriginWarehouse = StrMagazzinoOrigineByRow
                            ' Warehouses already set for this withdrawal, by the client or by the
                            ' lot step, are kept.
                            If (WithdrawalRows.DestinationWarehouse & "").Trim = "" Then WithdrawalRows.DestinationWarehouse = StrMagazzinoDestinazioneByRow

                            'Partendo dall'ubicazione di origine passata in input definisce quella del magazzino di origine
                            OriginSite = WithdrawalRows.OriginSite.ToUpper()
                            ' Site fallback: the withdrawal's site, then the list default, then
                            ' the configured default location, all upper-cased. For example,
                            ' blank, "b02", and a configured "C03" give "B02".
                            If (OriginSite & "").Trim() = "" Then OriginSite = PickingList.OriginSiteDefault.ToUpper()
                            If (OriginSite & "").Trim() = "" Then OriginSite = (StructUbicazioneOrigine.Codice & "").Trim().ToUpper()


                            'Partendo dall'ubicazione di destinazione passata in input definisce quella del magazzino di destinazione
                            DestinationSite = WithdrawalRows.DestinationSite.ToUpper()
                            If (DestinationSite & "").Trim() = "" Then DestinationSite = PickingList.DestinationSiteDefault.ToUpper()
                            If (DestinationSite & "").Trim() = "" Then DestinationSite = (StructUbicazioneDestinazione.Codice & "").Trim().ToUpper()


                            'Controlla che il magazzino di origine sia stato indicato
                            If Not currRow.OriginWarehouse = "" Then
                                'Controlla che il magazzino di origine sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                If HT_Magazzini.ContainsKey(currRow.OriginWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.OriginWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.OriginWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.OriginWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Controlla che il magazzino di origine prevede le ubicazioni e che siano stati indicati i riferimenti
                                If StructMagazzino.Ubicazioni = True AndAlso (OriginSite & "").Trim = "" Then
                                    ' A warehouse with locations requires a site after all
                                    ' fallbacks. A site that is given must exist as a location.
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                    Throw New Exception("er_ubicazione_origine_richiesta")
                                End If

                                'Controlla che l'ubicazione di origine sia presente all'interno della lista, altrimenti procede a reperirla
                                If Not HT_Ubicazioni.ContainsKey(OriginSite) Then
                                    StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, OriginSite)
                                    If (StructUbicazione.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.OriginSiteError
                                        Throw New Exception("er_RecuperaUbicazione_" & OriginSite)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                End If
                            End If

                            'Controlla che il magazzino di destinazione sia stato indicato
                            If Not currRow.DestinationWarehouse = "" Then
                                'Controlla che il magazzino di destinazione sia presente all'interno della lista, altrimenti procede a reperirlo
                                StructMagazzino = New Magazzino
                                If HT_Magazzini.ContainsKey(currRow.DestinationWarehouse) Then
                                    StructMagazzino = HT_Magazzini(currRow.DestinationWarehouse)
                                Else
                                    'Richiama la procedura per le informazioni sul magazzino in input
                                    StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, currRow.DestinationWarehouse)
                                    If (StructMagazzino.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.NotValidWarehouse
                                        Throw New Exception("er_RecuperaInformazioniMazzino_" & currRow.DestinationWarehouse)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Magazzini.Add(StructMagazzino.Codice, StructMagazzino)
                                End If

                                'Controlla che il magazzino di destinazione prevede le ubicazioni e che siano stati indicati i riferimenti
                                If StructMagazzino.Ubicazioni = True AndAlso (DestinationSite & "").Trim = "" Then
                                    PickingList.ErrorType = ErrorTypeList.GenericError
                                    currRow.ErrorType = ErrorTypeRow.GenericError
                                    WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                    Throw New Exception("er_ubicazione_destinazione_richiesta")
                                End If

                                'Controlla che l'ubicazione di destinazione sia presente all'interno della lista, altrimenti procede a reperirla
                                If Not HT_Ubicazioni.ContainsKey(DestinationSite) Then
                                    StructUbicazione = Me.FunzioniMagazzino.RecuperaUbicazione(DBDataInternal, DestinationSite)
                                    If (StructUbicazione.Codice & "").Trim = "" Then
                                        PickingList.ErrorType = ErrorTypeList.GenericError
                                        currRow.ErrorType = ErrorTypeRow.GenericError
                                        WithdrawalRows.ErrorType = ErrorTypeWithdrawal.DestinationSiteError
                                        Throw New Exception("er_RecuperaUbicazione_" & DestinationSite)
                                    End If
                                    'Inserisce il record all'interno dell'hashatble
                                    HT_Ubicazioni.Add(StructUbicazione.Codice, StructUbicazione)
                                End If
                            End If

                            'Recupera le informazioni sul prelievo
                            StrMagazzinoOrigineByWithdrawal = IdTestataLotto & ";" & IdGiacenzaLotto & ";" & OriginSite & ";" & DestinationSite & ";" & WithdrawalRows.SerialLabelNumber & ";" & StrMagazzinoOrigineByRow & ";" & StrMagazzinoDestinazioneByRow

                            'Controlla se è stato chiesto di utilizzare il peso
                            If ListaMagazzinoDefaultConf.UtilizzaPeso = True Then
                                ' Weight is handled only when the configuration asks for it. A
                                ' positive weight keeps its own unit, or the product's unit when
                                ' that is blank. Otherwise the product's unit and weight are used.
                                ' Without the option the key ends in ";0;0".
                                If WithdrawalRows.Weight > 0 Then
                                    If Not (WithdrawalRows.UMWeight & "").Trim = "" Then
                                        StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & WithdrawalRows.UMWeight
                                    Else
                                        StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.UnitaMisuraPeso
                                    End If
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & WithdrawalRows.Weight
                                Else
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.UnitaMisuraPeso
                                    StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & StructProduct.Peso
                                End If
                            Else
                                StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";0;0"
                            End If

                            Dim intPallets As Integer = 0
                            Dim intParcels As Integer = 0
                            ' TryParse leaves 0 for blank or non-numeric Pallet and Parcels.
                            Integer.TryParse(WithdrawalRows.Pallet, intPallets)
                            Integer.TryParse(WithdrawalRows.Parcels, intParcels)
                            ' The key holds eleven parts separated by ";": lot header, stock
                            ' record, origin site, destination site, serial label, origin
                            ' warehouse, destination warehouse, weight unit, weight, pallets and
                            ' parcels. For example "12;34;A01;B02;;M1;M2;0;0;1;2".
                            StrMagazzinoOrigineByWithdrawal = StrMagazzinoOrigineByWithdrawal & ";" & intPallets & ";" & intParcels

                            'Controlla se il prelievo è già stato inserito all'interno dell'hashtable, altrimenti lo prende in considerazione
                            If HT_Prelievi.ContainsKey(StrMagazzinoOrigineByWithdrawal) Then
                                With HT_Prelievi
                                    ' Equal keys are summed. For example, withdrawals of 3 and 4
                                    ' with the key above become one record of 7.
                                    .Item(StrMagazzinoOrigineByWithdrawal) += WithdrawalRows.Quantity
                                End With
                            Else
                                HT_Prelievi.Add(StrMagazzinoOrigineByWithdrawal, WithdrawalRows.Quantity)
                            End If
                        Catch ex As Exception
                            'registra l'errore sul singolo prelievo
                            Utility.LogRecord(ex, "WebService")
                            ' Only the withdrawal is marked here. Codes on the row and list come
                            ' from the steps that set them before throwing.
                            If WithdrawalRows.ErrorType = ErrorTypeWithdrawal.NoError Then WithdrawalRows.ErrorType = ErrorTypeWithdrawal.GenericError
                        End Try

                        ' Failed withdrawals stay in the returned row so the client can read their
                        ' codes.
                        RowWithdrawals.Add(WithdrawalRows) 'riempire una collection della rowcode
                    Next
                    currRow.WithdrawalsList = RowWithdrawals

                    'Se la riga non esiste nella lista di movimentazione la inserisce
                    If currRow.Key <= 0 Then
                        ' A row not yet on the list is inserted with its CompletedQuantity and the
                        ' product code found above. Its id becomes the row key and is recorded by
                        ' product. For example, with two input rows for product P, the first
                        ' inserts row 501 and the second takes Key 501 at the lookup above.
                        EsitoOperazione = FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, StructProduct.Codice, currRow.UnitOfMeasure, currRow.CompletedQuantity, PickingList.Type, 0, "", 0, currRow.LotKey, False, currRow.OriginSiteCode, currRow.DestinationSiteCode, currRow.OriginWarehouse, 0)
                        If EsitoOperazione <= 0 Then
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            Throw New Exception("er_InserisciRigaListaMovimentazione_" &
                                        currRow.ProductCode)
                        End If
                        currRow.Key = EsitoOperazione
                        If Not HT_Prelievi_Pelteza.ContainsKey(StructProduct.Codice) Then
                            HT_Prelievi_Pelteza.Add(StructProduct.Codice, currRow.Key)
                        End If

                    End If

                    'scorre i prelievi raggruppati della riga
                    Dim enumeratore As IEnumerator = HT_Prelievi.GetEnumerator
                    ' One withdrawal record per group. The key is split back into its parts by
                    ' position, and the summed quantity is inserted with today's date, so no part
                    ' may contain ";".
                    While enumeratore.MoveNext
                        Dim PalletsPrelievo As Integer = 0
                        Dim ColliPrelievo As Integer = 0
                        Dim strTargetWh As String = CStr(enumeratore.Current.key)
                        Dim valore As Decimal = CDec(enumeratore.Current.value)
                        Dim TestataLottoPrelievo As Integer = CInt(strTargetWh.Split(";"c)(0))
                        Dim GiacenzaLottoPrelievo As Integer = CInt(strTargetWh.Split(";"c)(1))
                        Dim UbicazioneOriginePrelievo As String = strTargetWh.Split(";"c)(2)
                        Dim UbicazioneDestinazionePrelievo As String = strTargetWh.Split(";"c)(3)
                        Dim SerialLabelNumber As String = strTargetWh.Split(";"c)(4)
                        Dim strCodMagOrigine As String = strTargetWh.Split(";"c)(5)
                        Dim strCodMagDestinazione As String = strTargetWh.Split(";"c)(6)
                        Dim UMPesoPrelievo As String = strTargetWh.Split(";"c)(7)
                        Dim PesoPrelievo As String = strTargetWh.Split(";"c)(8)
                        Integer.TryParse(strTargetWh.Split(";"c)(9), PalletsPrelievo)
                        Integer.TryParse(strTargetWh.Split(";"c)(10), ColliPrelievo)

                        'Inserisce il prelievo raggruppato nella riga
                        If Me.FunzioniMagazzino.InserisciPrelievoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, currRow.Key, Date.Now.ToString("yyyyMMdd"), valore, False, TestataLottoPrelievo, GiacenzaLottoPrelievo, strCodMagOrigine, strCodMagDestinazione,
                                                                                     UbicazioneOriginePrelievo, UbicazioneDestinazionePrelievo, False, OrigineRiga.Picking, SerialLabelNumber, UMPesoPrelievo, PesoPrelievo, PalletsPrelievo, ColliPrelievo) <= 0 Then
                            ' A failed insert ends the row. The list is marked, so the caller
                            ' rolls back.
                            PickingList.ErrorType = ErrorTypeList.GenericError
                            Throw New Exception("er_InserisciPrelievoListaMovimentazione_" & currRow.Key)
                        End If
                    End While

                    'Aggiorna il campo QUANTITACOMPLETATA
                    If Me.FunzioniMagazzino.AggiornaQuantitaCompletataRigaListaMovimentazione(DBData, DBDataTran, currRow.Key, False, Date.Now) = False Then
                        PickingList.ErrorType = ErrorTypeList.GenericError
                        Throw New Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & currRow.Key)
                    End If

                    'Aggiorna la quantità con la quantità completata di tutte le righe della lista appena creata
                    If RigaListaInserita Then
                        ' For a list created in this call, every row's QUANTITA is set to its
                        ' QUANTITACOMPLETATA. The update runs after each row, so rows inserted
                        ' later are covered on their own turn. The id appended to the SQL is an
                        ' Integer.
                        StrCommand = "UPDATE dt_maga_list_rows SET QUANTITA = QUANTITACOMPLETATA WHERE CHIAVELISTA = " & IDListaMovimentazione
                        Command = New OdbcCommand(StrCommand, DBData, DBDataTran)
                        If Command.ExecuteNonQuery() < 0 Then Throw New Exception("er_UPDATE_QUANTITA_" & IDListaMovimentazione)
                    End If

                Catch ex As Exception
                    'registra l'errore sulla riga
                    Utility.LogRecord(ex, "WebService")
                    ' Keeps any specific row code, otherwise GenericError. The row is still
                    ' returned.
                    If currRow.ErrorType = ErrorTypeRow.NoError Then currRow.ErrorType = ErrorTypeRow.GenericError
                End Try
                RowsList.Add(currRow)
            Next
            ' The returned list has its rows in input order with their keys and codes.
            PickingList.RowsList = RowsList

            'Setta lo stato della lista
            If FunzioniMagazzino.SettaStatoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, StatoListaMovimentazione.MovimentiRilevati) = False Then
                ' State and date are updated once for the whole list. A failure of either returns
                ' False.
                Throw New Exception("er_SettaStatoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Aggiorna la data dell'ultimo aggiornamento della lista
            If FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, IDListaMovimentazione, Date.Now()) = False Then
                Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & IDListaMovimentazione)
            End If

            'Chiude la connessione al database
            DBDataInternal.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' Keeps a more specific list code if one was set, otherwise GenericError. The callers
            ' then roll back.
            If PickingList.ErrorType = ErrorTypeList.NoError Then PickingList.ErrorType = ErrorTypeList.GenericError
            Return False
        Finally
            If DBDataInternal.State <> ConnectionState.Closed Then DBDataInternal.Close()
        End Try
    End Function


    ''' <summary>
    ''' Adds counted rows to the last open inventory for one warehouse, in one transaction that is
    ''' committed even when some rows fail. Each row runs in its own Try: a failure is logged, sets
    ''' ErrorCode to a specific code or er_genericerror, and processing continues. Every row is
    ''' returned with its code. Only a failure outside the rows, such as no open inventory or an
    ''' unknown warehouse, rolls back and returns an empty list.
    ''' </summary>
    Public Function SendInventory(ByVal Inventory As Inventory) As List(Of Inventory_Row) Implements IWarehousePicking.SendInventory
        Dim DBData As OdbcConnection = New OdbcConnection()
        ' Lookups of the inventory, warehouse, products and lots use this connection outside the
        ' transaction. Inserts and the quality parameters go through DBData.
        Dim DBDataInternal As OdbcConnection = New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim RetInventory As List(Of Inventory_Row) = New List(Of Inventory_Row)
        Dim Parameters As Dictionary(Of String, String)
        Dim StructInventario As Inventario
        Dim StructMagazzino As Magazzino
        Dim StructProduct As Prodotto
        Dim ParaQUBI As ParametriControlloQualita
        Dim StructTestataLottoInventario As TestataLotto
        Dim StructUbicazione As Ubicazione
        Dim HT_Prodotti As Hashtable     'Variabili introdotta per aumentare le prestazioni dell'applicazione, evitando di richiamare la procedura per il recupero del dato e ottenendo così una risposta più rapida con conseguente aumento delle prestazioni
        Dim HT_Magazzini As Hashtable
        ' Lot headers cached by trimmed lot number. Only the standard-mode lookup by internal lot
        ' number adds entries.
        Dim HT_Lotti As Hashtable
        Dim HT_ParaQUBI As Hashtable
        Dim LottoInternoKey As Integer
        Dim IdGiacenzaLotto As Integer
        Dim IsLottoFittizio As Boolean
        Dim IDLotto As String   'VARIABILE DI APPOGGIO UTILIZATA PER IL PASSAGGIO DEL TIPO DI LOTTO
        Dim LottoKey As String
        Dim IDLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenza As String
        Dim NumeroRigaInventario As Integer
        Dim StructGiacenzaLotto As GiacenzaLotto

        Try
            Parameters = Me.Utility.GetParameters("GestioneMagazzino", "", True)

            'Apre la connessione al database interno
            DBDataInternal.ConnectionString = Me.Login.DBAziendaString()
            DBDataInternal.Open()

            'Apre la connessione al database
            DBData.ConnectionString = Me.Login.DBAziendaString()
            DBData.Open()

            'Inizia la transazione
            DBDataTran = DBData.BeginTransaction()

            'Recupera l'inventario aperto
            StructInventario = FunzioniMagazzino.RecuperaUltimoInvetarioAperto(DBDataInternal)
            ' No open inventory aborts the call before any row is processed, and an empty list is
            ' returned.
            If (StructInventario.Chiave <= 0) Then Throw New Exception("er_NoInventarioAperto")

            'Prepara l'Hashtable
            HT_Prodotti = New Hashtable
            HT_Magazzini = New Hashtable
            HT_Lotti = New Hashtable
            HT_ParaQUBI = New Hashtable

            StructProduct = New Prodotto
            StructUbicazione = New Ubicazione
            StructTestataLottoInventario = New TestataLotto
            ParaQUBI = New ParametriControlloQualita

            'Richiama la procedura per le informazioni sul magazzino in input
            StructMagazzino = Me.FunzioniMagazzino.RecuperaInformazioniMazzino(DBDataInternal, Inventory.Warehouse)
            ' The warehouse must exist. Its Ubicazioni flag decides whether each row needs a site.
            If StructMagazzino.Codice & "" = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & Inventory.Warehouse)
            End If

            For Each RigaInventario As Inventory_Row In Inventory.InventoryRows 'devo fare il ciclo per tutti gli articoli passati in input
                ' Cleared first, so an empty ErrorCode in the reply means the row was stored.
                RigaInventario.ErrorCode = ""

                Try
                    'Controlla se il prodotto è stato chiesto o meno all'interno della HashTable, altrimenti lo reperisce dalle funzioni
                    If HT_Prodotti.ContainsKey((RigaInventario.ProductCode & "").Trim) Then
                        StructProduct = HT_Prodotti((RigaInventario.ProductCode & "").Trim)
                    Else
                        'Recupera le informazioni sul prodotto
                        StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBDataInternal, (RigaInventario.ProductCode & "").Trim, False, False)
                        ' When MODALITASECOM is True, an unknown code is retried as a barcode
                        ' through the BARCODE fields of an_prod_pa, as in
                        ' Pelteza_SendPickingList_OBJ. Otherwise it is er_productnotfound.
                        If (StructProduct.Codice & "").Trim = "" AndAlso Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) = True Then
                            Dim strArwhdefault As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(DBDataInternal, "an_prod_pa", True)
                            If (strArwhdefault.Count <= 0) Then
                                Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                            Else
                                Dim strProvvisorio As String = ""
                                For Each istanza As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In strArwhdefault
                                    If istanza.Campo.StartsWith("BARCODE") Then
                                        strProvvisorio = Utility.GetCodeValue(Me.Login.DBAziendaString, istanza.NomeTabella, (RigaInventario.ProductCode & "").Trim, istanza.Campo, "CODICE", True, Nothing, "")
                                        If (strProvvisorio & "").Trim <> "" Then
                                            Exit For
                                        End If
                                    End If
                                Next
                                If (strProvvisorio & "").Trim = "" Then
                                    RigaInventario.ErrorCode = "er_productnotfound"
                                    Throw New Exception("er_prodotto_nonassociato_" & RigaInventario.ProductCode)
                                End If
                                StructProduct = Me.FunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, (strProvvisorio & "").Trim, False, False)
                                If (StructProduct.Codice & "").Trim = "" Then
                                    RigaInventario.ErrorCode = "er_productnotfound"
                                    Throw New Exception("er_PrelevaProdotto_" & (strProvvisorio & "").Trim)
                                End If
                            End If
                        Else
                            If (StructProduct.Codice & "").Trim = "" Then
                                RigaInventario.ErrorCode = "er_productnotfound"
                                Throw New Exception("er_PrelevaProdotto_" & RigaInventario.ProductCode)
                            End If
                        End If
                        ' Guarded because a barcode lookup can return a product that is already
                        ' cached under its own code.
                        If Not HT_Prodotti.ContainsKey((StructProduct.Codice & "").Trim) Then
                            HT_Prodotti.Add((StructProduct.Codice & "").Trim, StructProduct)
                        End If
                    End If


                    'Controlla se il prodotto è stato chiesto o meno all'interno della HashTable, altrimenti lo reperisce dalle funzioni - ParaQUBI
                    If HT_ParaQUBI.ContainsKey((StructProduct.Codice & "").Trim) Then
                        ParaQUBI = HT_ParaQUBI((StructProduct.Codice & "").Trim)
                    Else
                        'Se non ha mai richiesto le parametrizzazioni dematerializzazione per questo prodotto invoca la funzione
                        ParaQUBI = Me.FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, DBDataTran, StructProduct.Codice)
                        'Inserisce il record all'interno dell'hashatble
                        HT_ParaQUBI.Add((StructProduct.Codice & "").Trim, ParaQUBI)
                    End If

                    ' A warehouse with locations needs a site on every row. Otherwise the row gets
                    ' er_sitenotfound.
                    If StructMagazzino.Ubicazioni = True AndAlso (RigaInventario.Site & "").Trim() = "" Then
                        RigaInventario.ErrorCode = "er_sitenotfound"
                        Throw New Exception("er_ubicazionevuota_P:" & RigaInventario.ProductCode & "_L:" & RigaInventario.LotNumber & "_S:" & RigaInventario.LabelNumber)
                    End If

                    ' Reset for each row so lot data never carries over. Rows without lot data are
                    ' inserted with these zero and empty values.
                    LottoInternoKey = 0
                    IdGiacenzaLotto = 0
                    IsLottoFittizio = False
                    IDLotto = ""
                    LottoKey = ""
                    IDLottoEsterno = ""
                    DataLotto = 0
                    DataScadenza = ""

                    ' Tracked products need a lot number, otherwise the row gets er_lotrequired.
                    If ParaQUBI.Tracciabilita = True Then
                        If (RigaInventario.LotNumber & "").Trim = "" Then
                            RigaInventario.ErrorCode = "er_lotrequired"
                            Throw New Exception("er_lottorichiesto_" & RigaInventario.ProductCode)
                        End If

                        ' A lot seen on an earlier row is reused without another lookup.
                        If HT_Lotti.ContainsKey((RigaInventario.LotNumber & "").Trim) Then
                            StructTestataLottoInventario = HT_Lotti((RigaInventario.LotNumber & "").Trim)
                        Else
                            If Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) = True Then
                                ' With MODALITASECOM, the lookup tries the internal lot number,
                                ' then an external lot of type Fittizio with that number for the
                                ' product. If neither exists, a lot of type Esistente is created
                                ' in the inventory warehouse, with today's date for both date
                                ' arguments and the counted quantity.
                                StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBDataInternal, RigaInventario.LotNumber, "")
                                If StructTestataLottoInventario.Chiave <= 0 Then
                                    StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataInternal, RigaInventario.ProductCode, TipoLotto.Fittizio, RigaInventario.LotNumber, "")
                                    If StructTestataLottoInventario.Chiave <= 0 Then
                                        Dim ChiaveTestata As Integer
                                        ChiaveTestata = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Esistente, RigaInventario.LotNumber, "",
                                                                                                       StructProduct.Codice, Inventory.Warehouse, Date.Now.ToString("yyyyMMdd"),
                                                                                                       Date.Now.ToString("yyyyMMdd"), RigaInventario.Quantity, TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, ChiaveTestata)
                                        If StructTestataLottoInventario.Chiave <= 0 Then
                                            RigaInventario.ErrorCode = "er_externallotnotfound"
                                            Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & RigaInventario.LotNumber & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                                        End If
                                    End If
                                End If
                            Else
                                ' In standard mode a real lot number must already exist as an
                                ' internal lot. The all-zero marker ("000000" with length 6) uses
                                ' the product's dummy header instead, which is created with no
                                ' warehouse when missing.
                                If RigaInventario.LotNumber <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                                    StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBDataInternal, RigaInventario.LotNumber, "")
                                    If StructTestataLottoInventario.Chiave <= 0 Then
                                        RigaInventario.ErrorCode = "er_internallotnotfound"
                                        Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & RigaInventario.LotNumber & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                                    End If
                                    HT_Lotti.Add((RigaInventario.LotNumber & "").Trim, StructTestataLottoInventario)
                                Else
                                    StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataInternal, RigaInventario.ProductCode, TipoLotto.Fittizio, RigaInventario.LotNumber, "")
                                    If StructTestataLottoInventario.Chiave <= 0 Then
                                        Dim ChiaveTestata As Integer = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Fittizio, "", "",
                                                                                                                      StructProduct.Codice, "", Date.Now.ToString("yyyyMMdd"),
                                                                                                                      0, RigaInventario.Quantity, TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, ChiaveTestata)
                                        If StructTestataLottoInventario.Chiave <= 0 Then
                                            RigaInventario.ErrorCode = "er_externallotnotfound"
                                            Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & RigaInventario.LotNumber & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The lot must belong to the row's product, otherwise the row gets
                        ' er_productcodenotinlotcode.
                        If Not StructTestataLottoInventario.CodiceProdotto.Trim = StructProduct.Codice.Trim Then
                            RigaInventario.ErrorCode = "er_productcodenotinlotcode"
                            Throw New Exception("er_lottononassociatoalprodotto_" & RigaInventario.ProductCode & "_" & StructTestataLottoInventario.LottoInterno)
                        End If

                        LottoInternoKey = StructTestataLottoInventario.Chiave

                        'PASSO ALLA PARTE RELATIVA ALLA STRUTTURA GIACENZA
                        StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLottoInventario.Chiave, Inventory.Warehouse)
                        ' The lot's stock record in the inventory warehouse is reused or created.
                        ' A failed creation marks the row er_genericerror.
                        If StructGiacenzaLotto.Chiave > 0 Then
                            IdGiacenzaLotto = StructGiacenzaLotto.Chiave
                        Else
                            IdGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLottoInventario.Chiave, StructTestataLottoInventario.TipoLotto,
                                                                                              StructTestataLottoInventario.LottoInterno, StructTestataLottoInventario.LottoEsterno, StructTestataLottoInventario.CodiceProdotto, Inventory.Warehouse)
                            If IdGiacenzaLotto <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLottoInventario.Chiave & "_M:" & Inventory.Warehouse & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                            End If
                        End If


                        If StructTestataLottoInventario.TipoLotto = TipoLotto.Fittizio Then
                            IsLottoFittizio = True
                        Else
                            IsLottoFittizio = False
                        End If
                        ' TipoLotto is passed on to the inventory row as text through IDLotto.
                        IDLotto = StructTestataLottoInventario.TipoLotto
                        LottoKey = StructTestataLottoInventario.LottoInterno
                        IDLottoEsterno = StructTestataLottoInventario.LottoEsterno
                        DataLotto = StructTestataLottoInventario.DataLotto
                    Else
                        ' Untracked products carry lot data only when MODALITASECOM is True and a
                        ' lot number was sent. The same find-or-create steps as above apply,
                        ' without the cache.
                        If Parameters.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(Parameters("MODALITASECOM")) = True AndAlso (RigaInventario.LotNumber & "").Trim <> "" Then
                            StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBDataInternal, RigaInventario.LotNumber, "")
                            If StructTestataLottoInventario.Chiave <= 0 Then
                                StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBDataInternal, RigaInventario.ProductCode, TipoLotto.Fittizio, RigaInventario.LotNumber, "")
                                If StructTestataLottoInventario.Chiave <= 0 Then
                                    Dim ChiaveTestata As Integer
                                    ChiaveTestata = FunzioniControlloQualita.InserisciTestataLotto(DBData, DBDataTran, TipoLotto.Esistente, RigaInventario.LotNumber, "",
                                                                                                   StructProduct.Codice, Inventory.Warehouse, Date.Now.ToString("yyyyMMdd"),
                                                                                                   Date.Now.ToString("yyyyMMdd"), RigaInventario.Quantity, TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                    StructTestataLottoInventario = FunzioniControlloQualita.RecuperaTestataLotto(DBData, DBDataTran, ChiaveTestata)
                                    If StructTestataLottoInventario.Chiave <= 0 Then
                                        RigaInventario.ErrorCode = "er_externallotnotfound"
                                        Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_" & RigaInventario.LotNumber & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                                    End If
                                End If
                            End If

                            LottoInternoKey = StructTestataLottoInventario.Chiave

                            'PASSO ALLA PARTE RELATIVA ALLA STRUTTURA GIACENZA
                            StructGiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, StructTestataLottoInventario.Chiave, Inventory.Warehouse)
                            If StructGiacenzaLotto.Chiave > 0 Then
                                IdGiacenzaLotto = StructGiacenzaLotto.Chiave
                            Else
                                IdGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(DBData, DBDataTran, StructTestataLottoInventario.Chiave, StructTestataLottoInventario.TipoLotto,
                                                                                                  StructTestataLottoInventario.LottoInterno, StructTestataLottoInventario.LottoEsterno, StructTestataLottoInventario.CodiceProdotto, Inventory.Warehouse)
                                If IdGiacenzaLotto <= 0 Then
                                    Throw New Exception("er_InserisciGiacenzaLotto_" & StructTestataLottoInventario.Chiave & "_M:" & Inventory.Warehouse & "_P:" & RigaInventario.ProductCode & "_S:" & RigaInventario.LabelNumber)
                                End If
                            End If


                            If StructTestataLottoInventario.TipoLotto = TipoLotto.Fittizio Then
                                IsLottoFittizio = True
                            Else
                                IsLottoFittizio = False
                            End If
                            IDLotto = StructTestataLottoInventario.TipoLotto
                            LottoKey = StructTestataLottoInventario.LottoInterno
                            IDLottoEsterno = StructTestataLottoInventario.LottoEsterno
                            DataLotto = StructTestataLottoInventario.DataLotto
                        End If

                    End If

                    ' One inventory row per input row, with the stock and header keys (0 for rows
                    ' without a lot), the label and the site.
                    NumeroRigaInventario = FunzioniMagazzino.InserisciRigaInventario(DBData, DBDataTran, StructInventario.Chiave, StructProduct.Codice, Inventory.Warehouse, RigaInventario.Quantity, False, IdGiacenzaLotto, LottoInternoKey, IsLottoFittizio, IDLotto, "", "", 0, 0, "", "", RigaInventario.LabelNumber, RigaInventario.Site)
                    If NumeroRigaInventario <= 0 Then
                        Throw New Exception("er_InserisciRigaInventario_P:" & RigaInventario.ProductCode & "_U:" & RigaInventario.Site & "_L:" & RigaInventario.LotNumber & "_S:" & RigaInventario.LabelNumber)
                    End If
                Catch ex As Exception
                    ' Keeps a specific code set before the throw, otherwise er_genericerror.
                    If (RigaInventario.ErrorCode & "").Trim = "" Then RigaInventario.ErrorCode = "er_genericerror"
                    Utility.LogRecord(ex, "WebService_" & Inventory.User)
                End Try

                RetInventory.Add(RigaInventario)
            Next
            ' Committed even when some rows failed, so the stored rows stay and failed rows only
            ' show their ErrorCode.
            DBDataTran.Commit()

            'Chiude la connessione al database
            DBData.Close()
            DBDataInternal.Close()

            Return RetInventory

        Catch ex As Exception
            Utility.LogRecord(ex, "WebService_" & Inventory.User)
            ' Reached only for failures outside the per-row Try. Everything written in this call
            ' is rolled back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ' An empty list tells the caller that no row was stored.
            RetInventory = New List(Of Inventory_Row)
            Return RetInventory
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataInternal.State <> ConnectionState.Closed Then DBDataInternal.Close()
        End Try
    End Function
#End Region
#Region "Funzioni private"
    ''' <summary>
    ''' Serializes with Newtonsoft.Json. Any failure returns an empty string instead of throwing.
    ''' </summary>
    Private Function Json_WriteFromObject(ByVal Obj As Object) As String
        Try
            Dim ret As String = Newtonsoft.Json.JsonConvert.SerializeObject(Obj)
            Return ret
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Obj must not be Nothing, because its runtime type is the target type. On success the ByRef
    ''' argument is replaced by the new object. Any parse error returns False and leaves it
    ''' unchanged.
    ''' </summary>
    Private Function Json_ReadToObject(ByVal StrJson As String, ByRef Obj As Object) As Boolean
        Try
            Obj = Newtonsoft.Json.JsonConvert.DeserializeObject(StrJson, Obj.GetType)
            Return True
        Catch ex As Exception
            Return False    ' Errore
        End Try
    End Function
    ''' <summary>
    ''' Returns the code of the first user linked to the employee code, or "WCFUser" when none is
    ''' linked. Errors are logged and return Nothing. The lookup uses DBString, not the company
    ''' connection string.
    ''' </summary>
    Private Function GetUserFromEmployeeCode(ByVal EmployeeCode As String) As String
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            Dim autistaStrut As FunzioniPegasoWeb.StrutturaUtente
            Dim RetUsernameByEmployee As String
            DBData.ConnectionString = Me.Login.DBString()
            DBData.Open()

            ' Default returned when the helper gives an empty list.
            RetUsernameByEmployee = "WCFUser"

            'Recupera la lista degli utenti collegati al dipendente
            Dim autisti As ArrayList = FunzioniPegasoWeb.RecuperaUtenteDaElementoCollegato(DBData, EmployeeCode, FunzioniPegasoWeb.TipoEleCollegato.Utente)
            If (autisti Is Nothing) Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_" & EmployeeCode)
            For Each autistaStrut In autisti
                RetUsernameByEmployee = autistaStrut.Codice
                ' Only the first linked user is taken.
                Exit For
            Next
            DBData.Close()
            Return RetUsernameByEmployee
        Catch ex As Exception
            Me.Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overload for an already parsed header. It passes the scheme and parameter on, and a Nothing
    ''' header throws inside the Try and returns False.
    ''' </summary>
    Private Function CheckAuthentication(ByVal userpwd As AuthenticationHeaderValue) As Boolean
        Try
            Return CheckAuthentication(userpwd.Scheme, userpwd.Parameter)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Splits the raw header on spaces, so "Basic dTpw" gives scheme "Basic" and parameter "dTpw".
    ''' Text without a space leaves both empty, which the scheme check rejects. Only the first two
    ''' parts are used.
    ''' </summary>
    Private Function CheckAuthentication(ByVal userpwd As String) As Boolean
        Try
            Dim strscheme As String = ""
            Dim strparameter As String = ""

            If (userpwd & "").Trim <> "" Then
                If userpwd.IndexOf(" ") <> -1 Then
                    strscheme = (userpwd.Split(" "c)(0) & "").Trim
                    strparameter = (userpwd.Split(" "c)(1) & "").Trim
                End If
            End If

            Return CheckAuthentication(strscheme, strparameter)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts only the case-sensitive scheme "Basic" and a parameter that, after trimming, equals
    ''' Base64 of the UTF-8 text Username:SharedSecret. For example, Username "u" and secret "p"
    ''' give "u:p", bytes 75 3A 70, Base64 "dTpw". Any mismatch or error is logged and returns
    ''' False.
    ''' </summary>
    Private Function CheckAuthentication(ByVal scheme As String, ByVal userpwd As String) As Boolean
        Try
            Dim sharedSecretBytes As Byte()
            Dim sharedSecretBase64 As String

            ' The scheme is trimmed but compared case-sensitively, so "basic" fails.
            If (scheme & "").Trim <> "Basic" Then Throw New Exception("er_Scheme_" & scheme)

            ' Convert the shared secret to base64
            sharedSecretBytes = Encoding.UTF8.GetBytes(Me.Username & ":" & Me.SharedSecret)
            sharedSecretBase64 = Convert.ToBase64String(sharedSecretBytes)

            ' Compare the expected credentials with those passed in.
            If (userpwd & "").Trim <> (sharedSecretBase64 & "").Trim Then Throw New Exception("er_Parameter")

            ' Success! Credentials match.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")

            ' Credentials don't match or other error.
            Return False
        End Try
    End Function
#End Region
End Class
