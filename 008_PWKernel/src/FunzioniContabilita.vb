' Decides whether a date may still be posted to, and builds comma-separated code lists that drive
' the selection of dt_fatven_head keys for transfer. The constructor reads today's dt_coge_sbloc
' row for the user and two configured block dates once per instance. IsDataCogeBloccata and
' IsDataCoanBloccata compare against those cached values, so a block date changed later is seen
' only by a new instance. The list functions nest: RecuperaRegistriIvaTrasferibili supplies the
' an_registriiva codes that RecuperaCausaliContTrasferibiliDaRegIva and
' RecuperaCausaliTrasferibili splice into IN clauses, and ContrTransferToContabilita uses the
' causale list to pick invoice keys. Most functions come as overloads that either open and close
' their own connection or reuse a caller's connection and optional transaction; failures are
' logged through Utility.LogRecord and turned into a return value, not rethrown.
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.HttpContext
Imports TelnoVan.Extensions

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Supplies the connection string, the Azienda code spliced into every DITTA filter, and the
    ''' Utente recorded with each logged error.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' Used for error logging and, in the constructor, for validating the configured block dates
    ''' with IsDate.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Resolves a CausaleVendita and converts a causale-type enum value to its stored code.
    ''' </summary>
    Dim FunzioniAnagrafiche As FunzioniAnagrafiche

    ''' <summary>
    ''' Only the constructor uses it, to read the two configured block dates.
    ''' </summary>
    Dim FunzioniPegasoWeb As FunzioniPegasoWeb

    ''' <summary>
    ''' Set once by the constructor when a dt_coge_sbloc row exists for today and the current user;
    ''' it stays False if that lookup fails.
    ''' </summary>
    Dim _UtenteCogeSbloccato As Boolean = False
    Public ReadOnly Property UtenteCogeSbloccato() As Boolean
        Get
            UtenteCogeSbloccato = _UtenteCogeSbloccato
        End Get
    End Property

    ''' <summary>
    ''' Configured DATABLOCCOCOGEANAL value as a yyyyMMdd-style integer; 0 means it was absent, not
    ''' a valid date or unreadable, and IsDataCoanBloccata then never blocks.
    ''' </summary>
    Dim _DataBloccoCoan As Integer = 0
    Public ReadOnly Property DataBloccoCoan() As Integer
        Get
            DataBloccoCoan = _DataBloccoCoan
        End Get
    End Property

    ''' <summary>
    ''' Configured DATABLOCCOCOGE value; 0 disables every block-date comparison in
    ''' IsDataCogeBloccata, because each of them requires it to be greater than zero.
    ''' </summary>
    Dim _DataBloccoCoge As Integer = 0
    Public ReadOnly Property DataBloccoCoge() As Integer
        Get
            DataBloccoCoge = _DataBloccoCoge
        End Get
    End Property

    ''' <summary>
    ''' Loads all the state the checks need over one short-lived connection; a database exception is
    ''' logged and leaves the defaults (unlocked False, both block dates 0) instead of failing
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)

        Login = LoginValue

        Utility = New TelnoVan.TelnoVan(Login)

        FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)

        FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

        Dim DbData As New OdbcConnection

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim Sql As String = ""
            Dim CmdDB As OdbcCommand
            Dim cnt As Object

            ' Today is formatted as yyyyMMdd and compared numerically with DATASBLOCCO, so an
            ' unlock row counts only on the day it carries; the user goes in as a positional
            ' parameter, with Nothing replaced by an empty string.
            Sql = "SELECT COUNT(*) FROM dt_coge_sbloc WHERE " _
                & " DATASBLOCCO=" & System.DateTime.Today.ToString("yyyyMMdd") _
                & " AND USERSBLOCCO=?"
            CmdDB = New OdbcCommand(Sql, DbData)
            CmdDB.Parameters.AddWithValue("@USERSBLOCCO", If(Login.Utente, ""))
            cnt = CmdDB.ExecuteScalar
            ' ExecuteScalar may yield DBNull or Nothing, which are ruled out before the late-bound
            ' numeric comparison.
            If cnt IsNot DBNull.Value AndAlso cnt IsNot Nothing AndAlso cnt > 0 Then
                _UtenteCogeSbloccato = True
            End If

            Dim ValoreConfigurazione As String = ""

            ValoreConfigurazione = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DbData, "DATABLOCCOCOGE")
            ' A value is kept only if non-empty and accepted by Utility.IsDate; Integer.Parse
            ' stores it as a number so later checks compare yyyyMMdd values with plain integer
            ' operators, larger meaning later.
            If ValoreConfigurazione.IsNotEmpty AndAlso Utility.IsDate(ValoreConfigurazione) Then
                _DataBloccoCoge = Integer.Parse(ValoreConfigurazione)
            End If

            ValoreConfigurazione = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DbData, "DATABLOCCOCOGEANAL")
            If ValoreConfigurazione.IsNotEmpty AndAlso Utility.IsDate(ValoreConfigurazione) Then
                _DataBloccoCoan = Integer.Parse(ValoreConfigurazione)
            End If

            DbData.Close()

            ' Exit Sub still runs the Finally block, whose state check skips a second Close.
            Exit Sub

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Exit Sub

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Opens a private connection and delegates with no transaction; the inner overload traps its
    ''' own errors, so this Catch mostly reports a failed Open, with the same "errore" code.
    ''' </summary>
    Public Function IsDataCogeBloccata(ByVal UsrOperzSbloc As Boolean, ByVal data As Integer _
                                       , Optional ByVal NumRigaGiornale As Integer = 0 _
                                       , Optional ByVal RegistroIva As String = "" _
                                       , Optional ByVal DataIva As Integer = 0 _
                                       ) As String

        Dim DbData As New OdbcConnection

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return IsDataCogeBloccata(DbData, Nothing, UsrOperzSbloc, data, NumRigaGiornale, RegistroIva, DataIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "errore"

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reuses an open caller connection without a transaction; unlike the other overloads it logs
    ''' errors under the fixed name PWNET rather than the login user.
    ''' </summary>
    Public Function IsDataCogeBloccata(ByVal DBData As OdbcConnection, ByVal UsrOperzSbloc As Boolean, ByVal data As Integer _
                                       , Optional ByVal NumRigaGiornale As Integer = 0 _
                                       , Optional ByVal RegistroIva As String = "" _
                                       , Optional ByVal DataIva As Integer = 0 _
                                       ) As String

        Try

            Return IsDataCogeBloccata(DBData, Nothing, UsrOperzSbloc, data, NumRigaGiornale, RegistroIva, DataIva)

        Catch ex As Exception

            Utility.LogRecord(ex, "PWNET")
            Return "errore"

        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the date is open, else the first reason found in this order: "bloccocoge"
    ''' for a date at or before DataBloccoCoge, "giornaledef" for a journal row number or a
    ''' definitive dt_giornale_def year, "registrodef" for a matching dt_regiva_def period, or
    ''' "errore" after a logged exception. UsrOperzSbloc True skips every check.
    ''' </summary>
    Public Function IsDataCogeBloccata(ByVal DBData As OdbcConnection, ByVal DbdataTran As OdbcTransaction, ByVal UsrOperzSbloc As Boolean, ByVal data As Integer _
                                       , Optional ByVal NumRigaGiornale As Integer = 0 _
                                       , Optional ByVal RegistroIva As String = "" _
                                       , Optional ByVal DataIva As Integer = 0 _
                                       ) As String

        Try

            Dim Sql As String = ""
            Dim CmdDB As OdbcCommand = Nothing

            If UsrOperzSbloc = False Then

                ' A data of 0 is not compared; with DataBloccoCoge 20, a data of 15 or 20 returns
                ' "bloccocoge" while 21 falls through to the later checks.
                If DataBloccoCoge > 0 AndAlso data > 0 Then
                    If data <= DataBloccoCoge Then
                        Return "bloccocoge"
                    End If
                End If

                ' Any positive NumRigaGiornale is enough to return "giornaledef", without a query.
                If NumRigaGiornale > 0 Then
                    Return "giornaledef"
                End If

                ' The year is the first four characters of data, so data needs at least four
                ' digits; a data of 0 makes Substring throw and the method returns "errore". Rows
                ' with a null or empty DITTA count for every company.
                Sql = "SELECT COUNT(*) FROM dt_giornale_def "
                Sql &= "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
                Sql &= " AND ANNO=" & data.ToString.Substring(0, 4)

                CmdDB = New OdbcCommand(Sql, DBData, DbdataTran)

                If CmdDB.ExecuteScalar > 0 Then
                    Return "giornaledef"
                End If

                ' These checks run only when both DataIva and a non-blank RegistroIva are given;
                ' DataIva is tested against DataBloccoCoge separately from data.
                If DataIva > 0 AndAlso (RegistroIva & "").Trim <> "" Then

                    If DataBloccoCoge > 0 Then
                        If DataIva <= DataBloccoCoge Then
                            Return "bloccocoge"
                        End If
                    End If

                    ' Reads every dt_regiva_def row of this RegistroIva for DataIva's year; the
                    ' code is trimmed and bound positionally.
                    Sql = "SELECT * FROM dt_regiva_def "
                    Sql &= "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                    Sql &= " AND CODREGIVA=?"
                    Sql &= " AND ANNO=" & DataIva.ToString.Substring(0, 4)

                    Sql &= " ORDER BY ANNO,PERIODO"

                    CmdDB = New OdbcCommand(Sql, DBData, DbdataTran)
                    CmdDB.Parameters.AddWithValue("@CODREGIVA", (RegistroIva & "").Trim)

                    Dim DA As New OdbcDataAdapter(CmdDB)
                    Dim DT As New DataTable
                    Dim dr As DataRow

                    DA.Fill(DT)

                    For Each dr In DT.Rows

                        ' A row matches when DataIva does not exceed DATADA or DATAA: with DATADA
                        ' 10 and DATAA 20, a DataIva of 5 or 15 returns "registrodef", while 25
                        ' moves on to the next row.
                        If DataIva <= dr("DATADA") OrElse DataIva <= dr("DATAA") Then
                            Return "registrodef"
                        End If

                    Next

                End If

            End If

            Return ""

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "errore"

        End Try

    End Function

    ''' <summary>
    ''' In-memory check with no database: True when DataBloccoCoan is set and either positive date
    ''' is at or before it. With DataBloccoCoan 50, dataReg 60 and DataComp 40, DataComp blocks.
    ''' Zero dates are ignored, and UsrOperzSbloc True returns False.
    ''' </summary>
    Public Function IsDataCoanBloccata(ByVal UsrOperzSbloc As Boolean, ByVal dataReg As Integer, ByVal DataComp As Integer) As Boolean

        If UsrOperzSbloc = False Then

            If DataBloccoCoan > 0 Then

                If dataReg > 0 AndAlso dataReg <= DataBloccoCoan Then
                    Return True
                ElseIf DataComp > 0 AndAlso DataComp <= DataBloccoCoan Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Opens its own connection and passes a Nothing transaction to the worker overload; a failure
    ''' returns "", which callers cannot tell from an empty list.
    ''' </summary>
    Public Function RecuperaRegistriIvaTrasferibili(ByVal RegistroIva As String) As String

        Dim DbData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return RecuperaRegistriIvaTrasferibili(DbData, DbDataTran, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaRegistriIvaTrasferibili(ByRef DBData As OdbcConnection, ByVal RegistroIva As String) As String

        Try

            Return RecuperaRegistriIvaTrasferibili(DBData, Nothing, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Joins with commas the CODICE values of an_registriiva rows with SENTCONTABILITA=1 for this
    ''' company or none; a non-blank RegistroIva narrows the list to that code, otherwise every
    ''' flagged row is listed, in database order.
    ''' </summary>
    Public Function RecuperaRegistriIvaTrasferibili(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal RegistroIva As String) As String

        Try

            Dim CodiciRegIva As String = ""

            Dim Sql As String = "SELECT CODICE  FROM an_registriiva"
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND SENTCONTABILITA=1"

            If (RegistroIva & "").Trim <> "" Then
                Sql &= " AND  CODICE=?"
            End If

            Dim CmdDB As OdbcCommand = Nothing

            ' A Nothing transaction selects the two-argument constructor, so the command is not
            ' enlisted in any transaction.
            If DBDataTran Is Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData)
            Else
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            End If

            ' The same blank test as above decides whether to add the parameter, keeping the
            ' single ? placeholder and its value in step.
            If (RegistroIva & "").Trim <> "" Then
                CmdDB.Parameters.AddWithValue("@CODICE", RegistroIva)
            End If
            Dim DA As New OdbcDataAdapter(CmdDB)
            Dim DT As New DataTable
            DA.Fill(DT)
            For Each dr As Object In DT.Rows
                CodiciRegIva &= dr("CODICE") & ","
            Next

            ' Drops the trailing separator, so "A,B," becomes "A,B"; with no rows the result stays
            ' "".
            If CodiciRegIva.EndsWith(",") Then
                CodiciRegIva = CodiciRegIva.Substring(0, CodiciRegIva.Length - 1)
            End If

            Return CodiciRegIva

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and delegates; any failure returns "".
    ''' </summary>
    Public Function RecuperaCausaliContTrasferibiliDaRegIva(ByVal RegistroIva As String) As String

        Dim DbData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return RecuperaCausaliContTrasferibiliDaRegIva(DbData, DbDataTran, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

    Public Function RecuperaCausaliContTrasferibiliDaRegIva(ByRef DBData As OdbcConnection, ByVal RegistroIva As String) As String

        Try

            Return RecuperaCausaliContTrasferibiliDaRegIva(DBData, Nothing, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the comma-separated codes of an_causalicont rows whose non-blank CODREGIVA is one of
    ''' the codes from RecuperaRegistriIvaTrasferibili, optionally narrowed to RegistroIva.
    ''' </summary>
    Public Function RecuperaCausaliContTrasferibiliDaRegIva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal RegistroIva As String) As String

        Try

            Dim CodCausali As String = ""

            Dim Sql As String = ""

            Sql = "SELECT CODICE FROM an_causalicont"
            Sql &= " WHERE " & " (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')  "
            Sql &= " AND CODREGIVA<>''"
            ' The code list is quoted by wrapping it and replacing each comma with ',', so "A,B"
            ' becomes ('A','B'); an empty list gives (''), which CODREGIVA<>'' excludes, so the
            ' result is "". The nested call shares this connection and transaction.
            Sql &= " AND CODREGIVA IN ('" & (RecuperaRegistriIvaTrasferibili(DBData, DBDataTran, (RegistroIva & "").Trim) & "").Trim.Replace(",", "','") & "')"

            Dim CmdDB As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData)
            Else
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim DA As New OdbcDataAdapter(CmdDB)
            Dim DT As New DataTable
            DA.Fill(DT)
            For Each dr As Object In DT.Rows
                CodCausali &= dr("CODICE") & ","
            Next

            ' Same trailing-comma trim as the an_registriiva list.
            If CodCausali.EndsWith(",") Then
                CodCausali = CodCausali.Substring(0, CodCausali.Length - 1)
            End If

            Return CodCausali

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the worker overload; TipoCausale is passed through unchanged.
    ''' </summary>
    Public Function RecuperaCausaliTrasferibili(ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoCausale As Object, ByVal RegistroIva As String) As String

        Dim DbData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return RecuperaCausaliTrasferibili(DbData, DbDataTran, Ciclo, TipoCausale, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction; an omitted TipoCausale arrives as -1.
    ''' </summary>
    Public Function RecuperaCausaliTrasferibili(ByRef DBData As OdbcConnection, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, Optional ByVal TipoCausale As Object = -1, Optional ByVal RegistroIva As String = "") As String

        Try

            Return RecuperaCausaliTrasferibili(DBData, Nothing, Ciclo, TipoCausale, RegistroIva)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the comma-separated codes from an_causaliven or an_causaliacq, chosen by Ciclo, that
    ''' reach a listed an_registriiva code through either of two branches joined by OR.
    ''' </summary>
    Public Function RecuperaCausaliTrasferibili(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoCausale As Object, ByVal RegistroIva As String) As String

        Try

            Dim Causali As String = ""

            Dim Sql As String = " SELECT CODICE FROM "
            ' Any Ciclo other than Vendita or Acquisto throws "er_selezionaciclo", which the Catch
            ' below logs and turns into "".
            Select Case Ciclo
                Case FunzioniAnagrafiche.TipoCausale.Vendita
                    Sql &= " an_causaliven"
                Case FunzioniAnagrafiche.TipoCausale.Acquisto
                    Sql &= " an_causaliacq"
                Case Else
                    Throw New Exception("er_selezionaciclo")
            End Select

            ' First branch: rows with a non-blank CAUSALEFISCALE whose an_causalicont row has a
            ' listed CODREGIVA.
            Sql &= " WHERE ("
            Sql &= "         (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')  AND CAUSALEFISCALE<>''"
            Sql &= "         AND CAUSALEFISCALE IN (SELECT CODICE FROM an_causalicont"
            Sql &= " WHERE " & " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql &= "         AND CODREGIVA<>''"
            ' The an_registriiva list is fetched twice, once per branch, over the same connection
            ' and transaction.
            Sql &= " AND CODREGIVA IN ('" & (RecuperaRegistriIvaTrasferibili(DBData, DBDataTran, RegistroIva) & "").Trim.Replace(",", "','") & "')"
            Sql &= "                               )"
            ' Second branch: rows with a blank CAUSALEFISCALE whose TIPOCAUSALE appears in
            ' pw_confcauscont for this Ciclo (concatenated as its numeric value) with a
            ' CODICECAUSCONT on a listed CODREGIVA.
            Sql &= "       )OR("
            Sql &= "             (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CAUSALEFISCALE='' AND TIPOCAUSALE IN (SELECT DISTINCT TIPOCAUSALE FROM pw_confcauscont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')  AND CICLO=" & Ciclo & " AND"
            Sql &= "              CODICECAUSCONT IN (SELECT CODICE FROM an_causalicont WHERE " & " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql &= "              AND CODREGIVA<>''"
            Sql &= " AND CODREGIVA IN ('" & (RecuperaRegistriIvaTrasferibili(DBData, DBDataTran, RegistroIva) & "").Trim.Replace(",", "','") & "')"
            Sql &= "                                ) "
            ' This filter lands inside the still-open pw_confcauscont subquery, so it narrows only
            ' the second branch; TipoCausale is compared late-bound with the cycle's Nessuno
            ' value, and when equal no type filter is added.
            Select Case Ciclo
                Case FunzioniAnagrafiche.TipoCausale.Vendita
                    If TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.Nessuno Then
                        Sql &= " AND TIPOCAUSALE='" & FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(Ciclo, TipoCausale) & "'"
                    End If
                Case FunzioniAnagrafiche.TipoCausale.Acquisto
                    If TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno Then
                        Sql &= " AND TIPOCAUSALE='" & FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(Ciclo, TipoCausale) & "'"
                    End If
            End Select
            ' Closes the pw_confcauscont subquery, then the second OR branch.
            Sql &= "           )"
            Sql &= ")"

            Dim CmdDB As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData)
            Else
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim DA As New OdbcDataAdapter(CmdDB)
            Dim DT As New DataTable
            DA.Fill(DT)
            For Each dr As Object In DT.Rows
                Causali &= dr("CODICE") & ","
            Next

            If Causali.EndsWith(",") Then
                Causali = Causali.Substring(0, Causali.Length - 1)
            End If

            Return Causali

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and returns the worker's code; NumeroFattura is ByRef, so whatever
    ''' the worker sets reaches the caller.
    ''' </summary>
    Public Function ContrTransferToContabilita(ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Codice As String, ByVal Causale As String, ByVal RegistroIva As String, ByRef NumeroFattura As String, ByVal EscludiTrasferite As Boolean) As String

        Dim DbData As New OdbcConnection

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return ContrTransferToContabilita(DbData, SoftwareCont, DataInizio, DataFine, Codice, Causale, RegistroIva, NumeroFattura, EscludiTrasferite)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita"

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Selects the CHIAVE values of qualifying dt_fatven_head rows and hands them, comma-separated,
    ''' to the key-list overload, returning its result; any exception is logged and reported as
    ''' "er_ContrTransferToContabilita".
    ''' </summary>
    Public Function ContrTransferToContabilita(ByRef DBData As OdbcConnection, ByVal SoftwareCont As SoftwareContabilita, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Codice As String, ByVal Causale As String, ByVal RegistroIva As String, ByRef NumeroFattura As String, ByVal EscludiTrasferite As Boolean) As String

        Try

            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim Sql As String
            Dim Errore As String = ""

            Dim ListaChiavi As String = ""

            Dim CausaleVendita As New FunzioniAnagrafiche.CausaleVendita
            Dim TipoCausaleVendita As FunzioniAnagrafiche.TipoCausaleVendita = FunzioniAnagrafiche.TipoCausaleVendita.Nessuno

            ' A given Causale must resolve to a CausaleVendita whose type then narrows the causale
            ' list; an unresolved code throws a message naming it, which only reaches the log,
            ' while the caller gets the generic code.
            If (Causale & "").Trim <> "" Then
                CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, (Causale & "").Trim())
                If (CausaleVendita.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & (Causale & "").Trim())
                End If
                TipoCausaleVendita = CausaleVendita.TipoCausale
            End If

            ' Without Causale the type stays Nessuno, so the list covers every Vendita causale for
            ' RegistroIva.
            Dim CauseStr As String = _
                RecuperaCausaliTrasferibili(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, TipoCausaleVendita, RegistroIva)

            Sql = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + Login.Azienda + "')" + " AND (STATO IS NULL OR STATO = '')"
            ' When no causale qualifies, CauseStr is "" and the clause becomes IN (''), so only
            ' rows with an empty CAUSALE could match.
            Sql &= " AND CAUSALE IN " & "('" & CauseStr.Replace(",", "','") & "')"
            ' Each bound applies only when positive, so 0 leaves that side of the DATAFATTURA
            ' range open.
            If DataInizio > 0 Then
                Sql &= " AND DATAFATTURA >= " & CStr(DataInizio)
            End If
            If DataFine > 0 Then
                Sql &= " AND DATAFATTURA <= " & CStr(DataFine)
            End If
            If (Codice & "").Trim <> "" Then
                ' ODBC binds ? placeholders by position, not by name, so the parameters below must
                ' be added in this same order: NUMEROFATTURA first, then CAUSALE.
                Sql &= " AND NUMEROFATTURA LIKE ?"
            End If
            If (Causale & "").Trim <> "" Then
                Sql &= " AND CAUSALE LIKE ?"
            End If
            ' Rows with PREFATTURA set are always excluded; rows already flagged SENTCONTABILITA
            ' only when EscludiTrasferite is True.
            Sql &= " AND PREFATTURA=0"
            If EscludiTrasferite Then
                Sql &= " AND SENTCONTABILITA=0"
            End If

            Dim CmdDB As OdbcCommand

            CmdDB = New OdbcCommand(Sql, DBData)

            If (Codice & "").Trim <> "" Then
                ' NUMEROFATTURA is matched as a substring, so Codice "12" finds any number
                ' containing 12; Causale is bound without wildcards, so LIKE matches it exactly
                ' unless it holds % or _.
                CmdDB.Parameters.AddWithValue("@NUMEROFATTURA", "%" & Codice & "%")
            End If
            If (Causale & "").Trim <> "" Then
                CmdDB.Parameters.AddWithValue("@CAUSALE", Causale)
            End If

            Dim DA As New OdbcDataAdapter(CmdDB)
            Dim DT As New DataTable
            DA.Fill(DT)
            For Each dr As Object In DT.Rows
                ListaChiavi &= dr("CHIAVE") & ","
            Next

            ' Same trailing-comma trim; with no matching rows an empty key list is passed on.
            If ListaChiavi.EndsWith(",") Then
                ListaChiavi = ListaChiavi.Substring(0, ListaChiavi.Length - 1)
            End If

            Errore = ContrTransferToContabilita(DBData, SoftwareCont, ListaChiavi, NumeroFattura)

            ' Assigning the function name and leaving with Exit Function returns Errore, the same
            ' as a Return.
            ContrTransferToContabilita = Errore

            Exit Function

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita"

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and passes the caller's comma-separated keys and ByRef
    ''' NumeroFattura unchanged to the overload that takes a connection; failures return
    ''' "er_ContrTransferToContabilita".
    ''' </summary>
    Public Function ContrTransferToContabilita(ByVal SoftwareCont As SoftwareContabilita, ByVal ListaChiaviFatt As String, ByRef NumeroFattura As String) As String

        Dim DbData As New OdbcConnection

        Try

            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Return ContrTransferToContabilita(DbData, SoftwareCont, ListaChiaviFatt, NumeroFattura)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ContrTransferToContabilita"

        Finally

            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If

        End Try

    End Function

End Class
