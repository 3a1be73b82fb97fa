' Sets up Microsoft Graph and MSAL access from registry settings and an encrypted JSON
' configuration, then reads SharePoint drive trees through delta queries and keeps them in memory
' caches. Init must succeed first: it clears every cache, loads and decrypts the configuration,
' builds the confidential client and the app-only Graph client, and only then sets Initialized.
' Sign-in runs GetAuthorizationRequestUrl, then AcquireTokenByAuthorizationCode, and the resulting
' token helper feeds GetGraphClientForUser. GetItems reads with the user's client and
' GetFolderStructure reads with the app client. Both merge delta pages into a DocumentHelper tree
' and store it in DocumentCache, with user-specific or "SYSTEM" keys, so later calls fetch only
' changes. ValidateIdToken checks ID tokens against the tenant's signing keys, which it fetches
' again on every call.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Microsoft.Extensions.Caching.Memory
Imports Microsoft.Graph
Imports Microsoft.Graph.Models
Imports Microsoft.Identity.Client
Imports System.Web
Imports System.Security.Claims
Imports System.Data.Odbc
Imports Microsoft.Kiota.Abstractions.Authentication
Imports Microsoft.Kiota.Abstractions
Imports Microsoft.Kiota.Authentication.Azure
Imports Microsoft.IdentityModel.Tokens
Imports PWKernel
Imports TelnoVan.Extensions

Public Module Utils

