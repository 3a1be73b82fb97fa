' Computes VAT payment due dates from yyyyMMdd integers, builds comma-separated lists of causal
' codes filtered by company and state, and manages the open-document rows that feed the cash-flow
' budget. Most operations come as overloads: one opens its own connection (and, for writes, its
' own transaction), and another takes a caller's connection and optional transaction so several
' steps can share one unit of work. Open-document rows are first written to tm_cashflow_docs with
' CHIAVEBUDGET 0, then tied to a budget by AggiornaLegamiDocApertiBudget.
' ImportaCashflow_DocumentiApertiBudget copies them into dt_cashflow_docs, so it must run before
' EliminaDocumentiApertiBudgetTMP empties the temporary table. Errors are logged and reported as
' 0, "", False or Nothing rather than thrown.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports System.Xml.XPath
Imports System.Math
Imports Siberix.ReportWriter
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniCashflow

#Region "Registrazione Documenti"

    ''' <summary>
    ''' Funzione che calcola la data di scadenza sulla base della data documento
    ''' </summary>
    ''' <param name="DataScad">Data di scadenza dell'effetto originario, è solo importante per il calcolo del Mantenimento della data di scadenza(ObjPGen.MantieniDataOriginale=true). Non è da valorizzare in caso di calcolo applicato al doc iva. Nel caso del doc iva non serve il calcolo.</param>
    ''' <param name="ObjPGen">Struttura con tutti i parametri necessari</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpostaScadenzaIva(ByVal DataScad As Integer, ByVal ObjPGen As ParametriGenerici) As Integer
        ' Any failure, including an unparsable date, is logged and gives 0, so callers must treat
        ' 0 as "no date" rather than as a real value.
        Try
            If Not Utility.IsDate(CStr(DataScad)) Then
                Throw New Exception("er_NotIsDate_" & CStr(DataScad))
            End If
            Dim DataIva As Date
            Dim FormatoDestinazione As New System.Globalization.DateTimeFormatInfo
            ' A fresh DateTimeFormatInfo is culture-independent, so parsing does not depend on the
            ' machine's regional settings.
            DataIva = Date.ParseExact(CStr(DataScad), "yyyyMMdd", FormatoDestinazione)
            ' An Imputazione other than the three handled cases matches no branch, and the parsed
            ' date is returned unchanged.
            Select Case ObjPGen.Imputazione
                Case Imputazione.Mensile
                    ' The date moves to the first day of the next month. AddMonths clamps short
                    ' months, but that does not matter because the day is reset to 1 straight
                    ' after.
                    DataIva = DataIva.AddMonths(1)
                    DataIva = New Date(DataIva.Year, DataIva.Month, 1)
                    ' GGPagIva is a day of the month counted from 1, so GGPagIva - 1 days are
                    ' added. For example, GGPagIva 16 adds 15 days and lands on the 16th. Values
                    ' of 1 or less leave the first of the month.
                    If ObjPGen.GGPagIva - 1 > 0 Then
                        DataIva = DataIva.AddDays(ObjPGen.GGPagIva - 1)
                    End If
                Case Imputazione.Trimestrale
                    Dim AnnoSucc As Boolean = False
                    Dim TrimIva As Trimestre = Utility.GetTrimester(DataIva)
                    ' Only the last quarter rolls the result into the following year; the year is
                    ' advanced separately, because the month arithmetic below only wraps around.
                    If TrimIva = Trimestre.IV Then
                        AnnoSucc = True
                    End If
                    ' The quarter value is incremented and wrapped with Mod 4, and value * 3 + 1
                    ' gives its first month. For example, a value of 1 becomes 2, which gives
                    ' month 7.
                    TrimIva = (TrimIva + 1) Mod 4
                    Dim InizioTrimestreIva As Integer = TrimIva * 3 + 1
                    If AnnoSucc = True Then
                        DataIva = DataIva.AddYears(1)
                    End If
                    DataIva = New Date(DataIva.Year, InizioTrimestreIva, 1)
                    If ObjPGen.GGPagIva - 1 > 0 Then
                        DataIva = DataIva.AddDays(ObjPGen.GGPagIva - 1)
                    End If
                Case Imputazione.Semestrale
                    Dim AnnoSucc As Boolean = False
                    Dim SemIva As Semestre = Utility.GetSemester(DataIva)
                    ' Follows the quarterly branch with halves of the year. The second half sets
                    ' the next-year flag, and value * 6 + 1 gives month 1 or 7.
                    If SemIva = Semestre.Secondo Then
                        AnnoSucc = True
                    End If
                    SemIva = (SemIva + 1) Mod 2
                    Dim InizioSemestreIva As Integer = SemIva * 6 + 1
                    If AnnoSucc = True Then
                        DataIva = DataIva.AddYears(1)
                    End If
                    DataIva = New Date(DataIva.Year, InizioSemestreIva, 1)
                    If ObjPGen.GGPagIva - 1 > 0 Then
                        DataIva = DataIva.AddDays(ObjPGen.GGPagIva - 1)
                    End If
            End Select
            ' Rebuilding the yyyyMMdd string and converting it gives an integer in the same form
            ' as the input.
            Return CInt(DataIva.ToString("yyyyMMdd"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region ' Registrazione Documenti

#Region "Documenti aperti"
    ''' <summary>
    ''' This overload opens its own connection and uses no transaction. Any error is logged and
    ''' gives an empty string.
    ''' </summary>
    Public Function RecuperaCausali(ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipiCasusale As String, ByVal NotInTipiCasusale As String, Optional ByVal SQLfiltroAgg As String = "") As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As String = RecuperaCausali(DBData, Nothing, Ciclo, TipiCasusale, NotInTipiCasusale, SQLfiltroAgg)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return ""
    End Function
    Public Function RecuperaCausali(ByRef DBData As OdbcConnection, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipiCasusale As String, ByVal NotInTipiCasusale As String, Optional ByVal SQLfiltroAgg As String = "") As String
        Try
            Return RecuperaCausali(DBData, Nothing, Ciclo, TipiCasusale, NotInTipiCasusale, SQLfiltroAgg)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Builds a SELECT on the sales or purchase causal table, narrowed by company, state, optional
    ''' type lists, the transferable codes and an optional extra SQL filter. It returns the matching
    ''' codes as one comma-separated string.
    ''' </summary>
    Public Function RecuperaCausali(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipiCasusale As String, ByVal NotInTipiCasusale As String, Optional ByVal SQLfiltroAgg As String = "") As String
        Dim Query As String
        Try
            Dim ObjFunzContabilita As New FunzioniContabilita(Login)
            Dim Origine As Object = Nothing
            'Recupero causali trasferibili
            Query = "SELECT DISTINCT CODICE FROM"
            ' Only Vendita and Acquisto are handled. Any other cycle throws and the method returns
            ' "". Origine is set to the Nessuno value of the matching enum and passed on to
            ' RecuperaCausaliTrasferibili.
            Select Case Ciclo
                Case FunzioniAnagrafiche.TipoCausale.Vendita
                    Query += " an_causaliven"
                    Origine = FunzioniAnagrafiche.TipoCausaleVendita.Nessuno
                Case FunzioniAnagrafiche.TipoCausale.Acquisto
                    Query += " an_causaliacq"
                    Origine = FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno
                Case Else
                    Throw New Exception("er_selezionaciclo")
            End Select
            ' Rows with a blank or NULL DITTA are accepted together with the current company's
            ' rows, and only rows with a blank or NULL STATO pass.
            Query += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO IS NULL OR STATO = '') "
            ' A comma list is validated and turned into a quoted IN list. For example, "A,B"
            ' becomes ('A','B').
            If (TipiCasusale IsNot Nothing AndAlso TipiCasusale.Trim() <> "") Then Query += " AND TIPOCAUSALE IN ('" + Utility.ValidateString(TipiCasusale.Trim(), MatchType.ListaCodici).Replace(",", "','") + "')"
            If (NotInTipiCasusale IsNot Nothing AndAlso NotInTipiCasusale.Trim() <> "") Then Query += " AND TIPOCAUSALE NOT IN ('" + Utility.ValidateString(NotInTipiCasusale.Trim(), MatchType.ListaCodici).Replace(",", "','") + "')"
            ' The result is further restricted to the codes that FunzioniContabilita reports as
            ' transferable for this cycle. They arrive as a comma list and are quoted the same
            ' way.
            Dim CodCausali As String = ObjFunzContabilita.RecuperaCausaliTrasferibili(DBData, Ciclo, Origine, "")
            Query += " AND CODICE IN ('" + CodCausali.Replace(",", "','") + "')"
            If (SQLfiltroAgg IsNot Nothing AndAlso SQLfiltroAgg.Trim() <> "") Then
                ' A filter that already starts with "AND" is appended as it is. Otherwise " AND "
                ' is put before it, so a caller can pass a bare condition.
                If (Not SQLfiltroAgg.Trim().StartsWith("AND")) Then Query += " AND "
                Query += " " + SQLfiltroAgg
            End If


            'Esecuzione query
            Dim DbCommand As OdbcCommand = Nothing
            ' A Nothing transaction is allowed, and the command is then built without one.
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(Query, DBData)
            Else
                DbCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            Dim DbDataAdapter As New OdbcDataAdapter(DbCommand)
            Dim dt_documenti As New DataTable
            DbDataAdapter.Fill(dt_documenti)

            'Recupero stringa di chiavi
            Dim StringaCausali As String = ""
            ' Codes are joined with a trailing comma that is then trimmed. For example, rows A and
            ' B give "A,B", and no rows give "".
            Dim RR2 As IDataReader = dt_documenti.CreateDataReader
            While RR2.Read
                StringaCausali &= RR2("CODICE") & ","
            End While
            If StringaCausali.EndsWith(",") Then StringaCausali = StringaCausali.TrimEnd(CChar(","))

            RecuperaCausali = StringaCausali

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    Public Function RecuperaCausaliDaCodici(ByVal Tabella As String, ByVal Codici As String, ByVal NotInCodici As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As String = RecuperaCausaliDaCodici(DBData, Nothing, Tabella, Codici, NotInCodici)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return ""
    End Function
    Public Function RecuperaCausaliDaCodici(ByRef DBData As OdbcConnection, ByVal Tabella As String, ByVal Codici As String, ByVal NotInCodici As String) As String
        Try
            Return RecuperaCausaliDaCodici(DBData, Nothing, Tabella, Codici, NotInCodici)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lists the codes from the table named by Tabella that have a non-blank CAUSALEFISCALE,
    ''' optionally limited to or excluding given codes. Tabella goes straight into the FROM clause,
    ''' so it must be a real table name.
    ''' </summary>
    Public Function RecuperaCausaliDaCodici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codici As String, ByVal NotInCodici As String) As String
        Dim ObjFunzContabilita As FunzioniContabilita
        Dim Query As String
        Try
            'Recupero registri iva trasferibili
            ObjFunzContabilita = New FunzioniContabilita(Login)
            ' The transferable VAT registers are fetched inside the caller's transaction, before
            ' the query is built.
            Dim CodRegistri As String = ObjFunzContabilita.RecuperaRegistriIvaTrasferibili(DBData, DBDataTran, "")

            Query = "SELECT DISTINCT CODICE FROM " + Tabella + " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND (STATO IS NULL OR STATO = '') "
            If (Codici IsNot Nothing AndAlso Codici.Trim() <> "") Then Query += " AND CODICE IN ('" + Utility.ValidateString(Codici.Trim(), MatchType.ListaCodici).Replace(",", "','") + "')"
            If (NotInCodici IsNot Nothing AndAlso NotInCodici.Trim() <> "") Then Query += " AND CODICE NOT IN ('" + Utility.ValidateString(NotInCodici.Trim(), MatchType.ListaCodici).Replace(",", "','") + "')"
            Query += " AND CAUSALEFISCALE <> '' "
            ' When the register list is not blank, only causali whose accounting causal
            ' (an_causalicont) points to one of those VAT registers are kept. When it is blank,
            ' this restriction is skipped.
            If (CodRegistri IsNot Nothing AndAlso CodRegistri.Trim() <> "") Then Query += " AND CAUSALEFISCALE IN (SELECT CODICE FROM an_causalicont WHERE  (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" + Login.Azienda + "') AND CODREGIVA <> '' AND CODREGIVA IN ('" + CodRegistri.Replace(",", "','") + "'))"


            'Esecuzione query
            Dim DbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(Query, DBData)
            Else
                DbCommand = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            Dim DbDataAdapter As New OdbcDataAdapter(DbCommand)
            Dim dt_documenti As New DataTable
            DbDataAdapter.Fill(dt_documenti)

            'Recupero stringa di chiavi
            Dim StringaCausali As String = ""
            Dim RR2 As IDataReader = dt_documenti.CreateDataReader
            While RR2.Read
                StringaCausali &= RR2("CODICE") & ","
            End While
            If StringaCausali.EndsWith(",") Then StringaCausali = StringaCausali.TrimEnd(CChar(","))

            Return StringaCausali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#Region "Importa Cashflow"

    ''' <summary>
    ''' Reads only the row the enumerator is on, so MoveNext must already have been called. A failed
    ''' read or cast is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDocApertoBudget(ByVal RigheDati As IEnumerator(Of DataRow)) As DocApertoBudget
        Try
            Dim dato As New DocApertoBudget With { _
                                                .Chiave = CInt(RigheDati.Current("CHIAVE")), _
                                                .ChiaveBudget = CInt(RigheDati.Current("CHIAVEBUDGET")), _
                                                .Origine = CType(RigheDati.Current("ORIGINE"), OrigineDocAperto), _
                                                .Anno = CInt(RigheDati.Current("ANNO")), _
                                                .Data = CInt(RigheDati.Current("DATA")), _
                                                .ChiaveDoc = CInt(RigheDati.Current("CHIAVEDOC")), _
                                                .NumeroDoc = CStr(RigheDati.Current("NUMERODOC")), _
                                                .DataDoc = CInt(RigheDati.Current("DATADOC")), _
                                                .CentroDiCosto = CStr(RigheDati.Current("CENTRODICOSTO")), _
                                                .VoceDiCosto = CStr(RigheDati.Current("VOCEDICOSTO")), _
                                                .Elemento = CStr(RigheDati.Current("ELEMENTO")), _
                                                .Valore = CDec(RigheDati.Current("VALORE"))}
            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce i documenti aperti utili per il calcolo del budget nella tabella temporanea [tm_cashflow_docs] 
    ''' </summary>
    '''<param name="Origine">Indica se il dato viene dal ciclo di ac' o ve'</param>
    '''<param name="Anno">Indica l'anno di riferimento <strong>del bdg su cui confluisce il documento aperto considerato</strong></param>
    '''<param name="Data">Contiene la <strong>data di scadenza effetto</strong> oppure <strong>la data documento</strong></param>
    ''' <param name="ChiaveDoc">Contiene la chiave del documento</param>
    ''' <param name="NumDoc">Numero del documento</param>
    ''' <param name="DataDoc">Data del documento</param>
    ''' <param name="CCosto">Contiene il centro di costo</param>
    ''' <param name="VCosto">Contiene la voce di costo</param>
    ''' <param name="Elemento">Contiene il codice dell'elemento del piano dei conti</param>
    ''' <param name="Valore">Contiene l'importo</param>
    ''' <returns>Esito dell'operazione</returns>
    ''' <remarks>Operazione di <strong>INSERT</strong> nella tabella temporanea, riconducibile solo a <strong>ImportaCashflow</strong></remarks>
    Public Function InserisciDocApertoBudgetTMP(ByVal Origine As OrigineDocAperto, ByVal Anno As Integer, ByVal Data As Integer, ByVal ChiaveDoc As Integer, _
                                                ByVal NumDoc As String, ByVal DataDoc As Integer, ByVal CCosto As String, ByVal VCosto As String, ByVal Elemento As String, ByVal Valore As Decimal) As Boolean

        ' The connection string is passed to the constructor. Opening the connection happens
        ' inside the Try, so an open failure is logged and gives False.
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner method reports failure as False. Turning that into an exception sends
            ' control to the Catch, which rolls back.
            If Not InserisciDocApertoBudgetTMP(DBData, DBDataTran, Origine, Anno, Data, ChiaveDoc, NumDoc, DataDoc, CCosto, VCosto, Elemento, Valore) Then
                Throw New Exception("er_InserisciDocApertoBudget")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
        Finally

            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return False
    End Function
    Public Function InserisciDocApertoBudgetTMP(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Origine As OrigineDocAperto, ByVal Anno As Integer, ByVal Data As Integer, ByVal ChiaveDoc As Integer, _
                                                ByVal NumDoc As String, ByVal DataDoc As Integer, ByVal CCosto As String, ByVal VCosto As String, ByVal Elemento As String, ByVal Valore As Decimal) As Boolean
        Try
            ' The new CHIAVE is the table maximum plus one, or 1 when the table is empty.
            ' CHIAVEBUDGET starts at 0 until AggiornaLegamiDocApertiBudget links the row. Origine
            ' is stored as its integer value. The texts are trimmed before ValidateSQL, so a
            ' Nothing text throws and the method returns False.
            Dim Query As String = "INSERT INTO tm_cashflow_docs (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEBUDGET, ORIGINE, ANNO, DATA, CHIAVEDOC, NUMDOC, DATADOC, CENTRODICOSTO, VOCEDICOSTO, ELEMENTO, VALORE) " + _
                    "VALUES(0, '', '', CURRENT_TIMESTAMP, '" + Login.Utente + "', '" + Login.ApplicazioneDelTab + "', '" + Login.Azienda + "', '',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_cashflow_docs AS NEWK),0," + CStr(CInt(Origine)) + "," + CStr(Anno) + "," + CStr(Data) + "," + CStr(ChiaveDoc) + ",'" + Utility.ValidateSQL(NumDoc.Trim()) + _
                    "'," + CStr(DataDoc) + ",'" + Utility.ValidateSQL(CCosto.Trim()) + "','" + Utility.ValidateSQL(VCosto.Trim()) + "','" + Utility.ValidateSQL(Elemento.Trim()) + "'," + _
                    (Math.Round(Valore, 6)).ToSql + ")"

            Dim dbCmd As New OdbcCommand(Query, DBData, DBDataTran)
            ' Exactly one row must be written; anything else fails, and the owning transaction
            ' undoes it.
            If Not dbCmd.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_INSERT INTO tm_cashflow_docs")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns every temporary open-document row of the current company whose origin belongs to the
    ''' given cycle, as a DataTable, or Nothing on error.
    ''' </summary>
    Public Function RecuperaDatiDocApertiCalcoloBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As DataTable
        Try
            ' Acquisto maps to four origins and Vendita to three. A cycle missing from the
            ' dictionary raises KeyNotFoundException, which is logged and gives Nothing.
            Dim dict As New Dictionary(Of FunzioniAnagrafiche.TipoCausale, List(Of Integer)) From {
                {FunzioniAnagrafiche.TipoCausale.Acquisto, New List(Of Integer) From {OrigineDocAperto.ACQFatt, OrigineDocAperto.ACQPart, OrigineDocAperto.ACQScad, OrigineDocAperto.ACQRB}},
                {FunzioniAnagrafiche.TipoCausale.Vendita, New List(Of Integer) From {OrigineDocAperto.VenFatt, OrigineDocAperto.VenPart, OrigineDocAperto.VenScad}}}
            Dim Query As String = "SELECT * FROM tm_cashflow_docs WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND ORIGINE IN (" + dict(Ciclo).Concat(",") + ")"

            Dim cmd As New OdbcCommand(Query, DBData, DBDataTran)
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction. The transaction is committed only if every listed
    ''' row is linked, and rolled back otherwise.
    ''' </summary>
    Public Function AggiornaLegamiDocApertiBudget(ByVal ChiaveBudget As Integer, ByVal ListaDocAperti As List(Of Integer)) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaLegamiDocApertiBudget(DBData, DBDataTran, ChiaveBudget, ListaDocAperti) Then
                Throw New Exception("er_AggiornaLegamiDocApertiBudget_" & ChiaveBudget)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return False
    End Function

    Public Function AggiornaLegamiDocApertiBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveBudget As Integer, ByVal ListaDocAperti As List(Of Integer)) As Boolean

        Try

            ' The count SetFlag returns must equal the size of the list. For example, three keys
            ' need 3. Otherwise the method fails, and the caller's transaction undoes any partial
            ' linking.
            If Not Utility.SetFlag(DBData, DBDataTran, "tm_cashflow_docs", ChiaveBudget, "CHIAVEBUDGET", New StringCollection From {"CHIAVE IN (" + ListaDocAperti.Concat(",") + ")"}) = ListaDocAperti.Count Then
                Throw New Exception("er_SetFlag " & ChiaveBudget)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the company's rows in dt_cashflow_docs with a copy of its temporary rows, keys and
    ''' budget links included. Both steps run in the caller's transaction, so a failure in the copy
    ''' can roll back the delete as well.
    ''' </summary>
    Private Function ImportaCashflow_DocumentiApertiBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean

        Try
            '###########################################################################################################
            '                                       VERIFICA VALIDITA' DELLA LICENZA
            '###########################################################################################################
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            'CANCELLA VECCHI DATI TABELLA Di DESTINAZIONE
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_cashflow_docs", New StringCollection From {Utility.SQL_DittaStato(True, True, "DITTA", "")}, False) < 0 Then
                Throw New Exception("er_Utility.DeleteRecord dt_cashflow_docs")
            End If

            Dim Query = "INSERT INTO dt_cashflow_docs (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEBUDGET, ORIGINE, ANNO, DATA, CHIAVEDOC, NUMDOC, DATADOC, CENTRODICOSTO, VOCEDICOSTO, ELEMENTO, VALORE) " +
                 "SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEBUDGET, ORIGINE, ANNO, DATA, CHIAVEDOC, NUMDOC, DATADOC, CENTRODICOSTO, VOCEDICOSTO, ELEMENTO, VALORE " +
                 "FROM tm_cashflow_docs WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            Dim dbCmd As New OdbcCommand(Query, DBData, DBDataTran)
            ' Copying zero rows is accepted; only a negative count fails.
            If (dbCmd.ExecuteNonQuery() < 0) Then
                Throw New Exception("er_INSERT INTO dt_cashflow_docs FROM tm_cashflow_docs")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empties the current company's rows in tm_cashflow_docs within the caller's transaction,
    ''' after the same license check. Zero deleted rows still count as success.
    ''' </summary>
    Public Function EliminaDocumentiApertiBudgetTMP(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        Try
            '###########################################################################################################
            '                                       VERIFICA VALIDITA' DELLA LICENZA
            '###########################################################################################################
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            'CANCELLA VECCHI DATI TABELLA Di DESTINAZIONE
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_cashflow_docs", New StringCollection From {Utility.SQL_DittaStato(True, True, "DITTA", "")}, False) < 0 Then
                Throw New Exception("er_Utility.DeleteRecord tm_cashflow_docs")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function
#End Region

#Region "Docapertibudget"

    ''' <summary>
    ''' Builds one grouped row per budget and origin, with the twelve VALORE columns read into
    ''' matching fields. Any read or cast failure is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDocApertiRaggrBudget(ByVal RigheDati As IEnumerator(Of DataRow)) As DocApertiRaggrBudget
        Try
            Dim dato As New DocApertiRaggrBudget With { _
                                                .ChiaveBudget = CInt(RigheDati.Current("CHIAVEBUDGET")), _
                                                .Origine = CType(RigheDati.Current("ORIGINE"), OrigineDocAperto), _
                                                .Valore01 = CDec(RigheDati.Current("VALORE01")), _
                                                .Valore02 = CDec(RigheDati.Current("VALORE02")), _
                                                .Valore03 = CDec(RigheDati.Current("VALORE03")), _
                                                .Valore04 = CDec(RigheDati.Current("VALORE04")), _
                                                .Valore05 = CDec(RigheDati.Current("VALORE05")), _
                                                .Valore06 = CDec(RigheDati.Current("VALORE06")), _
                                                .Valore07 = CDec(RigheDati.Current("VALORE07")), _
                                                .Valore08 = CDec(RigheDati.Current("VALORE08")), _
                                                .Valore09 = CDec(RigheDati.Current("VALORE09")), _
                                                .Valore10 = CDec(RigheDati.Current("VALORE10")), _
                                                .Valore11 = CDec(RigheDati.Current("VALORE11")), _
                                                .Valore12 = CDec(RigheDati.Current("VALORE12"))}
            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction and passes the optional key list and
    ''' temporary-table flag through unchanged. Unlike the other wrappers, a Nothing list from the
    ''' inner call is turned into an exception, so it is logged with the budget key before Nothing
    ''' is returned.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrPerBudget(ByVal AnnoBudget As Integer, ByVal ChiaveBudget As Integer, ByVal PeriodoBudget As Periodo, Optional ByVal ChiaviBudgetXTotale As List(Of Integer) = Nothing, Optional ByVal DaTabellaTemp As Boolean = False) As List(Of DocApertiRaggrBudget)
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Lista As List(Of DocApertiRaggrBudget) = RecuperaListaDocApertiRaggrPerBudget(DBData, Nothing, AnnoBudget, ChiaveBudget, PeriodoBudget, ChiaviBudgetXTotale, DaTabellaTemp)
            If Lista Is Nothing Then
                Throw New Exception("er_RecuperaListaDocApertiRaggrPerBudget_" & ChiaveBudget)
            End If
            DBData.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Nothing
    End Function

#End Region

End Class
