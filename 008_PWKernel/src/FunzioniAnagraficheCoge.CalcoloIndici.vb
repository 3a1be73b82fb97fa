Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Collections.Specialized
Imports System.Net.Mail
Imports System.xml
Imports System.text
Imports System.Web
Imports Ionic.Zip

Partial Public Class FunzioniAnagraficheCoge

#Region " Indici di bilancio "

#Region "Calcolo"

    ''' <summary>
    ''' Recupera i saldi di un insieme di indici di bilancio limitati all'anno e al centro di costo specificato.
    ''' </summary>
    ''' <param name="DBData">Connessione al database.</param>
    ''' <param name="DBDataTran">Transazione sul database.</param>
    ''' <param name="Codici">Codici degli indici da calcolare.</param>
    ''' <param name="Anno">Anno da analizzare.</param>
    ''' <param name="CentroDiCosto">Eventuale centro di costo da cui escludere i movimenti.</param>
    Public Function RecuperaValoriindiciRatRis(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codici As HashSet(Of String), Anno As Integer, CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        Try
            Dim Sql As String = "SELECT INDICE,CENTRODICOSTO,ANNO,VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12"
            ' Rows with no company are shared, and are read together with those of the current
            ' company.
            Sql &= " FROM dt_indicidibilancio_valori_srris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' Quotes are doubled and a Nothing code becomes empty. An empty set gives IN (''),
            ' which matches only an empty code.
            Sql &= " AND INDICE IN ('" & String.Join("','", Codici.Select(Function(c) If(c, "").Replace("'", "''"))) & "') AND ANNO = " & Anno
            ' Nothing selects only rows without a cost centre. An empty string selects NULL rows
            ' plus every row with a named centre. Otherwise, NULL rows plus the listed centres are
            ' selected, each comma becoming a separator of the IN list.
            If CentroDiCosto Is Nothing Then
                Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO = '')"
            Else
                If CentroDiCosto = "" Then
                    Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO <> '')"
                Else
                    Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO IN ('" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.MixLettersNumbersSpacesOnlyStrong).Replace(",", "','") & "'))"
                End If
            End If
            Dim Comm As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim DAdapter As New OdbcDataAdapter(Comm)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            Dim objRow As IEnumerator = Dt.Rows.GetEnumerator
            Dim Valori As New Dictionary(Of String, SaldoAnnualeIndice)
            Dim NumeroIndiciCentroDiCosto As New Dictionary(Of String, Integer)
            Dim Media As New Dictionary(Of String, SaldoAnnualeIndice)
            While objRow.MoveNext
                ' The first row read for an index fixes the cost centre stored in the result.
                If Not Valori.ContainsKey(objRow.Current("INDICE")) Then
                    Valori.Add(objRow.Current("INDICE"), New SaldoAnnualeIndice(objRow.Current("INDICE"), objRow.Current("ANNO"), If(DBNull.Value.Equals(objRow.Current("CENTRODICOSTO")), Nothing, objRow.Current("CENTRODICOSTO").ToString)))
                End If
                If Not NumeroIndiciCentroDiCosto.ContainsKey(objRow.Current("INDICE")) Then
                    NumeroIndiciCentroDiCosto.Add(objRow.Current("INDICE"), 0)
                    Media.Add(objRow.Current("INDICE"), New SaldoAnnualeIndice(objRow.Current("INDICE"), 0))
                End If
                ' Only a row with a NULL cost centre becomes the base. If several are read for one
                ' index, the last one read is kept, while every row is still added to Valori.
                If DBNull.Value.Equals(objRow.Current("CENTRODICOSTO")) Then
                    Media(objRow.Current("INDICE")) = RiempiStrutturaSaldoAnnualeIndice(objRow)
                End If
                Valori(objRow.Current("INDICE")) += RiempiStrutturaSaldoAnnualeIndice(objRow)
                ' Rows whose cost centre is NULL or empty are summed but not counted, so they are
                ' not subtracted again below.
                If Not DBNull.Value.Equals(objRow.Current("CENTRODICOSTO")) AndAlso objRow.Current("CENTRODICOSTO") <> "" Then
                    NumeroIndiciCentroDiCosto(objRow.Current("INDICE")) += 1
                End If

            End While
            ' Each cost-centre row is treated as carrying the no-centre base as well, so the base
            ' is taken off once per such row. Example: a base row of 100 and centre rows of 130
            ' and 140 add up to 100+130+140 = 370, minus 2×100 = 170. With no base row, Media
            ' stays zero and nothing is taken off.
            For Each chiave In NumeroIndiciCentroDiCosto.Keys
                Valori(chiave) -= Media(chiave) * NumeroIndiciCentroDiCosto(chiave)
            Next
            Return Valori
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera i saldi di un indice di bilancio limitato all'anno e al centro di costo specificato.
    ''' </summary>
    ''' <param name="Codice">Codice dell'indice da recuperare.</param>
    ''' <param name="Anno">Anno da analizzare.</param>
    ''' <param name="CentroDiCosto">Eventuale centro di costo da cui escludere i movimenti.</param>
    Public Function RecuperaValoriIndice(Codice As String, Anno As Integer, CentroDiCosto As String) As SaldoAnnualeIndice
        Dim CnSql As New OdbcConnection
        Try
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            Dim Trans As OdbcTransaction = Nothing
            ' No transaction is used; the query runs directly on the new connection.
            Dim Result As SaldoAnnualeIndice = RecuperaValoriIndice(CnSql, Trans, Codice, Anno, CentroDiCosto)
            CnSql.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CnSql.Close()
            Return Nothing
        Finally
            ' Closing here as well covers every exit path. Closing an already closed connection
            ' does nothing.
            If CnSql.State <> ConnectionState.Closed Then CnSql.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera i saldi di un indice di bilancio limitato all'anno e al centro di costo specificato.
    ''' </summary>
    ''' <param name="DBData">Connessione al database.</param>
    ''' <param name="Codice">Codice dell'indice da recuperare.</param>
    ''' <param name="Anno">Anno da analizzare.</param>
    ''' <param name="CentroDiCosto">Eventuale centro di costo da cui escludere i movimenti.</param>
    Public Function RecuperaValoriIndice(ByRef DBData As OdbcConnection, Codice As String, Anno As Integer, CentroDiCosto As String) As SaldoAnnualeIndice
        Try
            Return RecuperaValoriIndice(DBData, Nothing, Codice, Anno, CentroDiCosto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera i saldi di un indice di bilancio limitato all'anno e al centro di costo specificato.
    ''' </summary>
    ''' <param name="DBData">Connessione al database.</param>
    ''' <param name="Codice">Codice dell'indice da recuperare.</param>
    ''' <param name="Anno">Anno da analizzare.</param>
    ''' <param name="CentroDiCosto">Eventuale centro di costo da cui escludere i movimenti.</param>
    Public Function RecuperaValoriIndice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String, Anno As Integer, CentroDiCosto As String) As SaldoAnnualeIndice
        Try
            ' CENTRODICOSTO is returned as a constant empty string because the grouped rows mix
            ' centres. The monthly values are summed over all matching rows.
            Dim Sql As String = "SELECT INDICE,'' AS CENTRODICOSTO,ANNO,SUM(VALORE01) AS VALORE01,SUM(VALORE02) AS VALORE02,SUM(VALORE03) AS VALORE03,SUM(VALORE04) AS VALORE04,SUM(VALORE05) AS VALORE05,SUM(VALORE06) AS VALORE06,SUM(VALORE07) AS VALORE07,SUM(VALORE08) AS VALORE08,SUM(VALORE09) AS VALORE09,SUM(VALORE10) AS VALORE10,SUM(VALORE11) AS VALORE11,SUM(VALORE12) AS VALORE12"
            Sql &= " FROM dt_indicidibilancio_valori WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            Sql &= " AND INDICE = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.MixLettersNumbersSpacesOnlyStrong) & "' AND ANNO = " & Anno
            If CentroDiCosto Is Nothing Then
                Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO = '')"
            Else
                If CentroDiCosto = "" Then
                    Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO <> '')"
                Else
                    Sql &= " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO IN ('" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.MixLettersNumbersSpacesOnlyStrong).Replace(",", "','") & "'))"
                End If
            End If
            ' Grouping by index and year yields at most one row for a single code and year.
            Sql &= " GROUP BY INDICE,ANNO"
            Dim Comm As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim DAdapter As New OdbcDataAdapter(Comm)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            Dim objRow As IEnumerator = Dt.Rows.GetEnumerator
            ' With no matching rows, an empty SaldoAnnualeIndice is returned rather than Nothing.
            ' Nothing means an error.
            Dim Valori As New SaldoAnnualeIndice
            While objRow.MoveNext
                Valori = RiempiStrutturaSaldoAnnualeIndice(objRow)
            End While
            Return Valori
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calcola un indice di bilancio.
    ''' </summary>
    ''' <param name="Indice">Codice dell'indice da calcolare.</param>
    ''' <param name="HashObjIndici">Oggetti che caratterizzano gli indici coinvolti nel calcolo.</param>
    ''' <param name="HashExpIndici">Espressioni gia' calcolate sugli indici di bilancio.</param>
    ''' <param name="HashValori">Valori di riferimento sugli indici, sia iniziali che calcolati.</param>
    Public Function CalcolaIndice(Indice As String, ByRef HashObjIndici As Dictionary(Of String, IndiceDiBilancio), ByRef HashExpIndici As Dictionary(Of String, TelnoVan.Expression), ByRef HashValori As Dictionary(Of String, SaldoAnnualeIndice)) As Boolean
        Try
            ' HashValori is also the store of finished results, so each index is evaluated once
            ' per call tree. A value already supplied by the caller is never recomputed from its
            ' formula.
            If HashValori.ContainsKey(Indice) Then Return True
            Dim Exp As TelnoVan.Expression
            If HashExpIndici.ContainsKey(Indice) Then
                Exp = HashExpIndici(Indice)
            Else
                ' An index that is unknown, or has an empty formula and no supplied value, cannot
                ' be computed.
                If HashObjIndici.ContainsKey(Indice) AndAlso HashObjIndici(Indice).Formula <> "" Then
                    ' This expression is not stored in HashExpIndici; only the expressions of
                    ' parameters are cached below.
                    Exp = New TelnoVan.Expression(HashObjIndici(Indice).Formula, New TelnoVan.IndiciBilancioParser())
                Else
                    Return False
                End If
            End If
            Dim Parametri As New Dictionary(Of String, SaldoAnnualeIndice)
            For Each parm In Exp.Parameters
                ' Every parameter must be a known index, otherwise the whole calculation fails.
                If Not HashObjIndici.ContainsKey(parm) Then Return False
                If HashValori.ContainsKey(parm) Then
                    Parametri.Add(parm, HashValori(parm))
                Else
                    ' A base index with no loaded value counts as zero in every month.
                    If HashObjIndici(parm).Formula = "" Then
                        Parametri.Add(parm, New SaldoAnnualeIndice(parm, 0))
                    Else

                        If Not HashExpIndici.ContainsKey(parm) Then
                            HashExpIndici.Add(parm, New TelnoVan.Expression(HashObjIndici(parm).Formula, New TelnoVan.IndiciBilancioParser()))
                        End If
                        ' The recursive call fills HashValori for the parameter, so its value can
                        ' be read right after a True result.
                        If CalcolaIndice(parm, HashObjIndici, HashExpIndici, HashValori) Then
                            Parametri.Add(parm, HashValori(parm))
                        Else
                            Return False
                        End If
                    End If
                End If
            Next

            Dim tmp As New SaldoAnnualeIndice(Indice, 0)
            For i = 0 To 11
                Dim ParametriMese As New Dictionary(Of String, Decimal)
                For Each parm In Exp.Parameters
                    ParametriMese.Add(parm, Parametri(parm).Valori(i))
                Next
                ' Division by zero sets only that month to zero. Any other evaluation error
                ' reaches the outer Catch and returns False.
                Try
                    tmp.Valori(i) = Exp.Eval(ParametriMese)
                Catch ex As System.DivideByZeroException
                    tmp.Valori(i) = 0
                End Try
            Next
            ' The result is stored only after all twelve months succeed, so a failure leaves
            ' HashValori without this index. Parameters computed on the way stay in the shared
            ' dictionaries, which the caller sees.
            HashValori.Add(Indice, tmp)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Gestione formule"

    ''' <summary>
    ''' Verifica le relazioni tra gli indici inseriti come formula di un indice.
    ''' 
    ''' </summary>
    ''' <param name="CodIndice">Codice dell'indice da analizzare.</param>
    Public Function TraversaIndice(CodIndice As String, HashIndici As HashSet(Of String), ByRef Albero As TelnoVan.AST.NODE, Optional SoloModificabili As Boolean = False) As Boolean
        Dim CnSql As New OdbcConnection
        Try
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            Dim Trans As OdbcTransaction = Nothing
            If Not TraversaIndice(CnSql, Trans, CodIndice, HashIndici, Albero, SoloModificabili) Then
                Throw New Exception("er_RecuperaIndiciBase_" & CodIndice)
            End If
            CnSql.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnSql.State <> ConnectionState.Closed Then CnSql.Close()
        End Try

    End Function

    ''' <summary>
    ''' Verifica le relazioni tra gli indici inseriti come formula di un indice.
    ''' 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>    
    ''' <param name="CodIndice">Codice dell'indice da analizzare.</param>
    Public Function TraversaIndice(ByRef DBdata As OdbcConnection, CodIndice As String, HashIndici As HashSet(Of String), ByRef Albero As TelnoVan.AST.NODE, Optional SoloModificabili As Boolean = False) As Boolean

        Try
            Return TraversaIndice(DBdata, Nothing, CodIndice, HashIndici, Albero, SoloModificabili)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifica le relazioni tra gli indici inseriti come formula di un indice.
    ''' 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="DBdataTran">Transazione sul database.</param>
    ''' <param name="CodIndice">Codice dell'indice da analizzare.</param>
    Public Function TraversaIndice(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodIndice As String, HashIndici As HashSet(Of String), ByRef Albero As TelnoVan.AST.NODE, Optional SoloModificabili As Boolean = False) As Boolean
        Try

            Dim Indice As IndiceDiBilancio = RecuperaIndiceBilancio(DBdata, DBdataTran, CodIndice, True)
            ' A non-modifiable index is kept as a leaf and, unlike base indices, is not added to
            ' HashIndici.
            If SoloModificabili AndAlso Not Indice.Modificabile Then
                Albero = New AST.VALORE(Indice.Codice, "")
                Return True
            End If
            ' Indices without a formula are the base values. They are collected in HashIndici and
            ' become the leaves of the tree.
            If Indice.Formula = "" Then
                HashIndici.Add(Indice.Codice)
                Albero = New AST.VALORE(Indice.Codice, "")
                Return True
            Else
                Dim parser As New IndiciBilancioParser()
                Dim formula As AST.NODE = parser.Parse(Indice.Formula)
                If formula Is Nothing Then Throw New Exception("er_nodonothing")
                If Not TraversaIndiceAlbero(DBdata, DBdataTran, HashIndici, formula, SoloModificabili) Then
                    ' Every nested call logs its own failure, so one bad formula leaves a log
                    ' entry at each level it passes through.
                    Throw New Exception("er_TraversaIndiceAlbero_" & Indice.Codice)
                End If
                Albero = formula
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifica le relazioni tra gli indici della formula di un indice.
    ''' 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="DBdataTran">Transazione sul database.</param>
    ''' <param name="HashIndici">Hash di indici da analizzare.</param>
    ''' <param name="Albero">Albero da analizzare.</param>
    Public Function TraversaIndiceAlbero(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, HashIndici As HashSet(Of String), ByRef Albero As TelnoVan.AST.NODE, Optional SoloModificabili As Boolean = False) As Boolean
        Dim m As AST.OPERAZIONE

        Try

            If Albero Is Nothing Then Throw New Exception("er_nodonothing")
            Dim t As Type = Albero.GetType()
            ' Select Case compares exact Type objects, so a subclass of these node types falls
            ' into Case Else and is left unexpanded.
            Select Case t
                Case GetType(AST.VALORE)
                    ' Albero is passed ByRef, so this VALORE node in the parent tree is replaced
                    ' by the referenced index's own tree. After the walk, every reference is
                    ' expanded down to indices without a formula, or to non-modifiable ones when
                    ' SoloModificabili is set.
                    If Not TraversaIndice(DBdata, DBdataTran, CType(Albero, AST.VALORE).Str, HashIndici, Albero, SoloModificabili) Then
                        Throw New Exception("er_TraversaIndice_" & CType(Albero, AST.VALORE).Str)
                    End If
                    Return True

                Case GetType(AST.NEGAZIONE)
                    If Not TraversaIndiceAlbero(DBdata, DBdataTran, HashIndici, CType(Albero, AST.NEGAZIONE).Exp, SoloModificabili) Then
                        Throw New Exception("er_TraversaIndiceAlbero")
                    End If
                    Return True
                Case GetType(AST.OPERAZIONE)
                    m = CType(Albero, AST.OPERAZIONE)
                    If Not TraversaIndiceAlbero(DBdata, DBdataTran, HashIndici, m.Left, SoloModificabili) Then
                        Throw New Exception("er_TraversaIndiceAlbero")
                    End If
                    If Not TraversaIndiceAlbero(DBdata, DBdataTran, HashIndici, m.Right, SoloModificabili) Then
                        Throw New Exception("er_TraversaIndiceAlbero")
                    End If
                    Return True
                ' Any other node kind holds no index reference and is kept as it is.
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Tabella"

    ''' <summary>
    ''' Restituisce gli estremi temporali in cui ci sono valori degli indici di bilancio.
    ''' </summary>    
    Public Function RecuperaAnniValoriIndici() As Tuple(Of Integer, Integer)
        Dim CnSql As New OdbcConnection
        Try
            Dim Iniziali As Tuple(Of Integer, Integer) = Nothing
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            ' The table is read across every company, with no DITTA filter. An aggregate always
            ' returns one row, and COALESCE turns an empty table into (0, 0), so Nothing is
            ' returned only on error.
            Dim Sql As String = "SELECT COALESCE(MIN(ANNO),0) AS MIN,COALESCE(MAX(ANNO),0) AS MAX from dt_indicidibilancio_valori"
            Dim Comm As New Odbc.OdbcCommand(Sql, CnSql)
            Dim DAdapter As New OdbcDataAdapter(Comm)
            Dim Dt As New DataTable
            DAdapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Iniziali = New Tuple(Of Integer, Integer)(Dt.Rows(0)("MIN"), Dt.Rows(0)("MAX"))
            End If

            CnSql.Close()
            Return Iniziali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CnSql.State <> ConnectionState.Closed Then CnSql.Close()
        End Try

    End Function

