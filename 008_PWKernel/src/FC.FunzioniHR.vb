' Reads and writes HR data over ODBC: a job-role catalogue, employee-to-role links, a
' medical-check catalogue and its employee links, plus helpers that turn hours and minutes into
' decimals and back into text. Several lookups come in three overloads. One opens and closes its
' own connection from Login.DBAziendaString, one takes an open connection with no transaction, and
' one takes both and runs the query; the first two delegate to the third. The read functions keep
' only rows whose DITTA is empty, null or equal to Login.Azienda. Row mapping goes through private
' RiempiStruttura functions that read the enumerator's current row. Most functions log errors
' through Utility.LogRecord against Login.Utente and return Nothing, False or an empty string
' instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniHR

#Region "Mansioni"

    'Per la conversione
    Public Sub ConvertHM_To_HHCC(ByRef Decimale As Decimal, ByRef Ore As Integer, ByRef Minuti As Integer)

        Try

            ' Turns hours and minutes into decimal hours, truncated rather than rounded to two
            ' places. For example, Ore=1 and Minuti=20 gives 1 + 0.3333 = 1.3333; times 100 that
            ' is 133.33, truncated to 133, then divided by 100 to give 1.33. Only Decimale is
            ' written; Ore and Minuti are only read, even though they are ByRef. Minutes above 59
            ' are not rejected, so Ore=1 and Minuti=90 gives 2.5.
            Decimale = Math.Truncate((Ore + (Minuti / 60)) * 100) / 100

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Formats decimal hours as H:MM by having ConvertHHCC_To_HM fill Ore and Minuti, then padding
    ''' the minutes to two digits, so 7 hours and 5 minutes prints as 7:05. A non-empty StrIfZero
    ''' replaces a zero amount and also any failure. Without StrIfZero, a failure prints 0:00.
    ''' </summary>
    Public Function StampaOreDecimal(ByVal Decimale As Decimal, Optional ByVal StrIfZero As String = "") As String

        Try

            Dim Ore As Integer = 0
            Dim Minuti As Integer = 0

            ' The conversion runs before the zero test, so a failure inside it reaches the handler
            ' even when the amount is zero.
            ConvertHHCC_To_HM(Decimale, Ore, Minuti)

            If StrIfZero <> "" AndAlso Decimale = 0 Then
                Return StrIfZero
            End If

            Return Ore & ":" & Minuti.ToString().PadLeft(2, "0")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If StrIfZero <> "" Then
                Return StrIfZero
            End If
            Return "0:00"
        End Try

    End Function

    ''' <summary>
    ''' Copies the enumerator's current row into a new AnagraficaMansione, so MoveNext must already
    ''' have returned True. A missing column or a value that can't be assigned to its property is
    ''' logged and gives Nothing instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaMansione(ByVal RigheDati As IEnumerator(Of DataRow)) As AnagraficaMansione

        Try

            Dim Mansione As New AnagraficaMansione With {.Inuse = RigheDati.Current("INUSE"),
                                                         .UserInuse = RigheDati.Current("USERINUSE"),
                                                         .PrgInuse = RigheDati.Current("PRGINUSE"),
                                                         .PWData = RigheDati.Current("PWDATA"),
                                                         .PWUtente = RigheDati.Current("PWUTENTE"),
                                                         .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                                         .Stato = RigheDati.Current("STATO"),
                                                         .Ditta = RigheDati.Current("DITTA"),
                                                         .Codice = RigheDati.Current("CODICE"),
                                                         .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                                         .DescrizioneEstesa = RigheDati.Current("DESCRIZIONEESTESA"),
                                                         .Categoria = RigheDati.Current("CATEGORIA")
                         }
            Return Mansione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a private connection, runs the lookup without a transaction, and closes it. The
    ''' Finally block closes it again whenever State is not 0 (ConnectionState.Closed), which covers
    ''' the path where Open throws.
    ''' </summary>
    Public Function RecuperaAnagraficaMansione(ByVal Codice As String) As AnagraficaMansione

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DatiRitorno As AnagraficaMansione = RecuperaAnagraficaMansione(DBdata, Nothing, Codice)
            DBdata.Close()
            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs the lookup on a connection the caller has already opened and will close, passing
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaMansione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As AnagraficaMansione

        Try

            Return RecuperaAnagraficaMansione(DBdata, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one role by code. Rows with an empty or null DITTA are shared and match together
    ''' with those of Login.Azienda. A null code becomes an empty string, and single quotes are
    ''' doubled so the literal stays closed. There are three outcomes: Nothing on a query error, a
    ''' new empty AnagraficaMansione when no row matches, and the mapped row otherwise.
    ''' </summary>
    Public Function RecuperaAnagraficaMansione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As AnagraficaMansione

        Try

            Dim Sql As String = "SELECT * FROM an_hr_mansioni WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODICE='" & If(Codice, "").Replace("'", "''") & "'"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            ' A Nothing from Utility.GetIEnumerator becomes an exception carrying the SQL, so the
            ' handler logs the statement and the caller gets Nothing.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim DatiRitorno As New AnagraficaMansione

            ' Each row overwrites the previous one. If a shared row and a company row carry the
            ' same code, the last one returned wins, and without ORDER BY that order is not fixed.
            ' A mapping failure also overwrites the result with Nothing.
            Do While RigheDati.MoveNext
                DatiRitorno = RiempiStrutturaAnagraficaMansione(RigheDati)
            Loop

            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps the current row into a MansioneDipendente under the same rules as the role mapping:
    ''' MoveNext must have returned True, and any column or conversion failure yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaMansioneDipendente(ByVal RigheDati As IEnumerator(Of DataRow)) As MansioneDipendente

        Try

            Dim Mansione As New MansioneDipendente With {.Inuse = RigheDati.Current("INUSE"),
                                                     .UserInuse = RigheDati.Current("USERINUSE"),
                                                     .PrgInuse = RigheDati.Current("PRGINUSE"),
                                                     .PWData = RigheDati.Current("PWDATA"),
                                                     .PWUtente = RigheDati.Current("PWUTENTE"),
                                                     .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                                     .Stato = RigheDati.Current("STATO"),
                                                     .Ditta = RigheDati.Current("DITTA"),
                                                     .Chiave = RigheDati.Current("CHIAVE"),
                                                     .CodiceDipendente = RigheDati.Current("CODICEDIPENDENTE"),
                                                     .CodiceMansione = RigheDati.Current("CODICEMANSIONE"),
                                                     .DescrizioneEstesa = RigheDati.Current("DESCRIZIONEESTESA")
                                                     }
            Return Mansione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection, delegates and closes it, as the single-role lookup does, returning the
    ''' employee's roles or Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaMansioniDipendente(ByVal Dipendente As String) As Dictionary(Of String, MansioneDipendente)

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DatiRitorno As Dictionary(Of String, MansioneDipendente) = RecuperaListaMansioniDipendente(DBdata, Nothing, Dipendente)
            DBdata.Close()
            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaMansioniDipendente(ByRef DBdata As OdbcConnection, ByVal Dipendente As String) As Dictionary(Of String, MansioneDipendente)

        Try

            Return RecuperaListaMansioniDipendente(DBdata, Nothing, Dipendente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the employee's role links keyed by CODICEMANSIONE, or an empty dictionary when there
    ''' are none. Before it goes into the SQL literal, the employee code passes through
    ''' Utility.ValidateString with MatchType.AlfaNumericaEspansa.
    ''' </summary>
    Public Function RecuperaListaMansioniDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Dipendente As String) As Dictionary(Of String, MansioneDipendente)

        Try

            Dim Sql As String = "SELECT * FROM dt_hr_dip_mansioni WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            Sql &= " AND CODICEDIPENDENTE = '" & Utility.ValidateString(Dipendente, MatchType.AlfaNumericaEspansa) & "'"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim Lista As New Dictionary(Of String, MansioneDipendente)

            Do While RigheDati.MoveNext
                ' Dictionary.Add throws on a repeated key. So if one role is linked twice to the
                ' same employee, for example by a shared row and a company row, the whole call
                ' logs and returns Nothing rather than a partial dictionary.
                Lista.Add(RigheDati.Current("CODICEMANSIONE"), RiempiStrutturaMansioneDipendente(RigheDati))
            Loop

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the employee's role codes as one comma-separated string: rows A1 and B2 build
    ''' "A1,B2,", and TrimEnd drops the last comma to give "A1,B2". Repeated codes are kept. No rows
    ''' and a failure both give an empty string.
    ''' </summary>
    Public Function RecuperaListaMansioniDipendenteStringa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Dipendente As String) As String

        Try

            Dim Sql As String = "SELECT CODICEMANSIONE FROM dt_hr_dip_mansioni WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            Sql &= " AND CODICEDIPENDENTE = '" & Utility.ValidateString(Dipendente, MatchType.AlfaNumericaEspansa) & "'"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim Stringa As String = ""

            Do While RigheDati.MoveNext
                Stringa &= RigheDati.Current("CODICEMANSIONE") & ","
            Loop

            Return Stringa.TrimEnd(",")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inserts one employee-role link on the caller's connection and transaction, without
    ''' committing. PWDATA takes the current timestamp, PWUTENTE Login.Utente, PWPROGRAMMA
    ''' Login.ApplicazioneDelTab and DITTA Login.Azienda, while INUSE, USERINUSE, PRGINUSE and STATO
    ''' start as 0 or empty. Null inputs become empty strings, and each is trimmed and passed
    ''' through Utility.ValidateString.
    ''' </summary>
    Public Function InserisciMansioneDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                ByVal Dipendente As String, ByVal Mansione As String, ByVal DescrizioneEstesa As String) As Boolean

        Try

            Dim Sql As String = "INSERT INTO dt_hr_dip_mansioni (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICEDIPENDENTE, CODICEMANSIONE, DESCRIZIONEESTESA) VALUES "
            Sql &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The new CHIAVE is worked out inside the statement as the table-wide maximum plus
            ' one. The subquery has no DITTA filter, so it counts all companies. With keys up to
            ' 41 the new row gets 42, and on an empty table COALESCE turns the null MAX into 1.
            Sql &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_mansioni AS NEWK),"
            Sql &= " '" & Utility.ValidateString(If(Dipendente, "").Trim, MatchType.AlfaNumericaEspansa) & "',"
            Sql &= " '" & Utility.ValidateString(If(Mansione, "").Trim, MatchType.AlfaNumericaEspansa) & "',"
            Sql &= " '" & Utility.ValidateString(If(DescrizioneEstesa, "").Trim, MatchType.AlfaNumericaEspansa) & "'"
            Sql &= ");"

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' Exactly one affected row is required. Any other count raises an exception, which is
            ' logged and returned as False, leaving rollback to the caller.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMansioneDipendente_" & Dipendente & "_" & Mansione)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes on its own: it opens a connection, begins a transaction, runs the transactional
    ''' overload, and commits only if that reports success. On failure the transaction, if begun, is
    ''' rolled back, so a delete that touched several rows is undone here. The Finally block then
    ''' closes the connection.
    ''' </summary>
    Public Function EliminaMansioneDipendente(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaMansioneDipendente(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaMansioneDipendente_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes link rows by CHIAVE through Utility.DeleteRecord inside the caller's transaction,
    ''' with no DITTA condition.
    ''' </summary>
    Public Function EliminaMansioneDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            ' The condition list holds one clause, with the integer key written as a quoted
            ' literal.
            Dim Where As New Specialized.StringCollection
            Where.Add("CHIAVE = '" & Chiave & "'")

            ' Deleting zero rows still counts as success. More than one deleted row, or the error
            ' value -1, makes this return False, so the rows stay deleted unless the caller rolls
            ' back the transaction.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_mansioni", Where, True)
            If Righe > 1 OrElse Righe < 0 Then
                Throw New Exception("er_EliminaMansioneDipendente_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Visite mediche"

    ''' <summary>
    ''' Maps the current row into an AnagraficaVisitaMedica. The parameter is the non-generic
    ''' IEnumerator, so Current is an Object and each column lookup is resolved late-bound at run
    ''' time. Callers pass their IEnumerator(Of DataRow), which also implements IEnumerator.
    ''' Failures are logged and give Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaVisitaMedica(ByVal RigheDati As IEnumerator) As AnagraficaVisitaMedica

        Try

            Dim VisitaMedica As New AnagraficaVisitaMedica With {.Inuse = RigheDati.Current("INUSE"),
                                                     .UserInuse = RigheDati.Current("USERINUSE"),
                                                     .PrgInuse = RigheDati.Current("PRGINUSE"),
                                                     .PWData = RigheDati.Current("PWDATA"),
                                                     .PWUtente = RigheDati.Current("PWUTENTE"),
                                                     .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                                     .Stato = RigheDati.Current("STATO"),
                                                     .Ditta = RigheDati.Current("DITTA"),
                                                     .Chiave = RigheDati.Current("CHIAVE"),
                                                     .Oggetto = RigheDati.Current("OGGETTO"),
                                                     .Medico = RigheDati.Current("MEDICO"),
                                                     .PeriodoValidita = RigheDati.Current("PERIODOVALIDITA"),
                                                     .TipoPeriodoValidita = RigheDati.Current("TIPOPERIODOVALIDITA"),
                                                     .Note = RigheDati.Current("NOTE")
                                                     }
            Return VisitaMedica

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the transactional lookup, as the role lookup
    ''' does.
    ''' </summary>
    Public Function RecuperaAnagraficaVisitaMedica(ByVal Chiave As Integer) As AnagraficaVisitaMedica

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DatiRitorno As AnagraficaVisitaMedica = RecuperaAnagraficaVisitaMedica(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaVisitaMedica(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AnagraficaVisitaMedica

        Try

            Return RecuperaAnagraficaVisitaMedica(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one medical-check definition by integer key, with the same company filter as the
    ''' role catalogue; the key goes into the SQL unquoted. No match gives a new empty object, and
    ''' an error gives Nothing.
    ''' </summary>
    Public Function RecuperaAnagraficaVisitaMedica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AnagraficaVisitaMedica

        Try

            Dim Sql As String = "SELECT * FROM an_hr_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim DatiRitorno As New AnagraficaVisitaMedica

            ' Later rows overwrite earlier ones, so only the last row returned is kept.
            Do While RigheDati.MoveNext
                DatiRitorno = RiempiStrutturaAnagraficaVisitaMedica(RigheDati)
            Loop

            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a private connection, delegates, and closes it again in Finally if it is still open.
    ''' </summary>
    Public Function RecuperaListaAnagraficaVisiteDaDipendente(ByVal Dipendente As String) As List(Of AnagraficaVisitaMedica)

        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DatiRitorno As List(Of AnagraficaVisitaMedica) = RecuperaListaAnagraficaVisiteDaDipendente(DBdata, Nothing, Dipendente)
            DBdata.Close()
            Return DatiRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaAnagraficaVisiteDaDipendente(ByRef DBdata As OdbcConnection, ByVal Dipendente As String) As List(Of AnagraficaVisitaMedica)

        Try

            Return RecuperaListaAnagraficaVisiteDaDipendente(DBdata, Nothing, Dipendente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the medical-check definitions linked to an employee. A null employee code becomes
    ''' empty, and single quotes are doubled. The result is an empty list when there are no links
    ''' and Nothing on error.
    ''' </summary>
    Public Function RecuperaListaAnagraficaVisiteDaDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Dipendente As String) As List(Of AnagraficaVisitaMedica)

        Try

            Dim Lista As New List(Of AnagraficaVisitaMedica)

            Dim Sql As String = "SELECT * FROM an_hr_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            ' Both the catalogue query and the link table are filtered by DITTA. The link table is
            ' matched on company and employee code. Because IN is used, a check linked several
            ' times to the employee appears only once.
            Sql &= " AND CHIAVE IN (SELECT CHIAVEANAGRAFICA FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODDIPENDENTE = '" & If(Dipendente, "").Replace("'", "''") & "')"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Do While RigheDati.MoveNext
                ' A row that fails to map adds a Nothing entry rather than stopping the loop.
                Lista.Add(RiempiStrutturaAnagraficaVisitaMedica(RigheDati))
            Loop

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct keys of dt_hr_dip_vismed rows that point at one catalogue entry for the
    ''' current or shared company. It gives an empty list when there are none and Nothing on error.
    ''' The catalogue key is written as a quoted literal.
    ''' </summary>
    Public Function RecuperaListaChiaviVisiteMedicheDaAnagrafica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAnagrafica As Integer) As List(Of Integer)

        Try

            Dim Sql As String = "SELECT DISTINCT CHIAVE FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            Sql &= " AND CHIAVEANAGRAFICA = '" & ChiaveAnagrafica & "'"

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim Lista As New List(Of Integer)

            Do While RigheDati.MoveNext
                ' Each CHIAVE value arrives as an Object and is converted to Integer when added.
                Lista.Add(RigheDati.Current("CHIAVE"))
            Loop

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region


End Class
