' Wraps Microsoft Graph operations for SharePoint document libraries and Outlook calendars behind
' the IMSHelper interface. Site and drive IDs are resolved through caches in Utils. Folder paths
' are walked over the cached tree from Utils.GetFolderStructure, and missing levels are created
' through Graph. File uploads run as background tasks tracked per user in Utils.UploadingFiles
' until they succeed or are cancelled. Graph calls block with .Result or .Wait(), so failures
' arrive as AggregateException; the handlers map ODataError codes to the kernel's
' MSForbiddenException, MSConflictException or MSNotFoundException, let MSAuthRequiredException
' through, and rethrow the rest.
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Web
Imports Azure.Core
Imports Microsoft.Extensions.Caching.Memory
Imports Microsoft.Graph
Imports Microsoft.Graph.Drives.Item.Items.Item
Imports Microsoft.Graph.Drives.Item.Items.Item.CreateUploadSession
Imports Microsoft.Graph.Models
Imports Microsoft.Graph.Models.ODataErrors
Imports Microsoft.Graph.Users.Item.Calendars.Item.Events
Imports Microsoft.Graph.Users.Item.Calendars.Item.Events.Item.Extensions
Imports Microsoft.Identity.Client
Imports Microsoft.Kiota.Abstractions
Imports Microsoft.Kiota.Abstractions.Authentication
Imports Microsoft.Kiota.Abstractions.Serialization
Imports Microsoft.Kiota.Http.HttpClientLibrary.Extensions
Imports Microsoft.Kiota.Http.HttpClientLibrary.Middleware.Options
Imports Newtonsoft.Json.Linq
Imports PWKernel
Imports PWKernel.FunzioniMicrosoft
Imports PWKernel.Modelli.FunzioniMicrosoft.Calendario
Imports TelnoVan
Imports TelnoVan.Extensions