#End Region

#Region "Record lock"

    ''' <summary>
    ''' Esegue il record lock di un indice di bilancio.
    ''' </summary>
    ''' <param name="CodiceConto">Codice dell'indice di bilancio da bloccare.</param>    
    Public Function BloccaRecordIndiciBilancio(CodiceConto As String) As Boolean
        Dim CnSql As New OdbcConnection
        Dim TS As OdbcTransaction = Nothing
        Try
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            ' The lock runs in its own transaction, which is committed only if locking succeeds
            ' and rolled back on any exception.
            TS = CnSql.BeginTransaction
            If Not BloccaRecordIndiciBilancio(CnSql, TS, CodiceConto) Then
                Throw New Exception("er_BloccaRecordIndiciBilancio_" & CodiceConto)
            End If
            TS.Commit()
            CnSql.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TS IsNot Nothing Then TS.Rollback()
            Return False
        Finally
            If CnSql.State <> ConnectionState.Closed Then CnSql.Close()
        End Try
    End Function

    ''' <summary>
    ''' Esegue il record lock di un indice di bilancio.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="Codice">Codice dell'indice di bilancio da bloccare.</param>
    Public Function BloccaRecordIndiciBilancio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String) As Boolean
        Try
            Dim Keys As New StringCollection
            ' The code is quote-escaped. The company condition also matches records shared by all
            ' companies.
            Keys.Add("CODICE='" & If(Codice, "").Replace("'", "''") & "'")
            Keys.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            ' When the record is already reported as locked, nothing is written and True is
            ' returned.
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, Keys, "an_indicidibilancio", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_indicidibilancio", Keys, True, Login.SessionID, "AnagraficheCoge", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue lo sblocco dei record relativi a indici di bilancio.
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Se TRUE sblocca tutti i record lockati da SessionID, altrimenti solo quelli relativi al programma chiamante.</param>
    Public Function SbloccaRecordIndiciBilancio(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim CnSql As New OdbcConnection
        Dim TS As OdbcTransaction = Nothing
        Try
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            ' The unlock runs in its own transaction, which is committed only on success and
            ' rolled back on any exception.
            TS = CnSql.BeginTransaction
            If Not SbloccaRecordIndiciBilancio(CnSql, TS, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordIndiciBilancio")
            End If
            TS.Commit()
            CnSql.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TS IsNot Nothing Then TS.Rollback()
            Return False
        Finally
            If CnSql.State <> ConnectionState.Closed Then CnSql.Close()
        End Try
    End Function

    ''' <summary>
    ''' Esegue lo sblocco dei record relativi a indici di bilancio.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="DBdataTran">Transazione sul database.</param>
    ''' <param name="SbloccaInteroLogin">Se TRUE sblocca tutti i record lockati da SessionID, altrimenti solo quelli relativi al programma chiamante.</param>
    Public Function SbloccaRecordIndiciBilancio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try

            Dim Keys As New StringCollection
            If SbloccaInteroLogin Then
                ' LIKE with a trailing % matches every session whose id starts with the login id,
                ' releasing the locks of all sessions of this login.
                Keys.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the default and means the current session. Any other
                ' value names the session to release and is quote-escaped.
                If SessionID = "SessionID" Then
                    Keys.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Keys.Add("USERINUSE='" & If(SessionID, "").Replace("'", "''") & "'")
                End If
            End If
            ' Only locks taken by this program are released, whatever the session filter.
            Keys.Add("PRGINUSE='AnagraficheCoge'")
            ' This is the same helper used for locking, called here with False where locking
            ' passes True.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_indicidibilancio", Keys, False, "SessionID", "AnagraficheCoGe", True) Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
