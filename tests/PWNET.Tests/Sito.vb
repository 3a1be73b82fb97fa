' A browser session on the started site (scripts/start.sh; PWNET_URL overrides http://127.0.0.1:8080/) and the test data helpers
Public Class Sito
    ''' <summary>
    ''' Leggi appends relative paths directly to Base, so a PWNET_URL override also needs its
    ''' trailing slash, or the host and page name run together.
    ''' </summary>
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")
    ''' <summary>
    ''' Read once, when the class is first used, from the seeded pwnet user; NuovoUtente gives every
    ''' new user this same hash, and PasswordScadutaCambiata checks that it has changed.
    ''' </summary>
    Public Shared ReadOnly Hash As String = CStr(Valore("SELECT PASSWORD FROM an_utenti WHERE CODICE='pwnet'")) ' password "pwnet", DATAPASSWORD 20240101
    ''' <summary>
    ''' One container per instance makes each Sito its own browser session: cookies set by one
    ''' response go back on that object's later requests, and a new Sito starts with none.
    ''' </summary>
    Private ReadOnly Cookies As New CookieContainer
    ''' <summary>
    ''' Headers of the latest response Leggi read, replaced on each call.
    ''' </summary>
    Public Intestazioni As WebHeaderCollection

    ''' <summary>
    ''' Sends a GET when Dati is Nothing and a form POST of its UTF-8 bytes otherwise, even when it
    ''' is empty; returns the whole body as text, while error statuses raise a WebException from
    ''' GetResponse and fail the test.
    ''' </summary>
    Public Function Leggi(ByVal Url As String, Optional ByVal Dati As String = Nothing) As String
        Dim R = CType(WebRequest.Create(Base & Url), HttpWebRequest)
        R.CookieContainer = Cookies
        R.Timeout = 120000
        If Dati IsNot Nothing Then
            R.Method = "POST"
            R.ContentType = "application/x-www-form-urlencoded"
            Dim B = Text.Encoding.UTF8.GetBytes(Dati)
            Using S = R.GetRequestStream() : S.Write(B, 0, B.Length) : End Using
        End If
        Using Risposta = CType(R.GetResponse(), HttpWebResponse), L As New StreamReader(Risposta.GetResponseStream())
            ' Kept before the Using block disposes the response.
            Intestazioni = Risposta.Headers
            Return L.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Every AJAX action goes to this one page, with the app and its action carried in the posted
    ''' form.
    ''' </summary>
    Public Function Ajax(ByVal Dati As String) As String
        Return Leggi("ExecuteAjax.aspx", Dati)
    End Function

    ''' <summary>Signs in (company and group given when not empty) and opens the desktop page; returns the IDLogin of the tabs.</summary>
    Public Function Entra(ByVal Utente As String, Optional ByVal Pwd As String = "pwnet", Optional ByVal Azienda As String = "", Optional ByVal Gruppo As String = "") As String
        ' The home page is opened first, as a browser does, in the same cookie session that the
        ' login then posts from.
        Leggi("HomePage.aspx")
        ' The values are joined without URL encoding, so they must not contain & or =.
        Dim R = Ajax("app=login&container=PWNETPopUpContainer&user=" & Utente & "&pass=" & Pwd & "&company=" & Azienda & "&group=" & Gruppo)
        Assert.Contains("HomePage.aspx?pwazione=caricaapplicazioni", R)
        ' The digits after idlogin= are the login's key, which the tests look up as pw_user.CHIAVE
        ' and pw_user_session.CHIAVELOGIN.
        Dim M = Text.RegularExpressions.Regex.Match(Leggi("HomePage.aspx?pwazione=caricaapplicazioni&app=DESKTOP&page=1"), "default\.aspx\?idlogin=(\d+)")
        Assert.True(M.Success)
        Return M.Groups(1).Value
    End Function

    ''' <summary>
    ''' Each call opens and closes its own connection; values bind by position to the ? marks, in
    ''' order.
    ''' </summary>
    Public Shared Sub Esegui(ByVal SQL As String, ParamArray Valori As Object())
        Using DB As New OdbcConnection(TestDb.ConnString)
            DB.Open()
            Dim Cmd As New OdbcCommand(SQL, DB)
            For Each V In Valori : Cmd.Parameters.AddWithValue("?", V) : Next
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, Nothing when there are no rows; callers convert
    ''' it with CInt, CLng or CStr.
    ''' </summary>
    Public Shared Function Valore(ByVal SQL As String, ParamArray Valori As Object()) As Object
        Using DB As New OdbcConnection(TestDb.ConnString)
            DB.Open()
            Dim Cmd As New OdbcCommand(SQL, DB)
            For Each V In Valori : Cmd.Parameters.AddWithValue("?", V) : Next
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A user of its own (password "pwnet") with one access per "company/group" given; returns its code.</summary>
    Public Shared Function NuovoUtente(Optional ByVal GiorniValidita As Integer = 0, Optional ByVal Accessi As String = "01/AMMINISTRAZIONE") As String
        ' "t" plus 9 hex digits makes a 10-character code that differs on each call.
        Dim U = "t" & Guid.NewGuid().ToString("N").Substring(0, 9)
        Esegui("INSERT INTO an_utenti (CODICE,UTENTE,NOME,COGNOME,PASSWORD,DATAPASSWORD,LINGUA,GIORNIVALIDITAPASSWORD,CULTUREINFO,GRUPPOAZIENDE) VALUES (?,?,'Test','PWNET',?,20240101,'IT',?,'it-IT','GRP01')", U, U, Hash, GiorniValidita)
        ' Only the first access listed is marked as the default; each later one gets 0.
        Dim Predefinito = 1
        ' For example "01/AMMINISTRAZIONE,01/Gx,Ty/AMMINISTRAZIONE" inserts three rows, and only
        ' (01, AMMINISTRAZIONE) is the default; an entry without "/" throws at Split(...)(1).
        For Each A In Accessi.Split(","c)
            ' The key is MAX+1, worked out inside the insert's own SELECT.
            Esegui("INSERT INTO pw_accessi (CHIAVE,UTENTE,AZIENDA,GRUPPO,PROGRAMMA,TIMEOUT,PAGINA,PREDEFINITO,STATO) SELECT COALESCE(MAX(CHIAVE),0)+1,?,?,?,'DESKTOP',500,1,?,'' FROM pw_accessi",
                   U, A.Split("/"c)(0), A.Split("/"c)(1), Predefinito)
            Predefinito = 0
        Next
        Return U
    End Function

    ''' <summary>
    ''' Removes everything a test user can leave behind: sessions, logins, accesses, password
    ''' history and notifications, with the user record itself deleted last.
    ''' </summary>
    Public Shared Sub Elimina(ByVal Utente As String)
        For Each T In {"DELETE FROM pw_user_session WHERE UTENTE=?", "DELETE FROM pw_user WHERE UTENTE=?", "DELETE FROM pw_accessi WHERE UTENTE=?",
                       "DELETE FROM an_utenti_pwhist WHERE CODICE=?", "DELETE FROM pw_notifiche WHERE UTENTENOTIFICA=?", "DELETE FROM an_utenti WHERE CODICE=?"}
            Esegui(T, Utente)
        Next
    End Sub
End Class
