' Reads and writes the serial-number rows of production orders in table dt_ordprz_sn, and reads
' versamento rows from dt_ordprz_vers. Most lookups come as three overloads: one opens and closes
' its own connection from Login.DBAziendaString, one takes an open connection, and one also takes
' a transaction; the shorter ones end up in the transaction overload with Nothing as transaction.
' Each query fills a DataTable and hands an enumerator positioned on each row to a row-mapping
' routine. Errors are logged with Utility.LogRecord and turned into a return value (Nothing, -1,
' False or a record with Chiave = -1) rather than rethrown, so callers must check what comes back.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniProduzione

#Region "Seriali rilevazione"

    ''' <summary>
    ''' Lookup without a transaction; the transaction overload below does the work, and this wrapper
    ''' only adds its own logging and a Nothing result around that call.
    ''' </summary>
    Public Function RecuperaSerialeRilevazioneDaRilevazione(ByRef DBdata As OdbcConnection, ByVal Seriale As String, ByVal ChiaveRilevazione As Integer) As SerialeRilevazione

        Try

            Return RecuperaSerialeRilevazioneDaRilevazione(DBdata, Nothing, Seriale, ChiaveRilevazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the serial with the given code attached to one ChiaveRilevazione. The query can
    ''' match several rows and the loop keeps only the last one read; with no match the blank record
    ''' created at the start is returned, not Nothing, while a failure returns Nothing.
    ''' </summary>
    Public Function RecuperaSerialeRilevazioneDaRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal Seriale As String, ByVal ChiaveRilevazione As Integer) As SerialeRilevazione

        Try

            Dim SerialeProduzione As New SerialeRilevazione

            ' Only rows of the current company or of no company (DITTA empty or NULL) and with an
            ' empty or NULL STATO are read; all three serial lookups in this region apply this
            ' same condition, so rows with any other STATO never reach them.
            Dim Sql As String = "SELECT * FROM dt_ordprz_sn WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, CType(4, MatchType)) & "') AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CODICESERIALE ='" & Utility.ValidateString(Seriale, CType(4, MatchType)) & "'"
            Sql &= " AND CHIAVERILEVAZIONE =" & ChiaveRilevazione

            Dim Cmd As OdbcCommand = Nothing
            ' The transaction must go on the command when the caller has one open on this
            ' connection; with Nothing the plain two-argument command is built instead.
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(Sql, DBdata)
            End If

            Dim MyDA As New OdbcDataAdapter(Cmd)
            Dim TabRil As New DataTable
            MyDA.Fill(TabRil)

            ' The enumerator itself, not the row, is passed to the mapping routine, which reads
            ' the row it currently points to.
            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabRil.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext

                SerialeProduzione = RiempiStrutturaSerialeProdottoRilevazione(RigheDati)

            End While
            Return SerialeProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection for a single lookup; the Finally block closes it even when Open or
    ''' the lookup throws.
    ''' </summary>
    Public Function RecuperaSerialeRilevazioneDaOrdineFaseSeriale(ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal CodiceSeriale As String) As SerialeRilevazione

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim MySerialeRilevazione As SerialeRilevazione = RecuperaSerialeRilevazioneDaOrdineFaseSeriale(DBdata, ChiaveOrdine, ChiaveFase, CodiceSeriale)

            DBdata.Close()

            Return MySerialeRilevazione


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the paths where an exception skipped the Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaSerialeRilevazioneDaOrdineFaseSeriale(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal CodiceSeriale As String) As SerialeRilevazione

        Try

            Return RecuperaSerialeRilevazioneDaOrdineFaseSeriale(DBdata, Nothing, ChiaveOrdine, ChiaveFase, CodiceSeriale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the serial by order, phase and code together. As in the lookup by ChiaveRilevazione,
    ''' the last matching row wins and no match gives a blank record; unlike the other lookups, a
    ''' failure here returns a record with Chiave = -1 rather than Nothing, so callers test that key
    ''' to tell an error from an empty result.
    ''' </summary>
    Public Function RecuperaSerialeRilevazioneDaOrdineFaseSeriale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                              ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal CodiceSeriale As String) As SerialeRilevazione

        Try

            Dim SerialeProduzione As New SerialeRilevazione

            Dim Sql As String = "SELECT * FROM dt_ordprz_sn WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda, CType(4, MatchType)) & "') AND (STATO='' OR STATO IS NULL)"
            Sql &= " AND CHIAVEORDINE = " & ChiaveOrdine
            Sql &= " AND CHIAVEFASE = " & ChiaveFase
            Sql &= " AND CODICESERIALE = '" & Utility.ValidateString(CodiceSeriale, CType(4, MatchType)) & "'"

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(Sql, DBdata)
            End If

            Dim MyDA As New OdbcDataAdapter(Cmd)
            Dim TabRil As New DataTable
            MyDA.Fill(TabRil)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabRil.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext
                SerialeProduzione = RiempiStrutturaSerialeProdottoRilevazione(RigheDati)
            End While

            Return SerialeProduzione


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New SerialeRilevazione With {.Chiave = -1}
        End Try

    End Function
    ''' <summary>
    ''' Connection-owning variant that forwards every filter unchanged; a 0 key, NonImpostato state
    ''' or blank code leaves that filter out, as the transaction overload shows.
    ''' </summary>
    Public Function RecuperaSerialiRilevazione(ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveRilevazione As Integer,
                                           ByVal StatoRilevazione As StatoSerialiRilevazione, ByVal CodiceSeriale As String) As Generic.List(Of SerialeRilevazione)

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim MySerialiProduzione As Generic.List(Of SerialeRilevazione) = RecuperaSerialiRilevazione(DBdata, ChiaveOrdine, ChiaveFase, ChiaveRilevazione, StatoRilevazione, CodiceSeriale)

            DBdata.Close()

            Return MySerialiProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

    ''' <summary>
    ''' The optional arguments default to values that add no filter, so a call with only
    ''' ChiaveOrdine returns every visible serial of that order.
    ''' </summary>
    Public Function RecuperaSerialiRilevazione(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal ChiaveFase As Integer = 0,
                                            Optional ByVal ChiaveRilevazione As Integer = 0, Optional ByVal StatoRilevazione As StatoSerialiRilevazione = StatoSerialiRilevazione.NonImpostato, Optional ByVal CodiceSeriale As String = "") As Generic.List(Of SerialeRilevazione)

        Try

            Return RecuperaSerialiRilevazione(DBdata, Nothing, ChiaveOrdine, ChiaveFase, ChiaveRilevazione, StatoRilevazione, CodiceSeriale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds the WHERE clause from the filters that are set. Example: ChiaveOrdine 12, ChiaveFase
    ''' 0, ChiaveRilevazione 7, state NonImpostato and code "" give the company and STATO conditions
    ''' plus CHIAVEORDINE =12 AND CHIAVERILEVAZIONE =7. With no filter set it returns every visible
    ''' serial of the company; the list is empty when nothing matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaSerialiRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer,
                                               ByVal ChiaveRilevazione As Integer, ByVal StatoRilevazione As StatoSerialiRilevazione,
                                               ByVal CodiceSeriale As String) As Generic.List(Of SerialeRilevazione)
        Try

            Dim ElencoSerialeProduzione As New Generic.List(Of SerialeRilevazione)

            Dim Sql As String = "SELECT * FROM dt_ordprz_sn WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, CType(4, MatchType)) & "') AND (STATO IS NULL OR STATO='')"

            If ChiaveOrdine > 0 Then Sql &= " AND CHIAVEORDINE =" & ChiaveOrdine
            If ChiaveFase > 0 Then Sql &= " AND CHIAVEFASE =" & ChiaveFase
            If ChiaveRilevazione > 0 Then Sql &= " AND CHIAVERILEVAZIONE =" & ChiaveRilevazione
            ' If(CodiceSeriale, "") makes a Nothing code count as blank so Trim is never called on
            ' Nothing; a code of only spaces is skipped too.
            If If(CodiceSeriale, "").Trim <> "" Then Sql &= " AND CODICESERIALE ='" & Utility.ValidateString(CodiceSeriale, CType(4, MatchType)) & "'"
            If StatoRilevazione <> StatoSerialiRilevazione.NonImpostato Then Sql &= " AND STATORILEVAZIONE =" & StatoRilevazione

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(Sql, DBdata)
            End If

            Dim MyDA As New OdbcDataAdapter(Cmd)
            Dim TabRil As New DataTable
            MyDA.Fill(TabRil)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabRil.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext

                ' Each row becomes its own entry, so duplicates in the table appear as duplicates
                ' in the list.
                Dim SerialeProduzione As SerialeRilevazione = RiempiStrutturaSerialeProdottoRilevazione(RigheDati)

                ElencoSerialeProduzione.Add(SerialeProduzione)

            End While

            Return ElencoSerialeProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts one serial row and returns its new CHIAVE, 0 when the key cannot be read back, or -1
    ''' on failure. Both statements run on the given connection and transaction, so when a
    ''' transaction is passed the row is kept only if the caller commits it.
    ''' </summary>
    Public Function InserisciSerialeProduzione(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveRilevazione As Integer,
                                               ByVal ChiaveProgramma As Integer,
                                               ByVal ChiaveFase As Integer,
                                               ByVal ChiaveOrdine As Integer,
                                               ByVal CodiceSeriale As String,
                                               ByVal StatoSerialiRilevazione As StatoSerialiRilevazione) As Integer


        Try
            Dim Sql As String = "INSERT INTO dt_ordprz_sn (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERILEVAZIONE,CHIAVEPROGRAMMA,"
            Sql &= "CHIAVEFASE,CHIAVEORDINE,CODICESERIALE,STATORILEVAZIONE,ERRORE) VALUES "
            ' USERINUSE receives the session ID, which the read-back query below relies on to find
            ' this row; INUSE starts at 0, PRGINUSE, STATO and ERRORE start empty, and PWDATA
            ' takes the database's current time.
            Sql &= " (0,'" & Utility.ValidateString(Login.SessionID, CType(4, MatchType)) & "','',CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, CType(4, MatchType)) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab, CType(4, MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, CType(4, MatchType)) & "','',"
            ' The key is computed inside the INSERT as the highest existing CHIAVE plus one, or 1
            ' on an empty table because COALESCE replaces the NULL maximum; with 41 as the highest
            ' key the new row gets 42. The subquery reads the same table under the alias NEWK.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_sn AS NEWK),"
            Sql &= ChiaveRilevazione & ","
            Sql &= ChiaveProgramma & ","
            Sql &= ChiaveFase & ","
            Sql &= ChiaveOrdine & ","
            Sql &= "'" & Utility.ValidateString(CodiceSeriale, CType(4, MatchType)) & "',"
            Sql &= StatoSerialiRilevazione & ","
            Sql &= "''"
            Sql &= ")"

            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Anything but exactly one affected row counts as failure: the exception is caught
            ' below, logged, and the method returns -1.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRilevazioneOre_Dati")
            End If

            Dim Chiave As Integer = 0
            ' Reads the key back as the highest CHIAVE among rows tagged with this session's ID;
            ' because the new row took the table-wide maximum plus one, it is the highest of them.
            Sql = "SELECT MAX(CHIAVE) FROM dt_ordprz_sn WHERE USERINUSE='" & Utility.ValidateString(Login.SessionID, CType(4, MatchType)) & "'"
            Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns an empty scalar result into an empty string, so Chiave stays 0
            ' instead of reaching Integer.Parse.
            Dim ris As String = Cmd.ExecuteScalar & ""
            If ris <> "" Then
                Chiave = Integer.Parse(ris)
            End If

            Return Chiave


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Records the outcome for one serial: it sets STATORILEVAZIONE and ERRORE on the row with the
    ''' given CHIAVE and restamps PWDATA, PWUTENTE and PWPROGRAMMA. It returns True only when
    ''' exactly one row was updated; a key that matches no row, or any database error, is logged and
    ''' gives False.
    ''' </summary>
    Public Function SettaStatoSeriale(
                                    ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal chiave As Integer, ByVal StatoSerialiRilevazione As StatoSerialiRilevazione, ByVal Errore As String) As Boolean

        Try

            Dim Sql As String = "UPDATE dt_ordprz_sn"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Utility.ValidateString(Login.Utente, CType(4, MatchType)) & "',"
            Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab, CType(4, MatchType)) & "',"
            Sql &= " STATORILEVAZIONE=" & StatoSerialiRilevazione & ","
            Sql &= " ERRORE='" & Utility.ValidateString(Errore, CType(4, MatchType)) & "'"
            Sql &= " WHERE CHIAVE=" & chiave

            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            If Cmd.ExecuteNonQuery <> 1 Then
                ' The key is put into the message so the logged record shows which serial could
                ' not be updated.
                Throw New Exception("er_SettaStatoSeriale_" & chiave)
            End If

            Return True



        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Versamenti"

    ''' <summary>
    ''' Copies each named column of the current dt_ordprz_vers row into a new VersamentoProduzione.
    ''' Every one of these columns must exist; a missing column or a value that cannot be assigned
    ''' to its property is logged and yields Nothing, which the list readers then add as a Nothing
    ''' entry.
    ''' </summary>
    Private Function RiempiStrutturaVersamentoProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As VersamentoProduzione

        Try
            Dim MyVers As New VersamentoProduzione

            MyVers.Chiave = RigheDati.Current("CHIAVE")
            MyVers.ChiaveRilevazione = RigheDati.Current("CHIAVERILEVAZIONE")
            MyVers.ChiaveProgramma = RigheDati.Current("CHIAVEPROGRAMMA")
            MyVers.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            MyVers.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            MyVers.DataOra = RigheDati.Current("DATAORA")
            MyVers.Quantita = RigheDati.Current("QUANTITA")
            MyVers.QuantitaRecuperata = RigheDati.Current("QUANTITARECUPERATA")
            MyVers.QuantitaNonRecuperata = RigheDati.Current("QUANTITANONRECUPERATA")
            MyVers.Stampato = RigheDati.Current("STAMPATO")
            MyVers.PwInUsr = RigheDati.Current("PWINUSR")
            MyVers.PwInData = RigheDati.Current("PWINDATA")

            Return MyVers

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around a lookup by key, calling the transaction overload
    ''' with Nothing directly.
    ''' </summary>
    Public Function RecuperaVersamentoProduzione(ByVal ChiaveVersamento As Integer) As VersamentoProduzione

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim MyVersamento As VersamentoProduzione = RecuperaVersamentoProduzione(DBdata, Nothing, ChiaveVersamento)

            DBdata.Close()

            Return MyVersamento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function
    Public Function RecuperaVersamentoProduzione(ByRef DBdata As OdbcConnection, ByVal ChiaveVersamento As Integer) As VersamentoProduzione

        Try

            Return RecuperaVersamentoProduzione(DBdata, Nothing, ChiaveVersamento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads the versamento with the given CHIAVE. Unlike the serial lookups, no DITTA or STATO
    ''' condition is applied. No match returns the blank VersamentoProduzione created first; an
    ''' error returns Nothing.
    ''' </summary>
    Public Function RecuperaVersamentoProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                 ByVal ChiaveVersamento As Integer) As VersamentoProduzione
        Try
            Dim VersamentoProduzione As New VersamentoProduzione

            Dim Sql As String = "SELECT * FROM dt_ordprz_vers WHERE CHIAVE=" & ChiaveVersamento

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim TabFasi As New DataTable
            Dim MyDA As New OdbcDataAdapter(Cmd)
            MyDA.Fill(TabFasi)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabFasi.Rows.GetEnumerator, IEnumerator(Of DataRow))
            ' If several rows matched, each is mapped in turn and only the last one read is kept.
            While RigheDati.MoveNext
                VersamentoProduzione = RiempiStrutturaVersamentoProduzione(RigheDati)
            End While

            Return VersamentoProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Connection-owning variant; the transaction overload defines the result rules.
    ''' </summary>
    Public Function RecuperaVersamentiFaseProduzione(ByVal ChiaveFase As Integer) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim VersamentiFasi As ArrayList = RecuperaVersamentiFaseProduzione(DBdata, Nothing, ChiaveFase)

            DBdata.Close()

            Return VersamentiFasi

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function
    Public Function RecuperaVersamentiFaseProduzione(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As ArrayList

        Try

            Return RecuperaVersamentiFaseProduzione(DBdata, Nothing, ChiaveFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists every versamento of one phase in the order the database returns them, since the query
    ''' has no ORDER BY. The ArrayList holds VersamentoProduzione objects, so callers cast each
    ''' item; it is empty when the phase has none and Nothing on error.
    ''' </summary>
    Public Function RecuperaVersamentiFaseProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As ArrayList
        Try
            Dim ListaVersamenti As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_vers WHERE CHIAVEFASE=" & ChiaveFase

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim TabVers As New DataTable
            Dim MyDA As New OdbcDataAdapter(Cmd)
            MyDA.Fill(TabVers)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabVers.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext

                ' A row that fails to map still adds an entry, and that entry is Nothing.
                Dim MyFase As VersamentoProduzione = RiempiStrutturaVersamentoProduzione(RigheDati)
                ListaVersamenti.Add(MyFase)

            End While

            Return ListaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Connection-owning variant for versamenti by ChiaveRilevazione; the Finally block closes the
    ''' connection on every path.
    ''' </summary>
    Public Function RecuperaVersamentiRilevazioneOre(ByVal ChiaveRilevazione As Integer) As ArrayList

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim VersamentiRilevazione As ArrayList = RecuperaVersamentiRilevazioneOre(DBdata, Nothing, ChiaveRilevazione)

            DBdata.Close()

            Return VersamentiRilevazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function
    Public Function RecuperaVersamentiRilevazioneOre(ByRef DBdata As OdbcConnection, ByVal ChiaveRilevazione As Integer) As ArrayList

        Try

            Return RecuperaVersamentiRilevazioneOre(DBdata, Nothing, ChiaveRilevazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same as the phase list but filtered on CHIAVERILEVAZIONE, with the same empty-list,
    ''' Nothing-entry and Nothing-on-error rules.
    ''' </summary>
    Public Function RecuperaVersamentiRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer) As ArrayList
        Try
            Dim ListaVersamenti As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=" & ChiaveRilevazione

            Dim Cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim TabVers As New DataTable
            Dim MyDA As New OdbcDataAdapter(Cmd)
            MyDA.Fill(TabVers)

            Dim RigheDati As IEnumerator(Of DataRow) = CType(TabVers.Rows.GetEnumerator, IEnumerator(Of DataRow))
            While RigheDati.MoveNext

                Dim MyFase As VersamentoProduzione = RiempiStrutturaVersamentoProduzione(RigheDati)
                ListaVersamenti.Add(MyFase)

            End While

            Return ListaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region


End Class
End Namespace