#Region "App Logic"

    ''' <summary>
    ''' Names of custom list columns. GetItems reads them from each SharePoint list item's
    ''' Fields.AdditionalData to fill a file's document date, document type and number.
    ''' </summary>
    Friend Const SPFieldName_DataDoc As String = "pegasoDataDoc"
    Friend Const SPFieldName_TipoDoc As String = "pegasoTipoDoc"
    Friend Const SPFieldName_NumDoc As String = "pegasoNumDoc"
    ''' <summary>
    ''' Custom format with seven fractional-second digits and the K specifier, which writes the
    ''' offset such as "+02:00" for local or offset values, "Z" for UTC, and nothing for Unspecified
    ''' kinds.
    ''' </summary>
    Friend Const DateTimeFormat As String = "yyyy-MM-ddTHH:mm:ss.fffffffK"

    ''' <summary>
    ''' Built by Init from either the client secret or the certificate. Init resets it to Nothing
    ''' before any check, so the sign-in methods that use it need a completed Init.
    ''' </summary>
    Private _AppAuth As IConfidentialClientApplication
    Public ReadOnly Property AppAuth As IConfidentialClientApplication
        Get
            Return _AppAuth
        End Get
    End Property

    ''' <summary>
    ''' App-only Graph client used by GetFolderStructure. Init does not reset this field at its
    ''' start, so after an early exit it still holds the client from an earlier successful Init.
    ''' </summary>
    Private _AppClient As GraphServiceClient
    Public ReadOnly Property AppClient As GraphServiceClient
        Get
            Return _AppClient
        End Get
    End Property

    ''' <summary>
    ''' Becomes True only as the last step of Init. Any early exit or exception in Init leaves it
    ''' False.
    ''' </summary>
    Private _Initialized As Boolean
    Public ReadOnly Property Initialized As Boolean
        Get
            Return _Initialized
        End Get
    End Property

    ''' <summary>
    ''' The returned delegate closes over the given helper and token. When invoked, it reads /me
    ''' with the user's delegated token and maps the mail address to a user code, using the
    ''' connection and transaction the caller passes in. Because it blocks on .Result, Graph
    ''' failures reach the caller as AggregateException.
    ''' </summary>
    Public Function CostruisciCallBackRecuperoUtente(FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb, TokenMS As TelnoVan.IMSTokenHelper) As PWKernel.FunzioniPegasoWeb.RecuperoUtenteDaMSDelegate

        Return Function(_Login As TelnoVan.TelnoVan.StrutturaLogin, _Utility As TelnoVan.TelnoVan, _DBSys As OdbcConnection, _DBSysTran As OdbcTransaction) As String

                   Dim graphClient = GetGraphClientForUser(TokenMS)
                   Dim User = graphClient.Me.GetAsync().Result

                   ' A user without a mail address yields "", and no database lookup is made for
                   ' it.
                   If User.Mail.IsEmpty() Then Return ""

                   Dim PegasoUser As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtenteDaMail(_DBSys, _DBSysTran, User.Mail)

                   Return PegasoUser.Codice

               End Function

    End Function

    ''' <summary>
    ''' Finds the installation ID for a company code and hands it to Init. The configuration folder
    ''' comes from the registry. The XPath picks the Azienda node whose Codice child equals the
    ''' argument and takes its IdInstall text. If no node matches, the method returns without
    ''' calling Init, so the previous configuration stays active.
    ''' </summary>
    Public Sub InitRegistro(Azienda As String)
        Dim chiaveMaster = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WELDAREL\PWService")
        ' The & operator turns the registry value into text, so a value "C:\Cfg" gives
        ' "C:\Cfg\Configurazione.xml".
        Dim PathConfigurazioni As String = chiaveMaster.GetValue("CONFIGURAZIONE") & "\Configurazione.xml"
        Dim X As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        X.Load(PathConfigurazioni)
        Dim NodoAzienda As System.Xml.XmlNode = X.SelectSingleNode(String.Format("//Azienda[Codice='{0}']/IdInstall", Azienda))
        If NodoAzienda Is Nothing Then Exit Sub
        Dim IDInstallazione As String = NodoAzienda.InnerText
        Init(IDInstallazione)
    End Sub

    Public Sub Init(IDInstallazione As String)

        Dim ConfigurationFilePath As String
        Dim ConfigurationPassword As String
        Dim ConfigurationBytes As String

        ' State is reset before any validation. An empty ID or a missing registry key therefore
        ' leaves the module uninitialized rather than running on the previous configuration.
        _AppAuth = Nothing
        _Initialized = False

        FunzioniMicrosoft.MSHelper = Nothing
        _UserHttpClient = Nothing

        ' Cached sites, drives and document trees were fetched under the previous configuration,
        ' so all of them are dropped.
        DocumentCache.Clear()
        SiteCache.Clear()
        SiteDrivesCache.Clear()
        DrivesRootItemsCache.Clear()

        If IDInstallazione.IsEmpty() Then Exit Sub

        Dim chiaveSSO = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WELDAREL\" + IDInstallazione + "\SSO")
        ' A missing SSO key is a silent no-op. Missing values under an existing key throw instead.
        If chiaveSSO Is Nothing Then Exit Sub

        ConfigurationFilePath = CType(chiaveSSO.GetValue("percorso_config"), String)
        ConfigurationPassword = CType(chiaveSSO.GetValue("psw"), String)
        If ConfigurationFilePath.IsEmpty() OrElse ConfigurationPassword.IsEmpty() Then
            Throw New Exception("Valori 'percorso_config' o 'psw' per chiave SOFTWARE\WELDAREL\" + IDInstallazione + "\SSO non impostati")
        End If

        Dim ConfigurationFile As System.IO.FileInfo = New System.IO.FileInfo(ConfigurationFilePath)
        If ConfigurationFile.Exists = False Then
            Throw New Exception("File di configurazione per SSO '" + ConfigurationFilePath + "' non esiste!")
        End If
        ' Despite its name, the variable holds the file's JSON text, not bytes.
        ConfigurationBytes = System.IO.File.ReadAllText(ConfigurationFile.FullName)

        ' IncludeFields lets System.Text.Json fill public fields of the configuration type as well
        ' as its properties.
        Dim SerializationOptions As System.Text.Json.JsonSerializerOptions = New Text.Json.JsonSerializerOptions() With {.IncludeFields = True}
        MS_Entra_Conf = System.Text.Json.JsonSerializer.Deserialize(Of MicrosoftEntraConfiguration)(ConfigurationBytes, SerializationOptions)
        ' Decryption must happen before the client ID, tenant, secret and certificate name are
        ' read below, because those values are used as stored after this call.
        MS_Entra_Conf.DecryptAll(ConfigurationPassword)
        ' An empty dictionary replaces a missing one, so later lookups into the document
        ' configuration need no null check.
        If MS_Entra_Conf.FullDocumentConfiguration Is Nothing Then
            MS_Entra_Conf.FullDocumentConfiguration = New Dictionary(Of String, Collections.Generic.Dictionary(Of String, FunzioniMicrosoft.DocumentConfiguration))
        End If

        ' Default Graph handlers plus a logging handler tagged "System". This pipeline serves only
        ' the app-only client. User clients get their own pipeline, tagged "User".
        Dim Handlers = GraphClientFactory.CreateDefaultHandlers()
        Handlers.Add(New LoggingHandler(MS_Entra_Conf.Logger.WithClientType("System")))
        Dim HttpClient = GraphClientFactory.Create(Handlers, "v1.0", "Global", Nothing, Nothing, True)
        Dim AzureCredential As Azure.Core.TokenCredential = Nothing

        ' With a client secret, both MSAL and the Azure credential use that secret. Otherwise both
        ' use the certificate found in the machine store by subject name, so one identity backs
        ' the sign-in flow and the app-only calls.
        If MS_Entra_Conf.ClientSecret.IsNotEmpty() Then

            _AppAuth = ConfidentialClientApplicationBuilder.Create(MS_Entra_Conf.ClientID) _
                    .WithAuthority(New Uri("https://login.microsoftonline.com/" + MS_Entra_Conf.TenantId + "/"), True) _
                    .WithRedirectUri(MS_Entra_Conf.RedirectUri) _
                    .WithClientSecret(MS_Entra_Conf.ClientSecret) _
                    .Build()

            AzureCredential = New Azure.Identity.ClientSecretCredential(tenantId:=MS_Entra_Conf.TenantId, clientId:=MS_Entra_Conf.ClientID, clientSecret:=MS_Entra_Conf.ClientSecret)

        Else

            Dim ClientCertificate = New X509Certificate2(GetCertificateFromStore(MS_Entra_Conf.CertificateCN))

            _AppAuth = ConfidentialClientApplicationBuilder.Create(MS_Entra_Conf.ClientID) _
                .WithAuthority(New Uri("https://login.microsoftonline.com/" + MS_Entra_Conf.TenantId + "/"), True) _
                .WithRedirectUri(MS_Entra_Conf.RedirectUri) _
                .WithCertificate(ClientCertificate) _
                .Build()

            AzureCredential = New Azure.Identity.ClientCertificateCredential(tenantId:=MS_Entra_Conf.TenantId, clientId:=MS_Entra_Conf.ClientID, clientCertificate:=ClientCertificate)
        End If

        ' The ".default" scope asks for the permissions already granted to the app registration,
        ' because app-only tokens cannot request individual scopes.
        Dim AuthenticationProvider As New AzureIdentityAuthenticationProvider(AzureCredential, Nothing, Nothing, True, {"https://graph.microsoft.com/.default"})
        _AppClient = New GraphServiceClient(HttpClient, AuthenticationProvider, Nothing)

        ' The helper and the Initialized flag are set last, so they become visible only after both
        ' clients exist.
        FunzioniMicrosoft.MSHelper = New MSHelper()
        _Initialized = True

    End Sub

    ''' <summary>
    ''' Builds the sign-in URL with PKCE. MSAL generates the verifier and returns it through the
    ''' ByRef codeVerifier. The caller must keep it and later pass it to
    ''' AcquireTokenByAuthorizationCode. StateKey is URL-encoded into an extra state parameter, so
    ''' "a b" is sent as "a+b". ShowPrompt chooses between the account picker and no prompt at all,
    ''' which fails rather than shows UI when there is no session.
    ''' </summary>
    Public Function GetAuthorizationRequestUrl(Scopes As IEnumerable(Of String), ByRef codeVerifier As String, StateKey As String, LoginHint As String, ShowPrompt As Boolean) As Uri

        Dim AuthURLBld = AppAuth.GetAuthorizationRequestUrl(Scopes) _
                                .WithPkce(codeVerifier) _
                                .WithExtraQueryParameters("state=" + HttpUtility.UrlEncode(StateKey))

        If ShowPrompt Then AuthURLBld = AuthURLBld.WithPrompt(Microsoft.Identity.Client.Prompt.SelectAccount) Else AuthURLBld = AuthURLBld.WithPrompt(Microsoft.Identity.Client.Prompt.NoPrompt)

        If LoginHint.IsNotEmpty() Then AuthURLBld = AuthURLBld.WithLoginHint(LoginHint)

        Return AuthURLBld.ExecuteAsync().Result

    End Function

    ''' <summary>
    ''' Redeems the authorization code. StateValue is passed as the PKCE code verifier, so it must
    ''' be the verifier returned by GetAuthorizationRequestUrl for the same sign-in. The blocking
    ''' .Result wraps MSAL failures in AggregateException.
    ''' </summary>
    Public Function AcquireTokenByAuthorizationCode(Scopes As IEnumerable(Of String), AuthCode As String, StateValue As String) As TelnoVan.IMSTokenHelper

        ' Exchange authorization code for an access token
        Dim AuthResultBuilder = AppAuth.AcquireTokenByAuthorizationCode(Scopes, AuthCode)
        Dim AuthResult = AuthResultBuilder _
                         .WithPkceCodeVerifier(StateValue) _
                         .ExecuteAsync() _
                         .Result

        Return New MSTokenHelper(AuthResult)

    End Function

    ''' <summary>
    ''' Snapshot stored in DocumentCache: the root list of a tree, the delta links to resume from,
    ''' and the drive, folder, site and list identifiers. The delta links are the final links of the
    ''' previous sync, so the next sync fetches only changes.
    ''' </summary>
    Private Class DocumentCacheItem
        Public Sub New(driveDeltaLink As String,
                       listDeltaLink As String,
                       value As List(Of FunzioniMicrosoft.DriveItem),
                       DriveID As String,
                       FolderPath As String,
                       SiteID As String,
                       ListID As String,
                       FolderSharepointID As String
                       )

            Me.DriveDeltaLink = driveDeltaLink
            Me.ListDeltaLink = listDeltaLink
            Me.Value = value
            Me.DriveID = DriveID
            Me.FolderPath = FolderPath
            Me.SiteID = SiteID
            Me.ListID = ListID
            Me.FolderSharepointID = FolderSharepointID
        End Sub

        Public DriveDeltaLink As String
        Public ListDeltaLink As String
        Public DriveID As String
        Public FolderPath As String
        Public SiteID As String
        Public ListID As String
        Public FolderSharepointID As String
        Public Value As List(Of FunzioniMicrosoft.DriveItem)
    End Class

    ''' <summary>
    ''' Tree of DriveItem roots in Value, plus two indexes: Dict by drive item ID and SharePointDict
    ''' by SharePoint list-item unique ID. Add, Remove and Update keep all three in step. The
    ''' constructor copies only the root list, so the nodes and their Figli lists are the same
    ''' objects as in the list passed in, and changes to folders also show up there.
    ''' </summary>
    Private Class DocumentHelper
        Public Sub New(original As List(Of FunzioniMicrosoft.DriveItem))

            If original IsNot Nothing Then

                Value = New List(Of FunzioniMicrosoft.DriveItem)(original)
                For Each Item As FunzioniMicrosoft.DriveItem In original
                    CtorExploreAdd(Item)
                Next

            Else
                Value = New List(Of FunzioniMicrosoft.DriveItem)
            End If

        End Sub

        ''' <summary>
        ''' Indexes every node of the subtree recursively. A repeated ID overwrites the earlier
        ''' entry, so the last one visited wins.
        ''' </summary>
        Private Sub CtorExploreAdd(Item As FunzioniMicrosoft.DriveItem)
            Me.Dict(Item.ID) = Item
            If Item.SharepointID.IsNotEmpty() Then Me.SharePointDict(Item.SharepointID) = Item
            If Item.IsFolder Then
                Dim ItemInternalFolder = CType(Item, FunzioniMicrosoft.DriveItemFolder)
                For Each ItemInternalFolderChild In ItemInternalFolder.Figli
                    CtorExploreAdd(ItemInternalFolderChild)
                Next
            End If
        End Sub

        Public Value As List(Of FunzioniMicrosoft.DriveItem)
        ''' <summary>
        ''' Returns Nothing for an unknown ID. The result is typed Object, so callers cast it.
        ''' </summary>
        Default Public ReadOnly Property Item(ID As String) As Object
            Get
                Dim ToRet As FunzioniMicrosoft.DriveItem = Nothing
                Dict.TryGetValue(ID, ToRet)
                Return ToRet
            End Get
        End Property

        Public Dict As New Dictionary(Of String, FunzioniMicrosoft.DriveItem)
        Public SharePointDict As New Dictionary(Of String, FunzioniMicrosoft.DriveItem)

        Public ReadOnly Property SharepointItem(ID As String) As Object
            Get
                Dim ToRet As FunzioniMicrosoft.DriveItem = Nothing
                SharePointDict.TryGetValue(ID, ToRet)
                Return ToRet
            End Get
        End Property

        Public Sub Add(Item As FunzioniMicrosoft.DriveItem)
            If Dict.ContainsKey(Item.ID) Then Throw New InvalidOperationException($"Un elemento con ID '{Item.ID}' è gia presente nell'albero, utilizzare il metodo update")
            _InternalAdd(Item)
        End Sub

        ''' <summary>
        ''' The parent is looked up by IDPadre. When the parent is not indexed, for example a folder
        ''' whose parent lies outside the synced scope or an item with IDPadre "", the item becomes
        ''' a root in Value. A child that arrives before its parent is therefore placed at root
        ''' level.
        ''' </summary>
        Private Sub _InternalAdd(Item As FunzioniMicrosoft.DriveItem)

            Dim Parent As FunzioniMicrosoft.DriveItem = Nothing

            If Dict.TryGetValue(Item.IDPadre, Parent) = False Then

                'Start da zero
                Value.Add(Item)

            Else

                If Parent.IsFolder = False Then
                    Throw New InvalidOperationException($"Elemento con ID '{Parent.ID}' non è una cartella ({Parent.GetType.FullName})")
                End If

                Dim ParentFolder = CType(Parent, FunzioniMicrosoft.DriveItemFolder)
                ParentFolder.Figli.Add(Item)

            End If

            Dict(Item.ID) = Item
            If Item.SharepointID.IsNotEmpty() Then SharePointDict(Item.SharepointID) = Item

        End Sub

        ''' <summary>
        ''' Detaches the item from its parent's Figli, or from the roots, and drops it from both
        ''' indexes.
        ''' </summary>
        Public Sub Remove(Item As FunzioniMicrosoft.DriveItem)

            Dim Parent As FunzioniMicrosoft.DriveItem = Nothing

            If Dict.TryGetValue(Item.IDPadre, Parent) = False Then

                'Root Folder
                Value.Remove(Item)

            Else

                If Parent.IsFolder = False Then
                    Throw New InvalidOperationException($"Elemento con ID '{Parent.ID}' non è una cartella ({Parent.GetType.FullName})")
                End If

                ' Find the item and its index
                Dim IndexInParent As Integer
                With CType(Parent, FunzioniMicrosoft.DriveItemFolder)
                    ' Matching is by ID rather than by reference, because the caller may pass a
                    ' different instance with the same ID.
                    IndexInParent = .Figli.FindIndex(Function(I) I.ID = Item.ID)
                    If IndexInParent >= 0 Then .Figli.RemoveAt(IndexInParent)
                End With

            End If

            Dict.Remove(Item.ID)
            If Item.SharepointID.IsNotEmpty() Then SharePointDict.Remove(Item.SharepointID)
        End Sub

        ''' <summary>
        ''' Unknown IDs are ignored, so delta deletions for items that were never indexed do
        ''' nothing.
        ''' </summary>
        Public Sub Remove(ItemID As String)
            Dim Item As FunzioniMicrosoft.DriveItem = Nothing
            If Dict.TryGetValue(ItemID, Item) Then Remove(Item)
        End Sub

        ''' <summary>
        ''' Insert-or-replace keyed by ID. A new ID is added. When the type changes between file and
        ''' folder, the node is removed and re-added, losing its position. For the same type, the
        ''' new instance takes the old one's place and the indexes are repointed to it.
        ''' </summary>
        Public Sub Update(Item As FunzioniMicrosoft.DriveItem)

            ' Check if the item exists
            Dim PreviousItem As FunzioniMicrosoft.DriveItem = Nothing
            If Dict.TryGetValue(Item.ID, PreviousItem) = False Then

                _InternalAdd(Item)

            Else

                ' Replace the item with the new one in its parent's children
                If PreviousItem.GetType() <> Item.GetType() Then

                    'Se cambia Nodo deve essere rimossa nuovamente e poi inserita
                    Remove(PreviousItem)
                    _InternalAdd(Item)

                Else

                    ' A value of -1 means no position was found. The new item is then appended to
                    ' its new parent.
                    Dim PreviousItemIndex As Integer = -1

                    'Rimuove prima il vecchio elemento
                    Dim PreviousItemParent As FunzioniMicrosoft.DriveItem = Nothing
                    If Dict.TryGetValue(PreviousItem.IDPadre, PreviousItemParent) = False Then

                        'Root Folder
                        PreviousItemIndex = Value.FindIndex(Function(I) I.ID = Item.ID)
                        If PreviousItemIndex >= 0 Then Value.RemoveAt(PreviousItemIndex)

                    Else

                        If PreviousItemParent.IsFolder = False Then
                            Throw New InvalidOperationException($"Elemento con ID '{PreviousItemParent.ID}' non è una cartella ({PreviousItemParent.GetType.FullName})")
                        End If

                        With CType(PreviousItemParent, FunzioniMicrosoft.DriveItemFolder)

                            PreviousItemIndex = .Figli.FindIndex(Function(I) I.ID = Item.ID)
                            If PreviousItemIndex >= 0 Then .Figli.RemoveAt(PreviousItemIndex)

                        End With

                    End If

                    'Inserisce il nuovo elemento partendo dal parent
                    Dim NewItemParent As FunzioniMicrosoft.DriveItem = Nothing
                    If Dict.TryGetValue(Item.IDPadre, NewItemParent) = False Then

                        'Start da zero
                        Value.Add(Item)

                    Else

                        If NewItemParent.IsFolder = False Then
                            Throw New InvalidOperationException($"Elemento con ID '{NewItemParent.ID}' non è una cartella ({NewItemParent.GetType.FullName})")
                        End If
                        With CType(NewItemParent, FunzioniMicrosoft.DriveItemFolder)
                            ' The index is reused only when it fits the new parent. It may equal
                            ' Count, which appends. For example, an item at index 2 that moves to
                            ' a parent with one child gets 2 > 1, so it is appended.
                            If PreviousItemIndex >= 0 AndAlso PreviousItemIndex <= .Figli.Count Then
                                .Figli.Insert(PreviousItemIndex, Item)
                            Else
                                .Figli.Add(Item)
                            End If

                        End With

                    End If

                    'Nel caso la cartella avesse dei figli
                    If PreviousItem.IsFolder Then
                        Dim PreviousItemFolder = CType(PreviousItem, FunzioniMicrosoft.DriveItemFolder)
                        Dim ItemFolder = CType(Item, FunzioniMicrosoft.DriveItemFolder)
                        ItemFolder.Figli = New List(Of FunzioniMicrosoft.DriveItem)(PreviousItemFolder.Figli)
                    End If

                    ' Both indexes now point at the new instance, so later lookups return the
                    ' updated object rather than the detached one.
                    Dict(Item.ID) = Item
                    If Item.SharepointID.IsNotEmpty() Then SharePointDict(Item.SharepointID) = Item

                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Keys are "&lt;user object ID&gt;;&lt;folder path&gt;" for GetItems and "SYSTEM;&lt;item
    ''' ID&gt;" for GetFolderStructure. Entries expire four hours after they are last written.
    ''' </summary>
    Private ReadOnly DocumentCache As New MemoryCache(New MemoryCacheOptions())

    ''' <summary>
    ''' These caches are cleared by Init. In this module only DrivesRootItemsCache is used, mapping
    ''' "&lt;drive ID&gt;/ROOT" to the root item ID with no expiration.
    ''' </summary>
    Friend ReadOnly SiteCache As New MemoryCache(New MemoryCacheOptions())
    Friend ReadOnly SiteDrivesCache As New MemoryCache(New MemoryCacheOptions())
    Friend ReadOnly DrivesRootItemsCache As New MemoryCache(New MemoryCacheOptions())

    ''' <summary>
    ''' Both levels are thread-safe: the dictionary itself and each per-key collection.
    ''' </summary>
    Friend ReadOnly UploadingFiles As New ConcurrentDictionary(Of String, SynchronizedCollection(Of FunzioniMicrosoft.DriveItemFileUpload))

    ''' <summary>
    ''' Init replaces this instance with the deserialized and decrypted configuration.
    ''' </summary>
    Public MS_Entra_Conf As MicrosoftEntraConfiguration = New MicrosoftEntraConfiguration()

    ''' <summary>
    ''' Held for the whole body of GetItems, including the Graph round-trips, so syncs for all users
    ''' and folders run one at a time.
    ''' </summary>
    Private UpdateLock As New Object()

    ''' <summary>
    ''' Serializes GetFolderStructure calls, which share the cached folder trees.
    ''' </summary>
    Private FolderStructureLock As New Object()

    ''' <summary>
    ''' HTTP pipeline shared by the user Graph clients. Rebuilt after Init.
    ''' </summary>
    Private _UserHttpClient As System.Net.Http.HttpClient
    Private ReadOnly UserHttpClientLock As New Object()

    ''' <summary>
    ''' Returns the root list of the user's tree under FolderPath, synced through two delta feeds:
    ''' the drive delta for files and folders, and the SharePoint list delta for column values. Each
    ''' page of both feeds goes in one JSON batch request. On a cache miss, the initial delta URLs
    ''' are built from the folder item. On a hit, the sync resumes from the stored links, or returns
    ''' at once when DoNotUpdate is set.
    ''' </summary>
    Public Function GetItems(DriveId As String, FolderPath As String, Optional DoNotUpdate As Boolean = False) As List(Of FunzioniMicrosoft.DriveItem)

        Dim CacheKey As String = Nothing

        Try

            ' The user client is built outside the lock. Only the cache work and the delta paging
            ' are serialized.
            Dim graphClient = GetGraphClientForUser(FunzioniMicrosoft.CurrentLoginMSToken)
            SyncLock UpdateLock

                Dim cacheEntry As DocumentCacheItem
                Dim FolderSharepointID As String
                Dim list As List(Of FunzioniMicrosoft.DriveItem)

                ' DriveId is not part of the key, so one user's folder path maps to one entry
                ' whatever drive it was read from.
                CacheKey = FunzioniMicrosoft.CurrentLoginMSToken.ObjectID + ";" + FolderPath
                cacheEntry = DocumentCache.Get(Of DocumentCacheItem)(CacheKey)

                Dim DriveDeltaLink As String
                Dim ListDeltaLink As String
                Dim SiteID As String
                Dim ListID As String

                If cacheEntry IsNot Nothing Then

                    Debug.WriteLine($"Document cache HIT! Key [{CacheKey}]")

                    DriveDeltaLink = cacheEntry.DriveDeltaLink
                    ListDeltaLink = cacheEntry.ListDeltaLink
                    FolderSharepointID = cacheEntry.FolderSharepointID
                    SiteID = cacheEntry.SiteID
                    ListID = cacheEntry.ListID
                    list = cacheEntry.Value
                    If DoNotUpdate Then Return list

                Else

                    Debug.WriteLine($"Document cache miss! Key [{CacheKey}]")

                    list = New List(Of FunzioniMicrosoft.DriveItem)
                    ' Cache miss. The folder is resolved to get its ID and SharePoint IDs. The
                    ' ToGetRequestInformation calls below only build URLs and send nothing, so the
                    ' first real request happens in the batch loop.
                    Dim oDriveFolder As CustomDriveItemItemRequestBuilder = graphClient.Drives(DriveId).Root.ItemWithPath(FolderPath)
                    Dim oGetResultTask = oDriveFolder.GetAsync(Sub(reqConfig) reqConfig.QueryParameters.Select = {"id", "sharepointIds"})
                    Dim FolderDriveItem = oGetResultTask.Result
                    FolderSharepointID = FolderDriveItem.SharepointIds?.ListItemUniqueId
                    SiteID = FolderDriveItem.SharepointIds?.SiteId
                    ListID = FolderDriveItem.SharepointIds?.ListId

                    Dim oGetRequestInfo As Microsoft.Kiota.Abstractions.RequestInformation = graphClient.Drives(DriveId).Items(FolderDriveItem.Id).Delta.ToGetRequestInformation(Sub(req)
                                                                                                                                                                                       req.QueryParameters.Select = {"sharepointids", "name", "createddatetime", "weburl", "id", "file",
                                                                                                                                                                                                                     "folder", "createdby", "content.downloadurl", "ParentReference", "deleted"}
                                                                                                                                                                                   End Sub)

                    DriveDeltaLink = oGetRequestInfo.URI.ToString()

                    ' Without SharePoint IDs there is no list to follow. ListDeltaLink is set to
                    ' "" so the loop pages only the drive feed.
                    If FolderDriveItem.SharepointIds IsNot Nothing Then

                        Dim oSPGetRequestInfo As Microsoft.Kiota.Abstractions.RequestInformation = graphClient.Sites(FolderDriveItem.SharepointIds?.SiteId) _
                                                                                                               .Lists(FolderDriveItem.SharepointIds?.ListId) _
                                                                                                               .Items _
                                                                                                               .Delta _
                                                                                                               .ToGetRequestInformation(Sub(req)
                                                                                                                                            req.QueryParameters.Select = {"id,sharepointIds"}
                                                                                                                                            req.QueryParameters.Expand = {"fields"}
                                                                                                                                        End Sub)
                        ListDeltaLink = oSPGetRequestInfo.URI.ToString()

                    Else
                        ListDeltaLink = ""
                    End If

                End If

                Dim NewDriveDeltaLink As String = Nothing
                Dim NewListDeltaLink As String = Nothing

                Dim TotalDriveItem As New List(Of Microsoft.Graph.Models.DriveItem)
                Dim TotalListItem As New List(Of Microsoft.Graph.Models.ListItem)
                ' Built over the cached list when there was a hit. Changes are applied to the same
                ' node objects the cache entry still holds.
                Dim Helper = New DocumentHelper(list)
                Dim ItemsFromSharepoint As New List(Of Microsoft.Graph.Models.ListItem)

                ' Runs until both feeds stop returning next links. A feed whose link is empty is
                ' left out of that iteration's batch.
                While StringExtensions.IsNotEmpty(DriveDeltaLink) OrElse StringExtensions.IsNotEmpty(ListDeltaLink)

                    Dim Batch As New BatchRequestContentCollection(graphClient, 20)

                    Dim DriveDeltaGetStepID As String = Nothing
                    Dim ListDeltaGetStepID As String = Nothing
                    If DriveDeltaLink.IsNotEmpty Then
                        Dim oDeltaGetStepData As RequestInformation = graphClient.Drives(DriveId).Root.ItemWithPath(FolderPath).Delta.WithUrl(DriveDeltaLink).ToGetRequestInformation(Sub(oQueryOtions) oQueryOtions.QueryParameters.Select = {"sharepointids", "name", "createddatetime", "weburl", "id", "file",
                                                                                                                                                                                                                                   "folder", "createdby", "content.downloadurl", "ParentReference", "deleted"})
                        DriveDeltaGetStepID = Batch.AddBatchRequestStepAsync(oDeltaGetStepData, "Items").Result
                    End If

                    If ListDeltaLink.IsNotEmpty Then
                        Dim oDeltaGetStepData As RequestInformation = graphClient.Sites(SiteID).Lists(ListID).Items.Delta.WithUrl(ListDeltaLink).ToGetRequestInformation(Sub(oQueryOtions)
                                                                                                                                                                              oQueryOtions.QueryParameters.Select = {"id,sharepointIds,fields"}
                                                                                                                                                                              oQueryOtions.QueryParameters.Expand = {"fields"}
                                                                                                                                                                          End Sub)
                        ListDeltaGetStepID = Batch.AddBatchRequestStepAsync(oDeltaGetStepData, "List").Result
                    End If

                    Dim BatchResult As BatchResponseContentCollection = graphClient.Batch.PostAsync(Batch).Result
                    If StringExtensions.IsNotEmpty(DriveDeltaGetStepID) Then
                        Dim DriveDeltaResponse As Drives.Item.Items.Item.Delta.DeltaGetResponse = BatchResult.GetResponseByIdAsync(Of Drives.Item.Items.Item.Delta.DeltaGetResponse)(DriveDeltaGetStepID).Result
                        ' Each page sets a next link while more pages remain. The last page sets a
                        ' delta link instead. With three pages, pages 1 and 2 keep the loop going,
                        ' and page 3 ends that feed and supplies the link saved for the next call.
                        DriveDeltaLink = DriveDeltaResponse.OdataNextLink
                        If StringExtensions.IsNotEmpty(DriveDeltaResponse.OdataDeltaLink) Then NewDriveDeltaLink = DriveDeltaResponse.OdataDeltaLink
                        For Each oDelta As Microsoft.Graph.Models.DriveItem In DriveDeltaResponse.Value
                            ' Deleted items carry the deleted facet and are removed by ID. Entries
                            ' with neither a folder nor a file facet are skipped.
                            If oDelta.Deleted IsNot Nothing Then
                                Helper.Remove(oDelta.Id)
                            Else

                                If oDelta.Folder IsNot Nothing Then

                                    ' CreatedDateTime falls back to Date.MinValue. The creator
                                    ' falls back from the user name to the application name, and a
                                    ' missing parent ID becomes "", which places the item at root
                                    ' level.
                                    Dim DFolder As New FunzioniMicrosoft.DriveItemFolder With {
                                        .Nome = oDelta.Name,
                                        .DataInserimento = If(oDelta.CreatedDateTime Is Nothing, Date.MinValue, oDelta.CreatedDateTime.Value.DateTime),
                                        .Url = oDelta.WebUrl,
                                        .ID = oDelta.Id,
                                        .SharepointID = oDelta.SharepointIds?.ListItemUniqueId,
                                        .UtenteCreazione = If(oDelta.CreatedBy?.User?.DisplayName, oDelta.CreatedBy?.Application?.DisplayName),
                                        .Figli = New List(Of FunzioniMicrosoft.DriveItem),
                                        .IDPadre = If(oDelta.ParentReference.Id, "")
                                    }

                                    Dim DIBase As FunzioniMicrosoft.DriveItem = DFolder
                                    Helper.Update(DIBase)

                                ElseIf oDelta.File IsNot Nothing Then

                                    Dim DFile As New FunzioniMicrosoft.DriveItemFile With {
                                        .Nome = oDelta.Name,
                                        .DataInserimento = If(oDelta.CreatedDateTime Is Nothing, Date.MinValue, oDelta.CreatedDateTime.Value.DateTime),
                                        .Url = oDelta.WebUrl,
                                        .ID = oDelta.Id,
                                        .SharepointID = oDelta.SharepointIds?.ListItemUniqueId,
                                        .Mime = oDelta.File?.MimeType,
                                        .UtenteCreazione = If(oDelta.CreatedBy?.User?.DisplayName, oDelta.CreatedBy?.Application?.DisplayName),
                                        .IDPadre = If(oDelta.ParentReference.Id, "")
                                    }
                                    DFile.HasDownloadUrl = CStr(oDelta.AdditionalData.ContainsKey("@microsoft.graph.downloadUrl"))

                                    Dim DIBase As FunzioniMicrosoft.DriveItem = DFile

                                    Helper.Update(DIBase)

                                End If

                            End If
                        Next

                    End If

                    ' List items are only collected here and applied after the loop, so every
                    ' drive item from every page is already indexed by SharePoint ID when the
                    ' columns are matched.
                    If StringExtensions.IsNotEmpty(ListDeltaGetStepID) Then
                        Dim ODeltaResponse As Sites.Item.Lists.Item.Items.Delta.DeltaGetResponse = BatchResult.GetResponseByIdAsync(Of Sites.Item.Lists.Item.Items.Delta.DeltaGetResponse)(ListDeltaGetStepID).Result
                        ListDeltaLink = ODeltaResponse.OdataNextLink
                        If StringExtensions.IsNotEmpty(ODeltaResponse.OdataDeltaLink) Then NewListDeltaLink = ODeltaResponse.OdataDeltaLink
                        ItemsFromSharepoint.AddRange(ODeltaResponse.Value)
                    End If

                End While

                For Each ItemSharepoint In ItemsFromSharepoint
                    ' Items without a unique ID, and items that match no indexed file, are
                    ' skipped, so folders never receive column values.
                    If ItemSharepoint.SharepointIds Is Nothing OrElse StringExtensions.IsEmpty(ItemSharepoint.SharepointIds.ListItemUniqueId) Then
                    Else
                        Dim DriveFromShrepoint = CType(Helper.SharepointItem(ItemSharepoint.SharepointIds?.ListItemUniqueId), FunzioniMicrosoft.DriveItem)
                        If DriveFromShrepoint Is Nothing OrElse DriveFromShrepoint.IsFile = False Then
                        Else
                            Dim FileFromSharepoint As FunzioniMicrosoft.DriveItemFile = CType(DriveFromShrepoint, FunzioniMicrosoft.DriveItemFile)

                            If ItemSharepoint IsNot Nothing Then

                                Dim DocData As Date = Nothing
                                ' The document date is set only when the column is present.
                                ' Otherwise the file keeps its current value, which may come from
                                ' the cached tree.
                                If ItemSharepoint.Fields.AdditionalData.TryGetValue(SPFieldName_DataDoc, DocData) Then
                                    FileFromSharepoint.DataDocumento = DocData.ToInt()
                                End If

                                Dim DocType As String = ""
                                ItemSharepoint.Fields.AdditionalData.TryGetValue(SPFieldName_TipoDoc, DocType)
                                ' Only the text before the first space is kept, so "FAT Invoice"
                                ' becomes "FAT".
                                If DocType.IsNotEmpty Then FileFromSharepoint.TipoDocumento = DocType.Split(CChar(" "))(0)

                                ItemSharepoint.Fields.AdditionalData.TryGetValue(SPFieldName_NumDoc, FileFromSharepoint.Numero)

                            End If

                        End If
                    End If
                Next

                list = Helper.Value

                ' The cache stores a copy of the root list together with the new delta links. If
                ' no page carried a delta link, the stored links are Nothing, so the next hit
                ' skips the loop and returns the cached tree unchanged.
                DocumentCache.Set(CacheKey, New DocumentCacheItem(NewDriveDeltaLink, NewListDeltaLink, New List(Of FunzioniMicrosoft.DriveItem)(list), DriveId, FolderPath, SiteID, ListID, FolderSharepointID), DateTimeOffset.UtcNow.AddHours(4))
                Debug.WriteLine($"Setting cache item with Key [{CacheKey}]")

                Return list

            End SyncLock

        Catch ex As AggregateException

            If ex.InnerException IsNot Nothing Then
                If ex.InnerException.GetType() = GetType(Models.ODataErrors.ODataError) Then
                    Dim MSEx = CType(ex.InnerException, Models.ODataErrors.ODataError)
                    If MSEx.ResponseStatusCode = 403 Then
                        Throw New FunzioniMicrosoft.MSForbiddenException
                    End If
                ElseIf ex.InnerException.GetType() = GetType(ServiceException) AndAlso ex.InnerException.Message = "generalException" AndAlso CType(ex.InnerException, ServiceException).ResponseStatusCode = 410 Then
                    ' A 410 from a delta request means the stored link can no longer be resumed.
                    ' The entry is dropped and the call runs again as a full sync. The retry
                    ' starts after the lock has been released by the exception.
                    DocumentCache.Remove(CacheKey)
                    Return GetItems(DriveId, FolderPath, False)
                ElseIf ex.InnerException.GetType() = GetType(FunzioniMicrosoft.MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the folder-only tree below ItemID, read with the app-only client, so the cache entry
    ''' "SYSTEM;&lt;ItemID&gt;" is shared by all users. Paging uses one request per page without
    ''' batching, and the result is the first root of the tree, or Nothing when it is empty.
    ''' </summary>
    Public Function GetFolderStructure(DriveID As String, ItemID As String, Optional DoNotUpdate As Boolean = False) As FunzioniMicrosoft.DriveItem

        Dim graphClient = AppClient

        If StringExtensions.IsEmpty(ItemID) Then

            ' An empty ItemID means the drive root. Its ID is fetched once per drive and then read
            ' from DrivesRootItemsCache, which sets no expiration on it.
            ItemID = CType(DrivesRootItemsCache.Get(String.Concat(DriveID, "/ROOT")), String)

            If StringExtensions.IsEmpty(ItemID) Then
                ItemID = AppClient.Drives(DriveID).Root.GetAsync(Sub(RO) RO.QueryParameters.Select = New String() {"id"}).Result.Id

                DrivesRootItemsCache.Set(String.Concat(DriveID, "/ROOT"), ItemID)
            End If
        End If

        Dim CacheKey As String

        ' The lock covers the cache read, the delta paging and the cache write, so two callers
        ' cannot resume from the same delta link and apply the same changes twice.
        SyncLock FolderStructureLock

        CacheKey = "SYSTEM;" + ItemID

        Dim cacheEntry As DocumentCacheItem = CType(DocumentCache.Get(CacheKey), DocumentCacheItem)
        Dim list As List(Of FunzioniMicrosoft.DriveItem)
        Dim DeltaLinkDrive As String

        If cacheEntry IsNot Nothing Then

            Debug.WriteLine($"Document cache HIT! Key {CacheKey}")

            DeltaLinkDrive = cacheEntry.DriveDeltaLink
            list = cacheEntry.Value
            If DoNotUpdate Then Return list.FirstOrDefault

        Else

            Debug.WriteLine($"Document cache miss! Key {CacheKey}")

            list = New List(Of FunzioniMicrosoft.DriveItem)

            Dim oGetRequestInfo As Microsoft.Kiota.Abstractions.RequestInformation = graphClient.Drives(DriveID).Items(ItemID).Delta.ToGetRequestInformation(Sub(req)
                                                                                                                                                               req.QueryParameters.Select = {"sharepointids", "name", "createddatetime", "weburl", "id", "file",
                                                                                                                                                                                             "folder", "createdby", "content.downloadurl", "ParentReference", "deleted"}
                                                                                                                                                               ' The filter asks Graph for folders only. File
                                                                                                                                                               ' entries are also skipped when entries are applied
                                                                                                                                                               ' below.
                                                                                                                                                               req.QueryParameters.Filter = "folder ne null"
                                                                                                                                                           End Sub)

            DeltaLinkDrive = oGetRequestInfo.URI.ToString()

        End If

        Dim NewDeltaLink As String = Nothing
        Dim TotalDriveItem As New List(Of Microsoft.Graph.Models.DriveItem)
        Dim Helper = New DocumentHelper(list)

        While StringExtensions.IsNotEmpty(DeltaLinkDrive)

            Dim oDeltaResponse As Microsoft.Graph.Drives.Item.Items.Item.Delta.DeltaGetResponse = graphClient.Drives(DriveID).Items(ItemID).Delta _
                                                                                                               .WithUrl(DeltaLinkDrive) _
                                                                                                               .GetAsDeltaGetResponseAsync(Sub(RO)
                                                                                                                                               RO.QueryParameters.Select = {"sharepointids", "name", "createddatetime", "weburl", "id", "file",
                                                                                                                                                                            "folder", "createdby", "content.downloadurl", "ParentReference", "deleted"}
                                                                                                                                               RO.QueryParameters.Filter = "folder ne null"
                                                                                                                                           End Sub).Result
            ' Same paging rule as GetItems: next links continue the loop, and the last page's
            ' delta link is kept for the next call.
            DeltaLinkDrive = oDeltaResponse.OdataNextLink()
            If StringExtensions.IsNotEmpty(oDeltaResponse.OdataDeltaLink) Then NewDeltaLink = oDeltaResponse.OdataDeltaLink()

            For Each oDelta As Microsoft.Graph.Models.DriveItem In oDeltaResponse.Value
                If oDelta.Deleted IsNot Nothing Then
                    Helper.Remove(oDelta.Id)
                Else

                    If oDelta.Folder IsNot Nothing Then

                        Dim DFolder As New FunzioniMicrosoft.DriveItemFolder With {
                            .Nome = oDelta.Name,
                            .DataInserimento = If(oDelta.CreatedDateTime Is Nothing, Date.MinValue, oDelta.CreatedDateTime.Value.DateTime),
                            .Url = oDelta.WebUrl,
                            .ID = oDelta.Id,
                            .SharepointID = oDelta.SharepointIds?.ListItemUniqueId,
                            .UtenteCreazione = oDelta.CreatedBy?.User?.DisplayName,
                            .Figli = New List(Of FunzioniMicrosoft.DriveItem),
                            .IDPadre = If(oDelta.ParentReference.Id, "")
                        }

                        Dim DIBase As FunzioniMicrosoft.DriveItem = DFolder
                        Helper.Update(DIBase)

                    End If

                End If
            Next

        End While

        list = Helper.Value
        ' The cache stores Helper.Value itself, not a copy, so the returned tree and the cached
        ' tree are the same list.
        DocumentCache.Set(CacheKey, New DocumentCacheItem(NewDeltaLink, Nothing, list, DriveID, ItemID, Nothing, Nothing, Nothing), DateTimeOffset.UtcNow.AddHours(4))
        Debug.WriteLine($"Setting cache item with Key {CacheKey}")

        Return list.FirstOrDefault

        End SyncLock

    End Function

    ''' <summary>
    ''' Searches LocalMachine\My for certificates valid at this moment that match CN. With validOnly
    ''' set to True, a certificate must also pass chain validation. FindBySubjectName matches
    ''' substrings of the subject. No match returns Nothing. Several matches return the one with the
    ''' earliest NotBefore.
    ''' </summary>
    Private Function GetCertificateFromStore(CN As String) As X509Certificate2

        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
        Try
            store.Open(OpenFlags.ReadOnly)
            Dim Certificates As X509Certificate2Collection = store.Certificates
            Dim FoundCertificates = Certificates.Find(X509FindType.FindByTimeValid, Date.Now, True)
            FoundCertificates = FoundCertificates.Find(X509FindType.FindBySubjectName, CN, True)

            Select Case FoundCertificates.Count
                Case 0
                    Return Nothing
                Case 1
                    Return FoundCertificates(0)
                Case Else
                    Dim ToRet = From C In FoundCertificates.Cast(Of X509Certificate2)
                                Order By C.NotBefore

                    'Più certificati, prendo quello piu vecchio
                    Return ToRet.First
            End Select

        Finally
            ' Runs on every path, including returns from inside the Select.
            store.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds a new client on every call over a shared HTTP pipeline, with logging tagged "User".
    ''' Graph calls run with the user's delegated token.
    ''' </summary>
    Public Function GetGraphClientForUser(TokenHelper As TelnoVan.IMSTokenHelper) As GraphServiceClient

        Dim UserHttpClient As System.Net.Http.HttpClient
        ' The shared pipeline is created lazily under the lock. Init sets the field to Nothing, so
        ' the next call rebuilds it with the current configuration's logger.
        SyncLock UserHttpClientLock
            If _UserHttpClient Is Nothing Then
                Dim Handlers = GraphClientFactory.CreateDefaultHandlers()
                Handlers.Add(New LoggingHandler(MS_Entra_Conf.Logger.WithClientType("User")))
                _UserHttpClient = GraphClientFactory.Create(Handlers, "v1.0", "Global", Nothing, Nothing, True)
            End If
            UserHttpClient = _UserHttpClient
        End SyncLock

        ' The credential does not refresh the token. Every request made through this client
        ' carries the helper's current token until its ExpiresOn.
        Dim oCredential As Azure.Core.TokenCredential = New AccessTokenCredential(TokenHelper)
        Dim oAuthenticationProvider As New AzureIdentityAuthenticationProvider(oCredential, Nothing, Nothing, True, {"https://graph.microsoft.com/.default"})
        Return New GraphServiceClient(UserHttpClient, oAuthenticationProvider, Nothing)

    End Function

    ''' <summary>
    ''' Adapts a token helper to the Azure credential interface. Both overrides ignore the requested
    ''' scopes and the cancellation token, and read Token and ExpiresOn at call time, so a helper
    ''' whose token changes is picked up on the next request.
    ''' </summary>
    Public Class AccessTokenCredential
        Inherits Azure.Core.TokenCredential

        Sub New(TokenHelper As TelnoVan.IMSTokenHelper)
            _TokenHelper = TokenHelper
        End Sub

        Private ReadOnly _TokenHelper As TelnoVan.IMSTokenHelper

        Public Overrides Function GetToken(requestContext As Azure.Core.TokenRequestContext, cancellationToken As CancellationToken) As Azure.Core.AccessToken
            Dim ToRet As New Azure.Core.AccessToken(_TokenHelper.Token, _TokenHelper.ExpiresOn)
            Return ToRet
        End Function

        Public Overrides Function GetTokenAsync(requestContext As Azure.Core.TokenRequestContext, cancellationToken As CancellationToken) As Threading.Tasks.ValueTask(Of Azure.Core.AccessToken)
            ' The value is already known, so it is wrapped in a completed task and no asynchronous
            ' work happens.
            Dim ToRet As New Threading.Tasks.ValueTask(Of Azure.Core.AccessToken)(Threading.Tasks.Task.FromResult(Of Azure.Core.AccessToken)(New Azure.Core.AccessToken(_TokenHelper.Token, _TokenHelper.ExpiresOn)))
            Return ToRet
        End Function

    End Class

#End Region

#Region "Id Token Validation"

    Public Function ValidateIdToken(idToken As String, Utility As TelnoVan.TelnoVan) As Boolean

        Dim SigningKeys = GetSigningKeys()
        Dim validationRules As TokenValidationParameters = New TokenValidationParameters() With {
            .ValidateIssuer = True,
            .ValidIssuer = "https://login.microsoftonline.com/" + MS_Entra_Conf.TenantId + "/v2.0",
            .ValidateAudience = True,
            .ValidAudiences = New String() {MS_Entra_Conf.ClientID, "api://" + MS_Entra_Conf.ClientID},
            .ValidateLifetime = True,
            .IssuerSigningKeys = SigningKeys,
            .ValidateIssuerSigningKey = True
        }

        Dim tokenHandler = New System.IdentityModel.Tokens.Jwt.JwtSecurityTokenHandler()

        Try
            Dim ValidatedToken As SecurityToken = Nothing
            ' ValidateToken throws on any failed check, so reaching the next line means every rule
            ' above held. The principal and the validated token are not used.
            Dim Principal As ClaimsPrincipal = tokenHandler.ValidateToken(idToken, validationRules, ValidatedToken)
            Return True
        Catch ex As Exception
            If Utility IsNot Nothing Then Utility.LogRecord(ex, "ValidateIdTokenMS")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the tenant's OpenID discovery document, follows its jwks_uri, and builds one RSA key
    ''' from the base64url modulus "n" and exponent "e" of each entry. The keys carry no KeyId.
    ''' </summary>
    Private Function GetSigningKeys() As IEnumerable(Of Microsoft.IdentityModel.Tokens.SecurityKey)
        Dim KeysURL = "https://login.microsoftonline.com/" + MS_Entra_Conf.TenantId + "/v2.0/.well-known/openid-configuration"

        Dim OpenIDResponse As Text.Json.Nodes.JsonObject
        Dim JWeksURI As String
        Dim Jwks As Text.Json.Nodes.JsonObject

        ' A new HttpClient is created for each call and disposed at the end, after both GETs
        ' finish.
        Using HttpClient = Net.Http.HttpClientFactory.Create()

            Dim OpenIDResponseStr = HttpClient.GetStringAsync(KeysURL).Result
            OpenIDResponse = Text.Json.Nodes.JsonNode.Parse(OpenIDResponseStr).AsObject()

            ' Retrieve the JWKS URI so we can get the key set
            JWeksURI = OpenIDResponse("jwks_uri").ToString()

            Dim JwksResponseString = HttpClient.GetStringAsync(JWeksURI).Result
            Jwks = Text.Json.Nodes.JsonNode.Parse(JwksResponseString).AsObject()

            Dim Result As New List(Of Microsoft.IdentityModel.Tokens.SecurityKey)
            For Each Key In Jwks("keys").AsArray()
                Dim RSASecurityKey As New Microsoft.IdentityModel.Tokens.RsaSecurityKey(New System.Security.Cryptography.RSAParameters() With {
                    .Modulus = Microsoft.IdentityModel.Tokens.Base64UrlEncoder.DecodeBytes(Key("n").ToString()),
                    .Exponent = Microsoft.IdentityModel.Tokens.Base64UrlEncoder.DecodeBytes(Key("e").ToString())
                })
                Result.Add(RSASecurityKey)
            Next

            Return Result

        End Using

    End Function

#End Region

#Region "JSON"

    ''' <summary>
    ''' Serializes with Newtonsoft.Json default settings. The result is a string, typed as Object.
    ''' </summary>
    Public Function JSONStringify(Value As Object) As Object
        Return Newtonsoft.Json.JsonConvert.SerializeObject(value:=Value)
    End Function

    ''' <summary>
    ''' Deserializes to T with Newtonsoft.Json default settings. The result is typed as Object, so
    ''' callers cast it back to T.
    ''' </summary>
    Public Function JSONParse(Of T)(Value As String) As Object
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(value:=Value)
    End Function

#End Region

End Module
