' Keeps the Microsoft 365 side of the kernel: a helper contract, the shared state around it, and
' the data types that move between pages and Graph. MSHelper is the switch, and both shared
' functions that call it check MSConfigured first, returning Nothing or an empty list when it is
' unset. For login, AddMSToken stores a Microsoft token under the PW access token, and later
' requests find it again from their Authorization Bearer header through CurrentLoginMSToken and
' IsCurrentlyLoggedIn. Folder lookups turn per-application, per-company configuration into a
' DocumentPath, whose site/drive/path text also decides its equality. Password is the per-process
' key that the options classes use to put themselves into URLs.
Imports System.Collections.Concurrent
Imports PWKernel.Modelli.FunzioniMicrosoft.Calendario

''' <summary>
''' Kernel side of the Microsoft 365 (Entra/Graph) documents: the types and the helper contract that
''' 005 ObnoNo implements and sets in MSHelper. Without an SSO configuration MSHelper stays Nothing,
''' MSConfigured is False and the callers skip SharePoint.
''' </summary>
Public Class FunzioniMicrosoft

    ''' <summary>
    ''' Only MSConfigured and the two lookup functions below read it, so assigning it is what turns
    ''' the SharePoint features on.
    ''' </summary>
    Public Shared MSHelper As IMSHelper
    ''' <summary>Per-process key for the options and values the pages pass encrypted in URLs.</summary>
    Public Shared ReadOnly Password As String = System.Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Keyed by the PW access token, and concurrent because parallel requests read and write it at
    ''' the same time.
    ''' </summary>
    Private Shared ReadOnly MSTokens As New ConcurrentDictionary(Of String, TelnoVan.IMSTokenHelper)

    Public Shared ReadOnly Property MSConfigured As Boolean
        Get
            Return MSHelper IsNot Nothing
        End Get
    End Property

    ''' <summary>Links a Microsoft token to the PW access token (the Bearer of later requests).</summary>
    Public Shared Sub AddMSToken(AccessToken As String, MSToken As TelnoVan.IMSTokenHelper)
        ' An empty access token or a missing Microsoft token is ignored without error, so
        ' CurrentLoginMSToken later returns Nothing for that Bearer.
        If String.IsNullOrEmpty(AccessToken) OrElse MSToken Is Nothing Then Exit Sub
        ' The indexer adds or replaces, so logging in again with the same access token keeps only
        ' the newest Microsoft token.
        MSTokens(AccessToken) = MSToken
    End Sub

    ''' <summary>The Microsoft token of the current request's Bearer, Nothing when there is none.</summary>
    Public Shared ReadOnly Property CurrentLoginMSToken As TelnoVan.IMSTokenHelper
        Get
            ' Outside a web request HttpContext.Current is Nothing, and the header text falls back
            ' to "", which ends in Nothing below.
            Dim Auth As String = If(HttpContext.Current?.Request.Headers("Authorization"), "")
            ' The prefix match ignores case and drops seven characters, so "bearer  abc " becomes
            ' "abc"; a header without the prefix is looked up as it stands.
            If Auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Auth = Auth.Substring(7).Trim()
            Dim Token As TelnoVan.IMSTokenHelper = Nothing
            ' An empty value is never looked up, which matches AddMSToken refusing empty keys.
            If Auth <> "" AndAlso MSTokens.TryGetValue(Auth, Token) Then Return Token
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property IsCurrentlyLoggedIn As Boolean
        Get
            Dim Token = CurrentLoginMSToken
            ' An expired token stays in the dictionary but counts as logged out here.
            Return Token IsNot Nothing AndAlso Not Token.Expired
        End Get
    End Property

    ''' <summary>
    ''' Folder of a record of Applicazione: the path saved on the record (MSPATH), when asked and
    ''' present, else the configured template with {AZIENDA} and {CODICE} replaced. Configuration is
    ''' looked up by company, then under "". Nothing when not configured.
    ''' </summary>
    Public Shared Function RecuperaPercorsoDaConfApp(DBSys As OdbcConnection, DBSysTran As OdbcTransaction, DBData As OdbcConnection, DBDataTran As OdbcTransaction,
                                                     Login As StrutturaLogin, Applicazione As String, Codice As String, Optional UsaPercorsoSalvato As Boolean = True) As DocumentPath
        ' Each early Nothing means the application has no SharePoint folder, so callers skip it.
        If Not MSConfigured Then Return Nothing
        Dim ConfApp As Dictionary(Of String, DocumentConfiguration) = Nothing, Conf As DocumentConfiguration = Nothing
        If Not MSHelper.GetDocumentsConfiguration().TryGetValue(Applicazione, ConfApp) Then Return Nothing
        ' The company entry wins over the shared "" entry. Login.Azienda & "" turns a Nothing
        ' company into "", so such a login goes straight to the default.
        If Not ConfApp.TryGetValue(Login.Azienda & "", Conf) AndAlso Not ConfApp.TryGetValue("", Conf) Then Return Nothing
        ' The saved path is read only when it is asked for and both the table and the key column
        ' are configured; otherwise the template is used directly.
        If UsaPercorsoSalvato AndAlso Not String.IsNullOrEmpty(Conf.Tabella) AndAlso Not String.IsNullOrEmpty(Conf.CampoCodice) Then
            Using Cmd As New OdbcCommand("SELECT MSPATH FROM " & Conf.Tabella & " WHERE " & Conf.CampoCodice & " = ?", DBData, DBDataTran)
                Cmd.Parameters.AddWithValue("?", Codice & "")
                ' With no matching record ExecuteScalar gives Nothing, and an empty MSPATH gives
                ' DBNull; & "" turns both into "", so either one falls through to the template.
                Dim Salvato As String = Cmd.ExecuteScalar() & ""
                ' The saved text is parsed as site/drive/path, so "Sito/Documenti/Clienti/C5"
                ' gives site Sito, drive Documenti and path Clienti/C5.
                If Salvato.Trim() <> "" Then Return New DocumentPath(Salvato)
            End Using
        End If
        ' Path "Clienti/{AZIENDA}/{CODICE}" with Azienda "01" and Codice "C5" gives
        ' "Clienti/01/C5". The replacements are case-sensitive, and a Nothing Path gives an empty
        ' path.
        Return New DocumentPath(Conf.SiteName, Conf.DriveName, (Conf.Path & "").Replace("{AZIENDA}", Login.Azienda & "").Replace("{CODICE}", Codice & ""))
    End Function

    Public Shared Function RecuperaFileDaSharePoint(DriveID As String, Percorso As String) As List(Of DriveItem)
        ' An empty list instead of Nothing lets callers loop over the result without a check.
        If Not MSConfigured Then Return New List(Of DriveItem)
        Return MSHelper.GetItemsFromSharePointFolder(DriveID, Percorso)
    End Function

    ''' <summary>
    ''' The Graph operations the kernel calls through MSHelper: drive folders and files, uploads
    ''' tracked as DriveItemFileUpload, calendar events, and the documents configuration keyed by
    ''' application and then by company.
    ''' </summary>
    Public Interface IMSHelper
        Function GetItemsFromSharePointFolder(DriveId As String, FolderPath As String, Optional DoNotUpdate As Boolean = False) As List(Of DriveItem)
        Function GetDriveIdFromSite(SiteName As String, Optional DriveName As String = "Documents") As String
        Function DoesPathExist(DriveID As String, FolderPath As String, Optional DoNotUpdate As Boolean = False) As DocumentPathIDs
        Sub RemoveToken(TokenHelper As TelnoVan.IMSTokenHelper)
        Function GetDocumentsConfiguration() As Dictionary(Of String, Dictionary(Of String, DocumentConfiguration))
        Function DoesItemExist(DriveID As String, ItemID As String) As Boolean
        Function BeginUploadFile(Options As SharepointDocumentUlpoadOptions, FilePath As String, NomeFile As String, TipoDoc As String, NumeroDoc As String, DataDoc As Date) As DriveItemFileUpload
        Sub CancelFailedFileUpload(ItemGuid As String)
        Function GetUploadingItemsToSharePointFolder(DriveId As String, FolderID As String) As List(Of DriveItemFileUpload)
        Sub DeleteFile(DriveID As String, ItemID As String)
        Sub EditFilePWProperties(Options As SharepointDocumentModifyOptions, TipoDoc As String, NumeroDoc As String, DataDoc As Date)
        Function CreateFolder(DriveID As String, ItemID As String, FolderName As String) As DriveItemFolder
        Function CreatePath(DriveID As String, Path As String) As DriveItemFolder
        Sub MoveFolder(OriginalPath As DocumentPath, NewPath As DocumentPath, Optional NewName As String = Nothing)
        Sub RenameFolder(DriveID As String, OriginalPath As String, NewName As String)
        Sub CopyFolderAndWait(DriveIDOrigin As String, OriginalPath As String, DriveIDDestination As String, NewPath As String, NewName As String, Replacements As Dictionary(Of String, String), DeleteList As List(Of String))
        Function GetEvent(UserID As String, CalendarID As String, EventID As String) As Evento
        Function CreateEvent(Evento As Evento) As Evento
        Function ModifyEvent(Evento As Evento) As Evento
        Sub DeleteEvent(UserID As String, CalendarID As String, EventID As String)
        Function GetUserCalendar(UserID As String) As String
        Function GetDownloadUrl(DriveID As String, ItemID As String) As String
    End Interface

    ''' <summary>Where an application's documents live; Path may hold {AZIENDA} and {CODICE}.</summary>
    Public Class DocumentConfiguration
        Public SiteName As String
        ''' <summary>
        ''' Used when the configuration leaves the drive unset; it is the same default
        ''' GetDriveIdFromSite takes.
        ''' </summary>
        Public DriveName As String = "Documents"
        Public Path As String
        ''' <summary>Table and key column whose MSPATH holds a path saved on the record.</summary>
        Public Tabella As String
        Public CampoCodice As String
    End Class

    ''' <summary>A folder as "site/drive/path".</summary>
    Public Class DocumentPath
        Public SiteName As String
        Public DriveName As String
        Public Path As String
        Public Sub New()
        End Sub
        Public Sub New(SiteName As String, DriveName As String, Path As String)
            ' Leading and trailing slashes are cut, so "/a/b/" and "a/b" give the same text and
            ' compare equal.
            Me.SiteName = SiteName : Me.DriveName = DriveName : Me.Path = (Path & "").Trim("/"c)
        End Sub
        Public Sub New(Percorso As String)
            ' The split stops at three parts, so later slashes stay in Path: "/Sito/Doc/a/b/"
            ' gives Sito, Doc and "a/b". Text with no slash, such as "Sito", leaves DriveName
            ' Nothing and Path "".
            Dim Parti = (Percorso & "").Trim("/"c).Split({"/"c}, 3)
            SiteName = Parti(0)
            If Parti.Length > 1 Then DriveName = Parti(1)
            Path = If(Parti.Length > 2, Parti(2), "")
        End Sub
        Public ReadOnly Property ParentPath As DocumentPath
            Get
                ' The parent of "a/b/c" is "a/b" and the parent of "a" is ""; site and drive are
                ' kept.
                Dim i = (Path & "").LastIndexOf("/"c)
                Return New DocumentPath(SiteName, DriveName, If(i < 0, "", Path.Substring(0, i)))
            End Get
        End Property
        Public ReadOnly Property FolderName As String
            Get
                ' Takes the text after the last slash, so "a/b/c" gives "c"; with no slash
                ' LastIndexOf is -1 and the whole path comes back.
                Return (Path & "").Substring((Path & "").LastIndexOf("/"c) + 1)
            End Get
        End Property
        Public Overrides Function ToString() As String
            ' Nothing parts print as empty text, so a path holding only site "Sito" shows as
            ' "Sito//".
            Return SiteName & "/" & DriveName & "/" & Path
        End Function
        Public Shared Widening Operator CType(P As DocumentPath) As String
            Return P?.ToString()
        End Operator
        ''' <summary>
        ''' Equality compares the ToString text, so separate instances with the same parts are
        ''' equal, and two Nothing values are equal.
        ''' </summary>
        Public Shared Operator =(A As DocumentPath, B As DocumentPath) As Boolean
            Return CStr(A) = CStr(B)
        End Operator
        Public Shared Operator <>(A As DocumentPath, B As DocumentPath) As Boolean
            Return CStr(A) <> CStr(B)
        End Operator
    End Class

    Public Class DocumentPathIDs
        Public DriveID As String
        Public FolderID As String
        Public Sub New()
        End Sub
        Public Sub New(DriveID As String, FolderID As String)
            Me.DriveID = DriveID : Me.FolderID = FolderID
        End Sub
        Public Shared Operator =(A As DocumentPathIDs, B As DocumentPathIDs) As Boolean
            ' Nothing equals only Nothing. Otherwise both IDs must match, and VB string comparison
            ' treats a Nothing ID like "".
            If A Is Nothing OrElse B Is Nothing Then Return A Is B
            Return A.DriveID = B.DriveID AndAlso A.FolderID = B.FolderID
        End Operator
        Public Shared Operator <>(A As DocumentPathIDs, B As DocumentPathIDs) As Boolean
            Return Not A = B
        End Operator
    End Class

    Public MustInherit Class DriveItem
        Public ID As String
        Public IDPadre As String
        Public SharepointID As String
        Public Nome As String
        Public Url As String
        Public DataInserimento As Date
        Public UtenteCreazione As String
        Public ReadOnly Property IsFolder As Boolean
            Get
                ' Decided by runtime type, so a DriveItemFileTemp counts as a file.
                Return TypeOf Me Is DriveItemFolder
            End Get
        End Property
        Public ReadOnly Property IsFile As Boolean
            Get
                Return TypeOf Me Is DriveItemFile
            End Get
        End Property
    End Class

    Public Class DriveItemFolder : Inherits DriveItem
        ''' <summary>
        ''' Created with the folder, so a new folder's child list is never Nothing.
        ''' </summary>
        Public Figli As New List(Of DriveItem)
    End Class

    Public Class DriveItemFile : Inherits DriveItem
        Public Mime As String
        ''' <summary>"True" or "False", as text.</summary>
        Public HasDownloadUrl As String
        Public DataDocumento As Integer
        Public TipoDocumento As String
        Public Numero As String
        Public Descrizione As String
    End Class

    ''' <summary>A file still uploading, shown with its upload status.</summary>
    Public Class DriveItemFileTemp : Inherits DriveItemFile
        Public Status As UploadStatus
    End Class

    Public Class UploadStatus
        Public Completed As Boolean
        Public IsSuccess As Boolean
        Public IsError As Boolean
        Public ErrorDescription As String
        Public UploadPercentage As Double
        Public ItemdID As String
        Public TempItemdID As String
    End Class

    Public Class DriveItemFileUpload
        ''' <summary>
        ''' Set once when the instance is built, giving each upload an identity that does not depend
        ''' on its file name or path.
        ''' </summary>
        Public ReadOnly Guid As System.Guid = System.Guid.NewGuid()
        Public FilePath As String
        Public FileName As String
        Public OnlinePath As DocumentPath
        Public OnlinePathIDs As DocumentPathIDs
        Public TipoDocumento As String
        Public Numero As String
        Public Descrizione As String
        Public DataDocumento As Integer
        ''' <summary>
        ''' Created with the upload, so readers of Status never find Nothing on a new instance.
        ''' </summary>
        Public Status As New UploadStatus
        Public UploadTask As Task
    End Class

    ''' <summary>Options a page hands to the upload popup, passed in the URL as Crypted.</summary>
    Public Class SharepointDocumentUlpoadOptions
        Public SessionID As String
        Public Percorso As DocumentPath
        Public IDPercorso As DocumentPathIDs
        Public OnSuccessScript As String
        Public TipoDocDefault As String
        Public FiltroPopUpTipoDoc As String
        Public ReadOnly Property Crypted As String
            Get
                ' Json.NET serializes the runtime object, so a SharepointDocumentModifyOptions
                ' also carries its item fields. The JSON is encrypted with Password, which is new
                ' in every process, so the text matches only the key of the process that made it.
                Return TelnoVan.TelnoVan.AES_CryptB64String(Newtonsoft.Json.JsonConvert.SerializeObject(Me), Password, True)
            End Get
        End Property
    End Class

    Public Class SharepointDocumentModifyOptions : Inherits SharepointDocumentUlpoadOptions
        Public ItemID As String
        Public NomeFile As String
        Public DataDocOrignale As Integer
        Public NumDocOrignale As String
        Public TipoDocOrignale As String
    End Class

    ''' <summary>
    ''' Base of the Graph errors. The subclasses only tag the kind, so callers can catch one kind or
    ''' all of them through MSException.
    ''' </summary>
    Public Class MSException : Inherits Exception
        Public Sub New(Optional Messaggio As String = Nothing)
            MyBase.New(Messaggio)
        End Sub
    End Class
    Public Class MSAuthRequiredException : Inherits MSException
    End Class
    Public Class MSForbiddenException : Inherits MSException
    End Class
    Public Class MSConflictException : Inherits MSException
    End Class
    Public Class MSNotFoundException : Inherits MSException
    End Class

End Class
