' Reads and writes general-ledger accounts in table an_contige for the logged-in company, and
' resolves an account code through the view vl_conti_coge into either an account or an element
' record. Most public operations come as three overloads: one opens its own ODBC connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction that may
' be Nothing, and the first two pass down to the one taking a transaction. Failures are logged
' through Utility.LogRecord and turned into False, Nothing or an empty string rather than thrown,
' so callers must check return values. Only InserisciConto opens a transaction itself; the other
' connection-owning overloads run without one.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Web.HttpUtility

Partial Public Class FunzioniAnagraficheCoge

#Region "Struttura Conti Coge"
    ''' <summary>
    ''' Builds a Conto from the row the enumerator currently points at, so the caller must already
    ''' have called MoveNext successfully. TIPOCONTO, SEZCONTO and TIPOCOSTO go through CInt, so a
    ''' null or non-numeric value there throws, and any such failure is logged and gives Nothing
    ''' instead of a partly filled Conto. OrigineConto is not read from the row and is always set to
    ''' OrigineConto.Nessuno.
    ''' </summary>
    Private Function RiempiStrutturaConto(ByVal RigheDati As System.Collections.IEnumerator) As Conto
        Try
            Return New Conto() With {.Stato = RigheDati.Current("STATO"),
                                           .Codice = RigheDati.Current("CODICE"),
                                           .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                           .TipoConto = CInt(RigheDati.Current("TIPOCONTO")),
                                           .VoceCosto = RigheDati.Current("VOCEDICOSTO"),
                                           .CentroCosto = RigheDati.Current("CENTRODICOSTO"),
                                           .ContoCespite = RigheDati.Current("CONTOCESPITE"),
                                           .ContoRiepilogo = RigheDati.Current("CONTORIEPILOGO"),
                                           .ContoRiepilogoA1 = RigheDati.Current("CONTORIEPILOGOA1"),
                                           .ContoRiepilogoA2 = RigheDati.Current("CONTORIEPILOGOA2"),
                                           .ContoRiepilogoA3 = RigheDati.Current("CONTORIEPILOGOA3"),
                                           .ValutaDef = RigheDati.Current("VALUTADEF"),
                                           .SezConto = CInt(RigheDati.Current("SEZCONTO")),
                                           .UsaAnalitica = RigheDati.Current("USAANALITICA"),
                                           .OrigineConto = OrigineConto.Nessuno,
                                           .Confidenziale = RigheDati.Current("CONFIDENZIALE"),
                                           .TipoCosto = CInt(RigheDati.Current("TIPOCOSTO"))
                                          }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Inserimento Conto"
    ''' <summary>
    ''' Self-contained insert: opens its own connection, starts a transaction and runs the
    ''' transactional overload inside it, so the new row is committed only when that overload
    ''' reports success. Returns True after the commit, or False on any failure after logging and
    ''' rolling back.
    ''' </summary>
    Public Function InserisciConto(ByVal CodiceConto As String, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal VoceCosto As String, ByVal CentroCosto As String, ByVal ContoCespite As Boolean,
                                       ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal ValutaDef As String,
                                       ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload signals failure by returning False rather than throwing, so this
            ' turns it into an exception to reach the rollback in the Catch block.
            If InserisciConto(DBData, DBDataTran, CodiceConto, Descrizione, TipoConto, VoceCosto, CentroCosto, ContoCespite, ContoRiepilogo, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, ValutaDef,
                              SezConto, UsaAnalitica, Confidenziale, TipoCosto) = False Then Throw New Exception("er_InserisciConto")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing if opening the connection or BeginTransaction failed, and
            ' there is then nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Covers the paths where Close was not reached, such as after a rollback.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row into an_contige on a connection and transaction owned by the caller; it
    ''' neither commits nor rolls back, so the caller decides the outcome. Returns True only when
    ''' exactly one row was written; on any failure, including an invalid license, it logs and
    ''' returns False.
    ''' </summary>
    Public Function InserisciConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal VoceCosto As String, ByVal CentroCosto As String, ByVal ContoCespite As Boolean,
                                      ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal ValutaDef As String,
                                      ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto) As Boolean
        Try
            ' The license check runs before any SQL is built, so an unlicensed session never
            ' reaches the table.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' The new row is stamped as not in use (INUSE 0, empty USERINUSE and PRGINUSE), with
            ' the database's current time, and with an empty STATO, which is the value the read
            ' queries below treat as an active account.
            Dim Query As String = "INSERT INTO an_contige(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE,DESCRIZIONE,TIPOCONTO,"
            Query &= "VOCEDICOSTO,CENTRODICOSTO,CONTOCESPITE,CONTORIEPILOGO,CONTORIEPILOGOA1,CONTORIEPILOGOA2,CONTORIEPILOGOA3,VALUTADEF,SEZCONTO,USAANALITICA,CONFIDENZIALE,TIPOCOSTO"
            Query &= ") VALUES"
            Query &= "(0, '','',CURRENT_TIMESTAMP,?, ?, ?, '',"
            Query &= "?,"
            Query &= "?,"
            ' Enum and Boolean values are concatenated into the SQL text rather than passed as
            ' parameters, so the statement keeps exactly twelve ? placeholders, matching the
            ' twelve AddWithValue calls below.
            Query &= TipoConto & ","
            Query &= "?,"
            Query &= "?,"
            Query &= Utility.Convert_BooleanToInt(ContoCespite) & ","
            Query &= "?,"
            Query &= "?,"
            Query &= "?,"
            Query &= "?,"
            Query &= "?,"
            Query &= SezConto & ","
            Query &= Utility.Convert_BooleanToInt(UsaAnalitica) & ","
            Query &= Utility.Convert_BooleanToInt(Confidenziale) & ","
            Query &= TipoCosto
            Query &= ")"

            Dim cmdData As OdbcCommand = New OdbcCommand(Query, DBData, DBDataTran)
            ' ODBC binds parameters by position, not by the @ names, so these calls must stay in
            ' the order of the ? placeholders above; adding or moving a column means moving its
            ' parameter too. Appending "" turns a Nothing argument into an empty string.
            cmdData.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdData.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdData.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdData.Parameters.AddWithValue("@CODICE", CodiceConto & "")
            cmdData.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            cmdData.Parameters.AddWithValue("@VOCEDICOSTO", VoceCosto & "")
            cmdData.Parameters.AddWithValue("@CENTRODICOSTO", CentroCosto & "")
            cmdData.Parameters.AddWithValue("@CONTORIEPILOGO", ContoRiepilogo & "")
            cmdData.Parameters.AddWithValue("@CONTORIEPILOGOA1", ContoRiepilogoA1 & "")
            cmdData.Parameters.AddWithValue("@CONTORIEPILOGOA2", ContoRiepilogoA2 & "")
            cmdData.Parameters.AddWithValue("@CONTORIEPILOGOA3", ContoRiepilogoA3 & "")
            cmdData.Parameters.AddWithValue("@VALUTADEF", ValutaDef & "")
            ' Any affected-row count other than one counts as failure, which makes the
            ' transaction-owning overload roll back.
            If Not cmdData.ExecuteNonQuery = 1 Then Throw New Exception("er_INSERT INTO an_contige")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Controllo codice conto"
    ''' <summary>
    ''' Opens its own connection and checks without a transaction; the Finally block closes the
    ''' connection after the return value has been computed.
    ''' </summary>
    Public Function ControllaCodice(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaCodice(DBData, DBDataTran, CodiceConto)
        Catch ex As Exception
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function ControllaCodice(ByRef DBData As OdbcConnection, ByVal CodiceConto As String) As Boolean
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaCodice(DBData, DBDataTran, CodiceConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the code is not yet present in an_contige, meaning it is free to use. The
    ''' count is not limited to the current company or to active rows, so an annulled account or one
    ''' stored for another company also makes the code unavailable. Because failures also return
    ''' False, a database error reads the same as a taken code.
    ''' </summary>
    Public Function ControllaCodice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String) As Boolean
        Try
            Dim Query As String = "SELECT COUNT(*) FROM an_contige WHERE CODICE = ?"
            Dim cmdData As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdData = New OdbcCommand(Query, DBData)
            Else
                cmdData = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' The code is trimmed before comparison, so " AB " and "AB" are checked as the same
            ' value.
            cmdData.Parameters.AddWithValue("@CODICE", (CodiceConto & "").Trim)
            ' The scalar count is compared with 0: no matching rows yields True, one or more
            ' yields False.
            Return cmdData.ExecuteScalar = 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "CheckContoCespite"
    ''' <summary>
    ''' Opens its own connection, checks without a transaction and closes the connection afterwards.
    ''' </summary>
    Public Function CheckContoCespite(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Return CheckContoCespite(DBData, DBDataTran, CodiceConto)
        Catch ex As Exception
            DBData.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection with no transaction.
    ''' </summary>
    Public Function CheckContoCespite(ByRef DBData As OdbcConnection, ByVal CodiceConto As String) As Boolean
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return CheckContoCespite(DBData, DBDataTran, CodiceConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports the CONTOCESPITE flag of an account as read from the vl_conti_coge view. Anything
    ''' other than a value that parses as true, including a missing account or a query error, yields
    ''' False.
    ''' </summary>
    Public Function CheckContoCespite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String) As Boolean
        Try

            Dim CheckDefaultSql As String = ""
            Dim CheckDefault As Boolean = False

            Dim Query As String = "SELECT CONTOCESPITE FROM vl_conti_coge WHERE CODICE = ?"
            Dim cmdData As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdData = New OdbcCommand(Query, DBData)
            Else
                cmdData = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdData.Parameters.AddWithValue("@CODICE", (CodiceConto & "").Trim)

            ' Appending "" turns a missing row (Nothing) or a database null into an empty string
            ' before parsing.
            CheckDefaultSql = cmdData.ExecuteScalar & ""

            ' Boolean.TryParse accepts only the texts "True" and "False" in any letter case, so
            ' for example "true" returns True, while "" or any other text fails the parse and
            ' returns False.
            If Boolean.TryParse((CheckDefaultSql & "").Trim, CheckDefault) = False Then Return False Else Return CheckDefault
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Recupero Conto"
    ''' <summary>
    ''' Opens its own connection and returns the account, or Nothing when it is missing or the read
    ''' fails. VediAnnullati defaults to False, so annulled accounts stay hidden unless asked for.
    ''' </summary>
    Public Function RecuperaConto(ByVal Codice As String, Optional ByVal VediAnnullati As Boolean = False) As Conto
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ContoRecuperato As Conto = RecuperaConto(DBData, Codice, VediAnnullati)
            DBData.Close()
            Return ContoRecuperato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaConto(ByRef DBData As OdbcConnection, ByVal Codice As String, Optional ByVal VediAnnullati As Boolean = False) As Conto
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaConto(DBData, DBDataTran, Codice, VediAnnullati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads an account from an_contige for the current company, where rows with a null or empty
    ''' DITTA count as shared by all companies. Unless VediAnnullati is True, only rows with a null
    ''' or empty STATO, the active ones, are considered.
    ''' </summary>
    Public Function RecuperaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, Optional ByVal VediAnnullati As Boolean = False) As Conto
        Try
            Dim Query As String = "SELECT * FROM an_contige WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If Not VediAnnullati Then Query &= " AND (STATO IS NULL OR STATO = '') "
            Query &= " AND CODICE = ?"
            Dim cmdData As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdData = New OdbcCommand(Query, DBData)
            Else
                cmdData = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' The company parameter must come before the code because placeholders are bound by
            ' position: DITTA is the first ? in the WHERE clause and CODICE the last.
            cmdData.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdData.Parameters.AddWithValue("@CODICE", (Codice & "").Trim)
            Dim adpData As New OdbcDataAdapter(cmdData)
            Dim dtbData As New DataTable
            adpData.Fill(dtbData)
            Dim righeData As System.Collections.IEnumerator = dtbData.Rows.GetEnumerator()
            Dim NewConto As Conto = Nothing
            ' If several rows match, for example a shared row and a company-specific row with the
            ' same code, each overwrites NewConto and the last row returned wins; with no rows
            ' NewConto stays Nothing.
            While righeData.MoveNext
                NewConto = RiempiStrutturaConto(righeData)
            End While
            Return NewConto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "RecuperaContoGeEle"
    ''' <summary>
    ''' Opens its own connection and resolves the code without a transaction; TipoResult is passed
    ''' by reference so the caller learns which type the returned Object holds.
    ''' </summary>
    Public Function RecuperaContoGeEle(ByVal CodConto As String, ByRef TipoResult As String, Optional ByVal VediContiAnnullati As Boolean = False) As Object
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaContoGeEle(DBData, CodConto, TipoResult, VediContiAnnullati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaContoGeEle(ByRef DBData As OdbcConnection, ByVal CodConto As String, ByRef TipoResult As String, Optional ByVal VediContiAnnullati As Boolean = False) As Object
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaContoGeEle(DBData, DBDataTran, CodConto, TipoResult, VediContiAnnullati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the code's ORIGINE in vl_conti_coge and dispatches on it: "G" loads a Conto through
    ''' RecuperaConto and sets TipoResult to "conto", "E" loads an element record through
    ''' FunzioniElementi and sets "elemento", and any other value, including no row, sets "nessuno"
    ''' and returns Nothing. The same company and status filters as RecuperaConto apply. The caller
    ''' must cast the Object result according to TipoResult.
    ''' </summary>
    Public Function RecuperaContoGeEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodConto As String, ByRef TipoResult As String, Optional ByVal VediContiAnnullati As Boolean = False) As Object
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = Nothing
            Dim Conto As FunzioniAnagraficheCoge.Conto = Nothing
            Dim CheckConto As String = ""
            Dim Query As String = "SELECT ORIGINE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If Not VediContiAnnullati Then Query &= " AND (STATO IS NULL OR STATO = '') "
            Query &= " AND CODICE=?"
            Dim cmdData As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdData = New OdbcCommand(Query, DBData)
            Else
                cmdData = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdData.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdData.Parameters.AddWithValue("@CODICE", CodConto & "")
            ' A missing row gives an empty string, which falls through to the "nessuno" branch.
            CheckConto = cmdData.ExecuteScalar & ""
            If (CheckConto & "").Trim = "G" Then
                Conto = RecuperaConto(DBData, DBDataTran, (CodConto & "").Trim, VediContiAnnullati)
                ' If RecuperaConto returned Nothing, reading Conto.Codice throws as well; either
                ' way control reaches the Catch block before TipoResult is assigned, so on failure
                ' the caller's TipoResult keeps the value it had on entry.
                If (Conto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (CodConto & "").Trim)
                TipoResult = "conto"
                Return Conto
            ElseIf (CheckConto & "").Trim = "E" Then
                ' The caller's connection and transaction are passed on, so the element is read in
                ' the same context as the ORIGINE query above.
                AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementiDaContoCoge(DBData, DBDataTran, (CodConto & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False, VediContiAnnullati)
                ' An element with an empty code is treated as not found and turned into an error,
                ' so the method returns Nothing rather than an empty record.
                If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementiDaContoCoge_" & (CodConto & "").Trim)
                TipoResult = "elemento"
                Return AnagraficaElementi
            Else
                TipoResult = "nessuno"
                Return Nothing
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Recupera Lista Conti ge / ele"
    ''' <summary>
    ''' Opens its own connection, builds the list without a transaction, and returns an empty string
    ''' on failure.
    ''' </summary>
    Public Function RecuperaListaContiGeEle(ByVal FiltroDescConto As String, ByVal FiltraStatoAttivi As Boolean) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaContiGeEle(DBData, FiltroDescConto, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaContiGeEle(ByRef DBData As OdbcConnection, ByVal FiltroDescConto As String, ByVal FiltraStatoAttivi As Boolean) As String
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaListaContiGeEle(DBData, DBDataTran, FiltroDescConto, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns, as one comma-separated string, the codes of the vl_conti_coge rows whose
    ''' description contains FiltroDescConto, for the current company plus shared rows.
    ''' FiltraStatoAttivi works the opposite way from VediAnnullati elsewhere: True restricts the
    ''' list to active accounts.
    ''' </summary>
    Public Function RecuperaListaContiGeEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal FiltroDescConto As String, ByVal FiltraStatoAttivi As Boolean) As String
        Try
            Dim ListaString As String = ""
            Dim Query As String = "SELECT CODICE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If FiltraStatoAttivi Then Query &= " AND (STATO IS NULL OR STATO = '') "
            Query &= " AND DESCRIZIONE like ?"
            Dim cmdData As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdData = New OdbcCommand(Query, DBData)
            Else
                cmdData = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmdData.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The filter is trimmed and wrapped in % on both sides for a contains match; an empty
            ' filter becomes "%%", which matches every non-null description, and any % or _ in the
            ' filter acts as a wildcard too.
            cmdData.Parameters.AddWithValue("@DESCRIZIONE", "%" & (FiltroDescConto & "").Trim & "%")
            Dim adpData As New OdbcDataAdapter(cmdData)
            Dim dtbData As New DataTable
            adpData.Fill(dtbData)
            Dim righeData As System.Collections.IEnumerator = dtbData.Rows.GetEnumerator()
            While righeData.MoveNext
                ' Every code is followed by a comma, so two rows "A1" and "B2" build "A1,B2,".
                ListaString &= (righeData.Current("CODICE") & "").trim & ","
            End While
            ' Strips the trailing comma, turning "A1,B2," into "A1,B2"; with no rows the string
            ' stays empty.
            If (ListaString & "").Trim.EndsWith(",") Then ListaString = (ListaString & "").Trim.TrimEnd(",")
            Return ListaString
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection, returning an
    ''' empty string on any failure.
    ''' </summary>
    Public Function RecuperaListaContiGeEleDaPartitaIva(ByVal PartitaIva As String, ByVal FiltraStatoAttivi As Boolean) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaContiGeEleDaPartitaIva(DBData, PartitaIva, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return ""
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection and passes a Nothing transaction to the transactional
    ''' overload.
    ''' </summary>
    Public Function RecuperaListaContiGeEleDaPartitaIva(ByRef DBData As OdbcConnection, ByVal PartitaIva As String, ByVal FiltraStatoAttivi As Boolean) As String
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaListaContiGeEleDaPartitaIva(DBData, DBDataTran, PartitaIva, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

End Class
