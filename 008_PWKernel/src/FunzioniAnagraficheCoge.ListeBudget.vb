' Reads budget rows from the dt_budget_spese table and checks that a new or edited budget row
' would not duplicate an existing one. Every query limits rows to the logged-in company's DITTA or
' to rows with no company, and binds Login.Azienda as the first positional ODBC parameter. Most
' reads come in three overloads. One opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction; the first
' two pass Nothing down to the last, which attaches the transaction to the command only when one
' is given. Failures are logged with Login.Utente and turned into Nothing or an error result
' rather than rethrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Web.HttpUtility

Partial Public Class FunzioniAnagraficheCoge

#Region "Metodi Budget"
    ''' <summary>
    ''' Returns Errore when a matching budget row already exists, Corretto when none does, and
    ''' ProblemiConITabelle when a query throws. A row matches on year, account, cost centre, cost
    ''' item and supplier, with optional filters on state, revision, valorisation type and a CHIAVE
    ''' to leave out of the count. The revision filter is ignored while CheckPresenzaRevisione is -1
    ''' (the default), and the key filter while ChiaveDaEscludere is 0. When a supplier is given, a
    ''' second query also looks for rows booked on suppliers linked to it through an_enti_pfin.
    ''' </summary>
    Public Function ControllaBudgetUnivoco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal TipoValorizzazione As TipoValorizzazioneBudget, _
                                           ByVal Conto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Fornitore As String, _
                                           Optional ByVal ChiaveDaEscludere As Integer = 0, Optional ByVal CheckPresenzaRevisione As Integer = -1, Optional ByVal CheckStato As Boolean = False) As TelnoVan.TelnoVan.stResult
        Try
            ' Values for the ? placeholders, kept in the exact order the placeholders appear in
            ' the text, because ODBC binds them by position. A clause that adds a ? must add its
            ' value at the same point. Year, revision and key are written into the text instead,
            ' so they shift nothing.
            Dim Parametri As New System.Collections.Generic.List(Of Object)
            Dim Query As String = "SELECT COUNT(*) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' Concatenating with an empty string turns Nothing into "", so a missing company or
            ' code is compared as an empty string instead of raising an error. The same idiom is
            ' used for every string argument below.
            Parametri.Add(Login.Azienda & "")
            ' With CheckStato only active rows, whose STATO is null or empty, are counted.
            If CheckStato Then Query += " AND (STATO IS NULL OR STATO = '')"
            Query += " AND ANNO = " & Anno
            If CheckPresenzaRevisione > -1 Then Query += " AND REVISIONE = " & CheckPresenzaRevisione
            Query += " AND CONTO = ?"
            ' Codes are trimmed, so an argument " C100 " is looked up as "C100".
            Parametri.Add((Conto & "").Trim)
            Query += " AND CENTRODICOSTO = ?"
            Parametri.Add((CentroDiCosto & "").Trim)
            Query += " AND VOCEDICOSTO = ?"
            Parametri.Add((VoceDiCosto & "").Trim)
            Query += " AND FORNITORE = ?"
            Parametri.Add((Fornitore & "").Trim)
            ' The type is restricted only for type value 0 or SoloRicavi, to TIPOVALORIZZAZIONE 2,
            ' 3 or the type's own value; for other types the first query counts rows of any type.
            If TipoValorizzazione = 0 OrElse TipoValorizzazione = TipoValorizzazioneBudget.SoloRicavi Then Query += " AND TIPOVALORIZZAZIONE IN  (" & 2 & "," & 3 & "," & TipoValorizzazione & ")"

            If ChiaveDaEscludere <> 0 Then Query += " AND CHIAVE <> " & ChiaveDaEscludere

            Dim cmd As OdbcCommand = Nothing
            ' When the caller has a transaction open on this connection, the command must be
            ' enlisted in it, since ADO.NET rejects a command without a transaction on a
            ' connection with a pending one.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            For Each Valore As Object In Parametri
                cmd.Parameters.AddWithValue("?", Valore)
            Next
            ' Any row found here is already a duplicate, so the second query is skipped.
            If cmd.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.Errore

            ' The linked-supplier check runs only for a non-blank supplier; with no supplier the
            ' result rests on the first query alone.
            If (Fornitore & "").Trim <> "" Then
                ' The list is reused, so it is cleared before the second query's values are added
                ' in their own order.
                Parametri.Clear()
                Query = "SELECT COUNT(*) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
                Parametri.Add(Login.Azienda & "")
                If CheckStato Then Query += " AND (STATO IS NULL OR STATO = '')"
                Query += " AND ANNO = " & Anno
                If CheckPresenzaRevisione > -1 Then Query += " AND REVISIONE = " & CheckPresenzaRevisione
                Query += " AND CONTO = ?"
                Parametri.Add((Conto & "").Trim)
                Query += " AND CENTRODICOSTO = ?"
                Parametri.Add((CentroDiCosto & "").Trim)
                Query += " AND VOCEDICOSTO = ?"
                Parametri.Add((VoceDiCosto & "").Trim)


                ' The type decides which direction of the an_enti_pfin link is followed.
                Select Case TipoValorizzazione
                    Case TipoValorizzazioneBudget.SoloCosti, TipoValorizzazioneBudget.CostiERicavi
                        ' SoloCosti excludes rows of type 1; CostiERicavi adds no type condition.
                        ' Values bound here are company, account, cost centre, cost item, company
                        ' and supplier: six values for six placeholders.
                        If TipoValorizzazione = TipoValorizzazioneBudget.SoloCosti Then Query += " AND TIPOVALORIZZAZIONE <> " & 1

                        ' Matches rows booked on any ELEMENTO whose CODFORNCORR is the given
                        ' supplier, among the company's active an_enti_pfin rows.
                        Query += " AND FORNITORE IN ("
                        Query += "   SELECT ELEMENTO FROM an_enti_pfin"
                        Query += "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                        Parametri.Add(Login.Azienda & "")
                        Query += "   AND CODFORNCORR = ?"
                        Parametri.Add((Fornitore & "").Trim)
                        Query += " )"

                    Case TipoValorizzazioneBudget.SoloRicavi, TipoValorizzazioneBudget.RicaviECosti
                        ' SoloRicavi excludes rows of type 0; RicaviECosti adds no type condition.
                        ' Values bound are company, account, cost centre, cost item, company,
                        ' supplier, company and supplier: eight values for eight placeholders.
                        If TipoValorizzazione = TipoValorizzazioneBudget.SoloRicavi Then Query += " AND TIPOVALORIZZAZIONE <> " & 0

                        ' Matches rows booked on the CODFORNCORR of an active an_enti_pfin row
                        ' whose ELEMENTO is either the supplier itself or an active an_enti code
                        ' whose ASSOCIAZIONE is the supplier. Empty CODFORNCORR values are left
                        ' out of the set, so rows with an empty FORNITORE are not matched through
                        ' it.
                        Query += " AND FORNITORE IN ("
                        Query += "   SELECT CODFORNCORR FROM an_enti_pfin"
                        Query += "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                        Parametri.Add(Login.Azienda & "")
                        Query += "   AND ("
                        Query += "     ELEMENTO = ?"
                        Parametri.Add((Fornitore & "").Trim)
                        Query += "     OR ELEMENTO IN ("
                        Query += "         SELECT CODICE FROM an_enti"
                        Query += "         WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                        Parametri.Add(Login.Azienda & "")
                        Query += "         AND ASSOCIAZIONE = ?"
                        Parametri.Add((Fornitore & "").Trim)
                        Query += "     )"
                        Query += "   )"
                        Query += "   AND CODFORNCORR <> ''"
                        Query += " )"
                End Select

                ' Leaves the same CHIAVE out of the second count as well, keeping both checks
                ' consistent.
                If ChiaveDaEscludere <> 0 Then Query += " AND CHIAVE <> " & ChiaveDaEscludere

                If DBDataTran Is Nothing Then
                    cmd = New OdbcCommand(Query, DBData)
                Else
                    cmd = New OdbcCommand(Query, DBData, DBDataTran)
                End If
                For Each Valore As Object In Parametri
                    cmd.Parameters.AddWithValue("?", Valore)
                Next
                If cmd.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.Errore
            End If

            ' Reached only when neither count found a row.
            Return TelnoVan.TelnoVan.stResult.Corretto
        Catch ex As Exception
            ' Any failure, including a closed connection, is logged and reported as
            ' ProblemiConITabelle, which is distinct from Errore, so callers can tell a table
            ' problem from a duplicate.
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ProblemiConITabelle
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own for the company database and delegates to the transaction
    ''' overload with no transaction. The connection is closed whether the read succeeds or fails.
    ''' Returns Nothing on error but an empty list when no row matches.
    ''' </summary>
    Public Function RecuperaListaBudget(ByVal Anno As Integer, ByVal FiltraAnnoDa As Boolean, ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaBudget(dbData, Nothing, Anno, FiltraAnnoDa, FiltraXCashflow, UsaInCashflow)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the error path, where the close on the success path was not reached.
            If dbData.State <> ConnectionState.Closed Then Call dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection; the connection is neither opened nor
    ''' closed here, so it stays usable afterwards.
    ''' </summary>
    Public Function RecuperaListaBudget(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal FiltraAnnoDa As Boolean, ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Try
            Return RecuperaListaBudget(DBData, Nothing, Anno, FiltraAnnoDa, FiltraXCashflow, UsaInCashflow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every active budget row of the company for a year and wraps each row through
    ''' RiempiStrutturaBudgetSpesa. Rows come back in whatever order the database returns them,
    ''' since no ORDER BY is given.
    ''' </summary>
    Public Function RecuperaListaBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal FiltraAnnoDa As Boolean, ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Try
            Dim Query As String = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' With FiltraAnnoDa, Anno 2024 also returns 2025 and later years; without it, only
            ' 2024.
            If FiltraAnnoDa Then
                Query += " AND ANNO >= " & Anno
            Else
                Query += " AND ANNO = " & Anno
            End If
            ' UsaInCashflow matters only when FiltraXCashflow is set: it is converted by
            ' Utility.Convert_BooleanToInt and compared with USAINCASHFLOW. With FiltraXCashflow
            ' false, rows are returned whatever their cash-flow setting.
            If FiltraXCashflow Then Query += " AND USAINCASHFLOW = " & Utility.Convert_BooleanToInt(UsaInCashflow)

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' The only placeholder in this query is DITTA, bound to the company code.
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As DataTable = New DataTable
            dba.Fill(dtr)

            ' The enumerator itself is passed, so each call to RiempiStrutturaBudgetSpesa sees the
            ' row the loop has just moved to.
            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ListaElementi.Add(RiempiStrutturaBudgetSpesa(Lista))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the parameterless RecuperaListaBudget overload: own connection,
    ''' closed on every path, Nothing on error.
    ''' </summary>
    Public Function RecuperaListaBudgetNonConsolidati(ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaBudgetNonConsolidati(dbData, Nothing, FiltraXCashflow, UsaInCashflow)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then Call dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaListaBudgetNonConsolidati(ByRef DBData As OdbcConnection, ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Try
            Return RecuperaListaBudgetNonConsolidati(DBData, Nothing, FiltraXCashflow, UsaInCashflow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads active budget rows of every year that still have at least one month not settled.
    ''' </summary>
    Public Function RecuperaListaBudgetNonConsolidati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal FiltraXCashflow As Boolean, ByVal UsaInCashflow As Boolean) As ArrayList
        Try
            Dim Query As String = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            ' A row qualifies when any of the twelve monthly flags SALDATO01 to SALDATO12 is 0; a
            ' row with all twelve non-zero is left out.
            Query += " AND ( SALDATO01 = 0 OR SALDATO02 = 0 OR SALDATO03 = 0 OR SALDATO04 = 0 OR SALDATO05 = 0 OR SALDATO06 = 0"
            Query += " OR SALDATO07 = 0 OR SALDATO08 = 0 OR SALDATO09 = 0 OR SALDATO10 = 0 OR SALDATO11 = 0 OR SALDATO12 = 0)"

            If FiltraXCashflow Then Query += " AND USAINCASHFLOW = " & Utility.Convert_BooleanToInt(UsaInCashflow)

            ' Sorted by CONTOCASHFLOW when filtering for cash flow, otherwise by CONTO, and by
            ' year within each account, so rows of the same account arrive together.
            Query += " ORDER BY " & If(FiltraXCashflow, "CONTOCASHFLOW", "CONTO") & " , ANNO"

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As New DataTable
            dba.Fill(dtr)

            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ListaElementi.Add(RiempiStrutturaBudgetSpesa(Lista))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, returns the distinct accounts, and closes the connection on every
    ''' path.
    ''' </summary>
    Public Function RecuperaListaContiBudgetSpesa(ByVal NonSaldato As Boolean) As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaContiBudgetSpesa(dbData, Nothing, NonSaldato)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then Call dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaListaContiBudgetSpesa(ByRef DBData As OdbcConnection, ByVal NonSaldato As Boolean) As ArrayList
        Try
            Return RecuperaListaContiBudgetSpesa(DBData, Nothing, NonSaldato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct CONTO values of active budget rows as raw column values, not as budget
    ''' structures.
    ''' </summary>
    Public Function RecuperaListaContiBudgetSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NonSaldato As Boolean) As ArrayList
        Try
            Dim Query As String = "SELECT DISTINCT CONTO FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            ' With NonSaldato, only accounts having at least one row with a monthly SALDATO flag
            ' at 0 are listed; otherwise every account with an active row is listed.
            If NonSaldato Then
                Query += " AND ( SALDATO01 = 0 OR SALDATO02 = 0 OR SALDATO03 = 0 OR SALDATO04 = 0 OR SALDATO05 = 0 OR SALDATO06 = 0"
                Query += " OR SALDATO07 = 0 OR SALDATO08 = 0 OR SALDATO09 = 0 OR SALDATO10 = 0 OR SALDATO11 = 0 OR SALDATO12 = 0)"
            End If

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As DataTable = New DataTable
            dba.Fill(dtr)

            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ListaElementi.Add(Lista.Current("CONTO"))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction; on an error it logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaListaAnnoRev() As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaAnnoRev(dbData, Nothing)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaAnnoRev(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaAnnoRev(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists each distinct year and revision pair as one string. Unlike the budget-row reads, this
    ''' query has no STATO condition, so pairs found only on inactive rows are listed too.
    ''' </summary>
    Public Function RecuperaListaAnnoRev(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim Query As String = "SELECT DISTINCT ANNO, REVISIONE FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As DataTable = New DataTable
            dba.Fill(dtr)

            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ' Year 2024 with revision 2 becomes "2024_2"; a caller splitting the value takes
                ' the part before the underscore as the year.
                ListaElementi.Add(Lista.Current("ANNO") & "_" & Lista.Current("REVISIONE"))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction; on an error it logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaListaRevAnno(ByVal Anno As Integer) As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaRevAnno(dbData, Nothing, Anno)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaRevAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As ArrayList
        Try
            Return RecuperaListaRevAnno(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct revisions of one year, taken from rows of any state.
    ''' </summary>
    Public Function RecuperaListaRevAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer) As ArrayList
        Try
            Dim Query As String = "SELECT DISTINCT REVISIONE FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND ANNO = " & Anno

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As DataTable = New DataTable
            dba.Fill(dtr)

            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ListaElementi.Add(Lista.Current("REVISIONE"))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction; on an error it logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaListaAnniBudget() As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaAnniBudget(dbData, Nothing)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaAnniBudget(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaAnniBudget(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct year that has budget rows for the company or with no company,
    ''' regardless of state.
    ''' </summary>
    Public Function RecuperaListaAnniBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim Query As String = "SELECT DISTINCT ANNO FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBData)
            Else
                cmd = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim dba As New OdbcDataAdapter(cmd)
            Dim dtr As DataTable = New DataTable
            dba.Fill(dtr)

            Dim Lista As IEnumerator = dtr.Rows.GetEnumerator
            Dim ListaElementi As New ArrayList

            While Lista.MoveNext = True
                ListaElementi.Add(Lista.Current("ANNO"))
            End While

            Return ListaElementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards every filter to the transaction overload with no
    ''' transaction; on an error it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaListaBudgetPrecedenti(ByVal Anno As Integer, ByVal NuovaRev As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String, ByVal Tipo As FunzioniAnagraficheCoge.TipoValorizzazioneBudget) As ArrayList
        Dim dbData As New OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim tmpArrayList As ArrayList = RecuperaListaBudgetPrecedenti(dbData, Nothing, Anno, NuovaRev, Conto, CCosto, VCosto, Fornitore, Tipo)

            dbData.Close()
            Return tmpArrayList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forwards every filter to the transaction overload on the caller's open connection, which is
    ''' left open.
    ''' </summary>
    Public Function RecuperaListaBudgetPrecedenti(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal NuovaRev As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String, ByVal Tipo As FunzioniAnagraficheCoge.TipoValorizzazioneBudget) As ArrayList
        Try
            Return RecuperaListaBudgetPrecedenti(DBData, Nothing, Anno, NuovaRev, Conto, CCosto, VCosto, Fornitore, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
