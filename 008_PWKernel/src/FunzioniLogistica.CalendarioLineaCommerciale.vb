' Reads and writes commercial lines and their yearly calendar, which is one header row per line
' and year in dt_lincom_head plus weekly rows whose capacity comes from the production calendar.
' Most operations are a chain of overloads. The overload without a connection opens one from
' Login.DBAziendaString and delegates to the others. The overload with only a connection passes a
' Nothing transaction. The overload taking both does the work and leaves commit and rollback to
' its caller. Errors are logged through Utility.LogRecord and returned as Nothing or False instead
' of being rethrown, so callers must check results. Creating a calendar writes the header first
' and then a row for each week, all in the caller's transaction.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniLogistica

    ''' <summary>
    ''' Permette di recuperare una Linea Commerciale dal relativo codice
    ''' </summary>
    Public Function RecuperaLineaCommerciale(ByVal Codice As String) As LineaCommerciale

        ' The connection is created outside the Try so the Finally block can still check and close
        ' it when Open or the lookup fails.
        Dim Conn As New OdbcConnection

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' A Return inside Try still runs Finally, so the connection is closed after the row
            ' has been loaded into memory.
            Return RecuperaLineaCommerciale(Conn, Codice)

        Catch ex As Exception

            ' Any failure here, a failed Open included, is logged with the current user and
            ' reported as Nothing.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally

            ' The state check avoids closing a connection that never opened or was already closed.
            If Conn.State <> ConnectionState.Closed Then

                Conn.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare una Linea Commerciale dal relativo codice
    ''' </summary>
    Public Function RecuperaLineaCommerciale(ByRef DBData As OdbcConnection,
                                             ByVal Codice As String) As LineaCommerciale

        Try

            ' Passing Nothing as the transaction makes the worker build a plain command, which
            ' suits a connection with no pending transaction.
            Return RecuperaLineaCommerciale(DBData, Nothing, Codice)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare una Linea Commerciale dal relativo codice
    ''' </summary>
    Public Function RecuperaLineaCommerciale(ByRef DBData As OdbcConnection,
                                             ByVal DBDataTran As OdbcTransaction,
                                             ByVal Codice As String) As LineaCommerciale

        Try

            Dim LineaCommerciale As New LineaCommerciale
            Dim SqlSelect As String
            ' Rows with a null or empty DITTA are shared across companies and match together with
            ' the rows of Login.Azienda. Rows with any non-empty STATO are left out.
            SqlSelect = "SELECT * FROM an_prz_lincom WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND " &
                "(STATO IS NULL OR STATO = '') AND " &
                "CODICE = ?"

            Dim SDADritte As OdbcCommand = Nothing
            ' A command on a connection that has an open transaction must be enlisted in it, so
            ' the transaction is attached only when one is supplied.
            If DBDataTran Is Nothing Then
                SDADritte = New OdbcCommand(SqlSelect, DBData)
            Else
                SDADritte = New OdbcCommand(SqlSelect, DBData, DBDataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so DITTA must be added before
            ' CODICE to match the query. Concatenating with an empty string turns a Nothing
            ' company into "".
            SDADritte.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SDADritte.Parameters.AddWithValue("@CODICE", Codice)
            Dim SDReader As New OdbcDataAdapter(SDADritte)
            Dim DtReader As New DataTable

            SDReader.Fill(DtReader)
            Dim MyIEnum As IEnumerator(Of DataRow) = DtReader.Rows.GetEnumerator()
            ' Each matching row overwrites the previous result, so with several matches the last
            ' one wins. With no match, the empty LineaCommerciale created above is returned, not
            ' Nothing.
            Do While (MyIEnum.MoveNext())

                LineaCommerciale = RiempiStrutturaLineaCommerciale(MyIEnum)

            Loop

            Return LineaCommerciale

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Nothing therefore signals an error, while a code that is not found yields an empty
            ' object.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Permette di riempire la struttura dati della Testata Calendario Linea Commerciale
    ''' </summary>
    Private Function RiempiStrutturaTestataCalendarioLineaCommerciale(ByVal RigheDati As IEnumerator(Of DataRow)) As TestataCalendarioLineaCommerciale

        ' Maps the row the enumerator currently points to. The caller must already have called
        ' MoveNext successfully, and this method never advances it.
        Try

            Dim TestataCalendarioLineaCommerciale As New TestataCalendarioLineaCommerciale
            With TestataCalendarioLineaCommerciale

                ' Values are assigned from the raw column objects through implicit conversion. A
                ' column that cannot convert to its property type throws, and the whole header is
                ' returned as Nothing.
                .CodiceLinea = RigheDati.Current.Item("CODICELINEA")
                .Anno = RigheDati.Current.Item("ANNO")
                .TipoCalcolo = RigheDati.Current.Item("TIPOCALCOLO")
                .ValoreGiornalieroPezzi = RigheDati.Current.Item("VALMAXPZGG")
                .ValoreGiornalieroOre = RigheDati.Current.Item("VALMAXOREGG")
                .GiornoApprovvigionamento = RigheDati.Current.Item("GIORNOAPPROVVIGIONAMENTO")
                .GiornoConsegna = RigheDati.Current.Item("GIORNOCONSEGNA")
                .SettimaneScostamento = RigheDati.Current.Item("SETTIMANESCOSTAMENTO")
                ' This column name is spelled differently from SETTIMANESCOSTAMENTO above. The
                ' INSERT and UPDATE below use the same spelling, so all three places must change
                ' together.
                .SettimaneScostamentoBlocco = RigheDati.Current.Item("SETTIMANASCOSTAMENTOBLOCCO")

            End With

            Return TestataCalendarioLineaCommerciale

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare la Testata del Calendario della Linea Commerciale dalla propria chiave
    ''' </summary>
    ''' <param name="CodiceLinea">Codice della Linea Commerciale</param>
    ''' <param name="Anno">Anno del Calendario</param>
    ''' <param name="TestataCalendarioLineaCommerciale">Dati di ritorno relativi alla Testata del Calendario della Linea</param>
    Public Function RecuperaTestataCalendarioLineaComm(ByVal CodiceLinea As String, ByVal Anno As Integer,
                                                       ByRef TestataCalendarioLineaCommerciale As TestataCalendarioLineaCommerciale) As Boolean

        Dim Conn As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ' A transaction is opened even for this read, so the worker runs on the same
            ' connection-plus-transaction path as the write operations.
            Tran = Conn.BeginTransaction

            ' The worker's False is turned into an exception so that both failure paths share the
            ' rollback and logging in the Catch block.
            If RecuperaTestataCalendarioLineaComm(Conn, Tran, CodiceLinea, Anno, TestataCalendarioLineaCommerciale) = False Then

                ' For line L01 and year 2024 the message reads
                ' er_RecuperaTestataCalendarioLineaComm_L01_2024.
                Throw New Exception("er_RecuperaTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)

            End If


            ' Commit ends the transaction before the explicit Close, which leaves the Finally
            ' check with nothing to do.
            Tran.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception

            ' Tran is still Nothing if Open failed, so rollback is attempted only once
            ' BeginTransaction has returned.
            If Not Tran Is Nothing Then Tran.Rollback()
            ' This path logs under a fixed tag instead of the user name, and also writes the
            ' message to the console.
            Utility.LogRecord(ex, "CalcoloMancanti")
            Console.WriteLine(ex.Message)
            Return False

        Finally

            If Conn.State <> ConnectionState.Closed Then

                Conn.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare la Testata del Calendario della Linea Commerciale dalla propria chiave.
    ''' </summary>
    ''' <param name="CodiceLinea">Codice della Linea Commerciale</param>
    ''' <param name="Anno">Anno del Calendario</param>
    ''' <param name="TestataCalendarioLineaCommerciale">Dati di ritorno relativi alla Testata del Calendario della Linea</param>
    Public Function RecuperaTestataCalendarioLineaComm(ByRef DBdata As OdbcConnection, ByVal CodiceLinea As String, ByVal Anno As Integer,
                                                       ByRef TestataCalendarioLineaCommerciale As TestataCalendarioLineaCommerciale) As Boolean

        Try

            ' Delegates with a Nothing transaction, the same pattern as the line lookup.
            Return RecuperaTestataCalendarioLineaComm(DBdata, Nothing, CodiceLinea, Anno, TestataCalendarioLineaCommerciale)

        Catch ex As Exception

            Utility.LogRecord(ex, "RecuperaTestataCalendarioLineaComm")
            Console.WriteLine(ex.Message)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Permette di recuperare la Testata del Calendario della Linea Commerciale dalla propria chiave.
    ''' </summary>
    ''' <param name="CodiceLinea">Codice della Linea Commerciale</param>
    ''' <param name="Anno">Anno del Calendario</param>
    ''' <param name="TestataCalendarioLineaCommerciale">Dati di ritorno relativi alla Testata del Calendario della Linea</param>
    Public Function RecuperaTestataCalendarioLineaComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceLinea As String, ByVal Anno As Integer,
                                                       ByRef TestataCalendarioLineaCommerciale As TestataCalendarioLineaCommerciale) As Boolean

        Try

            Dim SqlCommand As String

            ' Unlike the line lookup, the company code is concatenated into the SQL text instead
            ' of being bound as a parameter. The same DITTA and STATO filter applies.
            SqlCommand = "SELECT * FROM dt_lincom_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " _
                & " (STATO IS NULL OR STATO = '') "

            ' The line code goes through Utility.ValidateString with MatchType.NoChange before
            ' being quoted. The year is appended as an integer, giving for example ANNO = 2024.
            SqlCommand &= " AND CODICELINEA = '" & Utility.ValidateString(CodiceLinea, ValidateType:=TelnoVan.TelnoVan.MatchType.NoChange) & "' AND ANNO = " & Anno

            Dim Dataset As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, SqlCommand)

            ' When no header matches, the ByRef output keeps whatever the caller passed in and
            ' True is still returned. True therefore means the query ran, not that a header
            ' exists. With several matches the last one wins.
            While Dataset.MoveNext

                TestataCalendarioLineaCommerciale =
                    RiempiStrutturaTestataCalendarioLineaCommerciale(Dataset)

            End While

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Permette di inserire una Testata Calendario Linea Commerciale
    ''' </summary>
    Public Function InserisciTestataCalendarioLineaComm(ByVal CodiceLinea As String,
                                                        ByVal Anno As Integer,
                                                        ByVal TipoCalcolo As TipoCalcolo,
                                                        ByVal ValoreGiornalieroPZ As Decimal,
                                                        ByVal ValoreGiornalieroOre As Decimal,
                                                        ByVal GiornoConsegna As DayOfWeek,
                                                        ByVal GiornoApprovvigionamento As DayOfWeek,
                                                        ByVal SettimaneScostamento As Integer,
                                                        ByVal SettimaneScostamentoBlocco As Integer) As Boolean

        Dim Conn As New OdbcConnection

        Dim Tran As OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' The transaction lets the single insert be rolled back when the worker reports a
            ' failure.
            Tran = Conn.BeginTransaction

            ' The worker's False is converted into an exception so that rollback, logging and the
            ' console message happen in one place.
            If InserisciTestataCalendarioLineaComm(
                    Conn,
                    Tran,
                    CodiceLinea,
                    Anno,
                    TipoCalcolo,
                    ValoreGiornalieroPZ,
                    ValoreGiornalieroOre,
                    GiornoConsegna,
                    GiornoApprovvigionamento,
                    SettimaneScostamento,
                    SettimaneScostamentoBlocco) = False Then

                Throw New Exception("er_InserisciTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)

            End If

            Tran.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception

            ' Rollback runs only when BeginTransaction was reached. A failed Open leaves Tran as
            ' Nothing.
            If Not Tran Is Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, "InserisciTestataCalendarioLineaComm")
            Console.WriteLine(ex.Message)
            Return False

        Finally

            If Conn.State <> ConnectionState.Closed Then

                Conn.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Permette di inserire una Testata Calendario Linea Commerciale
    ''' </summary>
    Public Function InserisciTestataCalendarioLineaComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal CodiceLinea As String,
                                                        ByVal Anno As Integer,
                                                        ByVal TipoCalcolo As TipoCalcolo,
                                                        ByVal ValoreGiornalieroPZ As Decimal,
                                                        ByVal ValoreGiornalieroOre As Decimal,
                                                        ByVal GiornoConsegna As DayOfWeek,
                                                        ByVal GiornoApprovvigionamento As DayOfWeek,
                                                        ByVal SettimaneScostamento As Integer,
                                                        ByVal SettimaneScostamentoBlocco As Integer) As Boolean

        Try

            ' Without a valid license nothing is written, and the exception sends control to the
            ' Catch block, which returns False.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim strSql As String

            ' Column and value lists must stay aligned: INUSE 0, USERINUSE bound, PRGINUSE empty,
            ' PWDATA from the server's CURRENT_TIMESTAMP, then PWUTENTE, PWPROGRAMMA and DITTA
            ' bound, and STATO empty. The empty STATO lets the new header pass the STATO filter
            ' used when reading.
            strSql = "INSERT INTO dt_lincom_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strSql &= "CODICELINEA,ANNO,TIPOCALCOLO,VALMAXPZGG,VALMAXOREGG,GIORNOCONSEGNA,GIORNOAPPROVVIGIONAMENTO,SETTIMANESCOSTAMENTO,SETTIMANASCOSTAMENTOBLOCCO)"
            strSql &= " VALUES(0,?,''," _
                & "CURRENT_TIMESTAMP" & ",?,?,?,'',"

            ' The line code is inlined as a quoted literal after Utility.ValidateString. The
            ' remaining values are appended as numbers without quotes.
            strSql &= "'" & Utility.ValidateString(CodiceLinea, ValidateType:=TelnoVan.TelnoVan.MatchType.NoChange) & "',"
            strSql &= Anno & ","
            ' Enums are stored as their integer values. For DayOfWeek that is 0 for Sunday through
            ' 6 for Saturday.
            strSql &= CInt(TipoCalcolo) & ","
            ' Values are rounded to six decimals and any comma is replaced with a dot, because
            ' ToString follows the current culture. Under a comma-decimal culture 12.5 prints as
            ' 12,5, which the SQL would read as two separate values.
            strSql &= Math.Round(ValoreGiornalieroPZ, 6).ToString.Replace(",", ".") & ","
            strSql &= Math.Round(ValoreGiornalieroOre, 6).ToString.Replace(",", ".") & ","
            strSql &= CInt(GiornoConsegna) & ","
            strSql &= CInt(GiornoApprovvigionamento) & ","
            strSql &= SettimaneScostamento & ","
            strSql &= SettimaneScostamentoBlocco & ""
            strSql &= ")"

            Dim mySqlComm As New OdbcCommand(strSql, DBdata, DBdataTran)
            ' The four bound values must be added in the order of their ? placeholders: USERINUSE,
            ' PWUTENTE, PWPROGRAMMA, DITTA. Each & "" turns Nothing into an empty string.
            mySqlComm.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            mySqlComm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            mySqlComm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            mySqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Any affected-row count other than exactly one counts as failure, so the method
            ' returns False and the caller can roll back.
            If mySqlComm.ExecuteNonQuery() <> 1 Then

                Throw New Exception("er_InserisciTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)

            End If

            Return True

        Catch ex As Exception

            ' Errors are only logged here. Rolling back is left to whoever owns DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare una Testata Calendario della Linea Commerciale
    ''' </summary>
    Public Function ModificaTestataCalendarioLineaComm(ByVal CodiceLinea As String,
                                                        ByVal Anno As Integer,
                                                        ByVal TipoCalcolo As TipoCalcolo,
                                                        ByVal ValoreGiornalieroPZ As Decimal,
                                                        ByVal ValoreGiornalieroOre As Decimal,
                                                        ByVal GiornoConsegna As DayOfWeek,
                                                        ByVal GiornoApprovvigionamento As DayOfWeek,
                                                        ByVal SettimaneScostamento As Integer,
                                                        ByVal SettimaneScostamentoBlocco As Integer) As Boolean

        Dim Conn As New OdbcConnection

        Dim Tran As OdbcTransaction = Nothing

        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' Opening the transaction here makes the update atomic with respect to the rollback in
            ' the Catch block.
            Tran = Conn.BeginTransaction

            If ModificaTestataCalendarioLineaComm(
                    Conn,
                    Tran,
                    CodiceLinea,
                    Anno,
                    TipoCalcolo,
                    ValoreGiornalieroPZ,
                    ValoreGiornalieroOre,
                    GiornoConsegna,
                    GiornoApprovvigionamento,
                    SettimaneScostamento,
                    SettimaneScostamentoBlocco) = False Then

                Throw New Exception("er_InserisciTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)

            End If

            ' Commit makes the update permanent only after the worker has confirmed exactly one
            ' changed row.
            Tran.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception

            If Not Tran Is Nothing Then Tran.Rollback()
            Utility.LogRecord(ex, "ModificaTestataCalendarioLineaComm")
            Console.WriteLine(ex.Message)
            Return False

        Finally

            If Conn.State <> ConnectionState.Closed Then

                Conn.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare una Testata Calendario della Linea Commerciale
    ''' </summary>
    Public Function ModificaTestataCalendarioLineaComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                       ByVal CodiceLinea As String,
                                                       ByVal Anno As Integer,
                                                       ByVal TipoCalcolo As TipoCalcolo,
                                                       ByVal ValoreGiornalieroPZ As Decimal,
                                                       ByVal ValoreGiornalieroOre As Decimal,
                                                       ByVal GiornoConsegna As DayOfWeek,
                                                       ByVal GiornoApprovvigionamento As DayOfWeek,
                                                       ByVal SettimaneScostamento As Integer,
                                                       ByVal SettimaneScostamentoBlocco As Integer) As Boolean

        Try

            ' The license check comes before any SQL is built, so an unlicensed call changes
            ' nothing.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim SqlComm As String

            ' The audit columns PWDATA, PWUTENTE and PWPROGRAMMA are refreshed on every update.
            ' INUSE, USERINUSE, DITTA and STATO are left unchanged.
            SqlComm = "UPDATE dt_lincom_head SET " _
                & " PWDATA=CURRENT_TIMESTAMP," _
                & " PWUTENTE=?," _
                & " PWPROGRAMMA=?," _
                & " TIPOCALCOLO=" & CInt(TipoCalcolo) & "," _
                & " VALMAXPZGG=" & Math.Round(ValoreGiornalieroPZ, 6).ToString.Replace(",", ".") & "," _
                & " VALMAXOREGG =" & Math.Round(ValoreGiornalieroOre, 6).ToString.Replace(",", ".") & "," _
                & " GIORNOCONSEGNA=" & CInt(GiornoConsegna) & "," _
                & " GIORNOAPPROVVIGIONAMENTO=" & CInt(GiornoApprovvigionamento) & "," _
                & " SETTIMANESCOSTAMENTO=" & SettimaneScostamento & "," _
                & " SETTIMANASCOSTAMENTOBLOCCO=" & SettimaneScostamentoBlocco

            ' The row is matched only on line code and year, without the DITTA or STATO conditions
            ' the readers apply.
            SqlComm &= " WHERE CODICELINEA='" & Utility.ValidateString(CodiceLinea, ValidateType:=TelnoVan.TelnoVan.MatchType.NoChange) & "' AND ANNO = " & Anno

            Dim mySqlComm As New OdbcCommand(SqlComm, DBdata, DBdataTran)
            ' Positional binding again: PWUTENTE must be added before PWPROGRAMMA, matching the
            ' order of the ? marks in the SET clause.
            mySqlComm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            mySqlComm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Zero matches (no header for that line and year) and more than one match both make
            ' the method return False.
            If mySqlComm.ExecuteNonQuery() <> 1 Then

                Throw New Exception("er_ModificaTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)

            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Permette di creare il Calendario della Linea Commerciale
    ''' </summary>
    Public Function CreaCalendarioLineaCommerciale(ByVal CodiceLinea As String,
                                                   ByVal Anno As Integer,
                                                   ByVal TipoCalcolo As TipoCalcolo,
                                                   ByVal ValoreGiornaliero As Decimal,
                                                   ByVal GiornoConsegna As DayOfWeek,
                                                   ByVal GiornoApprovvigionamento As DayOfWeek,
                                                   ByVal ScostamentoSettimane As Integer,
                                                   ByVal SettimaneScostBlocco As Integer) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ' A single transaction covers the header insert and every weekly row, so a failure on
            ' any day undoes the whole calendar.
            Tran = Conn.BeginTransaction()

            If CreaCalendarioLineaCommerciale(Conn,
                                              Tran,
                                              CodiceLinea,
                                              Anno,
                                              TipoCalcolo,
                                              ValoreGiornaliero,
                                              GiornoConsegna,
                                              GiornoApprovvigionamento,
                                              ScostamentoSettimane,
                                              SettimaneScostBlocco) = False Then
                Throw New Exception("er_CreaCalendarioLineaCommerciale_" & CodiceLinea & "_" & Anno)
            End If

            Tran.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception
            ' The error is logged before the rollback. Tran is Nothing only when the failure
            ' happened before BeginTransaction.
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Permette di creare il Calendario della Linea Commerciale
    ''' </summary>
    Public Function CreaCalendarioLineaCommerciale(ByRef DBData As Odbc.OdbcConnection,
                                                   DBDataTran As Odbc.OdbcTransaction,
                                                   ByVal CodiceLinea As String,
                                                   ByVal Anno As Integer,
                                                   ByVal TipoCalcolo As TipoCalcolo,
                                                   ByVal ValoreGiornaliero As Decimal,
                                                   ByVal GiornoConsegna As DayOfWeek,
                                                   ByVal GiornoApprovvigionamento As DayOfWeek,
                                                   ByVal ScostamentoSettimane As Integer,
                                                   ByVal SettimaneScostBlocco As Integer) As Boolean

        Try
            ' Each day's production calendar lookup goes through this helper, on the same
            ' connection and transaction.
            Dim FunzioniCalendarioProduzione As New FunzioniCalendario(Login)
            Dim OreRiepilogoGG As Decimal = 0
            Dim PezziRiepilogoGG As Decimal = 0
            ' ValoreGiornaliero feeds only the measure chosen by TipoCalcolo and the other stays
            ' 0. Any other TipoCalcolo leaves both at 0, which produces zero-capacity rows.
            Select Case TipoCalcolo
                Case TipoCalcolo.Ore
                    OreRiepilogoGG = ValoreGiornaliero
                Case TipoCalcolo.Pezzi
                    PezziRiepilogoGG = ValoreGiornaliero
            End Select

            ' The header is written before any week row. This method never rolls back by itself,
            ' so on a later failure the header stays unless the transaction owner rolls back.
            If InserisciTestataCalendarioLineaComm(DBData,
                                                   DBDataTran,
                                                   CodiceLinea,
                                                   Anno,
                                                   TipoCalcolo,
                                                   PezziRiepilogoGG,
                                                   OreRiepilogoGG,
                                                   GiornoConsegna,
                                                   GiornoApprovvigionamento,
                                                   ScostamentoSettimane,
                                                   SettimaneScostBlocco) = False Then
                Throw New Exception("er_InserisciTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)
            End If


            Dim AnnoSettimana As AnnoSettimana = New AnnoSettimana(New Date(Anno, 12, 31))
            Dim CalendarioProduzioneGiorno As FunzioniCalendario.GiornoCalendarioProduzione = Nothing
            ' Counts the days of the week being accumulated that the production calendar marks as
            ' working. It is reset at each change of week.
            Dim NGiornateLavor As Integer = 0
            ' Holds the week being accumulated. Starting at 1 means nothing is written on the
            ' first in-year day when AnnoSettimana reports week 1 for it.
            Dim Settimana As Integer = 1

            ' The scan starts on 1 January and advances one calendar day per pass.
            Dim DataInizio As Date = New Date(Anno, 1, 1)

            Do
                AnnoSettimana = New AnnoSettimana(DataInizio)
                ' DataInizio advances before the checks so that Continue Do cannot repeat the same
                ' date forever. From here on, the day being handled is DataInizio.AddDays(-1).
                DataInizio = DataInizio.AddDays(1)

                ' Days that AnnoSettimana places in another year are skipped. Continue Do jumps to
                ' the Until test, so the first day placed after Anno also ends the loop without
                ' being counted.
                If AnnoSettimana.Anno <> Anno Then Continue Do

                ' A change of week closes the previous one. Its row gets the daily value
                ' multiplied by its working days. For example, Pezzi at 100 per day with 5 working
                ' days writes 500 pieces and 0 hours.
                If Settimana <> AnnoSettimana.Settimana Then
                    If InserisciRigaCalendarioLineaComm(DBData,
                                                        DBDataTran,
                                                        CodiceLinea,
                                                        Anno,
                                                        Settimana,
                                                        TipoCalcolo,
                                                        PezziRiepilogoGG * NGiornateLavor,
                                                        OreRiepilogoGG * NGiornateLavor) = False Then
                        Throw New Exception("er_InserisciRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
                    End If
                    ' The tracked week moves on only after the row is written. The day that caused
                    ' the change is then counted toward the new week below.
                    Settimana = AnnoSettimana.Settimana
                    NGiornateLavor = 0
                End If
                ' The day just reached, DataInizio minus one, is looked up in the production
                ' calendar in the integer date form produced by ToInt.
                CalendarioProduzioneGiorno = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBData,
                                                                                                                    DBDataTran,
                                                                                                                    DataInizio.AddDays(-1).ToInt(),
                                                                                                                    "")
                ' A Chiave of zero or less means the day is missing from the production calendar.
                ' Creation then fails, so every scanned day of the year must exist there.
                If CalendarioProduzioneGiorno.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataInizio.AddDays(-1).ToInt())
                End If
                ' Only days with working hours add capacity. Days with zero hours contribute
                ' nothing to the weekly total.
                If CalendarioProduzioneGiorno.OreLavorative > 0 Then NGiornateLavor = NGiornateLavor + 1

            Loop Until AnnoSettimana.Anno > Anno
            ' The last week has no following week change inside the loop, so its row is written here.
            If InserisciRigaCalendarioLineaComm(DBData,
                                                DBDataTran,
                                                CodiceLinea,
                                                Anno,
                                                Settimana,
                                                TipoCalcolo,
                                                PezziRiepilogoGG * NGiornateLavor,
                                                OreRiepilogoGG * NGiornateLavor) = False Then
                Throw New Exception("er_InserisciRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare una Testata Calendario della Linea Commerciale
    ''' </summary>
    Public Function ModificaCalendarioLineaCommerciale(ByVal CodiceLinea As String,
                               ByVal Anno As Integer,
                               ByVal TipoCalcolo As TipoCalcolo,
                               ByVal ValoreGiornaliero As Decimal,
                               ByVal GiornoConsegna As DayOfWeek,
                               ByVal GiornoApprovvigionamento As DayOfWeek,
                               ByVal ScostamentoSettimane As Integer,
                               ByVal SettimaneScostBlocco As Integer,
                               ByVal AllineaRigheCalendario As Boolean) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Tran = Conn.BeginTransaction()

            If ModificaCalendarioLineaCommerciale(Conn, Tran,
                                                  CodiceLinea,
                                                  Anno,
                                                  TipoCalcolo,
                                                  ValoreGiornaliero,
                                                  GiornoConsegna,
                                                  GiornoApprovvigionamento,
                                                  ScostamentoSettimane,
                                                  SettimaneScostBlocco,
                                                  AllineaRigheCalendario) = False Then
                Throw New Exception("er_CreaCalendarioLineaCommerciale_" & CodiceLinea & "_" & Anno)
            End If

            Tran.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Permette di modificare una Testata Calendario della Linea Commerciale
    ''' </summary>
    Public Function ModificaCalendarioLineaCommerciale(ByRef DBData As Odbc.OdbcConnection,
                                                       DBDataTran As Odbc.OdbcTransaction,
                                                       ByVal CodiceLinea As String,
                                                       ByVal Anno As Integer,
                                                       ByVal TipoCalcolo As TipoCalcolo,
                                                       ByVal ValoreGiornaliero As Decimal,
                                                       ByVal GiornoConsegna As DayOfWeek,
                                                       ByVal GiornoApprovvigionamento As DayOfWeek,
                                                       ByVal ScostamentoSettimane As Integer,
                                                       ByVal SettimaneScostBlocco As Integer,
                                                       ByVal AllineaRigheCalendario As Boolean) As Boolean
        Try
            ' Daily lookups for rebuilding the rows share the caller's connection and transaction
            ' through this helper.
            Dim FunzioniCalendarioProduzione As New FunzioniCalendario(Login)
            Dim OreRiepilogoGG As Decimal = 0
            Dim PezziRiepilogoGG As Decimal = 0


            ' The daily value goes only to the measure chosen by TipoCalcolo, just as when the
            ' calendar is created.
            Select Case TipoCalcolo
                Case TipoCalcolo.Ore
                    OreRiepilogoGG = ValoreGiornaliero
                Case TipoCalcolo.Pezzi
                    PezziRiepilogoGG = ValoreGiornaliero
            End Select

            ' The header is updated first. Its new values are stored even when
            ' AllineaRigheCalendario is False, and in that case the weekly rows keep their earlier
            ' totals.
            If ModificaTestataCalendarioLineaComm(DBData,
                                                  DBDataTran,
                                                  CodiceLinea,
                                                  Anno,
                                                  TipoCalcolo,
                                                  PezziRiepilogoGG,
                                                  OreRiepilogoGG,
                                                  GiornoConsegna,
                                                  GiornoApprovvigionamento,
                                                  ScostamentoSettimane,
                                                  SettimaneScostBlocco) = False Then
                Throw New Exception("er_InserisciTestataCalendarioLineaComm_" & CodiceLinea & "_" & Anno)
            End If

            ' Rebuilding the rows is optional. The scan follows the same day-by-day rules as
            ' CreaCalendarioLineaCommerciale but rewrites rows through
            ' ModificaRigaCalendarioLineaComm instead of inserting them.
            If AllineaRigheCalendario Then
                Dim AnnoSettimana As AnnoSettimana = New AnnoSettimana(New Date(Anno, 12, 31))
                Dim CalendarioProduzioneGiorno As FunzioniCalendario.GiornoCalendarioProduzione = Nothing
                Dim NGiornateLavor As Integer = 0
                Dim Settimana As Integer = 1

                Dim DataInizio As Date = New Date(Anno, 1, 1)

                Do
                    AnnoSettimana = New AnnoSettimana(DataInizio)
                    ' Advancing before the checks again keeps Continue Do from looping on one
                    ' date. The day being handled is DataInizio.AddDays(-1).
                    DataInizio = DataInizio.AddDays(1)

                    If AnnoSettimana.Anno <> Anno Then Continue Do

                    If Settimana <> AnnoSettimana.Settimana Then
                        ' Each finished week is rewritten with the daily value multiplied by that
                        ' week's working days, so the totals follow changes to the daily value or
                        ' to the production calendar.
                        If ModificaRigaCalendarioLineaComm(DBData,
                                                           DBDataTran,
                                                           CodiceLinea,
                                                           Anno,
                                                           Settimana,
                                                           TipoCalcolo,
                                                           PezziRiepilogoGG * NGiornateLavor,
                                                           OreRiepilogoGG * NGiornateLavor) = False Then
                            Throw New Exception("er_modificaRigaCalendarioLineaComm_" & CodiceLinea & "_" & Anno & "_" & Settimana)
                        End If
                        Settimana = AnnoSettimana.Settimana
                        NGiornateLavor = 0
                    End If
                    CalendarioProduzioneGiorno = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBData,
                                                                                                                        DBDataTran,
                                                                                                                        DataInizio.AddDays(-1).ToInt(),
                                                                                                                        "")
                    ' A day missing from the production calendar aborts the update and returns
                    ' False. Rows already rewritten remain in the transaction until its owner
                    ' rolls back.
                    If CalendarioProduzioneGiorno.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataInizio.AddDays(-1).ToInt())
                    End If
                    ' Only days with working hours count toward the week's capacity.
                    If CalendarioProduzioneGiorno.OreLavorative > 0 Then NGiornateLavor = NGiornateLavor + 1

                Loop Until AnnoSettimana.Anno > Anno
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Permette di riempire la struttura dati della Riga Calendario Linea Commerciale
    ''' </summary>
    Private Function RiempiStrutturaRigaCalendarioLineaCommerciale(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaCalendarioLineaCommerciale

        ' Maps the current row, already positioned by the caller's MoveNext, into a weekly
        ' calendar row: maximum capacity and usage in pieces and hours, plus the blocked flag.
        Try

            Dim RigaCalendarioLineaCommerciale As New RigaCalendarioLineaCommerciale
            With RigaCalendarioLineaCommerciale

                .CodiceLinea = RigheDati.Current.Item("CODICELINEA")
                .Anno = RigheDati.Current.Item("ANNO")
                .Settimana = RigheDati.Current.Item("SETTIMANA")
                .TipoCalcolo = RigheDati.Current.Item("TIPOCALCOLO")
                ' Capacity and usage are kept in separate columns for pieces and hours. Which pair
                ' applies follows TIPOCALCOLO.
                .ValoreMaxSettimanalePezzi = RigheDati.Current.Item("VALMAXPZSETT")
                .ValoreMaxSettimanaleOre = RigheDati.Current.Item("VALMAXORESETT")
                .UtilizzoSettimanalePezzi = RigheDati.Current.Item("VALUTILIZZATOPZSETT")
                .UtilizzoSettimanaleOre = RigheDati.Current.Item("VALUTILIZZATOORESETT")
                .Bloccato = RigheDati.Current.Item("BLOCCATO")

            End With

            Return RigaCalendarioLineaCommerciale

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' A column that cannot convert to its property type makes the whole row come back as
            ' Nothing, after logging.
            Return Nothing

        End Try

    End Function

End Class