''' <summary>
''' The class declares no fields. Clients, caches, the upload registry and configuration are all
''' reached through Utils, so every instance works on the same shared state.
''' </summary>
Public Class MSHelper
    Implements IMSHelper

    Public Function GetItemsFromSharePointFolder(DriveId As String, FolderPath As String, Optional DoNotUpdate As Boolean = False) As List(Of PWKernel.FunzioniMicrosoft.DriveItem) Implements PWKernel.FunzioniMicrosoft.IMSHelper.GetItemsFromSharePointFolder
        Return Utils.GetItems(DriveId, FolderPath, DoNotUpdate)
    End Function

    ''' <summary>
    ''' Resolves in two cached steps. The site name gives the site ID through Utils.SiteCache, and
    ''' the key "SiteName/DriveName" gives the drive ID through Utils.SiteDrivesCache. On a site
    ''' miss it pages through all sites; on a drive miss it lists the site's drives. It returns
    ''' Nothing when the site exists but has no drive with exactly that name, and it throws when no
    ''' page contains the site.
    ''' </summary>
    Public Function GetDriveIdFromSite(SiteName As String, Optional DriveName As String = "Documents") As String Implements PWKernel.FunzioniMicrosoft.IMSHelper.GetDriveIdFromSite
        Try
            Dim NextPage As String = Nothing
            ' For example, SiteName "Acquisti" with the default DriveName gives the key
            ' "Acquisti/Documents", the same form used when drives are cached below.
            Dim DrivesCacheKey = SiteName & "/" & DriveName
            Dim CachedDriveId As String = Utils.SiteDrivesCache.Get(Of String)(DrivesCacheKey)
            ' A cached drive ID short-circuits everything, including the site lookup, so no Graph
            ' request is made at all.
            If CachedDriveId.IsNotEmpty Then Return CachedDriveId
            ' The site cache is read with SiteName exactly as given. A caller using a different
            ' letter case misses here and falls back to the paged search below, whose comparison
            ' ignores case.
            Dim SiteID As String = Utils.SiteCache.Get(Of String)(SiteName)
            If SiteID.IsEmpty Then
                Dim sitox As Site = Nothing
                Do
                    ' The first page comes from GetAllSites. Each later page is fetched by handing
                    ' the previous page's OdataNextLink to WithUrl.
                    Dim sites = If(NextPage.IsEmpty, Utils.AppClient.Sites.GetAllSites.GetAsGetAllSitesGetResponseAsync.Result, Utils.AppClient.Sites.GetAllSites.WithUrl(NextPage).GetAsGetAllSitesGetResponseAsync.Result)
                    ' Sites with a Nothing name are compared as "", so they can only match an
                    ' empty SiteName.
                    sitox = sites.Value.FirstOrDefault(Function(S) (If(S.Name, "")).ToUpper() = SiteName.ToUpper())
                    ' Every named site on the page is cached, not only the match, so later lookups
                    ' of sites already seen skip the paging. Pages after the one holding the match
                    ' are not read.
                    For Each siteItem As Site In sites.Value
                        If siteItem.Name Is Nothing Then
                            'se il nome del site e nullo vuol dire che è un site non di tipo collaboration, non ci interessano
                        Else
                            Utils.SiteCache.Set(siteItem.Name, siteItem.Id)
                        End If
                    Next
                    If Not sitox Is Nothing Then
                        'abbiamo trovato il site
                        Exit Do
                    End If
                    If sites.OdataNextLink.IsEmpty Then
                        'non ci sono più pagine e non lo abbiamo trovato
                        Throw New Exception($"Site '{SiteName}' not found")
                    Else
                        'cerchiamo sulla pagina successiva
                        NextPage = sites.OdataNextLink
                    End If
                Loop
                ' sitox cannot be Nothing here: the loop is left only through Exit Do after a
                ' match, or by the throw when the last page has none.
                SiteID = sitox.Id
            End If

            ' Only id and name are selected. Each drive returned is cached under
            ' "SiteName/driveName", so a later call for another library of the same site is served
            ' from the cache.
            Dim drives = Utils.AppClient.Sites(SiteID).Drives.GetAsync(Sub(Ro)
                                                                           Ro.QueryParameters.Select = {"id", "name"}
                                                                       End Sub).Result.Value
            For Each d In drives
                Utils.SiteDrivesCache.Set(SiteName & "/" & d.Name, d.Id)
            Next
            ' Unlike the site search, the drive name is compared exactly, so "documents" does not
            ' match "Documents".
            Dim drivex = drives.FirstOrDefault(Function(d) d.Name = DriveName)
            If drivex Is Nothing Then Return Nothing
            Return drivex.Id
        Catch ex As AggregateException
            ' The blocking .Result calls wrap Graph errors in AggregateException. A 403 ODataError
            ' becomes MSForbiddenException, and an MSAuthRequiredException is rethrown unwrapped.
            If Not ex.InnerException Is Nothing Then
                ' GetType() Is compares exact types, so a subclass of ODataError is not recognised
                ' here and falls through to the final rethrow.
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    ' The inner exception is thrown itself, so callers can catch
                    ' MSAuthRequiredException directly instead of inspecting an
                    ' AggregateException.
                    Throw ex.InnerException
                End If
            End If
            ' Anything else, including an ODataError with a status other than 403, leaves as the
            ' original AggregateException.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Exact type equality is required, so a subclass of MSTokenHelper is also rejected. The
    ''' account is then removed through Utils.AppAuth, and the call blocks until removal finishes.
    ''' </summary>
    Public Sub RemoveToken(TokenHelper As TelnoVan.IMSTokenHelper) Implements FunzioniMicrosoft.IMSHelper.RemoveToken
        If Not GetType(MSTokenHelper) Is TokenHelper.GetType() Then Throw New ArgumentException("TokenHelper must be an instance of MSTokenHelper", NameOf(TokenHelper))
        Utils.AppAuth.RemoveAsync(CType(TokenHelper, MSTokenHelper).Account).Wait()
    End Sub

    Public Function GetDocumentsConfiguration() As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.Dictionary(Of String, DocumentConfiguration)) Implements FunzioniMicrosoft.IMSHelper.GetDocumentsConfiguration
        Return Utils.MS_Entra_Conf.FullDocumentConfiguration
    End Function

    ''' <summary>
    ''' Walks the cached folder tree from the drive root, matching path segments case-insensitively,
    ''' and descends as far as folders already exist. Each remaining segment is then created as a
    ''' child of the previous one with the application client. For example, with "/A/B/C" where A
    ''' and B exist, Parts is {A,B,C}, the walk stops at Index 2, and one POST creates C under B. An
    ''' empty path, or one that fully exists, returns the existing node without any write.
    ''' </summary>
    Public Function EnsureFolderExists(DriveID As String, FolderPath As String) As DriveItemFolder
        Try
            ' The third argument is fixed at False here. DoesPathExist passes its caller's
            ' DoNotUpdate instead.
            Dim Current As DriveItemFolder = CType(Utils.GetFolderStructure(DriveID, Nothing, False), DriveItemFolder)
            ' RemoveEmptyEntries drops leading, trailing and doubled slashes, so "/A//B/" gives
            ' {"A","B"}.
            Dim Parts = FolderPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Index = 0
            While Index < Parts.Length
                ' If the matching child is not a DriveItemFolder, the CType below throws
                ' InvalidCastException. That is not an AggregateException, so it leaves the
                ' handler unchanged.
                Dim Child = Current.Figli.FirstOrDefault(Function(F) F.Nome.ToUpper() = Parts(Index).ToUpper())
                If Child Is Nothing Then Exit While
                Current = CType(Child, DriveItemFolder)
                Index += 1
            End While
            ' Every segment matched an existing folder, so no Graph call is needed.
            If Not Index < Parts.Length Then Return Current
            Dim LastFolder As DriveItemFolder = Current
            ' Folders are created one level at a time because each POST needs the ID returned for
            ' the parent by the previous one.
            While Index < Parts.Length
                Dim NewFolder As New Microsoft.Graph.Models.DriveItem With {.Name = Parts(Index), .Folder = New Folder}
                Dim result = Utils.AppClient.Drives(DriveID).Items(LastFolder.ID).Children.PostAsync(NewFolder).Result
                ' The node is built from the POST response with an empty Figli list; this method
                ' does not add it to the cached tree. The creator name falls back from the user's
                ' display name to the application's.
                LastFolder = New DriveItemFolder With {.Nome = result.Name, .DataInserimento = If(result.CreatedDateTime.HasValue, result.CreatedDateTime.Value.DateTime, Nothing), .Url = result.WebUrl, .ID = result.Id, .SharepointID = result.SharepointIds?.ListItemUniqueId, .UtenteCreazione = If(result.CreatedBy?.User?.DisplayName, result.CreatedBy?.Application?.DisplayName), .Figli = New List(Of PWKernel.FunzioniMicrosoft.DriveItem), .IDPadre = If(result.ParentReference.Id, "")}
                Index += 1
            End While
            Return LastFolder
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Despite the name, this can create folders, because it goes through EnsureFolderExists. The
    ''' drive comes from the site and library names in Percorso.
    ''' </summary>
    Public Function GetIdsForDocumentPath(Percorso As DocumentPath) As DocumentPathIDs
        Dim DriveID = GetDriveIdFromSite(Percorso.SiteName, Percorso.DriveName)
        Dim Cartella = EnsureFolderExists(DriveID, Percorso.Path)
        Return New DocumentPathIDs With {.DriveID = DriveID, .FolderID = Cartella.ID}
    End Function

    ''' <summary>
    ''' Same as the overload above, but with a known DriveID, so no site or drive lookup is made.
    ''' </summary>
    Public Function GetIdsForDocumentPath(DriveID As String, Percorso As String) As DocumentPathIDs
        Dim Cartella = EnsureFolderExists(DriveID, Percorso)
        Return New DocumentPathIDs With {.DriveID = DriveID, .FolderID = Cartella.ID}
    End Function

    ''' <summary>
    ''' Performs the same case-insensitive walk as EnsureFolderExists but never writes. It returns
    ''' the drive and folder IDs only when every segment matched, and Nothing as soon as one is
    ''' missing. An empty path yields the root folder's ID.
    ''' </summary>
    Public Function DoesPathExist(DriveID As String, FolderPath As String, Optional DoNotUpdate As Boolean = False) As DocumentPathIDs Implements FunzioniMicrosoft.IMSHelper.DoesPathExist
        Try
            Dim Current As DriveItemFolder = CType(Utils.GetFolderStructure(DriveID, Nothing, DoNotUpdate), DriveItemFolder)
            Dim Parts = FolderPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Index = 0
            While Index < Parts.Length
                Dim Child = Current.Figli.FirstOrDefault(Function(F) F.Nome.ToUpper() = Parts(Index).ToUpper())
                If Child Is Nothing Then Exit While
                Current = CType(Child, DriveItemFolder)
                Index += 1
            End While
            ' The walk consumed every segment, so Current is the requested folder; any unmatched
            ' segment falls through to Nothing.
            If Not Index < Parts.Length Then Return New DocumentPathIDs With {.DriveID = DriveID, .FolderID = Current.ID}
            Return Nothing
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the application client; BeginUploadFile calls DoesItemExistClient with the current
    ''' user's client instead.
    ''' </summary>
    Public Function DoesItemExist(DriveID As String, ItemID As String) As Boolean Implements PWKernel.FunzioniMicrosoft.IMSHelper.DoesItemExist
        Return DoesItemExistClient(Utils.AppClient, DriveID, ItemID)
    End Function

    ''' <summary>
    ''' Requests only the id field. The item exists when Graph returns it with an ID equal to
    ''' ItemID. An itemNotFound error code yields False and is checked before the 403 mapping.
    ''' </summary>
    Public Function DoesItemExistClient(Client As GraphServiceClient, DriveID As String, ItemID As String) As Boolean
        Try
            Dim it = Client.Drives(DriveID).Items(ItemID).GetAsync(Sub(RO)
                                                                       RO.QueryParameters.Select = {"id"}
                                                                   End Sub).Result
            Return it.Id = ItemID
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemNotFound" Then
                        Return False
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Resolves the item by a path relative to the drive root. Any successful response counts as
    ''' existence, and the returned item is not inspected. An itemNotFound error returns False.
    ''' </summary>
    Public Function DoesItemExistPathClient(Client As GraphServiceClient, DriveID As String, Path As String) As Boolean
        Try
            Dim it = Client.Drives(DriveID).Root.ItemWithPath(Path).GetAsync(Sub(RO)
                                                                                 RO.QueryParameters.Select = {"id"}
                                                                             End Sub).Result
            Return True
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemNotFound" Then
                        Return False
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Target IDs come from Options.IDPercorso when it carries a DriveID. Otherwise they come from
    ''' GetIdsForDocumentPath, which may create the folder. The method checks the folder with the
    ''' user's client, then starts a background Task that uploads and reports through the returned
    ''' object's Status. That object is registered in Utils.UploadingFiles under the user's ObjectID
    ''' and removed only on success, so failed uploads stay listed until CancelFailedFileUpload. The
    ''' caller gets it back at once and polls Status.
    ''' </summary>
    Public Function BeginUploadFile(Options As SharepointDocumentUlpoadOptions, FilePath As String, NomeFile As String,
                                    TipoDoc As String, NumeroDoc As String, DataDoc As Date) As DriveItemFileUpload Implements FunzioniMicrosoft.IMSHelper.BeginUploadFile
        Try
            ' The FileInfo is captured outside the task. Its Length chooses between a single PUT
            ' and an upload session, and it is used again to delete the local file after success.
            Dim fi As New System.IO.FileInfo(FilePath)
            Dim myFull As PWKernel.FunzioniMicrosoft.DocumentPathIDs = Nothing
            If Not Options.IDPercorso Is Nothing AndAlso Options.IDPercorso.DriveID.IsNotEmpty Then
                myFull = Options.IDPercorso
            Else
                myFull = GetIdsForDocumentPath(Options.Percorso)
            End If
            Dim tsk As New DriveItemFileUpload With {.FilePath = FilePath, .FileName = NomeFile, .OnlinePath = Options.Percorso,
                                                     .TipoDocumento = TipoDoc, .Numero = NumeroDoc, .Descrizione = NomeFile, .DataDocumento = DataDoc.ToInt, .OnlinePathIDs = myFull}

            ' The login is read once here and captured by the task, so the existence check and the
            ' upload run as the same user even though the task runs elsewhere.
            Dim mylogin = PWKernel.FunzioniMicrosoft.CurrentLoginMSToken
            ' Failing this check throws to the caller before any task is created or registered.
            If Not DoesItemExistClient(Utils.GetGraphClientForUser(mylogin), myFull.DriveID, myFull.FolderID) Then Throw New Exception("Folder does not exist " & myFull.DriveID & " " & myFull.FolderID)
            ' Because the delegate is an Async Sub, myTask completes once the delegate reaches its
            ' first incomplete Await. The end of the upload is reported only through tsk.Status.
            Dim myTask As New Task(Async Sub()
                                       Try
                                           ' FileMode.Open requires the file to exist. The stream
                                           ' is closed at End Using, before the local file is
                                           ' deleted further down.
                                           Using str As New System.IO.FileStream(FilePath, System.IO.FileMode.Open)
                                               Dim Client = Utils.GetGraphClientForUser(mylogin)
                                               ' Files under 250,000,000 bytes go up in a single
                                               ' PUT. For example, a 10 MB file takes this branch,
                                               ' while a 300 MB file uses an upload session.
                                               If fi.Length < 250000000 Then
                                                   'facciamo un piccolo upload
                                                   Dim myUrl As Uri = Client.Drives(myFull.DriveID).Items(myFull.FolderID).ItemWithPath(NomeFile).Content.ToPutRequestInformation(str).URI
                                                   Dim ub As New UriBuilder(myUrl)
                                                   Dim qs = System.Web.HttpUtility.ParseQueryString(ub.Query)
                                                   qs.Item("@microsoft.graph.conflictBehavior") = "fail"
                                                   ub.Query = qs.ToString
                                                   Dim di = Await Client.Drives(myFull.DriveID).Items(myFull.FolderID).ItemWithPath(NomeFile).WithUrl(ub.Uri.ToString).Content.PutAsync(str)
                                                   ' UploadPercentage is a fraction from 0 to 1. The
                                                   ' single PUT reports no intermediate progress, only
                                                   ' the final 1.
                                                   tsk.Status.UploadPercentage = 1
                                                   tsk.Status.ItemdID = di.Id
                                                   ' The SharePoint IDs locate the list item behind the
                                                   ' file, so the three document columns can be
                                                   ' written. When a drive returns no SharePoint IDs,
                                                   ' the patch is skipped and the upload still counts
                                                   ' as a success.
                                                   Dim jito = Await Client.Drives(myFull.DriveID).Items(di.Id).GetAsync(Sub(RO)
                                                                                                                            RO.QueryParameters.Select = {"sharepointids"}
                                                                                                                        End Sub)
                                                   If Not jito.SharepointIds Is Nothing Then
                                                       Dim SharePointID = Client.Sites(jito.SharepointIds.SiteId).Lists(jito.SharepointIds.ListId).Items(jito.SharepointIds.ListItemId).Fields
                                                       Await SharePointID.PatchAsync(New FieldValueSet() With {.AdditionalData = New Dictionary(Of String, Object) From {{"pegasoDataDoc", DataDoc}, {"pegasoTipoDoc", TipoDoc}, {"pegasoNumDoc", NumeroDoc}}})
                                                   End If

                                                   ' On success the tracking object is removed from the
                                                   ' user's collection, so it no longer appears in
                                                   ' GetUploadingItemsToSharePointFolder.
                                                   tsk.Status.Completed = True
                                                   tsk.Status.IsSuccess = True
                                                   Dim cList As SynchronizedCollection(Of DriveItemFileUpload) = Nothing
                                                   If Utils.UploadingFiles.TryGetValue(mylogin.ObjectID, cList) Then cList.Remove(tsk)
                                               Else
                                                   'Prepare an upload session
                                                   Dim uploadSessionRequestBody = New CreateUploadSessionPostRequestBody() With {.Item = New DriveItemUploadableProperties() With {.AdditionalData = New Dictionary(Of String, Object) From {{"@microsoft.graph.conflictBehavior", "fail"}}}}
                                                   ' The session is created with conflictBehavior fail
                                                   ' in the item properties, matching the query
                                                   ' parameter used for small files.
                                                   Dim uploadSession As UploadSession = Await Client.Drives(myFull.DriveID).Items(myFull.FolderID).ItemWithPath(NomeFile).CreateUploadSession.PostAsync(uploadSessionRequestBody)

                                                   Try
                                                       ' Takes the second-to-last segment of the upload URL
                                                       ' path as TempItemdID. For example, "/a/b/c" splits
                                                       ' into {"", "a", "b", "c"} and gives "b". Any
                                                       ' parsing failure is swallowed so it never stops the
                                                       ' upload.
                                                       Dim tmpuri = New UriBuilder(uploadSession.UploadUrl)
                                                       Dim myitm = tmpuri.Path.Split("/"c)
                                                       If myitm.Length > 2 Then
                                                           tsk.Status.TempItemdID = myitm(myitm.Length - 2)
                                                       End If
                                                   Catch ex As Exception
                                                   End Try
                                                   ' Create the upload task
                                                   Dim maxSizeChunk = 320 * 15 * 1024
                                                   ' Each slice is 320 × 15 × 1024 = 4,915,200 bytes, a
                                                   ' multiple of the 320 KiB granularity that upload
                                                   ' sessions expect.
                                                   Dim uploadTask = New LargeFileUploadTask(Of Microsoft.Graph.Models.DriveItem)(uploadSession, str, maxSizeChunk, Client.RequestAdapter)
                                                   Dim totalLength As Long = str.Length
                                                   ' Create a callback that is invoked after each slice is uploaded
                                                   Dim progress = New Progress(Of Long)(Sub(Prog)
                                                                                            ' Math.Max(1, totalLength) avoids dividing by zero
                                                                                            ' and Math.Min caps the value at 1. For example,
                                                                                            ' 9,830,400 bytes sent of 19,660,800 gives 0.5.
                                                                                            tsk.Status.UploadPercentage = Math.Min(1, Prog / Math.Max(1L, totalLength))
                                                                                        End Sub)
                                                   ' The second argument allows up to 3 tries per slice
                                                   ' before the result reports failure.
                                                   Dim uploadResult = Await uploadTask.UploadAsync(progress, 3)
                                                   ' Completed is set before the branch so that a
                                                   ' failed session also counts as finished.
                                                   tsk.Status.Completed = True
                                                   If uploadResult.UploadSucceeded Then
                                                       tsk.Status.ItemdID = uploadResult.ItemResponse.Id
                                                       Dim jito = Await Client.Drives(myFull.DriveID).Items(uploadResult.ItemResponse.Id).GetAsync(Sub(RO)
                                                                                                                                                       RO.QueryParameters.Select = {"sharepointids"}
                                                                                                                                                   End Sub)
                                                       If Not jito.SharepointIds Is Nothing Then
                                                           Dim SharePointID = Client.Sites(jito.SharepointIds.SiteId).Lists(jito.SharepointIds.ListId).Items(jito.SharepointIds.ListItemId).Fields
                                                           Await SharePointID.PatchAsync(New FieldValueSet() With {.AdditionalData = New Dictionary(Of String, Object) From {{"pegasoDataDoc", DataDoc}, {"pegasoTipoDoc", TipoDoc}, {"pegasoNumDoc", NumeroDoc}}})
                                                       End If

                                                       tsk.Status.IsSuccess = True
                                                       tsk.Status.Completed = True
                                                       tsk.Status.UploadPercentage = 1
                                                       Dim cList As SynchronizedCollection(Of DriveItemFileUpload) = Nothing
                                                       If Utils.UploadingFiles.TryGetValue(mylogin.ObjectID, cList) Then cList.Remove(tsk)
                                                   Else
                                                       ' A failed session stays in Utils.UploadingFiles
                                                       ' with IsError set, and the local file is kept.
                                                       tsk.Status.IsError = True
                                                       tsk.Status.ErrorDescription = "Upload failed"
                                                   End If
                                               End If

                                           End Using
                                           ' The source file is deleted only after success and
                                           ' after the Using block has released its handle.
                                           If tsk.Status.IsSuccess AndAlso fi.Exists Then fi.Delete()
                                       Catch ex As MSException
                                           tsk.Status.Completed = True
                                           tsk.Status.IsError = True
                                           ' Case GetType(...) compares Type objects by equality,
                                           ' so only exact exception types get the specific
                                           ' messages.
                                           Select Case ex.GetType
                                               Case GetType(MSAuthRequiredException)
                                                   tsk.Status.ErrorDescription = "Not logged in to Microsoft"
                                               Case GetType(MSForbiddenException)
                                                   tsk.Status.ErrorDescription = "Not allowed to upload to this location"
                                               Case GetType(MSConflictException)
                                                   tsk.Status.ErrorDescription = "An element with the same name already exists"
                                               Case Else
                                                   tsk.Status.ErrorDescription = ex.Message
                                           End Select
                                       Catch ex As Exception
                                           ' Any other failure, such as a missing file or a Graph
                                           ' error, marks the upload as failed with its message
                                           ' and leaves it registered.
                                           tsk.Status.Completed = True
                                           tsk.Status.IsError = True
                                           tsk.Status.ErrorDescription = ex.Message
                                       End Try
                                   End Sub)
            myTask.Start()
            tsk.UploadTask = myTask
            ' GetOrAdd creates the per-user collection on the first upload. The key is the user's
            ' ObjectID, the same key used by the removal inside the task and by
            ' CancelFailedFileUpload.
            Dim MyColl = Utils.UploadingFiles.GetOrAdd(mylogin.ObjectID, New SynchronizedCollection(Of DriveItemFileUpload))
            MyColl.Add(tsk)
            Return tsk
        Catch ex As Exception
            ' Failures before the task starts, such as folder resolution or the existence check,
            ' reach the caller directly instead of through Status.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes the current user's tracking entry whose Guid, turned into a string, equals ItemGuid
    ''' exactly, and only if that upload failed. Running, completed or unknown entries are ignored
    ''' without error.
    ''' </summary>
    Public Sub CancelFailedFileUpload(ItemGuid As String) Implements FunzioniMicrosoft.IMSHelper.CancelFailedFileUpload
        Dim MyColl As SynchronizedCollection(Of DriveItemFileUpload) = Nothing
        If Utils.UploadingFiles.TryGetValue(PWKernel.FunzioniMicrosoft.CurrentLoginMSToken.ObjectID, MyColl) Then
            Dim myItem = MyColl.FirstOrDefault(Function(I) I.Guid.ToString() = ItemGuid)
            If Not myItem Is Nothing AndAlso myItem.Status.IsError Then
                MyColl.Remove(myItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new list holding the current user's registered uploads whose OnlinePathIDs equal
    ''' the given pair under DocumentPathIDs' = operator. Failed uploads not yet cancelled are
    ''' included. A user with no collection gets an empty list.
    ''' </summary>
    Public Function GetUploadingItemsToSharePointFolder(DriveId As String, FolderID As String) As List(Of DriveItemFileUpload) Implements FunzioniMicrosoft.IMSHelper.GetUploadingItemsToSharePointFolder
        Dim Full = New DocumentPathIDs(DriveId, FolderID)
        Dim MyColl As SynchronizedCollection(Of DriveItemFileUpload) = Nothing
        If Utils.UploadingFiles.TryGetValue(PWKernel.FunzioniMicrosoft.CurrentLoginMSToken.ObjectID, MyColl) Then
            Return New List(Of DriveItemFileUpload)(MyColl.Where(Function(I) I.OnlinePathIDs = Full))
        Else : Return New List(Of DriveItemFileUpload)()
        End If
    End Function

    ''' <summary>
    ''' Uses the current user's client, so the deletion is limited to what that user may delete.
    ''' </summary>
    Public Sub DeleteFile(DriveID As String, ItemID As String) Implements FunzioniMicrosoft.IMSHelper.DeleteFile
        Try
            Dim mylogin = PWKernel.FunzioniMicrosoft.CurrentLoginMSToken
            Dim Client = Utils.GetGraphClientForUser(mylogin)
            Client.Drives(DriveID).Items(ItemID).DeleteAsync.Wait()
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Finds the list item behind Options.ItemID and patches its pegasoDataDoc, pegasoTipoDoc and
    ''' pegasoNumDoc columns. The path resolution only supplies the DriveID, and without IDPercorso
    ''' it may create the folder. The "no_sharepoint_item" exception is a plain Exception, so it
    ''' passes through the handler unchanged.
    ''' </summary>
    Public Sub EditFilePWProperties(Options As PWKernel.FunzioniMicrosoft.SharepointDocumentModifyOptions, TipoDoc As String, NumeroDoc As String, DataDoc As Date) Implements FunzioniMicrosoft.IMSHelper.EditFilePWProperties

        Try
            Dim myFull As PWKernel.FunzioniMicrosoft.DocumentPathIDs = Nothing
            If Not Options.IDPercorso Is Nothing AndAlso Options.IDPercorso.DriveID.IsNotEmpty Then
                myFull = Options.IDPercorso
            Else
                myFull = GetIdsForDocumentPath(Options.Percorso)
            End If
            Dim mylogin = PWKernel.FunzioniMicrosoft.CurrentLoginMSToken
            Dim Client = Utils.GetGraphClientForUser(mylogin)
            Dim toto = Client.Drives(myFull.DriveID).Items(Options.ItemID).GetAsync(Sub(RO)
                                                                                        RO.QueryParameters.Select = {"sharepointids"}
                                                                                    End Sub).Result
            ' An item without SharePoint IDs, or with an empty list item ID, cannot be patched, so
            ' the method stops before any write.
            If toto.SharepointIds Is Nothing OrElse toto.SharepointIds.ListItemId.IsEmpty Then Throw New Exception("no_sharepoint_item")
            Dim SharePointID = Client.Sites(toto.SharepointIds.SiteId).Lists(toto.SharepointIds.ListId).Items(toto.SharepointIds.ListItemId).Fields
            SharePointID.PatchAsync(New FieldValueSet() With {.AdditionalData = New Dictionary(Of String, Object) From {{"pegasoDataDoc", DataDoc}, {"pegasoTipoDoc", TipoDoc}, {"pegasoNumDoc", NumeroDoc}}}).Wait()
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates one folder under ItemID with the current user's client. An itemAlreadyExists error
    ''' becomes MSConflictException, checked before 403. The returned node has an empty Figli list.
    ''' </summary>
    Public Function CreateFolder(DriveID As String, ItemID As String, FolderName As String) As DriveItemFolder Implements FunzioniMicrosoft.IMSHelper.CreateFolder
        Try
            Dim mylogin = PWKernel.FunzioniMicrosoft.CurrentLoginMSToken
            Dim Client = Utils.GetGraphClientForUser(mylogin)
            Dim driveItem As New Microsoft.Graph.Models.DriveItem With {.Name = FolderName, .Folder = New Folder}
            Dim result = Client.Drives(DriveID).Items(ItemID).Children.PostAsync(driveItem).Result
            Dim nuovaCartella = New DriveItemFolder With {.Nome = result.Name, .DataInserimento = If(result.CreatedDateTime.HasValue, result.CreatedDateTime.Value.DateTime, Nothing), .Url = result.WebUrl, .ID = result.Id, .SharepointID = result.SharepointIds?.ListItemUniqueId, .UtenteCreazione = If(result.CreatedBy?.User?.DisplayName, result.CreatedBy?.Application?.DisplayName), .Figli = New List(Of PWKernel.FunzioniMicrosoft.DriveItem), .IDPadre = If(result.ParentReference?.Id, "")}
            Return nuovaCartella
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemAlreadyExists" Then
                        Throw New MSConflictException()
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' EnsureFolderExists already maps 403 and authentication errors and rethrows other failures as
    ''' AggregateException. This layer adds the mapping of itemAlreadyExists to MSConflictException.
    ''' </summary>
    Public Function CreatePath(DriveID As String, Path As String) As DriveItemFolder Implements FunzioniMicrosoft.IMSHelper.CreatePath
        Try
            Return EnsureFolderExists(DriveID, Path)
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemAlreadyExists" Then
                        Throw New MSConflictException()
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>Folder name SharePoint accepts: its forbidden characters become _, no leading/trailing spaces or trailing dots.</summary>
    Private Shared Function ValidaNomeCartella(Nome As String) As String
        ' For example, " a:b. " becomes " a_b. ", then "a_b." after Trim, "a_b" after TrimEnd, and
        ' stays "a_b". The final Trim covers "ab ." becoming "ab " after the dot is removed. A
        ' name made only of dots ends up empty and returns "_".
        Dim Valido = Regex.Replace(If(Nome, ""), "[""*:<>?/\\|]", "_").Trim().TrimEnd("."c).Trim()
        Return If(Valido = "", "_", Valido)
    End Function

    ''' <summary>
    ''' Returns silently when the source path does not exist. It builds one patch that sets
    ''' ParentReference only when the parent changes, creating the destination folder if needed, and
    ''' Name only when a different new name is given. The PATCH is sent only if something changed.
    ''' All calls use the application client.
    ''' </summary>
    Public Sub MoveFolder(OriginalPath As DocumentPath, NewPath As PWKernel.FunzioniMicrosoft.DocumentPath, Optional NewName As String = Nothing) Implements FunzioniMicrosoft.IMSHelper.MoveFolder
        Try
            Dim DriveID = GetDriveIdFromSite(OriginalPath.SiteName, OriginalPath.DriveName)
            If Not DoesItemExistPathClient(Utils.AppClient, DriveID, OriginalPath.Path) Then Return
            Dim [Mod] = False
            Dim myDoc As New Microsoft.Graph.Models.DriveItem
            ' Uses DocumentPath's own = operator, and the CType below uses its conversion to
            ' String to get the destination path.
            If Not OriginalPath.ParentPath = NewPath Then
                Dim MyNew = EnsureFolderExists(DriveID, CType(NewPath, String))
                myDoc.ParentReference = New ItemReference With {.Id = MyNew.ID}
                [Mod] = True
            End If
            ' The comparison uses the raw NewName before sanitising, so a name differing only in
            ' forbidden characters still triggers a rename.
            If NewName.IsNotEmpty AndAlso Not NewName = OriginalPath.FolderName Then
                [Mod] = True
                myDoc.Name = ValidaNomeCartella(NewName)
            End If
            If [Mod] Then
                ' ParentReference carries only an Id, so the move stays inside DriveID. The item
                ' is addressed by its original path, which is still valid at this point.
                Utils.AppClient.Drives(DriveID).Root.ItemWithPath(OriginalPath.Path).PatchAsync(myDoc).Wait()
            End If

        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemAlreadyExists" Then
                        Throw New MSConflictException()
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Sends NewName as given, without ValidaNomeCartella. CopyFolderAndWait uses this to apply its
    ''' Replacements.
    ''' </summary>
    Public Sub RenameFolder(DriveID As String, OriginalPath As String, NewName As String) Implements FunzioniMicrosoft.IMSHelper.RenameFolder
        Try
            Dim myDo = Utils.AppClient.Drives(DriveID).Root.ItemWithPath(OriginalPath)
            Dim MyDi = New Microsoft.Graph.Models.DriveItem With {.Name = NewName}
            myDo.PatchAsync(MyDi).Wait()
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemAlreadyExists" Then
                        Throw New MSConflictException()
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Copies a folder, possibly across drives, and blocks until the copies finish. If
    ''' NewPath/TargetName already exists, each child of the source is copied into it through a
    ''' batch with conflictBehavior rename. Otherwise the folder itself is copied under NewPath with
    ''' conflictBehavior fail. The copy monitors are polled, then DeleteList and Replacements are
    ''' applied in the destination. On any exception, completed copies are deleted and the error is
    ''' rethrown. A missing source returns silently.
    ''' </summary>
    Public Sub CopyFolderAndWait(DriveIDOrigin As String, OriginalPath As String, DriveIDDestination As String, NewPath As String, NewName As String, Replacements As Dictionary(Of String, String), DeleteList As List(Of String)) Implements FunzioniMicrosoft.IMSHelper.CopyFolderAndWait
        ' Declared outside the Try so the Catch blocks can delete what was already copied.
        Dim NewItems As New List(Of String)
        Dim NewItemIds As New List(Of String)
        Try
            If Not DoesItemExistPathClient(Utils.AppClient, DriveIDOrigin, OriginalPath) Then Return
            ' For example, OriginalPath "Archivio/Pratica" with an empty NewName gives TargetName
            ' "Pratica".
            Dim TargetName = If(NewName.IsEmpty, OriginalPath.Split("/"c).Last, NewName)
            ' PollingList holds the monitor URLs still to check. StartList maps each monitor URL
            ' to its destination path, for error messages and rollback.
            Dim PollingList As New List(Of String)
            Dim StartList As New Dictionary(Of String, String)
            'mettiamo su il target
            'pushiamo i figli della cartella originale una alla volta
            If DoesItemExistPathClient(Utils.AppClient, DriveIDDestination, NewPath & "/" & TargetName) Then
                Dim Target = GetIdsForDocumentPath(DriveIDDestination, NewPath & "/" & TargetName)
                Dim CurrentRequest = Utils.AppClient.Drives(DriveIDOrigin).Root.ItemWithPath(OriginalPath).Children
                ' Builds the URL of the first children page, then follows OdataNextLink until it
                ' is empty, so every child is collected.
                Dim JsonUrl = CurrentRequest.ToGetRequestInformation(Sub(Ro)
                                                                         Ro.QueryParameters.Select = {"id", "name"}
                                                                     End Sub).URI.ToString
                Dim myItems As New List(Of Microsoft.Graph.Models.DriveItem)
                While JsonUrl.IsNotEmpty
                    Dim nextCR = Utils.AppClient.Drives(DriveIDOrigin).Root.ItemWithPath(OriginalPath).Children.WithUrl(JsonUrl)
                    Dim Items = nextCR.GetAsync(Sub(Ro)
                                                    Ro.QueryParameters.Select = {"id", "name"}
                                                End Sub).Result
                    JsonUrl = Items.OdataNextLink
                    myItems.AddRange(Items.Value)
                End While
                ' The collection splits the steps into batches of at most 20 requests.
                Dim batchRequestContent = New BatchRequestContentCollection(Utils.AppClient, 20)
                Dim ReqCount = 0
                Dim ReqDic As New Dictionary(Of Integer, String)
                For Each singleItem As Microsoft.Graph.Models.DriveItem In myItems
                    Dim copyRequestBuilder = Utils.AppClient.Drives(DriveIDOrigin).Items(singleItem.Id).Copy
                    ' Copies into an existing target use "rename", so a child whose name already
                    ' exists there gets a new name instead of failing. DriveId in ParentReference
                    ' allows the destination to be another drive.
                    Dim requestBody = New Microsoft.Graph.Drives.Item.Items.Item.Copy.CopyPostRequestBody() With {.AdditionalData = New Dictionary(Of String, Object) From {{"@microsoft.graph.conflictBehavior", "rename"}}, .ParentReference = New Models.ItemReference With {.Id = Target.FolderID, .DriveId = DriveIDDestination}}
                    Dim rqSingle = copyRequestBuilder.ToPostRequestInformation(requestBody)
                    Dim singleHandler = New NativeResponseHandler
                    rqSingle.SetResponseHandler(singleHandler)
                    ' Step IDs are "0", "1" and so on. ReqDic maps each index to the destination
                    ' path of that child.
                    batchRequestContent.AddBatchRequestStepAsync(rqSingle, CStr(ReqCount)).Wait()
                    ReqDic.Add(ReqCount, NewPath & "/" & TargetName & "/" & singleItem.Name)
                    ReqCount += 1
                Next
                Dim responses = Utils.AppClient.Batch.PostAsync(batchRequestContent, Nothing).Result
                For i = 0 To ReqCount
                    Dim response = responses.GetResponseByIdAsync(CStr(i)).Result
                    If Not response Is Nothing Then
                        ' A failed copy request throws ServiceException. That is not an
                        ' AggregateException, so it reaches the general Catch, which rolls back.
                        If Not response.IsSuccessStatusCode Then
                            Throw New ServiceException(response.ReasonPhrase, response.Headers, CInt(response.StatusCode))
                        End If
                        ' An accepted copy returns the URL of its monitor in the Location header,
                        ' and that URL is what the loop below polls.
                        If response.Headers.Contains("Location") Then
                            Dim itemNewsLoc As String = response.Headers.GetValues("Location").FirstOrDefault
                            PollingList.Add(itemNewsLoc)
                            StartList.Add(itemNewsLoc, ReqDic(i))
                        End If
                    End If
                Next
            Else
                'dobbiamo metterlo su come cartella da clonare
                Dim MyDen = EnsureFolderExists(DriveIDDestination, NewPath)
                ' Copies the folder itself under the ensured NewPath with TargetName. Because of
                ' "fail", an item of that name appearing before the copy runs makes the copy fail
                ' instead of being renamed.
                Dim copyRequestBuilder = Utils.AppClient.Drives(DriveIDOrigin).Root.ItemWithPath(OriginalPath).Copy
                Dim requestBody = New Microsoft.Graph.Drives.Item.Items.Item.Copy.CopyPostRequestBody() With {.AdditionalData = New Dictionary(Of String, Object) From {{"@microsoft.graph.conflictBehavior", "fail"}}, .ParentReference = New Models.ItemReference With {.Id = MyDen.ID, .DriveId = DriveIDDestination}, .Name = TargetName}
                Dim rqSingle = copyRequestBuilder.ToPostRequestInformation(requestBody)
                Dim singleHandler = New NativeResponseHandler
                rqSingle.SetResponseHandler(singleHandler)
                ' The native handler keeps the raw HttpResponseMessage, so the Location header can
                ' be read from singleHandler.Value.
                Utils.AppClient.RequestAdapter.SendNoContentAsync(rqSingle).Wait()
                Dim response As HttpResponseMessage = TryCast(singleHandler.Value, HttpResponseMessage)
                If Not response Is Nothing Then
                    If Not response.IsSuccessStatusCode Then
                        Throw New ServiceException(response.ReasonPhrase, response.Headers, CInt(response.StatusCode))
                    End If
                    If response.Headers.Contains("Location") Then
                        Dim itemNewsLoc As String = response.Headers.GetValues("Location").FirstOrDefault
                        PollingList.Add(itemNewsLoc)
                        StartList.Add(itemNewsLoc, NewPath & "/" & TargetName)
                    End If
                End If
            End If
            'a questo punto dovremmo avere tutte le copie di tutti gli elementi originale
            Dim LastError As String = ""
            ' Each round waits 3 seconds, then requests every pending monitor at once with a
            ' separate HttpClient, not through Utils.AppClient. The loop ends once no monitor is
            ' left in progress.
            While PollingList.Count > 0
                Task.Delay(3000).Wait()
                Dim NextPoll As New List(Of String)

                Using httpClient = HttpClientFactory.Create()
                    Dim TaskList As New List(Of Task(Of HttpResponseMessage))
                    Dim MonitorToCopy As New Dictionary(Of String, String)
                    For Each o In PollingList
                        Dim res = httpClient.GetAsync(o)
                        ' Task IDs link each response back to its monitor URL, because responses
                        ' are read in TaskList order without the URL itself.
                        MonitorToCopy.Add(CStr(res.Id), o)
                        TaskList.Add(res)
                    Next
                    Task.WaitAll(TaskList.ToArray)
                    For Each ResMon In TaskList
                        Dim monitorResponse As HttpResponseMessage = ResMon.Result
                        ' A monitor that itself answers with an error stops the whole operation.
                        ' The message names the destination path through StartList.
                        If Not monitorResponse.IsSuccessStatusCode Then
                            Throw New Exception("Error monitoring copy operation for " & StartList(MonitorToCopy(CStr(ResMon.Id))))
                        End If
                        Dim monitorContent = monitorResponse.Content.ReadAsStringAsync.Result
                        Dim jsonContent = JObject.Parse(monitorContent)
                        ' A missing status reads as Nothing, which VB compares as "", so it lands
                        ' in the "not completed" case and is polled again.
                        Dim Status As String = jsonContent("status")?.ToString
                        Select Case Status
                            ' A failed copy is not polled again, and only the last one is
                            ' remembered. The error is raised once the other monitors have
                            ' settled.
                            Case "failed"
                                LastError = MonitorToCopy(CStr(ResMon.Id))
                            Case Is <> "completed"
                                NextPoll.Add(MonitorToCopy(CStr(ResMon.Id)))
                            Case Else
                                ' Only completed copies are recorded, by new item id when the
                                ' monitor reports one and otherwise by path in NewItems, and these
                                ' are what the rollback below deletes.
                                Dim NewItemId As String = jsonContent("resourceId")?.ToString
                                If NewItemId.IsNotEmpty Then
                                    NewItemIds.Add(NewItemId)
                                Else
                                    NewItems.Add(StartList(MonitorToCopy(CStr(ResMon.Id))))
                                End If
                        End Select
                    Next
                End Using
                PollingList = NextPoll
            End While
            ' The thrown Exception reaches the general Catch, which deletes the completed copies
            ' before rethrowing.
            If LastError.IsNotEmpty Then
                Throw New Exception("Copy operation failed for item " & StartList(LastError))
            End If
            'eliminiamo dalla copia gli elementi non desiderati
            For Each itemDel As String In DeleteList.OrderByDescending(Function(V) V)
                Utils.AppClient.Drives(DriveIDDestination).Root.ItemWithPath(itemDel).DeleteAsync().Wait()
            Next
            'Rinominiamo gli elementi che hanno cambiato nomi
            For Each itemRen As KeyValuePair(Of String, String) In Replacements.OrderByDescending(Function(K) K.Key)
                RenameFolder(DriveIDDestination, itemRen.Key, itemRen.Value)
            Next
        Catch ex As AggregateException
            ' Each deletion swallows its own error, so the original exception is the one rethrown.
            ' Copies still in progress were never recorded and are not removed.
            For Each itemId As String In NewItemIds
                Try
                    Utils.AppClient.Drives(DriveIDDestination).Items(itemId).DeleteAsync().Wait()
                Catch
                End Try
            Next
            For Each itemDel As String In NewItems
                Try
                    Utils.AppClient.Drives(DriveIDDestination).Root.ItemWithPath(itemDel).DeleteAsync().Wait()
                Catch
                End Try
            Next
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.Error.Code = "itemAlreadyExists" Then
                        Throw New MSConflictException()
                    End If
                    If apiError.ResponseStatusCode = 403 Then
                        Throw New MSForbiddenException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        Catch ex As Exception
            For Each itemId As String In NewItemIds
                Try
                    Utils.AppClient.Drives(DriveIDDestination).Items(itemId).DeleteAsync().Wait()
                Catch
                End Try
            Next
            For Each itemDel As String In NewItems
                Try
                    Utils.AppClient.Drives(DriveIDDestination).Root.ItemWithPath(itemDel).DeleteAsync().Wait()
                Catch
                End Try
            Next
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Checks the three IDs, reads the event with the application client and maps it to Evento. The
    ''' Prefer header asks Graph to return times in the server's local zone. A 404 becomes
    ''' MSNotFoundException. A missing ShowAs falls back to the enum default before mapping.
    ''' </summary>
    Public Function GetEvent(UserID As String, CalendarID As String, EventID As String) As Evento Implements FunzioniMicrosoft.IMSHelper.GetEvent
        If UserID.IsEmpty Then Throw New Exception("UserID deve essere valorizzato")
        If CalendarID.IsEmpty Then Throw New Exception("CalendarID deve essere valorizzato")
        If EventID.IsEmpty Then Throw New Exception("EventID deve essere valorizzato")

        Try
            Dim msEvento As Microsoft.Graph.Models.Event = Utils.AppClient.Users(UserID).Calendars(CalendarID).Events(EventID).GetAsync(Sub(RO)
                                                                                                                                           ' The filter expands only this extension, so
                                                                                                                                           ' FirstOrDefault returns it or Nothing, and
                                                                                                                                           ' FromAdditionalData then receives Nothing.
                                                                                                                                           RO.QueryParameters.Expand = {"Extensions($filter=Id eq 'Com.ObveTra.Metadata')"}
                                                                                                                                           RO.Headers.Add("Prefer", $"outlook.timezone=""{TimeZoneInfo.Local.Id}""")
                                                                                                                                       End Sub).Result
            Dim ext = msEvento.Extensions?.FirstOrDefault
            Return New Evento With {.Oggetto = msEvento.Subject, .Corpo = msEvento.Body.Content, .DataInizio = msEvento.Start.ToDateTime, .DataFine = msEvento.End.ToDateTime, .IDCalendario = CalendarID, .IDUtente = UserID, .GiornoIntero = msEvento.IsAllDay.Value, .Disponibilita = DispMSToKernel(msEvento.ShowAs.GetValueOrDefault()), .IDEvento = msEvento.Id, .Metadata = MetadataEvento.FromAdditionalData(ext?.AdditionalData)}
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 404 Then
                        Throw New MSNotFoundException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Creates the event first, then posts the metadata extension in a second call. If that second
    ''' call fails, the event already exists without metadata. There is no exception mapping here,
    ''' so errors surface as AggregateException.
    ''' </summary>
    Public Function CreateEvent(Evento As Evento) As Evento Implements FunzioniMicrosoft.IMSHelper.CreateEvent
        If Evento.IDUtente.IsEmpty Then Throw New Exception("IDUtente deve essere valorizzato")
        If Evento.IDCalendario.IsEmpty Then Throw New Exception("IDCalendario deve essere valorizzato")

        ' Kind is set to Unspecified so the "K" specifier writes no offset, and the TimeZone field
        ' alone decides how the time is read. Local and Unspecified inputs use the local zone ID.
        ' A Utc input, such as 14:00 UTC, keeps its clock value and is labelled with the UTC zone
        ' ID instead of being converted.
        Dim inizio = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataInizio, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Local.Id}
        If Evento.DataInizio.Kind = DateTimeKind.Utc Then inizio = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataInizio, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Utc.Id}
        Dim fine = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataFine, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Local.Id}
        If Evento.DataFine.Kind = DateTimeKind.Utc Then fine = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataFine, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Utc.Id}
        ' New time proposals and responses are turned off, and the body is always sent as HTML.
        Dim myEvent = New Microsoft.Graph.Models.Event With {.AllowNewTimeProposals = False, .[Subject] = Evento.Oggetto, .Body = New Microsoft.Graph.Models.ItemBody() With {.Content = Evento.Corpo, .ContentType = Microsoft.Graph.Models.BodyType.Html}, .Start = inizio, .[End] = fine, .ResponseRequested = False, .IsAllDay = Evento.GiornoIntero, .ShowAs = DispKernelToMS(Evento.Disponibilita)}

        Dim res1 = Utils.AppClient.Users(Evento.IDUtente).Calendars(Evento.IDCalendario).Events.PostAsync(myEvent, Sub(RO)
                                                                                                                         RO.Headers.Add("Prefer", $"outlook.timezone=""{TimeZoneInfo.Local.Id}""")
                                                                                                                     End Sub).Result
        ' Times in the response are in the local zone because of the Prefer header on the POST.
        Dim Event2 = New Evento() With {.Oggetto = res1.Subject, .Corpo = res1.Body.Content, .DataInizio = res1.Start.ToDateTime, .DataFine = res1.End.ToDateTime, .IDCalendario = Evento.IDCalendario, .IDUtente = Evento.IDUtente, .IDEvento = res1.Id, .GiornoIntero = res1.IsAllDay.Value, .Disponibilita = DispMSToKernel(res1.ShowAs.GetValueOrDefault())}

        ' The data comes from Metadata.AdditionalDataDict. ModifyEvent instead builds the keys
        ' Company, Type, Code and Other from single properties.
        Dim newExtension As New OpenTypeExtension With {
                .OdataType = "microsoft.graph.openTypeExtension",
                .ExtensionName = "Com.ObveTra.Metadata",
                .AdditionalData = Evento.Metadata.AdditionalDataDict
            }
        Dim resx = Utils.AppClient.Users(Evento.IDUtente).Calendars(Evento.IDCalendario).Events(res1.Id).Extensions.PostAsync(newExtension, Sub(RO)
                                                                                                                                                 ' The retry option allows up to 5 retries, and its
                                                                                                                                                 ' predicate accepts any non-success response.
                                                                                                                                                 RO.Options.Add(New RetryHandlerOption() With {.MaxRetry = 5, .ShouldRetry = Function(delay, attempt, Message) Not Message.IsSuccessStatusCode})
                                                                                                                                                 RO.Headers.Add("Prefer", $"outlook.timezone=""{TimeZoneInfo.Local.Id}""")
                                                                                                                                             End Sub).Result
        Event2.Metadata = MetadataEvento.FromAdditionalData(resx?.AdditionalData)
        Return Event2
    End Function

    ''' <summary>
    ''' Checks the IDs, then PATCHes the event with the extension inside its Extensions collection.
    ''' Times are converted as in CreateEvent. The PATCH response is not used: the event is read
    ''' back with the extension expanded, so the result shows the stored state, metadata included. A
    ''' 404 becomes MSNotFoundException.
    ''' </summary>
    Public Function ModifyEvent(Evento As Evento) As Evento Implements FunzioniMicrosoft.IMSHelper.ModifyEvent
        If Evento.IDUtente.IsEmpty Then Throw New Exception("IDUtente deve essere valorizzato")
        If Evento.IDCalendario.IsEmpty Then Throw New Exception("IDCalendario deve essere valorizzato")
        If Evento.IDEvento.IsEmpty Then Throw New Exception("IDEvento deve essere valorizzato")
        Dim inizio = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataInizio, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Local.Id}
        If Evento.DataInizio.Kind = DateTimeKind.Utc Then inizio = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataInizio, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Utc.Id}
        Dim fine = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataFine, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Local.Id}
        If Evento.DataFine.Kind = DateTimeKind.Utc Then fine = New Microsoft.Graph.Models.DateTimeTimeZone() With {.DateTime = Date.SpecifyKind(Evento.DataFine, DateTimeKind.Unspecified).ToString("yyyy-MM-ddTHH:mm:ss.fffffffK"), .TimeZone = TimeZoneInfo.Utc.Id}
        Dim myEvent = New Microsoft.Graph.Models.Event With {.AllowNewTimeProposals = False, .[Subject] = Evento.Oggetto, .Body = New Microsoft.Graph.Models.ItemBody() With {.Content = Evento.Corpo, .ContentType = Microsoft.Graph.Models.BodyType.Html}, .Start = inizio, .[End] = fine, .IsAllDay = Evento.GiornoIntero, .ResponseRequested = False, .ShowAs = DispKernelToMS(Evento.Disponibilita),
            .Extensions = New List(Of Extension) From {New OpenTypeExtension With {.OdataType = "microsoft.graph.openTypeExtension", .ExtensionName = "Com.ObveTra.Metadata", .AdditionalData = New Dictionary(Of String, Object) From {{"Company", Evento.Metadata.Azienda}, {"Type", Evento.Metadata.Programma}, {"Code", Evento.Metadata.Codice}, {"Other", Evento.Metadata.Altro}}}}
            }


        Try
            Dim res1 = (Utils.AppClient.Users(Evento.IDUtente).Calendars(Evento.IDCalendario).Events(Evento.IDEvento).PatchAsync(myEvent)).Result

            Dim evento2 As Microsoft.Graph.Models.Event = Utils.AppClient.Users(Evento.IDUtente).Calendars(Evento.IDCalendario).Events(Evento.IDEvento).GetAsync(Sub(RO)
                                                                                                                                                                    RO.QueryParameters.Expand = {"Extensions($filter=Id eq 'Com.ObveTra.Metadata')"}
                                                                                                                                                                    RO.Headers.Add("Prefer", $"outlook.timezone=""{TimeZoneInfo.Local.Id}""")
                                                                                                                                                                End Sub).Result
            Dim ext = evento2.Extensions?.FirstOrDefault
            Return New Evento With {.Oggetto = evento2.Subject, .Corpo = evento2.Body.Content, .DataInizio = evento2.Start.ToDateTime, .DataFine = evento2.End.ToDateTime, .IDCalendario = Evento.IDCalendario, .IDUtente = Evento.IDUtente, .GiornoIntero = evento2.IsAllDay.Value, .Disponibilita = DispMSToKernel(evento2.ShowAs.GetValueOrDefault()), .IDEvento = evento2.Id, .Metadata = MetadataEvento.FromAdditionalData(ext?.AdditionalData)}
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 404 Then
                        Throw New MSNotFoundException()
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A 404 is treated as already deleted and the method simply returns. The retry predicate
    ''' excludes 404 and 403, so those are not retried. A 403 is not mapped here and leaves as
    ''' AggregateException.
    ''' </summary>
    Public Sub DeleteEvent(UserID As String, CalendarID As String, EventID As String) Implements FunzioniMicrosoft.IMSHelper.DeleteEvent
        If UserID.IsEmpty Then Throw New Exception("UserID deve essere valorizzato")
        If CalendarID.IsEmpty Then Throw New Exception("CalendarID deve essere valorizzato")
        If EventID.IsEmpty Then Throw New Exception("EventID deve essere valorizzato")

        Try
            Utils.AppClient.Users(UserID).Calendars(CalendarID).Events(EventID).DeleteAsync(Sub(RO)
                                                                                                RO.Options.Add(New RetryHandlerOption() With {.MaxRetry = 3, .ShouldRetry = Function(delay, attempt, Message) Not Message.IsSuccessStatusCode AndAlso Not Message.StatusCode = Net.HttpStatusCode.NotFound AndAlso Not Message.StatusCode = Net.HttpStatusCode.Forbidden})
                                                                                            End Sub).Wait()
        Catch ex As AggregateException
            If Not ex.InnerException Is Nothing Then
                If ex.InnerException.GetType() Is GetType(ODataError) Then
                    Dim apiError As ODataError = ex.InnerException
                    If apiError.ResponseStatusCode = 404 Then
                        Return
                    End If
                ElseIf ex.InnerException.GetType() Is GetType(MSAuthRequiredException) Then
                    Throw ex.InnerException
                End If
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Any value not listed maps to Unknown, the same as Nessuno, so an unrecognised value reads
    ''' back as Nessuno after a round trip.
    ''' </summary>
    Public Shared Function DispKernelToMS(Disp As DisponibilitaEvento) As FreeBusyStatus
        Select Case Disp
            Case DisponibilitaEvento.AltraPostazioneDiLavoro
                Return FreeBusyStatus.WorkingElsewhere
            Case DisponibilitaEvento.Disponibile
                Return FreeBusyStatus.Free
            Case DisponibilitaEvento.FuoriSede
                Return FreeBusyStatus.Oof
            Case DisponibilitaEvento.Nessuno
                Return FreeBusyStatus.Unknown
            Case DisponibilitaEvento.Occupato
                Return FreeBusyStatus.Busy
            Case DisponibilitaEvento.Provvisorio
                Return FreeBusyStatus.Tentative
            Case Else
                Return FreeBusyStatus.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Inverse of DispKernelToMS: each listed value maps back to its partner, and any other value
    ''' becomes Nessuno.
    ''' </summary>
    Public Shared Function DispMSToKernel(Disp As FreeBusyStatus) As DisponibilitaEvento
        Select Case Disp
            Case FreeBusyStatus.WorkingElsewhere
                Return DisponibilitaEvento.AltraPostazioneDiLavoro
            Case FreeBusyStatus.Free
                Return DisponibilitaEvento.Disponibile
            Case FreeBusyStatus.Oof
                Return DisponibilitaEvento.FuoriSede
            Case FreeBusyStatus.Unknown
                Return DisponibilitaEvento.Nessuno
            Case FreeBusyStatus.Busy
                Return DisponibilitaEvento.Occupato
            Case FreeBusyStatus.Tentative
                Return DisponibilitaEvento.Provvisorio
            Case Else
                Return DisponibilitaEvento.Nessuno
        End Select
    End Function

    ''' <summary>
    ''' Reads the user's default calendar with the application client. There is no exception
    ''' mapping, so failures surface as AggregateException.
    ''' </summary>
    Public Function GetUserCalendar(UserID As String) As String Implements IMSHelper.GetUserCalendar
        Dim defaultCalendarId As String = Utils.AppClient.Users(UserID).Calendar.GetAsync().Result.Id
        Return defaultCalendarId
    End Function

    Public Function GetDownloadUrl(DriveID As String, ItemID As String) As String Implements IMSHelper.GetDownloadUrl
        Dim Gr = Utils.GetGraphClientForUser(FunzioniMicrosoft.CurrentLoginMSToken)
        Dim res As String = Nothing
        Dim torep = Gr.Drives(DriveID).Items(ItemID).GetAsync(Sub(Ro)
                                                                  Ro.QueryParameters.Select = {"id", "content.downloadurl"}
                                                              End Sub).Result
        torep.AdditionalData.TryGetValue("@microsoft.graph.downloadUrl", res)
        Return res
    End Function

End Class
