' Keeps the torrator_importdata table, where each row tracks one imported file, its type,
' reference month and year, and a numeric import status. Each operation has an overload that opens
' its own ODBC connection from Login.DBAziendaString and delegates to an overload that takes an
' open connection and an optional transaction, so callers can run several steps in one
' transaction. The write wrappers commit only when the inner call returns a positive key. Rows
' that are read are mapped into ImportFile by RiempiStrutturaImportFile. Errors are logged through
' Utility.LogRecord and returned as an empty structure or -1 instead of being thrown.
Imports System.data.Odbc
Imports TelnoVan.TelnoVan

Public Class FunzioniImportFileTorrator

    ''' <summary>
    ''' Supplies the connection string, plus the user, company and application values written into
    ''' the audit columns.
    ''' </summary>
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan


    ''' <summary>
    ''' The integer values are what STATOIMPORT stores, so renumbering them changes how existing
    ''' rows are read.
    ''' </summary>
    Public Enum StatoImport As Integer
        Nuovo = 0   'Nuovo
        InAnalisi = 1
        Analizzato = 2
        InImportazione = 3
        Importato = 4
        FileNonValido = 5
        ErroreImport = 6
        InCalcProvvigioni = 7
        ErroreCalcProvvigioni = 8
        CalcProvvigioniok = 9
    End Enum

    Public Enum TipoFile As Integer
        SellIn = 0
        SellOut = 1
    End Enum


    ''' <summary>
    ''' Holds one table row. A Chiave of 0 means the row was not found or could not be read, because
    ''' assigning Nothing to a structure gives all-default fields.
    ''' </summary>
    Public Structure ImportFile

        Dim Chiave As Integer
        Dim CodiceDocumento As String
        Dim NomeFile As String
        Dim StatoImport As StatoImport
        Dim DataImmissione As DateTime
        Dim UtenteImmissione As String
        Dim MeseRiferimento As Integer
        Dim AnnoRiferimento As Integer
        Dim TipoFile As TipoFile

    End Structure

    ''' <summary>
    ''' Login is assigned first because the helper is built from it.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub


    ''' <summary>
    ''' Expects an enumerator that MoveNext has already placed on a row. Columns are read by name
    ''' from the current DataRow through late binding.
    ''' </summary>
    Private Function RiempiStrutturaImportFile(ByVal RigheDati As IEnumerator) As ImportFile

        Try

            Dim ImportFile As New ImportFile

            ImportFile.Chiave = RigheDati.Current("CHIAVE")
            ImportFile.CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO")
            ImportFile.NomeFile = RigheDati.Current("NOMEFILE")
            ' A stored value outside 0 to 9 matches no Case, so the field keeps its default of
            ' Nuovo.
            Select Case RigheDati.Current("STATOIMPORT")
                Case StatoImport.Nuovo
                    ImportFile.StatoImport = StatoImport.Nuovo
                Case StatoImport.InAnalisi
                    ImportFile.StatoImport = StatoImport.InAnalisi
                Case StatoImport.Analizzato
                    ImportFile.StatoImport = StatoImport.Analizzato
                Case StatoImport.InImportazione
                    ImportFile.StatoImport = StatoImport.InImportazione
                Case StatoImport.Importato
                    ImportFile.StatoImport = StatoImport.Importato
                Case StatoImport.FileNonValido
                    ImportFile.StatoImport = StatoImport.FileNonValido
                Case StatoImport.ErroreImport
                    ImportFile.StatoImport = StatoImport.ErroreImport
                Case StatoImport.InCalcProvvigioni
                    ImportFile.StatoImport = StatoImport.InCalcProvvigioni
                Case StatoImport.ErroreCalcProvvigioni
                    ImportFile.StatoImport = StatoImport.ErroreCalcProvvigioni
                Case StatoImport.CalcProvvigioniok
                    ImportFile.StatoImport = StatoImport.CalcProvvigioniok
            End Select

            ' A null date leaves DataImmissione at DateTime.MinValue. A null in any other column
            ' fails the conversion, and the method then returns an empty structure with Chiave 0.
            If Not RigheDati.Current("DATAIMMISSIONE") Is DBNull.Value Then ImportFile.DataImmissione = RigheDati.Current("DATAIMMISSIONE")
            ImportFile.UtenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            ImportFile.MeseRiferimento = RigheDati.Current("MESERIFERIMENTO")
            ImportFile.AnnoRiferimento = RigheDati.Current("ANNORIFERIMENTO")

            ImportFile.TipoFile = RigheDati.Current("TIPOFILE")

            RiempiStrutturaImportFile = ImportFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaImportFile = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads a row on a private connection with no transaction. The Finally block closes the
    ''' connection when an exception skipped the Close call.
    ''' </summary>
    Public Function RecuperaImportFile(ByVal Chiave As Integer) As ImportFile

        Dim DBdata As OdbcConnection = New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaImportFile = RecuperaImportFile(DBdata, Nothing, Chiave)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaImportFile = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

    ''' <summary>
    ''' Used by callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaImportFile(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ImportFile


        Try

            RecuperaImportFile = RecuperaImportFile(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaImportFile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' An ADO.NET command run on a connection with a pending transaction must be bound to that
    ''' transaction, which is why the command takes DBdataTran when one is given.
    ''' </summary>
    Public Function RecuperaImportFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ImportFile


        Try

            Dim SqlCmd As String

            SqlCmd = "SELECT * FROM torrator_importdata WHERE CHIAVE=" & Chiave

            Dim Comando As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SqlCmd, DBdata)
            Else
                Comando = New OdbcCommand(SqlCmd, DBdata, DBdataTran)
            End If


            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Riga As IEnumerator = Tabella.Rows.GetEnumerator

            Dim ImportFile As New ImportFile

            ' If several rows match, only the last one is kept. If none match, the default
            ' structure with Chiave 0 is returned.
            While Riga.MoveNext
                ImportFile = RiempiStrutturaImportFile(Riga)
            End While

            RecuperaImportFile = ImportFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaImportFile = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Wraps the insert in its own transaction and returns the new key, or -1 after a rollback.
    ''' </summary>
    Public Function InserisciImportFile(ByVal CodiceDocumento As String, ByVal NomeFile As String, ByVal MeseRiferimento As Integer, ByVal AnnoRiferimento As Integer, ByVal StatoImport As StatoImport, ByVal TipoFile As TipoFile) As Integer

        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciImportFile(DBdata, DBTran, CodiceDocumento, NomeFile, MeseRiferimento, AnnoRiferimento, StatoImport, TipoFile)

            ' The inner overload reports failure as -1 instead of throwing, so this check turns
            ' that result into an exception that reaches the rollback.
            If Chiave <= 0 Then Throw New Exception("Er_Insert")

            DBTran.Commit()

            DBdata.Close()

            InserisciImportFile = Chiave

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciImportFile = -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciImportFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As String, ByVal NomeFile As String, ByVal MeseRiferimento As Integer, ByVal AnnoRiferimento As Integer, ByVal StatoImport As StatoImport, ByVal TipoFile As TipoFile) As Integer

        Try

            Dim SQLCmd As String

            ' The ? placeholders are positional. ODBC binds parameters by order and ignores their
            ' names, so the AddWithValue calls must stay in this column order: PWUTENTE,
            ' PWPROGRAMMA, DITTA, CODICEDOCUMENTO, UTENTEIMMISSIONE, NOMEFILE.
            SQLCmd = "INSERT INTO torrator_importdata (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CODICEDOCUMENTO,DATAIMMISSIONE,UTENTEIMMISSIONE,NOMEFILE,MESERIFERIMENTO,ANNORIFERIMENTO,STATOIMPORT,TIPOFILE)"
            ' PWDATA uses the server clock. DATAIMMISSIONE uses the client clock, formatted with
            ' the invariant culture to minute precision. Month, year and the enum values are
            ' written as literals, with STATOIMPORT quoted and TIPOFILE unquoted.
            SQLCmd = SQLCmd & " VALUES(0," _
                & "'','',CURRENT_TIMESTAMP,?,?,'',?," _
                & "?," _
                & "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'," _
                & "?," _
                & "?," _
                & MeseRiferimento & "," _
                & AnnoRiferimento & "," _
                & "'" & CInt(StatoImport) & "',"
            SQLCmd = SQLCmd & TipoFile
            SQLCmd = SQLCmd & ")"


            Dim Comando As New OdbcCommand

            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLCmd, DBdata)
            Else
                Comando = New OdbcCommand(SQLCmd, DBdata, DBdataTran)
            End If

            ' Appending an empty string turns a Nothing value into an empty string before it is
            ' bound.
            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@CODICEDOCUMENTO", CodiceDocumento & "")
            Comando.Parameters.AddWithValue("@UTENTEIMMISSIONE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@NOMEFILE", NomeFile & "")


            ' Any result other than exactly one inserted row counts as a failure.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception

            ' Reads the key back as the largest CHIAVE, inside the same transaction as the insert.
            Comando = New OdbcCommand("SELECT MAX(CHIAVE) FROM torrator_importdata", DBdata, DBdataTran)

            Dim ChiaveInserita As Integer = Comando.ExecuteScalar


            InserisciImportFile = ChiaveInserita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciImportFile = -1
        End Try
    End Function


    ''' <summary>
    ''' The key arrives as a string and is converted to an integer further down. A non-numeric value
    ''' makes this wrapper return -1 after a rollback.
    ''' </summary>
    Public Function CambiaStatoFile(ByVal Chiave As String, ByVal Stato As StatoImport) As Integer

        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBTran = DBdata.BeginTransaction

            Dim ChiaveLetta As Integer = CambiaStatoFile(DBdata, DBTran, Chiave, Stato)

            If ChiaveLetta <= 0 Then Throw New Exception("Er_Edit")

            DBTran.Commit()
            DBdata.Close()

            CambiaStatoFile = ChiaveLetta

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            CambiaStatoFile = -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the row before updating it, so a missing key fails here instead of as an update that
    ''' affects zero rows.
    ''' </summary>
    Public Function CambiaStatoFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, ByVal Stato As StatoImport) As Integer

        Try


            Dim ImportFile As ImportFile

            ImportFile = RecuperaImportFile(DBdata, DBdataTran, Chiave)

            ' Covers both a key with no row and a failed read, because both return Chiave 0.
            If ImportFile.Chiave <= 0 Then Throw New Exception("Er_RecuperaFile")


            Dim SQLCmd As String

            SQLCmd = "UPDATE torrator_importdata SET"
            SQLCmd = SQLCmd & " PWDATA=CURRENT_TIMESTAMP,"
            SQLCmd = SQLCmd & " PWUTENTE=?,"
            SQLCmd = SQLCmd & " PWPROGRAMMA=?,"
            ' The enum is concatenated as its numeric value, for example ErroreImport is written
            ' as '6'.
            SQLCmd = SQLCmd & " STATOIMPORT='" & Stato & "'"
            SQLCmd = SQLCmd & " WHERE CHIAVE=?"


            Dim Comando As New OdbcCommand

            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLCmd, DBdata)
            Else
                Comando = New OdbcCommand(SQLCmd, DBdata, DBdataTran)
            End If

            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@CHIAVE", CInt(Chiave))


            ' The update counts as successful only when exactly one row changes.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception


            ' Returns the string key converted to an integer, for example "42" becomes 42.
            CambiaStatoFile = Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CambiaStatoFile = -1
        End Try


    End Function

End Class
