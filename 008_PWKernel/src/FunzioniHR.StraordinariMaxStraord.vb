' Reads and writes the per-weekday values of dt_timbr_maxstd, keyed by GIUSTIF, and uses timesheet
' data to total an employee's hours for a year and to work out what is left of a weekly amount.
' Each operation comes as three overloads. The first opens its own ODBC connection from
' Login.DBAziendaString and closes it in Finally. The second takes an open connection and passes
' Nothing as the transaction. The third builds the SQL and runs it on the given connection and
' optional transaction. Rows become MaxStraord or StraordEff values through the RiempiStruttura
' helpers. Every method logs failures through Utility.LogRecord with Login.Utente and returns a
' sentinel instead of throwing: -1 for totals, Nothing for objects and collections, and False for
' writes.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Strutture"

#Region "Straordinari consentiti ed effettuati"

    ''' <summary>
    ''' Maps the current row of an open enumerator into a StraordEff by column name, so the caller
    ''' must already have called MoveNext. A missing column, or a DBNull that the conversion
    ''' functions cannot handle, raises an exception. That exception is logged and turned into
    ''' Nothing, so callers must check the result.
    ''' </summary>
    Private Function RiempiStrutturaStraordEff(ByVal RigheDati As System.Collections.IEnumerator) As StraordEff
        Try

            Return New StraordEff() With {
                .ChiaveEff = CInt(RigheDati.Current("CHIAVEEFF")),
                .DataInizio = CDate(RigheDati.Current("DATAINIZIO")),
                .DataFine = CDate(RigheDati.Current("DATAFINE")),
                .Data = CInt(RigheDati.Current("DATA")),
                .Dipendente = CStr(RigheDati.Current("DIPENDENTE")),
                .Anno = CInt(RigheDati.Current("ANNO")),
                .Mese = CInt(RigheDati.Current("MESE")),
                .Sett = CInt(RigheDati.Current("SETT")),
                .KGiustif = CInt(RigheDati.Current("KGIUSTIF")),
                .Giustificativo = CStr(RigheDati.Current("GIUSTIFICATIVO")),
                .ValiditaMM = CDec(RigheDati.Current("VALIDITAMM")),
                .TipoGiust = CInt(RigheDati.Current("TIPOGIUST"))
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Max Straordinari Assenze e P.O."

    ''' <summary>
    ''' Does the same mapping for a dt_timbr_maxstd row: GIUSTIF plus one decimal per weekday from
    ''' LUNEDI to DOMENICA. A failed conversion yields Nothing after logging, and callers that
    ''' collect rows will store that Nothing as it is.
    ''' </summary>
    Private Function RiempiStrutturaMaxStraord(ByVal RigheDati As System.Collections.IEnumerator) As MaxStraord
        Try
            Return New MaxStraord() With {
                .Giustif = CStr(RigheDati.Current("GIUSTIF")),
                .Lunedi = CDec(RigheDati.Current("LUNEDI")),
                .Martedi = CDec(RigheDati.Current("MARTEDI")),
                .Mercoledi = CDec(RigheDati.Current("MERCOLEDI")),
                .Giovedi = CDec(RigheDati.Current("GIOVEDI")),
                .Venerdi = CDec(RigheDati.Current("VENERDI")),
                .Sabato = CDec(RigheDati.Current("SABATO")),
                .Domenica = CDec(RigheDati.Current("DOMENICA"))
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region "Straord effettuati nell'anno"
    ''' <summary>
    ''' Opens a dedicated connection for a single total and delegates to the transaction-aware
    ''' overload with Nothing as the transaction. The Finally closes the connection when an
    ''' exception skipped the Close inside the Try. On error the caller gets -1.
    ''' </summary>
    Private Function CalcolaStraordinariEffettuati(ByVal Dipendente As String, ByVal Anno As Integer, ByVal MeseDa As Integer, ByVal MeseA As Integer, ByVal SettDa As Integer, ByVal SettA As Integer) As Decimal
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Decimal = CalcolaStraordinariEffettuati(DBData, Nothing, Dipendente, Anno, MeseDa, MeseA, SettDa, SettA)

            DBData.Close()

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves opening and closing it
    ''' to the caller.
    ''' </summary>
    Private Function CalcolaStraordinariEffettuati(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal Anno As Integer, ByVal MeseDa As Integer, ByVal MeseA As Integer, ByVal SettDa As Integer, ByVal SettA As Integer) As Decimal
        Try
            Return CalcolaStraordinariEffettuati(DBData, Nothing, Dipendente, Anno, MeseDa, MeseA, SettDa, SettA)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sums VALIDITAMM for one employee and year and divides the sum by 60.0, so a sum of 150
    ''' becomes 2.5. COALESCE makes a query with no matching rows return 0, which keeps 0 apart from
    ''' the -1 failure value. Each month or week bound is added only when it is greater than zero,
    ''' so 0 leaves that side open: MeseDa 3 with MeseA 0 counts month 3 onward.
    ''' </summary>
    Private Function CalcolaStraordinariEffettuati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Anno As Integer, ByVal MeseDa As Integer, ByVal MeseA As Integer, ByVal SettDa As Integer, ByVal SettA As Integer) As Decimal

        Try
            Dim Qry As String = "SELECT COALESCE(SUM(VALIDITAMM), 0) / 60.0 " &
                                "FROM vl_giustif " &
                                "WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                                " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa_Stretta) & "'" &
                                " AND TIPOGIUST= " & 1 &
                                " AND APPROVATO IN (" & 0 & "," & 4 & ")" &
                                " AND ANNO = " & Anno

            If MeseDa > 0 Then Qry &= " AND MESE >= " & MeseDa
            If MeseA > 0 Then Qry &= " AND MESE <= " & MeseA
            If SettDa > 0 Then Qry &= " AND SETT >= " & SettDa
            If SettA > 0 Then Qry &= " AND SETT <= " & SettA

            Dim CmdMyCommand As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is given, because ADO.NET
            ' rejects a command without its Transaction set while the connection has a pending
            ' local transaction.
            If DBDataTran Is Nothing Then
                CmdMyCommand = New OdbcCommand(Qry, DBData)
            Else
                CmdMyCommand = New OdbcCommand(Qry, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns the single aggregate column, and the assignment converts it
            ' implicitly to Decimal.
            Dim Result As Decimal = CmdMyCommand.ExecuteScalar

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Ore residue nella settimana"

    ''' <summary>
    ''' Opens its own connection for the weekly residue calculation and returns Nothing if anything
    ''' fails.
    ''' </summary>
    Private Function CalcolaOreResidueSett(ByVal Dipendente As String, ByVal Anno As Integer, ByVal SettDa As Integer, ByVal SettA As Integer, ByVal MaxHH_Sett As Decimal) As Hashtable
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Hashtable = CalcolaOreResidueSett(DBData, Dipendente, Anno, SettDa, SettA, MaxHH_Sett)

            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection and passes no transaction.
    ''' </summary>
    Private Function CalcolaOreResidueSett(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal Anno As Integer, ByVal SettDa As Integer, ByVal SettA As Integer, ByVal MaxHH_Sett As Decimal) As Hashtable
        Try
            Return CalcolaOreResidueSett(DBData, Nothing, Dipendente, Anno, SettDa, SettA, MaxHH_Sett)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable keyed by week number whose value is MaxHH_Sett minus the ORESALDO total
    ''' recorded in that week. With a MaxHH_Sett of 10, a week with 12 recorded hours gives -2. A
    ''' week with nothing recorded keeps the full 10.
    ''' </summary>
    Private Function CalcolaOreResidueSett(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Anno As Integer, ByVal SettDa As Integer, ByVal SettA As Integer, ByVal MaxHH_Sett As Decimal) As Hashtable

        Try
            Dim Qry As String = "SELECT SETT, COALESCE(SUM(ORESALDO), 0) AS ORE" &
                                " FROM dt_timbr_recap WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                                " AND (STATO IS NULL OR STATO = '')" &
                                " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa_Stretta) & "'"

            ' Example with SettDa 50 and SettA 3: rows come from weeks 50 and later of Anno - 1
            ' and from weeks up to 3 of Anno.
            If SettDa > SettA Then
                '' l'anno è sempre quello prescelto
                '' se la settimana è maggiore rispetto alla successiva, siamo a cavallo d'anno
                Qry &= " AND ((ANNO = " & Anno - 1 & " AND SETT >= " & SettDa & ")"
                Qry &= " OR (ANNO = " & Anno & " AND SETT <= " & SettA & "))"
            Else
                Qry &= " AND ANNO = " & Anno
                Qry &= " AND SETT >= " & SettDa
                Qry &= " AND SETT <= " & SettA
            End If

            ' Grouping is by SETT alone, with no year in the key. This still works across a year
            ' boundary because SettA is below SettDa, so the two week ranges never share a number.
            Qry &= " GROUP BY SETT"

            ' Utility.GetIEnumerator signals failure with Nothing. Throwing here sends control to
            ' the Catch, which logs the exception, whose message holds the query text, and returns
            ' Nothing.
            Dim MyEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Qry, Nothing)
            If MyEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Qry)

            Dim htOreRes As New Hashtable
            While MyEnum.MoveNext
                ' The ContainsKey guard keeps the first value if a week number comes back twice,
                ' since Hashtable.Add would throw on a duplicate key.
                If htOreRes.ContainsKey(Integer.Parse(MyEnum.Current("SETT"))) = False Then htOreRes.Add(Integer.Parse(MyEnum.Current("SETT")), MaxHH_Sett - MyEnum.Current("ORE"))
            End While
            ' This fills weeks that have no recorded hours with the full MaxHH_Sett. When SettDa >
            ' SettA the weeks from SettDa to the last week of Anno - 1 and from 1 to SettA are
            ' filled.
            Dim SettFine As Integer = If(SettDa > SettA, Utility.WeekOfYear(New Date(Anno - 1, 12, 28)), SettA)
            For x As Integer = SettDa To SettFine
                If htOreRes.ContainsKey(x) = False Then htOreRes.Add(x, MaxHH_Sett)
            Next
            If SettDa > SettA Then
                For x As Integer = 1 To SettA
                    If htOreRes.ContainsKey(x) = False Then htOreRes.Add(x, MaxHH_Sett)
                Next
            End If

            Return htOreRes

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Max Straordinari Assenze e P.O."

    ''' <summary>
    ''' Fetches the dt_timbr_maxstd values for one GIUSTIF code on a connection of its own. A result
    ''' of Nothing means the lookup failed.
    ''' </summary>
    Public Function RecuperaMaxStraord(ByVal CodGiustif As String, ByVal FiltraStato As Boolean) As MaxStraord
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As MaxStraord = RecuperaMaxStraord(DBData, CodGiustif, FiltraStato)

            DBData.Close()

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaMaxStraord(ByRef DBData As OdbcConnection, ByVal CodGiustif As String, ByVal FiltraStato As Boolean) As MaxStraord
        Try
            Return RecuperaMaxStraord(DBData, Nothing, CodGiustif, FiltraStato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters by company and GIUSTIF, and by an empty or null STATO only when FiltraStato is True.
    ''' Result starts as an empty MaxStraord, so a code with no rows returns that empty value rather
    ''' than Nothing. If several rows match, each one overwrites the previous, so the last row read
    ''' is returned.
    ''' </summary>
    Public Function RecuperaMaxStraord(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodGiustif As String, ByVal FiltraStato As Boolean) As MaxStraord

        Try
            Dim Qry As String = "SELECT * FROM dt_timbr_maxstd WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If FiltraStato Then Qry &= " AND (STATO IS NULL OR STATO = '') "
            Qry &= " AND GIUSTIF = '" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa_Stretta) & "'"

            Dim MyEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Qry, Nothing)
            If MyEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Qry)

            Dim Result As New MaxStraord
            While MyEnum.MoveNext
                Result = RiempiStrutturaMaxStraord(MyEnum)
            End While

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The default TipoGiust.Altro means no type is excluded from the list.
    ''' </summary>
    Public Function RecuperaListaMaxStraord(Optional ByVal EscludiTipoGiust As TipoGiust = TipoGiust.Altro) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As ArrayList = RecuperaListaMaxStraord(DBData, EscludiTipoGiust)

            DBData.Close()

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and passes no transaction.
    ''' </summary>
    Public Function RecuperaListaMaxStraord(ByRef DBData As OdbcConnection, Optional ByVal EscludiTipoGiust As TipoGiust = TipoGiust.Altro) As ArrayList
        Try
            Return RecuperaListaMaxStraord(DBData, Nothing, EscludiTipoGiust)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every dt_timbr_maxstd row of the company with no STATO filter. It drops rows whose
    ''' TIPOGIUSTIF equals EscludiTipoGiust, except when that argument is TipoGiust.Altro. A row
    ''' that fails to map is added as Nothing, so the list can hold Nothing entries.
    ''' </summary>
    Public Function RecuperaListaMaxStraord(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Optional ByVal EscludiTipoGiust As TipoGiust = TipoGiust.Altro) As ArrayList

        Try
            Dim Qry As String = "SELECT * FROM dt_timbr_maxstd WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If EscludiTipoGiust <> TipoGiust.Altro Then Qry &= " AND TIPOGIUSTIF <> " & EscludiTipoGiust

            Dim MyEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Qry, Nothing)
            If MyEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Qry)

            Dim Result As New ArrayList
            While MyEnum.MoveNext
                Result.Add(RiempiStrutturaMaxStraord(MyEnum))
            End While

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashMaxStraord() As Hashtable
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Hashtable = RecuperaHashMaxStraord(DBData)

            DBData.Close()

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and passes no transaction.
    ''' </summary>
    Public Function RecuperaHashMaxStraord(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Return RecuperaHashMaxStraord(DBData, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keys the table by the raw TIPOGIUSTIF column value and always excludes TipoGiust.Altro rows.
    ''' When several rows share a type, only the first one read is kept. Lookups need a key of the
    ''' same boxed type as the column value, because Hashtable compares keys with Equals.
    ''' </summary>
    Public Function RecuperaHashMaxStraord(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable

        Try
            Dim Qry As String = "SELECT * FROM dt_timbr_maxstd WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            Qry &= " AND TIPOGIUSTIF <> " & TipoGiust.Altro

            Dim MyEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Qry, Nothing)
            If MyEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Qry)

            Dim Result As New Hashtable
            While MyEnum.MoveNext
                If Result.ContainsKey(MyEnum.Current("TIPOGIUSTIF")) = False Then Result.Add(MyEnum.Current("TIPOGIUSTIF"), RiempiStrutturaMaxStraord(MyEnum))
            End While

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in a transaction of its own and commits on success. On any failure,
    ''' including the inner overload returning False, it logs, rolls back and returns False.
    ''' </summary>
    Public Function InserisciMaxStraord(ByVal Giustif As String, ByVal Lunedi As Decimal, ByVal Martedi As Decimal, ByVal Mercoledi As Decimal,
                                        ByVal Giovedi As Decimal, ByVal Venerdi As Decimal, ByVal Sabato As Decimal,
                                        ByVal Domenica As Decimal) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            '' inserisco in tabella singola
            If InserisciMaxStraord(DBData, DBDataTran, Giustif, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica) = False Then Throw New Exception("er_InserisciMaxStraord")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one row with INUSE 0, empty USERINUSE and PRGINUSE, CURRENT_TIMESTAMP, and the
    ''' current user, application and company. STATO is left empty, so the row passes the STATO
    ''' filters used when reading.
    ''' </summary>
    Public Function InserisciMaxStraord(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giustif As String,
                                        ByVal Lunedi As Decimal, ByVal Martedi As Decimal, ByVal Mercoledi As Decimal,
                                        ByVal Giovedi As Decimal, ByVal Venerdi As Decimal, ByVal Sabato As Decimal,
                                        ByVal Domenica As Decimal) As Boolean
        Try
            Dim Qry As String = "INSERT INTO dt_timbr_maxstd(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, GIUSTIF, LUNEDI, MARTEDI, MERCOLEDI, GIOVEDI, VENERDI, SABATO, DOMENICA) VALUES"
            Qry &= "(0, '', '', CURRENT_TIMESTAMP, " & " '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            Qry &= "'" & Utility.ValidateString((Giustif & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa_Stretta) & "',"
            ' Each weekday value is rounded to 6 decimals away from zero, and any comma becomes a
            ' dot. This way a culture with a comma separator still yields a SQL numeric literal:
            ' 1.2345675 prints as 1,234568 and is sent as 1.234568.
            Qry &= Math.Round(Lunedi, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Martedi, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Mercoledi, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Giovedi, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Venerdi, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Sabato, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Qry &= Math.Round(Domenica, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            Qry &= ")"

            Dim cmd As New OdbcCommand(Qry, DBData, DBDataTran)
            ' An insert that affects no rows counts as a failure, and the Catch turns it into
            ' False.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciMaxStraord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the update in its own transaction and puts Giustif in the error text, so the log shows
    ''' which code failed. Any failure is followed by a rollback and a False return.
    ''' </summary>
    Public Function ModificaMaxStraord(ByVal Giustif As String, ByVal Lunedi As Decimal, ByVal Martedi As Decimal, ByVal Mercoledi As Decimal,
                                       ByVal Giovedi As Decimal, ByVal Venerdi As Decimal, ByVal Sabato As Decimal,
                                       ByVal Domenica As Decimal) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If ModificaMaxStraord(DBData, DBDataTran, Giustif, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica) = False Then Throw New Exception("er_ModificaMaxStraord_" & Giustif)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
