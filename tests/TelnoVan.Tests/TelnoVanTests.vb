''' <summary>
''' Exercises the TelnoVan utility library and PWPasswordManager against the test database:
''' encryption round trips, string validation per match type, an expression and calendar helpers,
''' dictionary files, page configuration, application lists, counters with record locks, and
''' password hashing. Every TelnoVan is built from Accesso, a login for company 01 whose three
''' database strings all point at TestDb. Esegui runs one parameterized statement on its own
''' connection to seed or clear rows. Tests that seed rows first delete leftovers with the same key,
''' and the assembly-wide RipristinoDatabase attribute puts changed tables back after each test.
''' </summary>
Public Class TelnoVanTests
    Private Shared Function Utility() As TelnoVan.TelnoVan
        Return New TelnoVan.TelnoVan(Accesso())
    End Function

    Private Shared Function Accesso() As TelnoVan.TelnoVan.StrutturaLogin
        Return New TelnoVan.TelnoVan.StrutturaLogin With {.Utente = "test", .Azienda = "01", .DBType = TelnoVan.TelnoVan.DBType.MySQL, .IDLogin = "T1", .SessionID = "T1_0",
            .DBString = TestDb.ConnString, .DBAziendaString = TestDb.ConnString, .DBGlobalString = TestDb.ConnString, .RootPath = Path.GetTempPath(), .validLicense = True}
    End Function

    ''' <summary>
    ''' Values bind by position to the ? markers in SQL, in the order given.
    ''' </summary>
    Private Shared Sub Esegui(ByVal SQL As String, ParamArray Valori As Object())
        Using DB As New OdbcConnection(TestDb.ConnString)
            DB.Open()
            Dim Cmd As New OdbcCommand(SQL, DB)
            For Each V In Valori : Cmd.Parameters.AddWithValue("?", V) : Next
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub CryptDataRoundTrip()
        ' The sample holds a single quote and a semicolon, so the round trip is checked on text
        ' that looks like a connection string.
        Dim U = Utility(), S = "Driver={MariaDB Unicode};Pwd=p'w;"
        Assert.NotEqual(S, U.CryptData(S))
        Assert.Equal(S, U.DecryptData(U.CryptData(S)))
        ' The static AES pair must round-trip non-ASCII text ("è") with the same key.
        Assert.Equal("è segreto", TelnoVan.TelnoVan.AES_DecryptB64String(TelnoVan.TelnoVan.AES_CryptB64String("è segreto", "k", True), "k", True))
    End Sub

    <Fact>
    Public Sub ValidateStringTreatments()
        Dim U = Utility(), M = GetType(TelnoVan.TelnoVan.MatchType)
        For Each Nome In {"SQL", "SqlString", "Stringa", "AlphaNumeric", "Exact", "Generico", "Intero", "Folder"}
            ' Each of these eight match types is expected to double the quote and the backslash:
            ' "O'Brien \ x" becomes "O''Brien \\ x".
            Assert.Equal("O''Brien \\ x", U.ValidateString("O'Brien \ x", CType([Enum].Parse(M, Nome), TelnoVan.TelnoVan.MatchType)))
        Next
        Assert.Equal("O''Brien", U.ValidateString("O'Brien"))
        ' OnlyNumbers keeps the digits only: "a1b2 c3" gives "123". EMail extracts the address
        ' without the closing dot, FileSystemName turns "/" into "-", and StrictMatch escapes the
        ' quote with a backslash.
        Assert.Equal("123", U.ValidateString("a1b2 c3", TelnoVan.TelnoVan.MatchType.OnlyNumbers))
        Assert.Equal("x@y.it", U.ValidateString("mail: x@y.it.", TelnoVan.TelnoVan.MatchType.EMail))
        Assert.Equal("a-b.pdf", U.ValidateString("a/b.pdf", TelnoVan.TelnoVan.MatchType.FileSystemName))
        Assert.Equal("O\'Brien", U.ValidateString("O'Brien", TelnoVan.TelnoVan.MatchType.StrictMatch))
    End Sub

    <Fact>
    Public Sub ExpressionAndDates()
        ' 2+3*A with A=4 gives 14, not 20, so multiplication binds tighter than addition.
        Assert.Equal(14D, New Expression("2+3*A").Eval(New Dictionary(Of String, Decimal) From {{"A", 4D}}))
        ' 3 January 2021 is a Sunday that falls in ISO week 53 of 2020, so the year expected
        ' differs from the date's own year.
        Dim W As New AnnoSettimana(New Date(2021, 1, 3))
        Assert.Equal(2020, CInt(W.Anno))
        Assert.Equal(53, CInt(W.Settimana))
        Assert.Equal(New Date(2024, 3, 31), Utility().CalcolaDomenicaPasqua(2024))
        ' 08:08 is 7 minutes from 08:15 and 8 from 08:00, so rounding Near with a 15-minute step
        ' gives 08:15.
        Assert.Equal(New Date(2024, 3, 4, 8, 15, 0), Utility().RoundDateTime(New Date(2024, 3, 4, 8, 8, 0), 15, TelnoVan.TelnoVan.DateRoundDir.Near))
    End Sub

    <Fact>
    Public Sub GetDictionaryReadsFile()
        Dim Cartella = Path.Combine(Path.GetTempPath(), "tvdiz_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Cartella)
        ' The file holds one keyed item and one plain element; the lookups expect both as entries.
        ' Language "IT" is asked for while the file ends in ".it", and "TITOLO" finds the element
        ' written as "titolo".
        File.WriteAllText(Path.Combine(Cartella, "application.it"), "<dictionary><item key=""saluto"">Ciao</item><titolo>Fatture</titolo></dictionary>")
        Dim D = Utility().GetDictionary("IT", Cartella, "application")
        Assert.Equal("Ciao", D("saluto"))
        Assert.Equal("Fatture", D("TITOLO"))
        ' There is no "application.en" file, so the dictionary comes back empty.
        Assert.Empty(Utility().GetDictionary("en", Cartella, "application"))
        Directory.Delete(Cartella, True)
    End Sub

    <Fact>
    Public Sub PageConfigurationAndCodeValue()
        Esegui("DELETE FROM an_app_conf WHERE PROGRAMMA='TestApp'")
        Esegui("INSERT INTO an_app_conf (PROGRAMMA, PAGINA, TITLE, TITLETAB, ASCX, STATO) VALUES ('TestApp', 3, 'Titolo', 'Tab', 'Applications/TestApp/Scheda.ascx', '')")
        Dim C = Utility().GetApplicationPageConfiguration("TestApp", 3)
        Assert.Equal("TestApp", C.Applicazione)
        Assert.Equal("Applications/TestApp/Scheda.ascx", C.Ascx)
        ' Page 4 has no row; appending "" makes Nothing and an empty string compare equal.
        Assert.Equal("", Utility().GetApplicationPageConfiguration("TestApp", 4).Ascx & "")
        Assert.Equal("Tab", Utility().GetCodeValue(TestDb.ConnString, "an_app_conf", "TestApp", "PROGRAMMA", "TITLETAB", True, New Specialized.StringCollection From {"PAGINA=3"}))
    End Sub

    <Fact>
    Public Sub CompanyWideAccessListsTheApplication()
        Esegui("INSERT INTO an_app_desc (PROGRAMMA, MODULO, LINGUA, VALORE, ICONA, URL, ARGOMENTO) VALUES ('TestApp', '', 'IT', 'Applicazione di prova', 'Fatture', '', '')")
        ' GRUPPO and UTENTE left empty grant TestApp to the whole of company 01, so a user of any
        ' group, here AMMINISTRAZIONE, should see it.
        Esegui("INSERT INTO pw_accessi_mod (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, MODULO, ABILITATO) VALUES ('01', '', '', 'TestApp', '', 'true')")
        Try
            Dim L = Accesso()
            L.Gruppo = "AMMINISTRAZIONE"
            Dim Elenco = New TelnoVan.TelnoVan(L).GetApplication(Nothing, TelnoVan.TelnoVan.filtraMobile.tutti)
            Assert.Contains("TestApp", Elenco.Cast(Of TelnoVan.TelnoVan.ModuloApplicazione).Select(Function(A) A.Applicazione))
        Finally
            ' Finally removes the seeded rows even when the assertion fails.
            Esegui("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='TestApp'")
            Esegui("DELETE FROM an_app_desc WHERE PROGRAMMA='TestApp'")
        End Try
    End Sub

    <Fact>
    Public Sub CountersAndLocks()
        Dim U = Utility()
        Esegui("DELETE FROM pw_contatori WHERE CODICE='TESTNUM'")
        ' The row was deleted just before, so the first number is 1; the second call expects 0
        ' because the counter stays reserved.
        Assert.Equal(1, U.GetNextNumber("TESTNUM", "01", True, True))
        Assert.Equal(0, U.GetNextNumber("TESTNUM", "01", True, True)) ' reserved: locked until released
        Dim K As New Specialized.StringCollection From {"CODICE='TESTNUM'"}
        Dim L = U.IsDBRecordLock(TestDb.ConnString, K, "pw_contatori")
        Assert.True(L.isLock)
        ' DeleteRecord is expected to report one deleted row, which also releases the lock.
        Assert.Equal(1, U.DeleteRecord(TestDb.ConnString, "pw_contatori", K, False))
    End Sub

    <Fact>
    Public Sub PasswordRoundTrip()
        Esegui("DELETE FROM an_utenti WHERE CODICE='pwtest'")
        ' DATAPASSWORD is today's date as an integer yyyyMMdd, e.g. 5 March 2024 gives 20240305.
        Esegui("INSERT INTO an_utenti (CODICE, UTENTE, DATAPASSWORD, STATO) VALUES ('pwtest', 'pwtest', ?, '')", CInt(Date.Today.ToString("yyyyMMdd")))
        Dim P As New PWPasswordManager.PWPasswordManager(Accesso())
        Dim H = P.EncryptPWD("Segreta!1", False, "test")
        Assert.True(P.VerifyPWD("Segreta!1", H, "pwtest"))
        Assert.False(P.VerifyPWD("Sbagliata", H, "pwtest"))
    End Sub
End Class
