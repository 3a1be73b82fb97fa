Imports System.Reflection
Public Class Probe
    <Fact>
    Public Sub MapPathProbe()
        Dim Root = Path.Combine(Path.GetTempPath(), "wcprobe") : Directory.CreateDirectory(Root)
        AppDomain.CurrentDomain.SetData(".appPath", Root & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appId", "probe")
        AppDomain.CurrentDomain.SetData(".hostingVirtualPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingInstallDir", Root)
        Dim Ctx As New HttpContext(New HttpRequest(Path.Combine(Root, "Default.aspx"), "http://localhost/Default.aspx", "a=1"), New HttpResponse(New StringWriter()))
        HttpContext.Current = Ctx
        Console.WriteLine("apppath " & HttpRuntime.AppDomainAppPath & " v " & HttpRuntime.AppDomainAppVirtualPath)
        For Each a In {"Applications\SelezionaData\Dictionary", "Applications/WebWindow/Dictionary", "../../Temp"}
            Try
                Console.WriteLine("map " & Ctx.Server.MapPath(a))
            Catch ex As Exception
                Console.WriteLine("maperr " & ex.Message)
            End Try
        Next
        Dim P As New Page()
        For Each f In GetType(Page).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
            If f.FieldType Is GetType(HttpContext) Then Console.WriteLine("field " & f.Name)
        Next
        Console.WriteLine("url " & Ctx.Request.Url.AbsoluteUri)
    End Sub
End Class
