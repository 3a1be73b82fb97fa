' Hosts controls outside IIS: a worker request over a temp site folder, a Page bound to it, PreRender and rendering.
Friend Module Host
    ''' <summary>
    ''' A new folder per run, named with a GUID, serves as the physical root of the hosted site.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "wctest_" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Runs once, on the module's first use, before any request is built: the AppDomain entries
    ''' give System.Web the application's physical and virtual paths, so path mapping resolves under
    ''' Root. The folder is removed when the domain unloads or the process exits.
    ''' </summary>
    Sub New()
        Directory.CreateDirectory(Root)
        For Each K In {".appPath", ".hostingInstallDir"} : AppDomain.CurrentDomain.SetData(K, Root & "/") : Next
        For Each K In {".appVPath", ".hostingVirtualPath"} : AppDomain.CurrentDomain.SetData(K, "/") : Next
        AppDomain.CurrentDomain.SetData(".appId", "wctest")
        Dim Pulisci As EventHandler = Sub() If Directory.Exists(Root) Then Directory.Delete(Root, True)
        AddHandler AppDomain.CurrentDomain.DomainUnload, Pulisci : AddHandler AppDomain.CurrentDomain.ProcessExit, Pulisci
    End Sub

    Function Accesso() As StrutturaLogin
        ' The fixed DBString is what controls encrypt into their markup, so tests can compare it
        ' after decrypting.
        Return New StrutturaLogin With {.Utente = "test", .Lingua = "IT", .Azienda = "01", .IDLogin = "L1", .SessionID = "S1", .RootPath = Root, .DBString = "Driver={MariaDB Unicode};Database=pwnet;"}
    End Function

    ''' <summary>
    ''' Voci alternates key and value; an odd count fails at Voci(I + 1). The file is always named
    ''' application.it.
    ''' </summary>
    Sub Dizionario(Cartella As String, ParamArray Voci As String())
        Dim D = Path.Combine(Root, Cartella) : Directory.CreateDirectory(D)
        Dim X = New XElement("dictionary")
        For I = 0 To Voci.Length - 1 Step 2 : X.Add(New XElement("item", New XAttribute("key", Voci(I)), Voci(I + 1))) : Next
        X.Save(Path.Combine(D, "application.it"))
    End Sub

    ' A Page of type T serving Pagina?Query (POST of Corpo when given), with a session.
    Function Pagina(Of T As {Page, New})(Optional Url As String = "Default.aspx", Optional Query As String = "", Optional Corpo As Byte() = Nothing, Optional TipoCorpo As String = Nothing) As T
        Dim Ctx As New HttpContext(New Richiesta(Url, Query, Corpo, TipoCorpo))
        ' An in-process session container with a 20-minute timeout is attached, so code reading
        ' Session finds one.
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(Ctx, New SessionState.HttpSessionStateContainer("SRV", New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        HttpContext.Current = Ctx
        Dim P As New T
        ' Page's non-public SetContext binds the page to the context, so Request and Session work
        ' without running the page's request cycle.
        GetType(Page).GetMethod("SetContext", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(P, {Ctx})
        Return P
    End Function

    ' Runs the PreRender pass of C (and of the children it adds) on a page, then renders it.
    Function Render(C As Control, Optional P As Page = Nothing) As String
        If P Is Nothing Then P = Pagina(Of Sito)()
        ' Adding C to the page gives it a Page and a naming container before PreRender.
        P.Controls.Add(C)
        ' PreRenderRecursiveInternal raises PreRender on C and then on its children, including
        ' children created during C's own PreRender, which plain rendering would skip.
        GetType(Control).GetMethod("PreRenderRecursiveInternal", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(C, Nothing)
        Dim S As New StringWriter
        C.RenderControl(New HtmlTextWriter(S))
        Return S.ToString
    End Function

    ' The page of a site whose markup puts the controls inside its server form.
    Class Sito : Inherits Page
        Sub New()
            EnableEventValidation = False
        End Sub
        Public Overrides Sub VerifyRenderingInServerForm(C As Control)
        End Sub
    End Class

    Private Class Richiesta : Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly Corpo As Byte(), TipoCorpo As String
        Sub New(Pagina As String, Query As String, Corpo As Byte(), TipoCorpo As String)
            ' The virtual root "/" maps to Root; the response goes to a StringWriter no one reads.
            MyBase.New("/", Root & "/", Pagina, Query, New StringWriter)
            Me.Corpo = Corpo : Me.TipoCorpo = TipoCorpo
        End Sub
        Public Overrides Function MapPath(V As String) As String
            Return Path.Combine(Root, V.TrimStart("/"c))
        End Function
        Public Overrides Function GetHttpVerbName() As String
            ' A body makes the request a POST; with no body it is a GET and no entity headers are
            ' reported.
            Return If(Corpo Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetKnownRequestHeader(I As Integer) As String
            If Corpo Is Nothing Then Return Nothing
            If I = HeaderContentType Then Return TipoCorpo
            If I = HeaderContentLength Then Return Corpo.Length.ToString
            Return Nothing
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Corpo
        End Function
        ''' <summary>
        ''' The whole body counts as preloaded, so ASP.NET reads the posted form from
        ''' GetPreloadedEntityBody alone.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class
End Module
