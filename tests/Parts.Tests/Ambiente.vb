' What the parts' tests share: a login on the test database, SQL with parameters, screens run through Init/Load/PreRender.
Friend Module Ambiente
    Public ReadOnly Repo As String = TrovaRepo()

    Private Function TrovaRepo() As String
        For Each D In {Environment.CurrentDirectory, AppDomain.CurrentDomain.BaseDirectory}
            Dim C = New DirectoryInfo(D)
            While C IsNot Nothing AndAlso Not File.Exists(Path.Combine(C.FullName, "PWNET.sln")) : C = C.Parent : End While
            If C IsNot Nothing Then Return C.FullName
        Next
        Return Environment.CurrentDirectory
    End Function

    ' The test's own login (validLicense only here); the screens' dictionaries copied under the site root of Host.
    Function Login() As StrutturaLogin
        Static Copiati As Boolean
        If Not Copiati Then
            For Each A In Directory.GetDirectories(Repo, "Applications", SearchOption.AllDirectories).Where(Function(x) x.Contains("src"))
                For Each F In Directory.GetFiles(A, "*", SearchOption.AllDirectories)
                    For Each Dest In {Path.Combine(Host.Root, "Applications", F.Substring(A.Length + 1)), Path.Combine(Host.Root, "PWNET", "Applications", F.Substring(A.Length + 1))}
                        Directory.CreateDirectory(Path.GetDirectoryName(Dest)) : File.Copy(F, Dest, True)
                    Next
                Next
            Next
            Copiati = True
        End If
        Dim S = TestDb.ConnString
        Dim L = New StrutturaLogin With {.Utente = "pwnet", .Lingua = "IT", .Azienda = "01", .GruppoAzienda = "GRP01", .Gruppo = "AMMINISTRAZIONE", .IDLogin = "L1", .SessionID = "L1_0",
            .DBString = S, .DBAziendaString = S, .DBArchivioString = S, .DBGlobalString = S, .DBAzienda2String = S, .DBType = TelnoVan.TelnoVan.DBType.MySqlServer, .RootPath = Host.Root,
            .TempPath = Path.Combine(Host.Root, "Temp"), .CultureInfo = "it-IT", .ValutaAzienda = "EUR", .NAZIONE = "IT", .validLicense = True}
        ' The company's nation and parameters as the program reads them at login (the seed's 82 and MODALITASTAMPA).
        Using C As New OdbcConnection(S)
            C.Open() : L.ParametriAziendali = New PWKernel.FunzioniPegasoWeb(L).CreaHashParametriAziendali(C, L.Azienda)
        End Using
        L.NazioneAzienda = CStr(Sql("SELECT NAZIONE FROM an_aziende WHERE CODICE=?", L.Azienda))
        Return L
    End Function

    Function Sql(Testo As String, ParamArray Valori As Object()) As Object
        Using C As New OdbcConnection(TestDb.ConnString)
            C.Open()
            Dim Cmd As New OdbcCommand(Testo, C)
            For Each V In Valori : Cmd.Parameters.AddWithValue("", V) : Next
            If Testo.TrimStart.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then Return Cmd.ExecuteScalar()
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Function Log() As String
        Dim D = Path.Combine(Host.Root, "LOG")
        If Not Directory.Exists(D) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(D).SelectMany(Function(f) File.ReadAllLines(f)).Reverse().Take(8).Select(Function(l) Left(l, 600)))
    End Function

    ' A screen (UserControl) of a part serving Default.aspx?Query (or Query posted as the form, as AjaxExecute's POST sends it) with the login in the session: Init, Load, PreRender, rendering.
    Function Schermo(C As Control, Query As String, Optional L As StrutturaLogin = Nothing, Optional Post As Boolean = False) As String
        Dim P = If(Post, Host.Pagina(Of Host.Sito)("Default.aspx", "", Text.Encoding.UTF8.GetBytes(Query), "application/x-www-form-urlencoded"), Host.Pagina(Of Host.Sito)("Default.aspx", Query))
        P.Session("PWLOGIN") = If(L, Login())
        ' As the site's markup serves the screens (AutoEventWireup false): the code's Handles Me.Load runs once.
        If TypeOf C Is TemplateControl Then GetType(TemplateControl).GetProperty("AutoEventWireup", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(C, False)
        P.Controls.Add(C)
        For Each M In {"InitRecursive", "LoadRecursive", "PreRenderRecursiveInternal"}
            Dim Mi = GetType(Control).GetMethod(M, BindingFlags.NonPublic Or BindingFlags.Instance)
            Mi.Invoke(C, If(Mi.GetParameters.Length = 1, {CObj(Nothing)}, Nothing))
        Next
        Dim S As New StringWriter
        C.RenderControl(New HtmlTextWriter(S))
        Return S.ToString
    End Function
End Module
