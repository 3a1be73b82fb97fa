' Reads supplier delivery notes (DDT) over ODBC, as headers from dt_ddtfor_head and as rows from
' the view vl_ddtfor, and takes or releases edit locks on header records. Each operation comes as
' a chain of overloads: an outer one opens its own connection from Login.DBAziendaString, or
' passes Nothing as the transaction, and delegates to an inner one that builds the SQL text and
' runs it, on the transaction when one is given. Header queries keep only records with a blank
' STATO that belong to Login.Azienda or have no DITTA; row queries keep the supplier's documents
' whose billing progress is not 'C'. Result rows are mapped by RiempiStrutturaTestataDDTFornitore
' or RiempiStrutturaRigaDDT into ArrayLists. Failures are logged with Utility.LogRecord and
' returned as Nothing or False instead of being rethrown, so callers must check the return value;
' BloccaRecordDDT and SbloccaRecordDDT form a pair keyed on the program name
' 'GestioneDDTFornitore'.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTFornitore

#Region "Classes"

#Region "DDT Fornitore"

    ''' <summary>
    ''' Overload for use outside a transaction: passes Nothing as the transaction, so the inner
    ''' method builds a plain command on the given connection, which must already be open.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitoreDaNumDataDDT(ByRef DBdata As OdbcConnection, NumDDT As String, DataDDT As Integer, CodFornitore As String) As TestataDDTFornitore
        Try
            Return RecuperaTestataDDTFornitoreDaNumDataDDT(DBdata, Nothing, NumDDT, DataDDT, CodFornitore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds one supplier DDT header by document number, date and supplier code. If no row matches,
    ''' the freshly built empty TestataDDTFornitore is returned rather than Nothing, so Nothing
    ''' means only that an error was logged. If several rows match, each is mapped in turn and the
    ''' last one read is returned.
    ''' </summary>
    Public Function RecuperaTestataDDTFornitoreDaNumDataDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, NumDDT As String, DataDDT As Integer, CodFornitore As String) As TestataDDTFornitore
        Try
            Dim RecordTestataDDT As New TestataDDTFornitore
            ' NumDDT & "" turns Nothing into an empty string before quotes are doubled, so a
            ' number such as 12'A is written into the SQL as '12''A'.
            Dim SQLQuery As String = "SELECT * FROM dt_ddtfor_head WHERE (STATO IS NULL OR STATO='')" & _
                                                                    " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                                                                    " AND NUMERODDT='" & (NumDDT & "").Replace("'", "''") & "'"
            ' DataDDT is an Integer and is appended without quotes, so the column is compared as a
            ' number.
            SQLQuery += " AND DATADDT=" & DataDDT
            ' If(CodFornitore, "") hands an empty string rather than Nothing to
            ' Utility.ValidateString when no supplier code is given.
            SQLQuery += " AND CODICEFORNITORE='" & Utility.ValidateString(If(CodFornitore, ""), TelnoVan.TelnoVan.MatchType.StartWith) & "'"
            ' The command is first built without a transaction and rebuilt with one when
            ' DBdataTran is set; a command run on a connection that has a pending local
            ' transaction has to be enlisted in it, or ADO.NET refuses to execute it.
            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLQuery, DBdata)
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If

            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)

            ' Each row overwrites RecordTestataDDT, which is why the last matching row wins.
            Dim iEnumerator As IEnumerator = dataTable.Rows.GetEnumerator()
            While iEnumerator.MoveNext()
                RecordTestataDDT = RiempiStrutturaTestataDDTFornitore(iEnumerator)
            End While

            Return RecordTestataDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le chiavi dei ddt non evasi completamente
    ''' </summary>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaChiaviDDTNonEvaseCompletamente(ByVal CodiceElemento As String, Optional ByVal FiltrodDataDa As String = "", Optional ByVal FiltrodDataA As String = "", Optional ByVal FindMagazzino As String = "", Optional ByVal FindCausale As String = "") As ArrayList
        ' Opens a private connection for this call only; the Finally block closes it whether the
        ' inner call succeeds, returns Nothing or throws.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaChiaviDDTNonEvaseCompletamente(DBdata, CodiceElemento, FiltrodDataDa, FiltrodDataA, FindMagazzino, FindCausale)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le chiavi dei ddt non evasi completamente
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaChiaviDDTNonEvaseCompletamente(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String, Optional ByVal FiltrodDataDa As String = "", Optional ByVal FiltrodDataA As String = "", Optional ByVal FindMagazzino As String = "", Optional ByVal FindCausale As String = "") As ArrayList
        ' Returns the CHIAVE values of the supplier's headers whose AVANZAMENTOFATTURAZIONE is 'N'
        ' or 'P' and whose CAUSALE is in the billable list from
        ' RecuperaCausaliAcquistoFatturabili. No ORDER BY is applied, so the order of the keys is
        ' whatever the database returns.
        Try
            Dim Lista As New ArrayList()

            ' A second helper is created with the same Login, so the causal list is read for the
            ' same company and user as this object.
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim CausaliAcquistoFatturabili As String = FunzioniFattureFornitore.RecuperaCausaliAcquistoFatturabili(DBdata)

            Dim SQLQuery As String = "SELECT CHIAVE FROM dt_ddtfor_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND CODICEFORNITORE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.StartWith) & "'"
            SQLQuery += " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"
            ' The comma-separated causal list becomes an IN list by turning each comma into ',';
            ' for example A1,B2 becomes IN('A1','B2').
            SQLQuery += " AND CAUSALE IN('" & CausaliAcquistoFatturabili.Replace(",", "','") & "')"

            ' FindCausale is ANDed with the billable IN list, so it can only narrow the result: a
            ' causal that is not billable gives no rows.
            If (FindCausale & "").Trim() <> "" Then SQLQuery += " AND CAUSALE='" & (FindCausale & "").Trim.Replace("'", "''") & "'"
            ' Date bounds are added only when Utility.IsDate accepts the string, and then the text
            ' is appended unquoted; an empty or rejected string silently drops the bound.
            If Utility.IsDate(FiltrodDataDa) Then SQLQuery += " AND DATADDT >= " & FiltrodDataDa
            If Utility.IsDate(FiltrodDataA) Then SQLQuery += " AND DATADDT <= " & FiltrodDataA
            If (FindMagazzino & "").Trim() <> "" Then SQLQuery += " AND MAGAZZINODESTINAZIONE='" & (FindMagazzino & "").Trim().Replace("'", "''") & "'"
            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(SQLQuery, DBdata)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)
            ' Keys are added as the raw column values, without conversion to Integer.
            For Each RowDocumento In dataTable.Rows
                Lista.Add(RowDocumento.Item("CHIAVE"))
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le chiavi delle righe dei ddt non evasi completamente dalla vista vl_ddtfor
    ''' </summary>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaChiaviRigheDDTNonEvaseCompletamenteVista(ByVal CodiceElemento As String, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto, Optional ByVal FiltrodDataDa As String = "", Optional ByVal FiltrodDataA As String = "", Optional ByVal FindMagazzino As String = "", Optional ByVal FindCausale As String = "", Optional ByVal FindKDDt As Integer = 0, Optional ByVal FindKOrdine As Integer = 0, Optional ByVal FindProdotto As String = "", Optional ByVal FindCommessa As String = "", Optional ByVal FindModPag As String = "", Optional ByVal FindCig As String = "", Optional ByVal FindCup As String = "", Optional ByVal UsaFiltroCigCup As Boolean = False) As ArrayList
        ' Same connection handling as the other outer overloads; note that it forwards to
        ' RecuperaChiaviDDTNonEvaseCompletamenteVista, which returns one key per DDT rather than
        ' row keys.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaChiaviDDTNonEvaseCompletamenteVista(DBdata, CodiceElemento, TipoCausale, FiltrodDataDa, FiltrodDataA, FindMagazzino, FindCausale, FindKDDt, FindKOrdine, FindProdotto, FindCommessa, FindModPag, FindCig, FindCup, UsaFiltroCigCup)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with Nothing as the transaction so the inner overload creates a command without
    ''' one.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteVista(ByRef DBData As OdbcConnection, ByVal CodiceElemento As String, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto, Optional ByVal FiltrodDataDa As String = "", Optional ByVal FiltrodDataA As String = "", Optional ByVal FindMagazzino As String = "", Optional ByVal FindCausale As String = "", Optional ByVal FindKDDt As Integer = 0, Optional ByVal FindKOrdine As Integer = 0, Optional ByVal FindProdotto As String = "", Optional ByVal FindCommessa As String = "", Optional ByVal FindModPag As String = "", Optional ByVal FindCig As String = "", Optional ByVal FindCup As String = "", Optional ByVal UsaFiltroCigCup As Boolean = False) As ArrayList
        Try
            Return RecuperaChiaviDDTNonEvaseCompletamenteVista(DBData, Nothing, CodiceElemento, TipoCausale, FiltrodDataDa, FiltrodDataA, FindMagazzino, FindCausale, FindKDDt, FindKOrdine, FindProdotto, FindCommessa, FindModPag, FindCig, FindCup, UsaFiltroCigCup)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct CHIAVEDDT values from vl_ddtfor for the supplier, ordered by key, for
    ''' rows whose billing progress is not 'C'. Because the view is filtered row by row, a DDT is
    ''' listed as soon as any one of its rows passes every filter.
    ''' </summary>
    Public Function RecuperaChiaviDDTNonEvaseCompletamenteVista(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto, Optional ByVal FiltrodDataDa As String = "", Optional ByVal FiltrodDataA As String = "", Optional ByVal FindMagazzino As String = "", Optional ByVal FindCausale As String = "", Optional ByVal FindKDDt As Integer = 0, Optional ByVal FindKOrdine As Integer = 0, Optional ByVal FindProdotto As String = "", Optional ByVal FindCommessa As String = "", Optional ByVal FindModPag As String = "", Optional ByVal FindCig As String = "", Optional ByVal FindCup As String = "", Optional ByVal UsaFiltroCigCup As Boolean = False) As ArrayList

        Try
            Dim Lista As New ArrayList

            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The transaction is passed on so the causal list is read inside the same transaction
            ' as the main query.
            Dim CausaliAcquistoFatturabili As String = FunzioniFattureFornitore.RecuperaCausaliAcquistoFatturabili(DBdata, DBDataTran)

            ' One trailing comma is removed so the IN list built below gets no empty last item;
            ' for example A1,B2, becomes A1,B2 and then IN('A1','B2').
            If (CausaliAcquistoFatturabili & "").Trim.EndsWith(",") Then
                CausaliAcquistoFatturabili = (CausaliAcquistoFatturabili & "").Trim.Remove((CausaliAcquistoFatturabili & "").Trim.Length - 1, 1)
            End If

            ' Unlike RecuperaChiaviDDTNonEvaseCompletamente, a non-empty FindCausale replaces the
            ' billable list instead of narrowing it. A FindCausale that contains commas is also
            ' split into several IN values.
            Dim CausaleDaRicercare As String = ""
            If (FindCausale & "").Trim() <> "" Then
                CausaleDaRicercare = (FindCausale & "").Trim.Replace("'", "''")
            Else
                CausaleDaRicercare = CausaliAcquistoFatturabili
            End If

            Dim SQLQuery As String = "SELECT DISTINCT CHIAVEDDT FROM vl_ddtfor WHERE CODICEFORNITORE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.StartWith) & "'"
            SQLQuery += " AND AVANZAMETOFATTURAZIONE<>'C'"
            SQLQuery += " AND CAUSALE IN('" & CausaleDaRicercare.Replace(",", "','") & "')"
            ' When a causal type other than Nessuno is given, a second IN list from
            ' RecuperaCausaliAcquistoDaTipo is ANDed in, so a row must have a causal present in
            ' both lists.
            If TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno Then SQLQuery += " AND CAUSALE IN ('" & FunzioniAnagrafiche.RecuperaCausaliAcquistoDaTipo(TipoCausale).Replace(",", "','") & "')"
            ' The appended space is removed again by Trim, so an empty or Nothing value skips the
            ' filter; otherwise Utility.IsDate decides whether the bound is added.
            If (FiltrodDataDa & " ").Trim <> "" Then
                If Utility.IsDate(FiltrodDataDa) Then SQLQuery += " AND DATADDT >= " & FiltrodDataDa
            End If
            If (FiltrodDataA & " ").Trim <> "" Then
                If Utility.IsDate(FiltrodDataA) Then SQLQuery += " AND DATADDT <= " & FiltrodDataA
            End If
            If (FindMagazzino & "").Trim() <> "" Then SQLQuery += " AND MAGAZZINODESTINAZIONE='" & (FindMagazzino & "").Trim().Replace("'", "''") & "'"
            ' Zero, which is the default, or any negative key means no filter on DDT or order key.
            If FindKDDt > 0 Then SQLQuery += " AND CHIAVEDDT=" & FindKDDt
            If FindKOrdine > 0 Then SQLQuery += " AND  CHIAVEORDINE=" & FindKOrdine
            If (FindProdotto & "").Trim() <> "" Then SQLQuery += " AND PRODOTTO ='" & (FindProdotto & "").Trim().Replace("'", "''") & "'"
            If (FindCommessa & "").Trim() <> "" Then SQLQuery += " AND CODICECOMMESSA ='" & (FindCommessa & "").Trim().Replace("'", "''") & "'"
            If (FindModPag & "").Trim() <> "" Then SQLQuery += " AND MODALITAPAGAMENTO='" & (FindModPag & "").Trim().Replace("'", "''") & "'"
            ' Only rows whose NONFATTFORZATO is 2 or 0 are kept; rows with any other value or NULL
            ' are excluded.
            SQLQuery += " AND (NONFATTFORZATO = " & 2 & " OR NONFATTFORZATO = " & 0 & ")"
            ' With UsaFiltroCigCup set, CIG and CUP are compared even when the arguments are
            ' empty, so an empty FindCig matches only rows whose CIG is '' and never rows where it
            ' is NULL. Without the flag both values are ignored.
            If UsaFiltroCigCup Then
                SQLQuery += " AND CIG='" & (FindCig & "").Trim().Replace("'", "''") & "'"
                SQLQuery += " AND CUP='" & (FindCup & "").Trim().Replace("'", "''") & "'"
            End If

            SQLQuery += " ORDER BY CHIAVEDDT"

            ' The command is enlisted in the transaction only when one is supplied, as ADO.NET
            ' requires on a connection with a pending transaction.
            Dim DBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLQuery, DBdata, DBDataTran)
            End If
            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)

            ' DISTINCT leaves one row per DDT, so each key appears once, in ascending order.
            For Each RowDocumento In dataTable.Rows
                Lista.Add(RowDocumento.Item("CHIAVEDDT"))
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe dei ddt non evasi completamente con dettaglio
    ''' </summary>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheDDTNonEvaseCompletamente(ByVal CodiceElemento As String, _
                                                Optional ByVal FiltrodDataDa As String = "", _
                                                Optional ByVal FiltrodDataA As String = "", _
                                                Optional ByVal FindMagazzino As String = "", _
                                                Optional ByVal FindCausale As String = "", _
                                                Optional ByVal FindKDDt As Integer = Nothing, _
                                                Optional ByVal FindKOrdine As Integer = Nothing, _
                                                Optional ByVal FindProdotto As String = "", _
                                                Optional ByVal FindCommessa As String = "", _
                                                Optional ByVal FindModPag As String = "", _
                                                Optional ByVal FindCig As String = "", _
                                                Optional ByVal FindCup As String = "") As ArrayList
        ' Optional Integer parameters declared as Nothing default to 0, which the inner overload
        ' treats as no key filter.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaRigheDDTNonEvaseCompletamente(DBdata, CodiceElemento, FiltrodDataDa, FiltrodDataA, FindMagazzino, FindCausale, FindKDDt, FindKOrdine, FindProdotto, FindCommessa, FindModPag, FindCig, FindCup)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe dei ddt non evasi completamente con dettaglio
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheDDTNonEvaseCompletamente(ByRef DBData As OdbcConnection, _
                                                          ByVal CodiceElemento As String, _
                                                Optional ByVal FiltrodDataDa As String = "", _
                                                Optional ByVal FiltrodDataA As String = "", _
                                                Optional ByVal FindMagazzino As String = "", _
                                                Optional ByVal FindCausale As String = "", _
                                                Optional ByVal FindKDDt As Integer = Nothing, _
                                                Optional ByVal FindKOrdine As Integer = Nothing, _
                                                Optional ByVal FindProdotto As String = "", _
                                                Optional ByVal FindCommessa As String = "", _
                                                Optional ByVal FindModPag As String = "", _
                                                Optional ByVal FindCig As String = "", _
                                                Optional ByVal FindCup As String = "") As ArrayList
        ' Forwards with Nothing as the transaction; any failure inside is already logged by the
        ' inner overload, which returns Nothing.
        Try
            Return RecuperaRigheDDTNonEvaseCompletamente(DBData, Nothing, CodiceElemento, FiltrodDataDa, FiltrodDataA, FindMagazzino, FindCausale, FindKDDt, FindKOrdine, FindProdotto, FindCommessa, FindModPag, FindCig, FindCup)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le righe dei ddt non evasi completamente con dettaglio
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="FiltrodDataDa"></param>
    ''' <param name="FiltrodDataA"></param>
    ''' <param name="FindMagazzino"></param>
    ''' <param name="FindCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheDDTNonEvaseCompletamente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                          ByVal CodiceElemento As String, _
                                                Optional ByVal FiltrodDataDa As String = "", _
                                                Optional ByVal FiltrodDataA As String = "", _
                                                Optional ByVal FindMagazzino As String = "", _
                                                Optional ByVal FindCausale As String = "", _
                                                Optional ByVal FindKDDt As Integer = Nothing, _
                                                Optional ByVal FindKOrdine As Integer = Nothing, _
                                                Optional ByVal FindProdotto As String = "", _
                                                Optional ByVal FindCommessa As String = "", _
                                                Optional ByVal FindModPag As String = "", _
                                                Optional ByVal FindCig As String = "", _
                                                Optional ByVal FindCup As String = "") As ArrayList
        ' Returns the full rows of the supplier's DDTs that are not fully billed, each mapped by
        ' RiempiStrutturaRigaDDT, ordered by DDT date and then DDT key so that rows of the same
        ' document sit next to each other. The causal and date handling match
        ' RecuperaChiaviDDTNonEvaseCompletamenteVista, but no causal-type filter is applied here.
        Try
            Dim DBCommand As OdbcCommand = Nothing
            Dim Lista As New ArrayList

            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim CausaliAcquistoFatturabili As String = FunzioniFattureFornitore.RecuperaCausaliAcquistoFatturabili(DBData, DBDataTran)

            ' One trailing comma is dropped so the IN list gets no empty item, the same as in the
            ' key variant.
            If (CausaliAcquistoFatturabili & "").Trim.EndsWith(",") Then
                CausaliAcquistoFatturabili = (CausaliAcquistoFatturabili & "").Trim.Remove((CausaliAcquistoFatturabili & "").Trim.Length - 1, 1)
            End If

            Dim CausaleDaRicercare As String = ""
            ' A non-empty FindCausale replaces the billable causal list rather than being combined
            ' with it.
            If (FindCausale & "").Trim() <> "" Then
                CausaleDaRicercare = (FindCausale & "").Trim.Replace("'", "''")
            Else
                CausaleDaRicercare = CausaliAcquistoFatturabili
            End If


            Dim SQLQuery As String = "SELECT * FROM vl_ddtfor WHERE CODICEFORNITORE='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.StartWith) & "'"
            SQLQuery += " AND AVANZAMETOFATTURAZIONE<>'C'"
            SQLQuery += " AND CAUSALE IN('" & CausaleDaRicercare.Replace(",", "','") & "')"
            If (FiltrodDataDa & " ").Trim <> "" Then
                If Utility.IsDate(FiltrodDataDa) Then SQLQuery += " AND DATADDT >= " & FiltrodDataDa
            End If
            If (FiltrodDataA & " ").Trim <> "" Then
                If Utility.IsDate(FiltrodDataA) Then SQLQuery += " AND DATADDT <= " & FiltrodDataA
            End If
            If (FindMagazzino & "").Trim() <> "" Then SQLQuery += " AND MAGAZZINODESTINAZIONE='" & (FindMagazzino & "").Trim().Replace("'", "''") & "'"
            If FindKDDt > 0 Then SQLQuery += " AND CHIAVEDDT=" & FindKDDt
            If FindKOrdine > 0 Then SQLQuery += " AND  CHIAVEORDINE=" & FindKOrdine
            If (FindProdotto & "").Trim() <> "" Then SQLQuery += " AND PRODOTTO ='" & (FindProdotto & "").Trim().Replace("'", "''") & "'"
            If (FindCommessa & "").Trim() <> "" Then SQLQuery += " AND CODICECOMMESSA ='" & (FindCommessa & "").Trim().Replace("'", "''") & "'"
            If (FindModPag & "").Trim() <> "" Then SQLQuery += " AND MODALITAPAGAMENTO='" & (FindModPag & "").Trim().Replace("'", "''") & "'"
            ' Here CIG and CUP are filtered only when non-empty, unlike the key variant, where the
            ' UsaFiltroCigCup flag forces an exact match even on empty values.
            If (FindCig & "").Trim() <> "" Then SQLQuery += " AND CIG='" & (FindCig & "").Trim().Replace("'", "''") & "'"
            If (FindCup & "").Trim() <> "" Then SQLQuery += " AND CUP='" & (FindCup & "").Trim().Replace("'", "''") & "'"
            SQLQuery += " AND (NONFATTFORZATO = " & 2 & " OR NONFATTFORZATO = " & 0 & ")"
            ' Sorting by date first means a DDT with a lower key but a later date comes after one
            ' with a higher key and an earlier date.
            SQLQuery += " ORDER BY DATADDT, CHIAVEDDT"

            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLQuery, DBData)
            Else
                DBCommand = New OdbcCommand(SQLQuery, DBData, DBDataTran)
            End If

            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)
            ' Each row is handed to RiempiStrutturaRigaDDT through the enumerator positioned on
            ' it; the second argument is always Nothing in this method.
            Dim iEnumerator As IEnumerator = dataTable.Rows.GetEnumerator()
            While iEnumerator.MoveNext()
                Lista.Add(RiempiStrutturaRigaDDT(iEnumerator, Nothing))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i DDT non Inviati
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTForInCodaNonInviati() As ArrayList

        ' instanzia una connessione temporanea
        Dim DBData As New OdbcConnection

        ' A Nothing result from the inner call is turned into an exception, so the failure is
        ' logged again here and the Finally block still closes the connection before Nothing is
        ' returned.
        Try

            ' istanzia la connessione
            DBData.ConnectionString = Login.DBAziendaString

            ' apre la connessione
            DBData.Open()

            ' recupera la listta 
            Dim Lista As ArrayList = RecuperaListaDDTForInCodaNonInviati(DBData)

            ' Se il recupero non va a buon fine 
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaDDTForInCodaNonInviati")

            ' chiude la connessione
            DBData.Close()

            ' resituisce la lista dei ddt
            Return Lista

        Catch ex As Exception

            ' Scrive l'errore
            Utility.LogRecord(ex, Login.Utente)

            ' Restituisce errore
            Return Nothing

        Finally

            ' Se la connessione e ancora aperta
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Recupera i DDT non Inviati
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTForInCodaNonInviati(ByRef DBData As OdbcConnection) As ArrayList

        ' The inner overload already catches and logs its own errors, so this handler only sees
        ' failures raised before that call runs.
        Try

            ' restituisce la lista dei ddt
            Return RecuperaListaDDTForInCodaNonInviati(DBData, Nothing)

        Catch ex As Exception

            ' Scrive eventuali errori
            Utility.LogRecord(ex, Login.Utente)

            ' imposta il ritorno 
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i DDT non Inviati
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDDTForInCodaNonInviati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList

        ' Lists the company's live headers whose AVANZPRELIEVO equals 3. An empty result gives an
        ' empty list, while Nothing is kept for errors.
        Try

            ' imposta la query
            Dim SQLQuery As String = "SELECT * FROM dt_ddtfor_head " & _
                                     "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                                     " AND (STATO IS NULL OR STATO = '')" & _
                                     " AND AVANZPRELIEVO = " & 3

            ' impsota lo stream 
            Dim iEnumerator As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQLQuery, Nothing)

            ' consente operazione solo se lo stream ha risposto correttamente
            If iEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLQuery)

            ' Dichiara la lista dei ddt
            Dim ListaDDT As New ArrayList

            ' aggiunge i ddt
            While iEnumerator.MoveNext()

                ' imposta il ddt
                Dim DDT As TestataDDTFornitore = RiempiStrutturaTestataDDTFornitore(iEnumerator)

                ' aggiunge alla lista
                ListaDDT.Add(DDT)

            End While

            ' restituisce il risultato
            Return ListaDDT

        Catch ex As Exception

            ' scrive eventuali errori
            Utility.LogRecord(ex, Login.Utente)

            ' imposta il ritorno 
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs the lock in its own transaction: it commits only when the inner call returns True, and
    ''' otherwise throws so that the catch rolls back before logging and returning False.
    ''' </summary>
    Public Function BloccaRecordDDT(ByVal ChiaveDDT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not BloccaRecordDDT(DBData, DBDataTran, ChiaveDDT) Then Throw New Exception("er_BloccaRecordDDT")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock on the header with the given CHIAVE. When Utility.IsDBRecordLock already
    ''' reports the record as locked, DBRecordLock is not called and the method still returns True;
    ''' otherwise the lock is written with the program name GestioneDDTFornitore, and a failed write
    ''' is logged and returns False.
    ''' </summary>
    Public Function BloccaRecordDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim ListaWhere As New Specialized.StringCollection
            ListaWhere.Add("CHIAVE=" & ChiaveDDT)
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, ListaWhere, "dt_ddtfor_head", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_ddtfor_head", ListaWhere, True, "SessionID", "GestioneDDTFornitore", True) Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default SessionID is the literal text "SessionID", which the inner overload reads as a
    ''' request to use the current Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordDDT(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Releasing runs in a transaction so that all matching locks are cleared together or,
            ' on failure, rolled back together.
            DBDataTran = DBData.BeginTransaction()
            If Not SbloccaRecordDDT(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordDDTInTransito")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter for the locks to release and calls Utility.DBRecordLock with False to
    ''' clear them on dt_ddtfor_head. Only locks taken under the program name GestioneDDTFornitore
    ''' are touched, which matches what BloccaRecordDDT writes.
    ''' </summary>
    Public Function SbloccaRecordDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ListaWhere As New Specialized.StringCollection
            ' Releasing the whole login uses LIKE with a trailing %, so every USERINUSE value that
            ' begins with Login.IDLogin is matched; with IDLogin U7, a value starting with U7
            ' followed by any session text is included.
            If SbloccaInteroLogin Then
                ListaWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The comparison is against the default literal, so passing the text "SessionID"
                ' explicitly also selects the current Login.SessionID; any other value is
                ' quote-doubled and matched exactly.
                If SessionID = "SessionID" Then
                    ListaWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ListaWhere.Add("USERINUSE='" & (SessionID & "").Replace("'", "''") & "'")
                End If
            End If
            ListaWhere.Add("PRGINUSE='GestioneDDTFornitore'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_ddtfor_head", ListaWhere, False, "SessionID", "GestioneDDTFornitore", True) Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#End Region

End Class
