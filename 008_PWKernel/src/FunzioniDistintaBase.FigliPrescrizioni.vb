' Reads bill-of-materials links for a parent code from the dt_distin table and its
' per-production-line table dt_distin_alt. Rows are limited to the logged-in company, and when
' Utility.IsDate accepts the integer validity value, to rows whose inclusive DATAINIZIO/DATAFINE
' range contains it. The lookups either walk the whole tree below a code, return one level, return
' only the prescription-prefixed codes with line-specific rows replacing, expanding or dropping
' them, or just report whether any effective child exists. Most entry points come in three
' overloads: one opens its own connection from Login.DBAziendaString, one takes a connection, and
' one also takes a transaction, which the first two call with Nothing. Failures are logged with
' Utility.LogRecord and Login.Utente and come back as Nothing or False instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniDistintaBase

    ''' <summary>
    ''' Fills ElencoFigli with every code found below CodiceComponente at any depth, visiting
    ''' depth-first, so a child's own descendants are added before its next sibling. Each code is
    ''' added once, but the recursive call still runs for every row, including codes already in the
    ''' list. If any nested call fails, every level above it logs the failure again and returns
    ''' False, and ElencoFigli keeps whatever was added before the failure.
    ''' </summary>
    Public Function RecuperaElencoFigli(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        CodiceComponente As String, _
                                        ElencoFigli As List(Of String), _
                                        DataValidita As Integer _
                                        ) As Boolean

        Try
            ' DISTINCT collapses several dt_distin rows that give the same child code under this
            ' parent, for example on different sequence positions, into one result row.
            Dim StrSQL As String = "SELECT DISTINCT CODICE FROM dt_distin " & _
                                   "WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND PADRE='" & Utility.ValidateString(CodiceComponente & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            ' Both date bounds are inclusive, so a row whose range starts or ends exactly on
            ' DataValidita is still counted. When IsDate rejects the value, rows of every period
            ' are read.
            If Utility.IsDate(DataValidita) Then
                StrSQL = StrSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If

            ' The transaction is passed on so the query runs in the same unit of work as the
            ' caller. Recursive calls receive the same connection and transaction.
            Dim DBCommand As New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)
            For Each DBRiga In DBTable.Rows
                ' The recursion happens right after the add, so the list order is
                ' parent-before-descendants. A child whose code is already present is not
                ' duplicated, but its subtree is read again.
                If Not ElencoFigli.Contains(DBRiga("CODICE")) Then ElencoFigli.Add(DBRiga("CODICE"))
                ' A False result from a deeper level is turned into an exception, so this level's
                ' catch logs it and returns False to its own caller too.
                If Not RecuperaElencoFigli(DBdata, DBdataTran, DBRiga("CODICE"), ElencoFigli, DataValidita) Then Throw New Exception("er_RecuperaElencoFigli")
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recupera i componenti collegati al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="CodiceComponente"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaFigliDiretti(CodiceComponente As String, _
                                         DataValidita As Integer, _
                                         LineaProduzione As String) As List(Of DefinizioneDistintaBaseAlternativa)
        ' This overload owns the connection. It is opened here and closed either on the normal
        ' path or in the Finally block when an exception left it open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDistintaFigli As List(Of DefinizioneDistintaBaseAlternativa) = RecuperaFigliDiretti(DBData, Nothing, CodiceComponente, DataValidita, LineaProduzione)
            ' A Nothing result from the worker overload means it already logged a failure.
            ' Throwing here logs it once more, with the component code, and makes this method
            ' return Nothing as well.
            If DBDistintaFigli Is Nothing Then Throw New Exception("er_RecuperaFigliDiretti " & CodiceComponente)
            DBData.Close()
            Return DBDistintaFigli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera i componenti collegati al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="CodiceComponente"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaFigliDiretti(ByRef DBData As OdbcConnection, _
                                         CodiceComponente As String, _
                                         DataValidita As Integer, _
                                         LineaProduzione As String) As List(Of DefinizioneDistintaBaseAlternativa)

        ' Uses the caller's connection with no transaction and leaves opening and closing it to
        ' the caller.
        Try
            Dim DBDistintaFigli As List(Of DefinizioneDistintaBaseAlternativa) = RecuperaFigliDiretti(DBData, Nothing, CodiceComponente, DataValidita, LineaProduzione)
            If DBDistintaFigli Is Nothing Then Throw New Exception("er_RecuperaFigliDiretti " & CodiceComponente)
            Return DBDistintaFigli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i componenti collegati al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="CodiceComponente"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaFigliDiretti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                         CodiceComponente As String, _
                                         DataValidita As Integer, _
                                         LineaProduzione As String) As List(Of DefinizioneDistintaBaseAlternativa)
        ' Builds one list from two sources: first the dt_distin rows for the parent ordered by
        ' SEQUENZA, then, only when a production line is given, the dt_distin_alt rows for that
        ' parent and line, also ordered by SEQUENZA. The two blocks are appended rather than
        ' merged, so a base row and an alternative row with the same sequence both appear.
        Try
            Dim DBDistintaFigli As New List(Of DefinizioneDistintaBaseAlternativa)

            ' The constant IMPEGNASOTTO, ESCLUDI and LINEAPRODUZIONE columns give base rows the
            ' same columns that dt_distin_alt rows carry, so one filler method can read both kinds
            ' of row.
            Dim DBSQL As String = "SELECT *,'false' as IMPEGNASOTTO,'false' as ESCLUDI,'" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.SQL) & "' AS LINEAPRODUZIONE FROM dt_distin " & _
                                  "WHERE " + Utility.SQL_DittaStato(True, True, "DITTA", "")
            DBSQL &= " AND PADRE='" & Utility.ValidateString(CodiceComponente & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If Utility.IsDate(DataValidita) Then
                DBSQL &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            ' Sorting by SEQUENZA fixes the order of the base block. The alternative block below
            ' is sorted separately.
            DBSQL &= " ORDER BY SEQUENZA"

            '---------------------------------------------------------------------------
            '2011/02/04 Inserito l'uso diun d-r per velocizzare la ricerca ed evitare lock
            Dim DBReader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, DBSQL, Nothing)
            While DBReader.MoveNext()
                ' The False argument marks the entry as coming from dt_distin. The alternative
                ' rows below pass True.
                DBDistintaFigli.Add(RiempiStrutturaDefinizioneDistintaBaseAlternativa(DBReader, False))
            End While
            '---------------------------------------------------------------------------
            '---------------------------------------------------------------------------
            '2011/05/04 Eseguito read anche sulla tabella alternativa
            If StringExtensions.IsNotEmpty(LineaProduzione) Then
                ' This query has no constant columns because dt_distin_alt supplies IMPEGNASOTTO,
                ' ESCLUDI and LINEAPRODUZIONE itself. Its company and state filter is built the
                ' same way as the base query's.
                DBSQL = "SELECT * FROM dt_distin_alt " & _
                        "WHERE " + Utility.SQL_DittaStato(True, True, "DITTA", "")
                DBSQL &= " AND PADRE='" & Utility.ValidateString(CodiceComponente & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                DBSQL &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                If Utility.IsDate(DataValidita) Then
                    DBSQL &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                End If
                DBSQL &= " ORDER BY SEQUENZA"
                DBReader = Utility.GetIEnumerator(DBData, DBDataTran, DBSQL, Nothing)
                While DBReader.MoveNext()
                    DBDistintaFigli.Add(RiempiStrutturaDefinizioneDistintaBaseAlternativa(DBReader, True))
                End While
            End If
            '---------------------------------------------------------------------------

            Return DBDistintaFigli

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le prescrizioni collegate al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrescrizioni(Padre As String, _
                                         DataValidita As Integer, _
                                         LineaProduzione As String, _
                                         Optional CoefficientePadre As Decimal = 1) As ArrayList
        ' Opens and owns a connection for the transaction-less call, closing it on both the normal
        ' and the failure path. A Nothing result from the worker is returned as is.
        Dim myConn As New OdbcConnection
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()

            Dim FigliDaEscludere As ArrayList = RecuperaPrescrizioni(myConn, Nothing, Padre, DataValidita, LineaProduzione, CoefficientePadre)
            myConn.Close()
            Return FigliDaEscludere
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le prescrizioni collegate al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrescrizioni(ByRef DBdata As OdbcConnection, _
                                         Padre As String, _
                                         DataValidita As Integer, _
                                         LineaProduzione As String, _
                                         Optional CoefficientePadre As Decimal = 1) As ArrayList
        ' Passes the caller's connection with a Nothing transaction. CoefficientePadre defaults to
        ' 1, which means quantities are left unscaled.
        Try
            Return RecuperaPrescrizioni(DBdata, Nothing, Padre, DataValidita, LineaProduzione, CoefficientePadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le prescrizioni collegate al codice padre dalla distinta base
    ''' </summary>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaPrescrizioni(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         Padre As String,
                                         DataValidita As Integer,
                                         LineaProduzione As String,
                                         Optional CoefficientePadre As Decimal = 1) As ArrayList
        ' Returns the prescription components of Padre, that is children whose code starts with
        ' M., S., F., G. or CSA., with each COEFFICIENTE multiplied by CoefficientePadre. With a
        ' production line, each base row is looked up in dt_distin_alt by SEQUENZA and CODICE: a
        ' matching alternative replaces it, expands into the children of the base code, or drops
        ' it. Alternative prescriptions whose code matches no base row are appended at the end.
        Try
            Dim FigliDaEscludere As New ArrayList
            Dim listaCodicePrescrizioneEscluse As String = ""
            ' Unlike the other queries, rows with a NULL or empty DITTA or STATO are accepted here
            ' as well as rows for the current company.
            Dim StrSql As String = "SELECT * FROM dt_distin WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                                   " AND (STATO IS NULL OR STATO='')"
            StrSql &= " AND PADRE='" & Utility.ValidateString(Padre & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            ' Only these code prefixes count as prescriptions. The same prefix filter is repeated
            ' in the alternative-only query further down.
            StrSql &= " AND (CODICE LIKE 'M.%' OR CODICE LIKE 'S.%' OR CODICE LIKE 'F.%'  OR CODICE LIKE 'G.%' OR CODICE LIKE 'CSA.%')"
            If Utility.IsDate(DataValidita) Then
                StrSql &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            StrSql &= " ORDER BY SEQUENZA"

            'Leggo tutte le prescrizioni
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then 'NON E' necessario runnare memo, sono prescrizioni
                DBCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DBCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBTable As DataTable = New DataTable
            ' The rows are loaded into a DataTable first. The COEFFICIENTE edits below therefore
            ' change only in-memory rows, and nothing in this method writes them back to the
            ' database.
            DBAdapter.Fill(DBTable)
            Dim DBReader As IEnumerator = DBTable.Rows.GetEnumerator
            While DBReader.MoveNext()
                ' With no production line, the else branch adds every base row unchanged apart
                ' from the coefficient scaling.
                If If(LineaProduzione, "").Trim() <> "" Then
                    ' Cerco la prescrizione per la linea produzione 
                    StrSql = "SELECT * FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
                    StrSql = StrSql & " AND SEQUENZA =?"
                    StrSql = StrSql & " AND CODICE=?"
                    StrSql &= " AND PADRE='" & Utility.ValidateString(Padre & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                    StrSql = StrSql & " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.SQL) & "' "
                    If Utility.IsDate(DataValidita) Then
                        StrSql &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                    End If
                    StrSql &= " ORDER BY SEQUENZA"
                    'Leggo tutti gli alternativi compresi quelli modificati
                    If DBdataTran Is Nothing Then 'NON E' necessario runnare memo, sono prescrizioni
                        DBCommand = New OdbcCommand(StrSql, DBdata)
                    Else
                        DBCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
                    End If
                    ' ODBC binds "?" markers by position, so SEQUENZA must be added before CODICE
                    ' to match their order in the WHERE clause.
                    DBCommand.Parameters.AddWithValue("?", DBReader.Current("SEQUENZA") & "")
                    DBCommand.Parameters.AddWithValue("?", DBReader.Current("CODICE") & "")
                    DBAdapter = New OdbcDataAdapter(DBCommand)
                    Dim DBTable2 As DataTable = New DataTable
                    DBAdapter.Fill(DBTable2)
                    Dim DBReader2 As IEnumerator = DBTable2.Rows.GetEnumerator
                    Dim TrovatiAlternativi As Boolean = False
                    While DBReader2.MoveNext()
                        ' An alternative with a zero coefficient inherits the base row's
                        ' coefficient. For example, a base value of 2 turns a 0 into 2 before any
                        ' scaling.
                        If DBReader2.Current("COEFFICIENTE") = 0 Then
                            DBReader2.Current("COEFFICIENTE") = DBReader.Current("COEFFICIENTE")
                        End If

                        ' IMPEGNASOTTO and ESCLUDI are stored as text and go through
                        ' Boolean.Parse, so they must read "true" or "false" (any case). An empty
                        ' or NULL value counts as False.
                        If (DBReader2.Current("IMPEGNASOTTO") & "").Trim <> "" AndAlso Boolean.Parse(DBReader2.Current("IMPEGNASOTTO") & "") Then
                            ' The base code is replaced by its own children. They are read with
                            ' the base coefficient times CoefficientePadre as their parent factor,
                            ' so with a base coefficient of 2 and a CoefficientePadre of 3, the
                            ' children are scaled by 6.
                            For Each oFiglio As DistintaBase In RecuperaFigli(DBdata, DBdataTran, DBReader.Current("CODICE"), DataValidita, LineaProduzione, DBReader.Current("COEFFICIENTE") * CoefficientePadre, False)
                                FigliDaEscludere.Add(oFiglio)
                            Next
                        ElseIf (DBReader2.Current("ESCLUDI") & "").Trim <> "" AndAlso Boolean.Parse(DBReader2.Current("ESCLUDI") & "") Then
                            'Escludo componente
                        Else
                            ' Only the alternative row is added, and the base row it matched is
                            ' not. A coefficient of 2 with a CoefficientePadre of 3 is stored as
                            ' 6.
                            If CoefficientePadre <> 1 Then DBReader2.Current("COEFFICIENTE") = DBReader2.Current("COEFFICIENTE") * CoefficientePadre
                            FigliDaEscludere.Add(RiempiStrutturaDistintaBase(DBReader2))
                        End If
                        ' This is set for every alternative row, including excluded and expanded
                        ' ones. As a result, an exclusion also keeps the base row out of the list.
                        TrovatiAlternativi = True
                    End While
                    'Non trovo alternativo
                    If Not TrovatiAlternativi Then
                        ' There is no alternative for this sequence and code on the given line, so
                        ' the base prescription is kept, scaled by the parent factor.
                        If CoefficientePadre <> 1 Then DBReader.Current("COEFFICIENTE") = DBReader.Current("COEFFICIENTE") * CoefficientePadre
                        FigliDaEscludere.Add(RiempiStrutturaDistintaBase(DBReader))
                    End If
                Else
                    If CoefficientePadre <> 1 Then DBReader.Current("COEFFICIENTE") = DBReader.Current("COEFFICIENTE") * CoefficientePadre
                    FigliDaEscludere.Add(RiempiStrutturaDistintaBase(DBReader))
                End If
                ' Every base code is recorded whatever happened to it, so the final query cannot
                ' add a second entry for a code that was already replaced, kept, expanded or
                ' excluded.
                listaCodicePrescrizioneEscluse = listaCodicePrescrizioneEscluse & DBReader.Current("CODICE") & ","
            End While
            If listaCodicePrescrizioneEscluse.EndsWith(",") Then
                ' Drops the trailing comma: "M.1,S.2," becomes "M.1,S.2" and splits into two
                ' codes. With no base rows, the string stays empty and Split returns one empty
                ' code.
                listaCodicePrescrizioneEscluse = listaCodicePrescrizioneEscluse.Substring(0, listaCodicePrescrizioneEscluse.Length - 1)
            End If

            ' This second pass picks up alternative-only prescriptions for the line, meaning codes
            ' that never appeared among the base rows.
            If If(LineaProduzione, "").Trim() <> "" Then
                StrSql = "SELECT * FROM dt_distin_alt WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                         " AND (STATO IS NULL OR STATO='')"
                StrSql = StrSql & " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                StrSql &= " AND PADRE='" & Utility.ValidateString(Padre & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                StrSql &= " AND (CODICE LIKE 'M.%' OR CODICE LIKE 'S.%' OR CODICE LIKE 'F.%'  OR CODICE LIKE 'G.%' OR CODICE LIKE 'CSA.%')"
                Dim codiciEsclusi As String() = listaCodicePrescrizioneEscluse.Split(","c)
                ' One "?" is emitted per code, so two codes give "NOT IN (?,?)". An empty list
                ' still yields "NOT IN (?)", bound below to an empty string.
                StrSql = StrSql & " AND CODICE NOT IN (" & String.Join(",", Array.ConvertAll(codiciEsclusi, Function(c As String) "?")) & ")"
                ' These two conditions compare the stored text exactly with 'false', so rows
                ' marked for expansion or exclusion are left out. Rows whose flag holds any other
                ' text are also left out.
                StrSql = StrSql & " AND IMPEGNASOTTO='false'"
                StrSql = StrSql & " AND ESCLUDI='false'"
                If Utility.IsDate(DataValidita) Then
                    StrSql &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                End If
                StrSql &= " ORDER BY SEQUENZA"
                If DBdataTran Is Nothing Then 'NON E' necessario runnare memo, sono prescrizioni
                    DBCommand = New OdbcCommand(StrSql, DBdata)
                Else
                    DBCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
                End If
                ' The parameters are added in the same order as the codes were split, matching the
                ' positional "?" markers of the NOT IN list.
                For Each codiceEscluso As String In codiciEsclusi
                    DBCommand.Parameters.AddWithValue("?", codiceEscluso)
                Next
                DBAdapter = New OdbcDataAdapter(DBCommand)
                Dim DBTableAlt As DataTable = New DataTable
                DBAdapter.Fill(DBTableAlt)
                Dim DBReaderAlt As IEnumerator = DBTableAlt.Rows.GetEnumerator
                While DBReaderAlt.MoveNext()
                    ' Alternative-only rows are scaled by the parent factor but never inherit a
                    ' coefficient, because they have no base row to take one from.
                    If CoefficientePadre <> 1 Then DBReaderAlt.Current("COEFFICIENTE") = DBReaderAlt.Current("COEFFICIENTE") * CoefficientePadre
                    FigliDaEscludere.Add(RiempiStrutturaDistintaBase(DBReaderAlt))
                End While
            End If

            Return FigliDaEscludere

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'esistenza di componenti DBA dei figli diretti partendo da codice padre
    ''' </summary>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns>return presenza componenti nella DBA</returns>
    ''' <remarks></remarks>
    Public Function PresenzaFigli(Padre As String, _
                                  DataValidita As Integer, _
                                  LineaProduzione As String) As Boolean
        ' Owns its connection like the other self-contained overloads. Any failure, including
        ' failing to open, is reported as False, the same as "no children".
        Dim myConn As New OdbcConnection
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()

            Dim Presenza As Boolean = PresenzaFigli(myConn, Nothing, Padre, DataValidita, LineaProduzione)

            myConn.Close()

            Return Presenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'esistenza di componenti DBA dei figli diretti partendo da codice padre
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns>return presenza componenti nella DBA</returns>
    ''' <remarks></remarks>
    Public Function PresenzaFigli(ByRef DBdata As OdbcConnection, _
                                  Padre As String, _
                                  DataValidita As Integer, _
                                  LineaProduzione As String) As Boolean
        ' Runs on the caller's connection with no transaction. An exception is logged and reported
        ' as False.
        Try
            Return PresenzaFigli(DBdata, Nothing, Padre, DataValidita, LineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'esistenza di componenti della DBA con condizione in or (linee produzione e null)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <returns>return presenza componenti nella DBA</returns>
    ''' <remarks></remarks>
    Public Function PresenzaFigli(ByRef DBdata As OdbcConnection, _
                                  ByRef DBdataTran As OdbcTransaction, _
                                  Padre As String, _
                                  DataValidita As Integer, _
                                  LineaProduzione As String) As Boolean
        ' Decides whether Padre has any effective child. Without a production line, any matching
        ' dt_distin row is enough. With a line, the counts of excluded and included dt_distin_alt
        ' rows for that line are weighed against the base count.
        Try
            Dim StrSql As String
            Dim DBCommand As OdbcCommand = Nothing
            ' This count requires DITTA to equal the company and STATO to be exactly empty, so
            ' base rows with NULL or blank values for these are not counted.
            StrSql = "SELECT COUNT(*) FROM dt_distin " & _
                      "WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            StrSql = StrSql & " AND PADRE='" & Utility.ValidateString(Padre & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If Utility.IsDate(DataValidita) Then
                StrSql &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            If DBdataTran Is Nothing Then 'NON E' necessario runnare memo, sono prescrizioni
                DBCommand = New OdbcCommand(StrSql, DBdata)
            Else
                DBCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            Dim NumeroComponentiDistinta As Integer = 0
            Dim resultCommand As Object = DBCommand.ExecuteScalar
            ' ExecuteScalar may return Nothing or DBNull, and both are treated as a count of zero.
            If Not resultCommand Is Nothing AndAlso resultCommand IsNot DBNull.Value Then
                NumeroComponentiDistinta = CType(resultCommand, Integer)
            End If

            'Se LinPro <> "" e ho ESCLUDI o SOTTO nelle alternative => NO FALSO, anche se in distinta ne presente solo uno e diverso dalle alternative
            If NumeroComponentiDistinta > 0 AndAlso (If(LineaProduzione, "").Trim() = "") Then
                Return True
            End If

            ' With no production line and a zero base count, control skips this block and the
            ' method returns False.
            If If(LineaProduzione, "").Trim() <> "" Then
                ' An aggregate without GROUP BY always yields one row, and COALESCE turns the sums
                ' into 0 when no alternative rows match. Rows whose ESCLUDI holds neither 'true'
                ' nor 'false' are counted in neither column.
                StrSql = "SELECT  " &
                         "COALESCE(SUM(CASE WHEN ESCLUDI = 'true' THEN 1 ELSE 0 END), 0) AS ESCLUSI, " &
                         "COALESCE(SUM(CASE WHEN ESCLUDI = 'false' THEN 1 ELSE 0 END), 0) AS INCLUSI"
                StrSql &= " FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
                StrSql &= " AND PADRE='" & Utility.ValidateString(Padre & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                StrSql &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                If Utility.IsDate(DataValidita) Then
                    StrSql &= " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                End If
                If DBdataTran Is Nothing Then 'NON E' necessario runnare memo, sono prescrizioni
                    DBCommand = New OdbcCommand(StrSql, DBdata)
                Else
                    DBCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
                End If

                Dim dataAdapter As New OdbcDataAdapter(DBCommand)
                Dim dataTable As New DataTable()
                dataAdapter.Fill(dataTable)
                Dim dataEnumator As IEnumerator(Of DataRow) = Nothing

                dataEnumator = dataTable.Rows.GetEnumerator
                If dataEnumator.MoveNext() Then
                    Dim componentiEsclusi As Integer = dataEnumator.Current("ESCLUSI")
                    Dim componentiInclusi As Integer = dataEnumator.Current("INCLUSI")

                    ' Any included alternative is enough. Otherwise, the base rows must outnumber
                    ' the exclusions: a base count of 3 with 3 exclusions gives False, while a
                    ' base count of 3 with 2 exclusions gives True.
                    Return componentiInclusi > 0 OrElse (NumeroComponentiDistinta > 0 AndAlso componentiEsclusi < NumeroComponentiDistinta)
                End If
            End If

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Return true se esiste distinta alternativa
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Padre"></param>
    ''' <param name="DataValidita"></param>
    ''' <param name="LineaProduzione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaDistintaAlternativa(ByRef DBData As OdbcConnection, _
                                                         Padre As String, _
                                                         DataValidita As Integer, _
                                                         LineaProduzione As String,
                                                         ByRef AlberoAttraversato As List(Of String)) As Boolean
        Try
            ' Delegates to the overload that also takes a transaction, passing Nothing.
            ' AlberoAttraversato is passed by reference, so that overload may replace the caller's
            ' list as well as change its contents.
            Return ControllaPresenzaDistintaAlternativa(DBData, Nothing, Padre, DataValidita, LineaProduzione, AlberoAttraversato)
        Catch ex As Exception
            ' An exception from the delegated call is logged and becomes False, so callers cannot
            ' tell a failure from "no alternative".
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
