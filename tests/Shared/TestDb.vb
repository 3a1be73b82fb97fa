' ODBC connection string of the test database that scripts/db-start.sh prepares (override: PWNET_TEST_ODBC)
Public Module TestDb
    Public ReadOnly Property ConnString As String
        Get
            Dim s = Environment.GetEnvironmentVariable("PWNET_TEST_ODBC")
            Return If(String.IsNullOrEmpty(s), "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;Database=pwnet;Uid=pwnet;Pwd=pwnet;Option=2;", s)
        End Get
    End Property
End Module
