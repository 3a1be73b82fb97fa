' Reads and writes three kinds of links: zones to devices, sedi (sites) to zones, and the access
' enablements that tie a group to a zone and a device. Every query keeps only rows of the current
' company (Login.Azienda) or rows with no company. Most operations come as three overloads. One
' opens its own connection from Login.DBAziendaString, one reuses a caller's open connection, and
' one also takes a transaction and holds the actual SQL. The writing wrappers wrap the core call
' in a transaction. Every method catches its exceptions, logs them through Utility.LogRecord with
' the current user, and returns Nothing or False instead of rethrowing.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Web
Imports System.IO
Imports Microsoft.Win32

Imports TelnoVan.TelnoVan


Partial Public Class FunzioniGestioneAccessiHR

#Region "Gestione Zona/Dispositivo"

    ''' <summary>
    ''' Restituisce i dispositivi collegati alla zona passata come parametro
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaListaDispositiviDaZona(ByVal CodiceZona As String) As ArrayList
        ' This overload owns the connection. It opens the connection and closes it on every path:
        ' the explicit Close runs on success, and the Finally block runs when an exception left it
        ' open.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passes Nothing as the transaction so the core overload builds a plain command. The
            ' core catches its own errors, so this Catch mostly sees failures to open the
            ' connection.
            RecuperaListaDispositiviDaZona = RecuperaListaDispositiviDaZona(DBData, Nothing, CodiceZona)
            DBData.Close()
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaDispositiviDaZona = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce i dispositivi collegati alla zona passata come parametro
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaListaDispositiviDaZona(ByRef DBData As OdbcConnection, ByVal CodiceZona As String) As ArrayList
        Try
            ' Reuses the caller's connection, which must already be open. It is neither opened nor
            ' closed here, so the caller keeps ownership of it.
            RecuperaListaDispositiviDaZona = RecuperaListaDispositiviDaZona(DBData, Nothing, CodiceZona)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaDispositiviDaZona = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce i dispositivi collegati alla zona passata come parametro
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaListaDispositiviDaZona(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceZona As String) As ArrayList
        Try
            ' A missing license is turned into an exception so that it follows the same path as
            ' any query error: it is logged and Nothing is returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Query As String
            Dim Comando As Odbc.OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator

            Dim Accessi As New ArrayList

            ' Keeps only rows whose DITTA is null, empty or the current company and whose STATO is
            ' null or empty. The company and zone codes pass through Utility.ValidateString before
            ' being pasted into the SQL text.
            Query = "SELECT * FROM dt_accessi_zonedispositivi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "') AND (STATO IS NULL OR STATO='')"
            Query += " AND CODICEZONA = '" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "'"

            Comando = Nothing

            ' When a local transaction is pending on the connection, ADO.NET requires every
            ' command run on it to carry that transaction, or execution fails. Without a
            ' transaction, the two-argument constructor is used.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBData)
            Else
                Comando = New OdbcCommand(Query, DBData, DBDataTran)
            End If

            ' The connection is already open, so Fill leaves it open after reading instead of
            ' opening and closing it itself.
            Adapter = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            ' Fill loads the whole result into memory. An empty result gives zero rows and
            ' therefore an empty ArrayList, not Nothing.
            Adapter.Fill(Tabella)

            RigheDati = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ' Rows are mapped in result order. A row that fails to map adds Nothing to the
                ' list instead of stopping the loop.
                Accessi.Add(RiempiStrutturaZoneDispositivi(RigheDati))
            End While

            RecuperaListaDispositiviDaZona = Accessi

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaDispositiviDaZona = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applica a una struttura indicata dall'utente i valori letti in una riga di dati.
    ''' </summary>
    ''' <param name="RigheDati">La riga da valuare.</param>
    ''' <returns>La struttura con i dati della zona e del dispositivo della riga selezionata.</returns>
    Private Function RiempiStrutturaZoneDispositivi(ByVal RigheDati As IEnumerator) As ZonaDispositivo
        ' RigheDati is the enumerator the caller has just advanced with MoveNext, so Current is
        ' the DataRow being read. Its columns are fetched by name through late binding.
        Try
            RiempiStrutturaZoneDispositivi = New ZonaDispositivo
            With RiempiStrutturaZoneDispositivi
                .CodiceDispositivo = RigheDati.Current("CODICEDISPOSITIVO")
                .CodiceZona = RigheDati.Current("CODICEZONA")
            End With
        Catch excp As Exception
            ' Any failure, such as a missing column or a value that cannot be assigned, is logged
            ' and gives Nothing instead of a half-filled object.
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Gestione Sede/Zona"

    ''' <summary>
    ''' Inserisce l'associazione tra sede e zona sul database.
    ''' </summary>
    ''' <returns>True/false.</returns>
    Public Function InserisciAbilitazioniSediZone(ByVal CodiceSede As String, ByVal CodiceZona As String) As Boolean
        ' The connection and the transaction are created and owned here. The transaction is
        ' declared outside the Try so that the Catch can roll it back.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The core overload reports failure by returning False rather than throwing. The
            ' commit below therefore also runs after a False result, and that False is passed on
            ' to the caller.
            Dim result As Boolean = InserisciAbilitazioniSediZone(DBData, DBDataTran, CodiceSede, CodiceZona)

            DBDataTran.Commit()
            DBData.Close()

            InserisciAbilitazioniSediZone = result
        Catch excp As Exception
            ' DBDataTran is still Nothing only when opening the connection or starting the
            ' transaction failed, so in that case there is nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(excp, Login.Utente)
            InserisciAbilitazioniSediZone = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce l'associazione tra sede e zona sul database.
    ''' </summary>
    ''' <returns>True/false.</returns>
    Public Function InserisciAbilitazioniSediZone(ByRef DBData As OdbcConnection, ByVal CodiceSede As String, ByVal CodiceZona As String) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' Starts the transaction on the caller's connection, which must be open. The
            ' connection is left open for the caller afterwards.
            DBDataTran = DBData.BeginTransaction()

            Dim result As Boolean = InserisciAbilitazioniSediZone(DBData, DBDataTran, CodiceSede, CodiceZona)

            DBDataTran.Commit()

            InserisciAbilitazioniSediZone = result
        Catch excp As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            InserisciAbilitazioniSediZone = False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce l'associazione tra sede e zona sul database.
    ''' </summary>
    ''' <returns>True/false.</returns>
    Public Function InserisciAbilitazioniSediZone(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceSede As String, ByVal CodiceZona As String) As Boolean
        Try
            ' Same license gate as the reads. Without a license nothing is written and False is
            ' returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' Fills the bookkeeping columns: INUSE 0, empty USERINUSE and PRGINUSE, the server's
            ' CURRENT_TIMESTAMP, and the current user and application with single quotes doubled
            ' for SQL. It also writes the validated company code and an empty STATO, so the new
            ' row passes the read filters used elsewhere in this class.
            Dim Query As String = "INSERT INTO dt_accessi_sedizone (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICESEDE, CODICEZONA) VALUES"
            Query += "(0,'','',CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "','" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "','',"
            Query += "'" & Utility.ValidateString(CodiceSede, MatchType.OnlyLettersNumbersAndSegni) & "',"
            Query += "'" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "')"

            Dim Comando As New OdbcCommand(Query, DBData, DBDataTran)

            ' Exactly one inserted row counts as success. Any other count raises an exception,
            ' which is caught below, logged and reported as False.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAbilitazione_sedezona")
            End If

            InserisciAbilitazioniSediZone = True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            InserisciAbilitazioniSediZone = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one sede/zone link inside its own connection and transaction. The third argument,
    ''' CodiceDisp, is passed on as the core overload's CodiceSede parameter.
    ''' </summary>
    Public Function EliminaAbilitazioniSedeZona(ByVal CodiceZona As String, ByVal CodiceDisp As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False from the core overload is turned into an exception here, so the Catch rolls
            ' the transaction back instead of committing.
            If Not EliminaAbilitazioniSedeZona(DBData, DBDataTran, CodiceZona, CodiceDisp) Then
                Throw New Exception("er_EliminaAbilitazione_ZoneDisp_" & CodiceZona & "_" & CodiceDisp)
            End If

            DBDataTran.Commit()

            EliminaAbilitazioniSedeZona = True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            EliminaAbilitazioniSedeZona = False
        Finally
            ' This Finally is the only place the connection is closed, including on success,
            ' because no explicit Close runs in the Try.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions as separate strings and hands them, with the table name and the
    ''' caller's connection and transaction, to Utility.DeleteRecord. The deletion counts as
    ''' successful only when the returned value is exactly 1, so both a missing link and a
    ''' duplicated link give False.
    ''' </summary>
    Public Function EliminaAbilitazioniSedeZona(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceZona As String, ByVal CodiceSede As String) As Boolean
        Try
            Dim Condition As New System.Collections.Specialized.StringCollection
            ' The conditions match only links of the current company or shared ones, as the reads
            ' do; no STATO filter is applied.
            Condition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "')")
            Condition.Add("CODICESEDE='" & Utility.ValidateString(CodiceSede, MatchType.OnlyLettersNumbersAndSegni) & "'")
            Condition.Add("CODICEZONA='" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "'")

            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_sedizone", Condition, True) = 1 Then
                Throw New Exception("er_EliminaAbilitazione_sedizone_" & CodiceZona & "_" & CodiceSede)
            End If

            EliminaAbilitazioniSedeZona = True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            EliminaAbilitazioniSedeZona = False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'associazione che lega la sede alla zona.
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaAbilitazioniSedeZone(ByVal CodiceSede As String, ByVal CodiceZona As String) As SedeZona
        ' Owns its connection in the same way as the other single-argument read wrappers, closing
        ' it on success or in Finally.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passes Nothing for the transaction, so the core overload builds a plain command.
            RecuperaAbilitazioniSedeZone = RecuperaAbilitazioniSedeZone(DBData, Nothing, CodiceSede, CodiceZona)
            DBData.Close()
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaAbilitazioniSedeZone = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'associazione che lega la sede alla zona.
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaAbilitazioniSedeZone(ByRef DBData As OdbcConnection, ByVal CodiceSede As String, ByVal CodiceZona As String) As SedeZona
        Try
            ' Uses the caller's open connection and leaves it open.
            RecuperaAbilitazioniSedeZone = RecuperaAbilitazioniSedeZone(DBData, Nothing, CodiceSede, CodiceZona)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaAbilitazioniSedeZone = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'associazione che lega la sede alla zona.
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaAbilitazioniSedeZone(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceSede As String, ByVal CodiceZona As String) As SedeZona
        Try
            Dim Query As String
            Dim Comando As Odbc.OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator

            ' Starts as an empty SedeZona. When no rows match, the caller gets this empty object
            ' rather than Nothing.
            Dim Dipendenti As New SedeZona
            Dim Accessi As New GruppoDipendenti

            ' With CodiceSede S1 and CodiceZona Z1, if ValidateString keeps them as they are, the
            ' condition ends with AND CODICESEDE = 'S1' AND CODICEZONA = 'Z1'; both codes must
            ' match the same row.
            Query = "SELECT * FROM dt_accessi_sedizone WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "') AND (STATO IS NULL OR STATO='')"
            Query += " AND CODICESEDE = '" & Utility.ValidateString(CodiceSede, MatchType.OnlyLettersNumbersAndSegni) & "' AND CODICEZONA = '" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "';"

            Comando = Nothing

            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBData)
            Else
                Comando = New OdbcCommand(Query, DBData, DBDataTran)
            End If

            Adapter = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adapter.Fill(Tabella)

            RigheDati = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ' Each row overwrites the previous value, so when several rows match, the last one
                ' read is the one returned.
                Dipendenti = RiempiStrutturaSedeZona(RigheDati)
            End While

            RecuperaAbilitazioniSedeZone = Dipendenti
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaAbilitazioniSedeZone = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sede a cui è associata la zona
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaSedeDaZona(ByVal CodiceZona As String) As SedeAccesso
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Same connection ownership as the other wrappers. The zone code is passed on with no
            ' transaction.
            RecuperaSedeDaZona = RecuperaSedeDaZona(DBData, Nothing, CodiceZona)
            DBData.Close()
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaSedeDaZona = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la sede a cui è associata la zona
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaSedeDaZona(ByRef DBData As OdbcConnection, ByVal CodiceZona As String) As SedeAccesso
        Try
            ' Caller's connection, left open. A Nothing result can come from an error here or in
            ' the core overload.
            RecuperaSedeDaZona = RecuperaSedeDaZona(DBData, Nothing, CodiceZona)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaSedeDaZona = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce  la sede a cui è associata la zona
    ''' </summary>
    ''' <param name="CodiceZona">La zona di riferimento.</param>
    Public Function RecuperaSedeDaZona(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceZona As String) As SedeAccesso
        Try
            ' License gate as in the other core overloads. Without a license, Nothing is returned
            ' instead of a SedeAccesso.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Query As String
            Dim Comando As Odbc.OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator

            ' This empty SedeAccesso is what the caller gets when the zone has no linked sede.
            Dim Sede As New SedeAccesso

            ' The subquery finds the CODICESEDE linked to the zone in dt_accessi_sedizone, under
            ' the usual company and STATO filters. The outer query then reads the matching record
            ' from an_accessi_sedi; the outer table gets no company or STATO filter of its own.
            Query = "SELECT * FROM an_accessi_sedi WHERE CODICE = (SELECT CODICESEDE FROM dt_accessi_sedizone WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "') AND (STATO IS NULL OR STATO='')"
            Query += " AND CODICEZONA = '" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "')"

            Comando = Nothing

            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBData)
            Else
                Comando = New OdbcCommand(Query, DBData, DBDataTran)
            End If

            Adapter = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adapter.Fill(Tabella)

            RigheDati = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ' Only the first row is mapped through RiempiStrutturaSediAccesso, because Exit
                ' While stops the loop right after it.
                Sede = RiempiStrutturaSediAccesso(RigheDati)
                Exit While
            End While

            RecuperaSedeDaZona = Sede

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaSedeDaZona = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce le zone collegate alla sede passata come parametro
    ''' </summary>
    ''' <param name="CodiceSede">La sede di riferimento.</param>
    Public Function RecuperaListaZoneDaSede(ByVal CodiceSede As String) As List(Of SedeZona)
        ' Opens and owns its connection. The Finally block closes it if an exception left it open.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaZoneDaSede = RecuperaListaZoneDaSede(DBData, Nothing, CodiceSede)
            DBData.Close()
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaZoneDaSede = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce le zone collegate alla sede passata come parametro
    ''' </summary>
    ''' <param name="CodiceSede">La sede di riferimento.</param>
    Public Function RecuperaListaZoneDaSede(ByRef DBData As OdbcConnection, ByVal CodiceSede As String) As List(Of SedeZona)
        Try
            ' Uses the caller's open connection without a transaction and does not close it.
            RecuperaListaZoneDaSede = RecuperaListaZoneDaSede(DBData, Nothing, CodiceSede)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaZoneDaSede = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce le zone collegate alla sede passata come parametro
    ''' </summary>
    ''' <param name="CodiceSede">La sede di riferimento.</param>
    Public Function RecuperaListaZoneDaSede(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceSede As String) As List(Of SedeZona)
        Try
            ' License gate. Without a license the caller gets Nothing, not an empty list.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Query As String
            Dim Comando As Odbc.OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim Tabella As DataTable
            Dim RigheDati As IEnumerator

            ' A typed list of SedeZona, unlike the ArrayList returned for zone devices. It stays
            ' empty when the sede has no active links.
            Dim Accessi As New List(Of SedeZona)

            Query = "SELECT * FROM dt_accessi_sedizone WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "') AND (STATO IS NULL OR STATO='')"
            Query += " AND CODICESEDE = '" & Utility.ValidateString(CodiceSede, MatchType.OnlyLettersNumbersAndSegni) & "'"

            Comando = Nothing

            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBData)
            Else
                Comando = New OdbcCommand(Query, DBData, DBDataTran)
            End If

            Adapter = New OdbcDataAdapter(Comando)
            Tabella = New DataTable
            Adapter.Fill(Tabella)

            RigheDati = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ' Adds one entry per link row. A row that fails to map adds Nothing.
                Accessi.Add(RiempiStrutturaSedeZona(RigheDati))
            End While

            RecuperaListaZoneDaSede = Accessi

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            RecuperaListaZoneDaSede = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applica a una struttura indicata dall'utente i valori letti in una riga di dati.
    ''' </summary>
    ''' <param name="RigheDati">La riga da valuare.</param>
    ''' <returns>La struttura con i dati della sede e della zona della riga selezionata.</returns>
    Private Function RiempiStrutturaSedeZona(ByVal RigheDati As IEnumerator) As SedeZona
        ' Reads CODICESEDE and CODICEZONA from the current DataRow by name. It serves both the
        ' single lookup, which keeps the last row, and the list builder, which keeps every row.
        Try
            RiempiStrutturaSedeZona = New SedeZona
            With RiempiStrutturaSedeZona
                .CodiceSede = RigheDati.Current("CODICESEDE")
                .CodiceZona = RigheDati.Current("CODICEZONA")
            End With

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Inserts a group/zone/device enablement inside its own connection and transaction, following
    ''' the same pattern as InserisciAbilitazioniSediZone. The core overload's Boolean is returned
    ''' after the commit, and only exceptions trigger a rollback.
    ''' </summary>
    Public Function InserisciAbilitazioniAccesso(ByVal Codicegruppo As String, ByVal CodiceDispositivo As String, ByVal CodiceZona As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim result As Boolean

            ' The core overload returns False rather than throwing, so a failed insert still
            ' reaches the Commit below.
            result = InserisciAbilitazioniAccesso(DBData, DBDataTran, Codicegruppo, CodiceDispositivo, CodiceZona)

            DBDataTran.Commit()

            DBData.Close()

            Return result
        Catch excp As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts a transaction on the caller's open connection, commits it after the core call and
    ''' leaves the connection open.
    ''' </summary>
    Public Function InserisciAbilitazioniAccesso(ByRef DBData As OdbcConnection, ByVal Codicegruppo As String, ByVal CodiceDispositivo As String, ByVal CodiceZona As String) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBDataTran = DBData.BeginTransaction()
            Dim Result As Boolean = InserisciAbilitazioniAccesso(DBData, DBDataTran, Codicegruppo, CodiceDispositivo, CodiceZona)

            DBDataTran.Commit()

            Return Result
        Catch excp As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes one dt_accessi_abilitazione row with the same bookkeeping columns as the sede/zone
    ''' insert. The VALUES are in group, zone, device order to match the column list, not the
    ''' parameter order.
    ''' </summary>
    Public Function InserisciAbilitazioniAccesso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Codicegruppo As String, ByVal CodiceDispositivo As String, ByVal CodiceZona As String) As Boolean

        Try

            ' License gate. Without a license no row is written and False is returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Query As String = "INSERT INTO dt_accessi_abilitazione (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICEGRUPPO, CODICEZONA, CODICEDISPOSITIVO) VALUES"
            Query += "(0,'','',CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "','" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "','',"
            Query += "'" & Utility.ValidateString(Codicegruppo, MatchType.OnlyLettersNumbersAndSegni) & "',"
            Query += "'" & Utility.ValidateString(CodiceZona, MatchType.OnlyLettersNumbersAndSegni) & "',"
            Query += "'" & Utility.ValidateString(CodiceDispositivo, MatchType.OnlyLettersNumbersAndSegni) & "')"

            Dim Comando As New OdbcCommand(Query, DBData, DBDataTran)

            ' A single inserted row means success. Any other count is thrown, caught, logged and
            ' returned as False.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_Inserisci_LogEvento")
            End If

            Return True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the core overload's result. Unlike the insert wrappers, it commits only when that
    ''' result is True and rolls back otherwise.
    ''' </summary>
    Public Function ModificaAbilitazioniAccesso(ByVal Codicegruppo As String, ByVal Codicedispositivo As String, ByVal CodiceZona As String)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim Result As Boolean = ModificaAbilitazioniAccesso(DBData, DBDataTran, Codicegruppo, Codicedispositivo, CodiceZona)

            ' For example, an update that touched three rows makes the core return False, so this
            ' Rollback undoes all three changes.
            If Result Then DBDataTran.Commit() Else DBDataTran.Rollback()
            DBData.Close()

            Return Result
        Catch excp As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Applies the same commit-or-rollback rule on the caller's open connection, which is left
    ''' open.
    ''' </summary>
    Public Function ModificaAbilitazioniAccesso(ByVal DBData As OdbcConnection, ByVal Codicegruppo As String, ByVal Codicedispositivo As String, ByVal CodiceZona As String)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBDataTran = DBData.BeginTransaction()
            Dim Result As Boolean = ModificaAbilitazioniAccesso(DBData, DBDataTran, Codicegruppo, Codicedispositivo, CodiceZona)

            If Result Then DBDataTran.Commit() Else DBDataTran.Rollback()

            Return Result
        Catch excp As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refreshes PWDATA, PWUTENTE and PWPROGRAMMA and overwrites CODICEZONA and CODICEDISPOSITIVO.
    ''' The group code is used only to select rows, so it cannot be changed through this method.
    ''' </summary>
    Public Function ModificaAbilitazioniAccesso(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Codicegruppo As String, ByVal Codicedispositivo As String, ByVal Codicezona As String)
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Query As String
            Query = "UPDATE dt_accessi_abilitazione SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE='" & Replace(Login.Utente, "'", "''") & "', PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            Query += "CODICEZONA= '" & Utility.ValidateString(Codicezona, MatchType.OnlyLettersNumbersAndSegni) & "',"
            Query += "CODICEDISPOSITIVO= '" & Utility.ValidateString(Codicedispositivo, MatchType.OnlyLettersNumbersAndSegni) & "'"
            ' Every row with this group of the current company or shared is updated, with no STATO
            ' filter. The check below then turns any count other than one into False, including a
            ' group with several zone/device links.
            Query += "WHERE CODICEGRUPPO= '" & Utility.ValidateString(Codicegruppo, MatchType.OnlyLettersNumbersAndSegni) & "'"
            Query += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.OnlyLettersNumbersAndSegni) & "')"

            Dim Comando As New OdbcCommand(Query, DBData, DBDataTran)

            ' When called through the two wrapper overloads, a False from here triggers their
            ' rollback. A caller that passes its own transaction must commit or roll back itself.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_Modifica_LogEvento")
            End If

            Return True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function


End Class
