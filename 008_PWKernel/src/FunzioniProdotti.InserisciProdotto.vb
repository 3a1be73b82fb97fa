' Reads and writes product master data over ODBC. One pair of methods returns a comma-joined list
' of product codes that match a column value. Another pair finds which code applies at a given
' date by following replacement links away from obsolete products. A three-level chain inserts one
' product row. Each public pair has an overload that takes the caller's connection and
' transaction, and a simpler overload that either passes Nothing as the transaction or opens its
' own connection and transaction. Failures are logged through Utility.LogRecord with Login.Utente
' and become a sentinel return value (Nothing, an empty string or False) instead of an exception.
Imports System.Text.RegularExpressions

Partial Public Class FunzioniProdotti

#Region "Select"

#Region "Recupero Lista Prodotti da Attributo"
    ''' <summary>
    ''' Overload for callers without a transaction: it forwards with DBdataTran set to Nothing, so
    ''' the query runs on the connection alone.
    ''' </summary>
    Public Function RecuperaListaProdottiDaAttributo(ByRef DBdata As Odbc.OdbcConnection _
                                                     , ByVal CodiceSearch As String _
                                                     , ByVal CampoSearch As String _
                                                     , ByVal ProdottiInclusi As String _
                                                     , ByVal ProdottiEsclusi As String) As String
        Try
            ' The callee catches its own exceptions, so whatever it returns is passed through,
            ' including Nothing on failure.
            Return RecuperaListaProdottiDaAttributo(DBdata, Nothing _
                                                    , CodiceSearch _
                                                    , CampoSearch _
                                                    , ProdottiInclusi _
                                                    , ProdottiEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching product codes as one string such as "P1,P2,P3", "" when no row matches,
    ''' or Nothing (after logging) when validation or the query fails. CampoSearch is a column name
    ''' that goes into the SQL text, and CodiceSearch is the value that column must equal.
    ''' ProdottiInclusi and ProdottiEsclusi are optional comma-separated code lists that narrow the
    ''' result further.
    ''' </summary>
    Public Function RecuperaListaProdottiDaAttributo(ByRef DBdata As Odbc.OdbcConnection _
                                                     , ByRef DBdataTran As Odbc.OdbcTransaction _
                                                     , ByVal CodiceSearch As String _
                                                     , ByVal CampoSearch As String _
                                                     , ByVal ProdottiInclusi As String _
                                                     , ByVal ProdottiEsclusi As String) As String
        Try

            ' Collects "code," for each row; the trailing comma is removed at the end.
            Dim risultato As String = ""

            ' Base filter: rows with no company or with the current Login.Azienda, and with STATO
            ' null or empty. Every further condition below is appended with AND.
            Dim strsql As String = _
                            "SELECT " & _
                                "CODICE " & _
                                "FROM vl_prod " & _
                                "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') " & _
                                "AND (STATO IS NULL OR STATO='')"

            ' CampoSearch names a column, so it cannot be quoted as a value. It is accepted only
            ' as an identifier, optionally dotted: a letter or underscore followed by letters,
            ' digits, underscores or dots. For example, "CLASSEMERCEOLOGICA" and "p.FAMIGLIA"
            ' pass, while "1COL" and "FAMIGLIA X" throw, and the catch turns that into a logged
            ' Nothing.
            If Not Regex.IsMatch(CampoSearch & "", "^[A-Za-z_][A-Za-z0-9_.]*$") Then Throw New Exception("er_RecuperaListaProdottiDaAttributo_CampoNonValido")
            ' The search value is compared for equality as a quoted string literal, after
            ' Utility.ValidateString in free-text mode. The & "" turns a Nothing value into an
            ' empty string first.
            strsql &= " AND " & CampoSearch & " ='" & Utility.ValidateString(CodiceSearch & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "'"
            If (ProdottiInclusi & "").Trim <> "" Then
                ' Turns the comma list into a quoted IN list: quotes are doubled first, then each
                ' comma becomes "','", so "A,B" gives IN ('A','B'). Only the whole string is
                ' trimmed, not each item, so "A, B" gives 'A',' B' and the second code keeps its
                ' leading space.
                strsql &= " AND CODICE IN ('" & (ProdottiInclusi & "").Trim.Replace("'", "''").Replace(",", "','") & "')"
            End If
            If (ProdottiEsclusi & "").Trim <> "" Then
                ' Same conversion as the inclusion list. A code named in both lists is left out,
                ' because both conditions must hold.
                strsql &= " AND CODICE NOT IN ('" & (ProdottiEsclusi & "").Trim.Replace("'", "''").Replace(",", "','") & "')"
            End If

            Dim objODBCCommand As Odbc.OdbcCommand = Nothing

            ' With a transaction, the command is created inside it, so the read happens within the
            ' caller's transaction.
            If DBdataTran Is Nothing Then
                objODBCCommand = New Odbc.OdbcCommand(strsql, DBdata)
            Else
                objODBCCommand = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            End If

            Dim Adapter As New Odbc.OdbcDataAdapter(objODBCCommand)
            Dim table As New DataTable
            ' Fill loads every matching row into memory before the list is built.
            Adapter.Fill(table)
            For Each riga In table.Rows
                ' Each code is trimmed before it is appended, so padded column values do not carry
                ' spaces into the result.
                risultato &= (riga("CODICE") & "").trim & ","
            Next
            If (risultato & "").Trim.EndsWith(",") Then
                ' TrimEnd removes every trailing comma, so "P1,P2," becomes "P1,P2". With no rows
                ' the string stays "".
                risultato = (risultato & "").Trim.TrimEnd(",")
            End If
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing here, instead of the "" used for no rows, lets callers tell a
            ' failure apart from an empty result.
            Return Nothing
        End Try
    End Function
#End Region


#Region "Recupera Prodotto Sostitutivo"
    Public Function RecuperaProdottoSostitutivo(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String, ByVal Data As Integer) As String
        Try
            ' Passes Nothing as the transaction; the callee logs its own failures and returns "".
            Return RecuperaProdottoSostitutivo(DBdata, Nothing, Codice, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Finds the code to use at Data. While the product is not obsolete at Data, that is the
    ''' product itself; otherwise it is the product's replacement, resolved recursively through
    ''' further obsolete replacements. The method returns "" both when an obsolete product has no
    ''' replacement and on any failure (invalid Data, unknown code, a cycle, a load error). Callers
    ''' therefore cannot tell these cases apart from the result; the failures are logged.
    ''' </summary>
    Public Function RecuperaProdottoSostitutivo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Data As Integer) As String
        Try

            ' Data is an integer date, checked by Utility.IsDate before any product is loaded. The
            ' error text carries the code so the log shows which product was asked for.
            If Not Utility.IsDate(Data) Then Throw New Exception("er_RecuperaProdottoSostitutivo_DataNonValida_" & Codice)
            ' The product is loaded with the caller's connection and transaction.
            Dim objProd As Prodotto = PrelevaProdotto(DBdata, DBdataTran, Codice, False, False)
            ' An empty Codice on the loaded object is the not-found signal; the error text reuses
            ' the PrelevaProdotto prefix.
            If (objProd.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Codice)
            ' A DataObsolescenza of 0 means the product has no obsolescence date. Otherwise the
            ' product is obsolete from that date on, inclusive. With DataObsolescenza 100, Data 99
            ' returns Codice, while Data 100 or 150 moves on to the replacement.
            If objProd.DataObsolescenza <> 0 AndAlso Data >= objProd.DataObsolescenza Then
                If (objProd.ProdottoSostitutivo & "").Trim <> "" Then
                    ' The chain is checked for a cycle before recursing. Without this check, two
                    ' products obsolete at Data that name each other would recurse until the stack
                    ' overflows. Each recursion level repeats the walk from its own code, so a
                    ' chain of n obsolete links loads roughly n*n/2 products in total.
                    If CatenaSostitutiviCiclica(DBdata, DBdataTran, Codice, Data) Then Throw New Exception("er_RecuperaProdottoSostitutivo_Ciclo_" & Codice)
                    ' The replacement is resolved with the same Data, so it may itself be obsolete
                    ' and replaced in turn. The nested call logs its own failure and returns "",
                    ' which is passed back unchanged.
                    Return RecuperaProdottoSostitutivo(DBdata, DBdataTran, objProd.ProdottoSostitutivo, Data)
                Else
                    ' Obsolete with no replacement: there is no usable code at this date.
                    Return ""
                End If
            Else
                ' Not obsolete at Data: the answer is the code exactly as passed in, not trimmed
                ' and not taken from the loaded product.
                Return Codice
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when the replacement chain starting at Codice, followed while obsolete at Data,
    ''' returns to a code already met.
    ''' </summary>
    Private Function CatenaSostitutiviCiclica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Data As Integer) As Boolean
        ' Codes already visited; meeting one again means the chain loops back. The comparison is
        ' exact and case-sensitive, so "A" and "A " count as different codes.
        Dim visitati As New HashSet(Of String)
        Dim corrente As String = Codice & ""
        ' HashSet.Add returns False for a code already in the set, which ends the loop and falls
        ' through to True. Example: A is replaced by B and B by A, both obsolete at Data. A is
        ' added, then B, then adding A fails and the result is True.
        Do While visitati.Add(corrente)
            Dim objProd As Prodotto = PrelevaProdotto(DBdata, DBdataTran, corrente, False, False)
            ' A missing product ends the chain without a cycle. Exceptions are not caught in this
            ' method, so any exception from PrelevaProdotto reaches the handler in
            ' RecuperaProdottoSostitutivo, which logs it and returns "".
            If (objProd.Codice & "").Trim = "" Then Return False
            ' A link that is not obsolete at Data stops the walk. This is the same condition on
            ' which RecuperaProdottoSostitutivo stops, so only cycles the resolver would actually
            ' follow are reported.
            If objProd.DataObsolescenza = 0 OrElse Data < objProd.DataObsolescenza Then Return False
            corrente = objProd.ProdottoSostitutivo & ""
            ' An obsolete product with no replacement also ends the chain without a cycle.
            If corrente.Trim = "" Then Return False
        Loop
        Return True
    End Function

#End Region

#End Region

#Region "Insert"
    ''' <summary>
    ''' Standalone entry point: opens its own connection, runs the insert in a new transaction and
    ''' commits it. Returns True after the commit, or False after logging and rolling back on any
    ''' failure. NumeroComponenti, NumeroAssiemi and Modello are not accepted here, because the
    ''' transactional overload fixes their values.
    ''' </summary>
    Public Function InserisciProdotto(ByVal Codice As String, ByVal CodiceParte1 As String, ByVal CodiceParte2 As String, ByVal CodiceParte3 As String, ByVal CodiceParte4 As String, ByVal CodiceNoRevisione As String, ByVal Revisione As Integer _
                                      , ByVal Descrizione As String, ByVal ClasseMerceologica As String, ByVal UM As String, ByVal FornitoreSuggerito As String, ByVal CodiceCommerciale As String, ByVal Dimensioni As String, ByVal UMPeso As String _
                                      , ByVal Peso As Decimal _
                                      , ByVal Materiale As String _
                                      , ByVal TipoProdotto As String _
                                      , ByVal Formato As String _
                                      , ByVal DescrizioneBreve As String _
                                      , ByVal DistintaBase As String _
                                      , ByVal UMTecnica As String _
                                      , ByVal RapportoUM As Decimal _
                                      , ByVal Marca As String _
                                      , ByVal Caratteristiche As String _
                                      , ByVal CodiceGriglia As String _
                                      , ByVal DipendeDaGriglia As Boolean _
                                      , ByVal AssoggettamentoIvaAcquisti As String _
                                      , ByVal AssoggettamentoIvaVendita As String _
                                      , ByVal Famiglia As String _
                                      , ByVal Gruppo As String _
                                      , ByVal SottoGruppo As String _
                                      , ByVal CriterioPubblicazione As String _
                                      , ByVal TariffaDoganale As String _
                                      , ByVal OrigineMerce As String _
                                      , ByVal LottoMinimo As Decimal _
                                      , ByVal UtilizzaMultipliLottoMin As Boolean _
                                      , ByVal MagazzinoPrelievoDefault As String _
                                      , ByVal ContoStandardAcquisti As String _
                                      , ByVal ContoStandardVendite As String _
                                      , ByVal DimensioniLun As Decimal _
                                      , ByVal DimensioniLar As Decimal _
                                      , ByVal DimensioniAlt As Decimal _
                                      , ByVal Volume As Decimal _
                                      , ByVal EdizioneTavola As String _
                                      , ByVal Cespite As Boolean _
                                      , ByVal UtilizzaDitta As Boolean _
                                      , ByVal Obsoleto As Boolean _
                                      , ByVal DataObsolescenza As Integer _
                                      , ByVal ProdottoSostitutivo As String _
                                      , ByVal PesoConai As Decimal _
                                      , ByVal UsaXCalcConai As Boolean _
                                      , ByVal LivelloProd As LivelloProdotto _
                                      , ByVal Tipologia As String _
                                      , ByVal CodiceLineaCommer As String _
                                      , ByVal EAN13 As String _
                                      , ByVal CodCAteFisc As String _
                                      , ByVal Rae As UtilizzaRae _
                                      , ByVal UtilConf As UtilizzaConfezione _
                                      , ByVal VoceCosto As String _
                                      , ByVal PesoLordo As Decimal _
                                      , ByVal VoceDiRicavo As String _
                                      , ByVal Kit As Boolean _
                                      , ByVal EdizioneDistinta As String _
                                      , ByVal CategRae As String _
                                      , ByVal PesoRae As Decimal _
                                      , ByVal UsaAdr As UtilizzareAdr _
                                      , ByVal CategAdr As String _
                                      , ByVal PezziConf As Decimal _
                                      , ByVal PezziPallet As Decimal _
                                      , ByVal Scomparto As String _
                                      , ByVal AreaIngombro As Decimal _
                                      , ByVal VolumeIngombro As Decimal _
                                      , ByVal CategConai As String _
                                      , ByVal CentroDiCosto As String _
                                      , ByVal OriPrefEu As OriginePreferenziale _
                                      , ByVal CodONU As String _
                                      , ByVal ImballoAdr As String _
                                      , ByVal AliasImport As String) As Boolean
        ' Created and owned by this method; the Finally block closes it on every path.
        Dim DBdata As New Odbc.OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds. This is how the catch knows whether there
        ' is anything to roll back, for example when Open fails.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            ' The connection string comes from Login.DBAziendaString, so the row is written to the
            ' database configured there.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts after Open and before the insert, so the commit below is the
            ' only point where the row becomes permanent.
            DBdataTran = DBdata.BeginTransaction

            ' The transactional overload returns False instead of throwing. The False is turned
            ' into an exception here so that the catch rolls back.
            If Not InserisciProdotto(DBdata, DBdataTran, Codice, CodiceParte1, CodiceParte2, CodiceParte3, CodiceParte4, CodiceNoRevisione, Revisione, Descrizione, ClasseMerceologica, UM, FornitoreSuggerito, CodiceCommerciale, Dimensioni, UMPeso _
                                 , Peso _
                                 , Materiale _
                                 , TipoProdotto _
                                 , Formato _
                                 , DescrizioneBreve _
                                 , DistintaBase _
                                 , UMTecnica _
                                 , RapportoUM _
                                 , Marca _
                                 , Caratteristiche _
                                 , CodiceGriglia _
                                 , DipendeDaGriglia _
                                 , AssoggettamentoIvaAcquisti _
                                 , AssoggettamentoIvaVendita _
                                 , Famiglia _
                                 , Gruppo _
                                 , SottoGruppo _
                                 , CriterioPubblicazione _
                                 , TariffaDoganale _
                                 , OrigineMerce _
                                 , LottoMinimo _
                                 , UtilizzaMultipliLottoMin _
                                 , MagazzinoPrelievoDefault _
                                 , ContoStandardAcquisti _
                                 , ContoStandardVendite _
                                 , DimensioniLun _
                                 , DimensioniLar _
                                 , DimensioniAlt _
                                 , Volume _
                                 , EdizioneTavola _
                                 , Cespite _
                                 , UtilizzaDitta _
                                 , Obsoleto _
                                 , DataObsolescenza _
                                 , ProdottoSostitutivo _
                                 , PesoConai _
                                 , UsaXCalcConai _
                                 , LivelloProd _
                                 , Tipologia _
                                 , CodiceLineaCommer _
                                 , EAN13 _
                                 , CodCAteFisc _
                                 , Rae _
                                 , UtilConf _
                                 , VoceCosto _
                                 , PesoLordo _
                                 , VoceDiRicavo _
                                 , Kit _
                                 , EdizioneDistinta _
                                 , CategRae _
                                 , PesoRae _
                                 , UsaAdr _
                                 , CategAdr _
                                 , PezziConf _
                                 , PezziPallet _
                                 , Scomparto _
                                 , AreaIngombro _
                                 , VolumeIngombro _
                                 , CategConai _
                                 , CentroDiCosto _
                                 , OriPrefEu _
                                 , CodONU _
                                 , ImballoAdr _
                                 , AliasImport _
                                 ) Then Throw New Exception("er_InserisciProdotto")


            ' The commit runs only after the insert reported success.
            DBdataTran.Commit()

            ' Closed explicitly on success; the Finally check then finds the connection already
            ' Closed and skips it.
            DBdata.Close()

            ' True is returned only after both the commit and the close succeeded.
            Return True

        Catch ex As Exception
            ' The exception is logged before the rollback runs.
            Utility.LogRecord(ex, Login.Utente)

            'ROLLBACK
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            ' The caller gets False and no exception.
            Return False
        Finally
            ' Runs on every path, including a failed Open, and closes only a connection that is
            ' not already closed.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for callers that group the insert with other work. It neither
    ''' commits nor rolls back; that is left to the owner of DBdataTran. It forwards to
    ''' InserisciProdotto_Dati with NumeroComponenti and NumeroAssiemi set to 0 and Modello set to
    ''' "". If the insert reports failure, it logs and returns False.
    ''' </summary>
    Public Function InserisciProdotto(ByRef DBdata As Odbc.OdbcConnection _
                                      , ByRef DBdataTran As Odbc.OdbcTransaction _
                                      , ByVal Codice As String _
                                      , ByVal CodiceParte1 As String _
                                      , ByVal CodiceParte2 As String _
                                      , ByVal CodiceParte3 As String _
                                      , ByVal CodiceParte4 As String _
                                      , ByVal CodiceNoRevisione As String _
                                      , ByVal Revisione As Integer _
                                      , ByVal Descrizione As String _
                                      , ByVal ClasseMerceologica As String _
                                      , ByVal UM As String _
                                      , ByVal FornitoreSuggerito As String _
                                      , ByVal CodiceCommerciale As String _
                                      , ByVal Dimensioni As String _
                                      , ByVal UMPeso As String _
                                      , ByVal Peso As Decimal _
                                      , ByVal Materiale As String _
                                      , ByVal TipoProdotto As String _
                                      , ByVal Formato As String _
                                      , ByVal DescrizioneBreve As String _
                                      , ByVal DistintaBase As String _
                                      , ByVal UMTecnica As String _
                                      , ByVal RapportoUM As Decimal _
                                      , ByVal Marca As String _
                                      , ByVal Caratteristiche As String _
                                      , ByVal CodiceGriglia As String _
                                      , ByVal DipendeDaGriglia As Boolean _
                                      , ByVal AssoggettamentoIvaAcquisti As String _
                                      , ByVal AssoggettamentoIvaVendita As String _
                                      , ByVal Famiglia As String _
                                      , ByVal Gruppo As String _
                                      , ByVal SottoGruppo As String _
                                      , ByVal CriterioPubblicazione As String _
                                      , ByVal TariffaDoganale As String _
                                      , ByVal OrigineMerce As String _
                                      , ByVal LottoMinimo As Decimal _
                                      , ByVal UtilizzaMultipliLottoMin As Boolean _
                                      , ByVal MagazzinoPrelievoDefault As String _
                                      , ByVal ContoStandardAcquisti As String _
                                      , ByVal ContoStandardVendite As String _
                                      , ByVal DimensioniLun As Decimal _
                                      , ByVal DimensioniLar As Decimal _
                                      , ByVal DimensioniAlt As Decimal _
                                      , ByVal Volume As Decimal _
                                      , ByVal EdizioneTavola As String _
                                      , ByVal Cespite As Boolean _
                                      , ByVal UtilizzaDitta As Boolean _
                                      , ByVal Obsoleto As Boolean _
                                      , ByVal DataObsolescenza As Integer _
                                      , ByVal ProdottoSostitutivo As String _
                                      , ByVal PesoConai As Decimal _
                                      , ByVal UsaXCalcConai As Boolean _
                                      , ByVal LivelloProd As LivelloProdotto _
                                      , ByVal Tipologia As String _
                                      , ByVal CodiceLineaCommer As String _
                                      , ByVal EAN13 As String _
                                      , ByVal CodCAteFisc As String _
                                      , ByVal Rae As UtilizzaRae _
                                      , ByVal UtilConf As UtilizzaConfezione _
                                      , ByVal VoceCosto As String _
                                      , ByVal PesoLordo As Decimal _
                                      , ByVal VoceDiRicavo As String _
                                      , ByVal Kit As Boolean _
                                      , ByVal EdizioneDistinta As String _
                                      , ByVal CategRae As String _
                                      , ByVal PesoRae As Decimal _
                                      , ByVal UsaAdr As UtilizzareAdr _
                                      , ByVal CategAdr As String _
                                      , ByVal PezziConf As Decimal _
                                      , ByVal PezziPallet As Decimal _
                                      , ByVal Scomparto As String _
                                      , ByVal AreaIngombro As Decimal _
                                      , ByVal VolumeIngombro As Decimal _
                                      , ByVal CategConai As String _
                                      , ByVal CentroDiCosto As String _
                                      , ByVal OriPrefEu As OriginePreferenziale _
                                      , ByVal CodONU As String _
                                      , ByVal ImballoAdr As String _
                                      , ByVal AliasImport As String) As Boolean
        Try

            ' The arguments are positional. The two zeros fill NumeroComponenti and NumeroAssiemi,
            ' between RapportoUM and Marca. The "" fills Modello, between UtilizzaMultipliLottoMin
            ' and MagazzinoPrelievoDefault. They must stay at these positions.
            If Not InserisciProdotto_Dati(DBdata _
                                 , DBdataTran _
                                 , Codice _
                                 , CodiceParte1 _
                                 , CodiceParte2 _
                                 , CodiceParte3 _
                                 , CodiceParte4 _
                                 , CodiceNoRevisione _
                                 , Revisione _
                                 , Descrizione _
                                 , ClasseMerceologica _
                                 , UM _
                                 , FornitoreSuggerito _
                                 , CodiceCommerciale _
                                 , Dimensioni _
                                 , UMPeso _
                                 , Peso _
                                 , Materiale _
                                 , TipoProdotto _
                                 , Formato _
                                 , DescrizioneBreve _
                                 , DistintaBase _
                                 , UMTecnica _
                                 , RapportoUM _
                                 , 0 _
                                 , 0 _
                                 , Marca _
                                 , Caratteristiche _
                                 , CodiceGriglia _
                                 , DipendeDaGriglia _
                                 , AssoggettamentoIvaAcquisti _
                                 , AssoggettamentoIvaVendita _
                                 , Famiglia _
                                 , Gruppo _
                                 , SottoGruppo _
                                 , CriterioPubblicazione _
                                 , TariffaDoganale _
                                 , OrigineMerce _
                                 , LottoMinimo _
                                 , UtilizzaMultipliLottoMin _
                                 , "" _
                                 , MagazzinoPrelievoDefault _
                                 , ContoStandardAcquisti _
                                 , ContoStandardVendite _
                                 , DimensioniLun _
                                 , DimensioniLar _
                                 , DimensioniAlt _
                                 , Volume _
                                 , EdizioneTavola _
                                 , Cespite _
                                 , UtilizzaDitta _
                                 , Obsoleto _
                                 , DataObsolescenza _
                                 , ProdottoSostitutivo _
                                 , PesoConai _
                                 , UsaXCalcConai _
                                 , LivelloProd _
                                 , Tipologia _
                                 , CodiceLineaCommer _
                                 , EAN13 _
                                 , CodCAteFisc _
                                 , Rae _
                                 , UtilConf _
                                 , VoceCosto _
                                 , PesoLordo _
                                 , VoceDiRicavo _
                                 , Kit _
                                 , EdizioneDistinta _
                                 , CategRae _
                                 , PesoRae _
                                 , UsaAdr _
                                 , CategAdr _
                                 , PezziConf _
                                 , PezziPallet _
                                 , Scomparto _
                                 , AreaIngombro _
                                 , VolumeIngombro _
                                 , CategConai _
                                 , CentroDiCosto _
                                 , OriPrefEu _
                                 , CodONU _
                                 , ImballoAdr _
                                 , AliasImport _
                                 ) Then Throw New Exception("er_InserisciProdotto_Dati")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' False is the only failure signal; the connection and transaction are left as they
            ' were received.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs one INSERT into an_prod from the given values plus audit data from Login.
    ''' The column list and the VALUES list are built separately and match only by position, so any
    ''' column added, removed or moved must change at the same place in both. The values follow the
    ''' column order, not the parameter order; DescrizioneBreve, for example, is written right after
    ''' Descrizione. Returns True only when exactly one row is inserted.
    ''' </summary>
    Private Function InserisciProdotto_Dati(ByRef DBdata As Odbc.OdbcConnection _
                                            , ByRef DBdataTran As Odbc.OdbcTransaction _
                                            , ByVal Codice As String _
                                            , ByVal CodiceParte1 As String _
                                            , ByVal CodiceParte2 As String _
                                            , ByVal CodiceParte3 As String _
                                            , ByVal CodiceParte4 As String _
                                            , ByVal CodiceNoRevisione As String _
                                            , ByVal Revisione As Integer _
                                            , ByVal Descrizione As String _
                                            , ByVal ClasseMerceologica As String _
                                            , ByVal UM As String _
                                            , ByVal FornitoreSuggerito As String _
                                            , ByVal CodiceCommerciale As String _
                                            , ByVal Dimensioni As String _
                                            , ByVal UMPeso As String _
                                            , ByVal Peso As Decimal _
                                            , ByVal Materiale As String _
                                            , ByVal TipoProdotto As String _
                                            , ByVal Formato As String _
                                            , ByVal DescrizioneBreve As String _
                                            , ByVal DistintaBase As String _
                                            , ByVal UMTecnica As String _
                                            , ByVal RapportoUM As Decimal _
                                            , ByVal NumeroComponenti As Integer _
                                            , ByVal NumeroAssiemi As Integer _
                                            , ByVal Marca As String _
                                            , ByVal Caratteristiche As String _
                                            , ByVal CodiceGriglia As String _
                                            , ByVal DipendeDaGriglia As Boolean _
                                            , ByVal AssoggettamentoIvaAcquisti As String _
                                            , ByVal AssoggettamentoIvaVendita As String _
                                            , ByVal Famiglia As String _
                                            , ByVal Gruppo As String _
                                            , ByVal SottoGruppo As String _
                                            , ByVal CriterioPubblicazione As String _
                                            , ByVal TariffaDoganale As String _
                                            , ByVal OrigineMerce As String _
                                            , ByVal LottoMinimo As Decimal _
                                            , ByVal UtilizzaMultipliLottoMin As Boolean _
                                            , ByVal Modello As String _
                                            , ByVal MagazzinoPrelievoDefault As String _
                                            , ByVal ContoStandardAcquisti As String _
                                            , ByVal ContoStandardVendite As String _
                                            , ByVal DimensioniLun As Decimal _
                                            , ByVal DimensioniLar As Decimal _
                                            , ByVal DimensioniAlt As Decimal _
                                            , ByVal Volume As Decimal _
                                            , ByVal EdizioneTavola As String _
                                            , ByVal Cespite As Boolean _
                                            , ByVal UtilizzaDitta As Boolean _
                                            , ByVal Obsoleto As Boolean _
                                            , ByVal DataObsolescenza As Integer _
                                            , ByVal ProdottoSostitutivo As String _
                                            , ByVal PesoConai As Decimal _
                                            , ByVal UsaXCalcConai As Boolean _
                                            , ByVal LivelloProd As LivelloProdotto _
                                            , ByVal Tipologia As String _
                                            , ByVal CodiceLineaCommer As String _
                                            , ByVal EAN13 As String _
                                            , ByVal CodCAteFisc As String _
                                            , ByVal Rae As UtilizzaRae _
                                            , ByVal UtilConf As UtilizzaConfezione _
                                            , ByVal VoceCosto As String _
                                            , ByVal PesoLordo As Decimal _
                                            , ByVal VoceDiRicavo As String _
                                            , ByVal Kit As Boolean _
                                            , ByVal EdizioneDistinta As String _
                                            , ByVal CategRae As String _
                                            , ByVal PesoRae As Decimal _
                                            , ByVal UsaAdr As UtilizzareAdr _
                                            , ByVal CategAdr As String _
                                            , ByVal PezziConf As Decimal _
                                            , ByVal PezziPallet As Decimal _
                                            , ByVal Scomparto As String _
                                            , ByVal AreaIngombro As Decimal _
                                            , ByVal VolumeIngombro As Decimal _
                                            , ByVal CategConai As String _
                                            , ByVal CentroDiCosto As String _
                                            , ByVal OriPrefEu As OriginePreferenziale _
                                            , ByVal CodONU As String _
                                            , ByVal ImballoAdr As String _
                                            , ByVal AliasImport As String) As Boolean
        ' Declared outside Try so the catch can log the statement, even when it is only partly
        ' built.
        Dim strsql As String = ""
        Try

            ' The first eight columns are lock and audit fields; their values are fixed in the
            ' first VALUES line below.
            strsql = "INSERT INTO an_prod (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strsql &= "CODICE,CODICEPARTE1,CODICEPARTE2,CODICEPARTE3,CODICEPARTE4,CODICENOREVISIONE,REVISIONE,DESCRIZIONE,DESCRIZIONEBREVE,CLASSEMERCEOLOGICA,"
            strsql &= "UM,FORNITORESUGGERITO,CODICECOMMERCIALE,DIMENSIONI,UMPESO,PESO,MATERIALE,TIPOPRODOTTO,FORMATO,OBSOLETO,DATAOBSOLESCENZA,DISTINTABASE,LIVELLOMINIMODISTINTABASE,"
            strsql &= "UMTECNICA,RAPPORTOUM,NUMEROCOMPONENTI,NUMEROASSIEMI,MARCA,CARATTERISTICHE,CODICEGRIGLIA,DIPENDEDAGRIGLIA,ASSOGGETTAMENTOIVA,ASSOGGETTAMENTOIVAVENDITA,"
            strsql &= "FAMIGLIA,GRUPPO,SOTTOGRUPPO,CRITERIOPUBBLICAZIONE,TARIFFADOGANALE,ORIGINEMERCE,LOTTOMINIMO,UTILIZZAMULTIPLILOTTOMIN,MODELLO,MAGPRELIEVODEFAULT,CONTOSTANDARDACQUISTI,CONTOSTANDARDVENDITE,"
            strsql &= "DIMENSIONILUN,DIMENSIONILAR,DIMENSIONIALT,VOLUME,EDIZIONETAVOLA,CESPITE,DATAVAREDIZIONE,PRODOTTOSOSTITUTIVO,"
            strsql &= "PESOCONAI,USAXCALCCONAI,LIVELLOPROD,TIPOLOGIA,CODICELINEACOMMERCIALE,EAN13,CODCATEFISCALE,RAE,UTILIZZACONFEZIONE,VOCEDICOSTO,PESOLORDO,VOCEDIRICAVO,KIT,EDIZIONEDISTINTA,CATEGRAE,PESORAE,"
            ' PWINUSER and PWINDATE come right after PESORAE in the column list, and their values
            ' are written at the same position further down.
            strsql &= "PWINUSER,PWINDATE,USAADR,CATEADR,IMBALLOADR,PEZZICONF,PEZZIPALLET,SCOMPARTO,AREAINGOMBRO,VOLUMEINGOMBRO,CATEGCONAI,CENTRODICOSTO,ORIPREFEU,CODONU,ALIASIMPORT) VALUES"
            ' Fixed values for the first eight columns: INUSE 0, empty lock user and program, the
            ' database's CURRENT_TIMESTAMP, the current user and application from Login, and an
            ' empty STATO. DITTA gets the company from Login only when UtilizzaDitta is True;
            ' otherwise it is empty.
            strsql &= " (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & If(UtilizzaDitta, Login.Azienda, "") & "','',"

            ' Each free-text value passes through Utility.ValidateString in free-text mode and is
            ' wrapped in quotes; & "" turns Nothing into an empty string first.
            strsql &= "'" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceParte1 & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceParte2 & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceParte3 & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceParte4 & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceNoRevisione & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            ' Revisione is an Integer and is written unquoted.
            strsql &= "" & Revisione & ","
            strsql &= "'" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(DescrizioneBreve & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(ClasseMerceologica & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(FornitoreSuggerito & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceCommerciale & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(Dimensioni & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(UMPeso & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            ' Decimals are rounded to 6 places, formatted with the current culture, and any comma
            ' is then replaced by a dot so the SQL literal uses a dot. For example, 1.23456789
            ' becomes 1.234568; a culture with a comma separator prints "1,234568", which the
            ' Replace turns into "1.234568". The default rounding here is to even, so 0.0000005 is
            ' written as zero.
            strsql &= Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            strsql &= "'" & Utility.ValidateString(Materiale & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(TipoProdotto & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(Formato & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            ' OBSOLETO, DIPENDEDAGRIGLIA and UTILIZZAMULTIPLILOTTOMIN are written as the quoted
            ' text 'true' or 'false'. CESPITE, USAXCALCCONAI and KIT go through
            ' Utility.Convert_BooleanToInt instead. A change to any of these columns must keep
            ' that column's existing form.
            strsql &= "'" & Obsoleto.ToString.ToLower & "',"
            strsql &= DataObsolescenza & ","
            strsql &= "'" & Utility.ValidateString(DistintaBase & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            ' LIVELLOMINIMODISTINTABASE is always inserted as 0; no parameter feeds it.
            strsql &= "0,"
            strsql &= "'" & Utility.ValidateString(UMTecnica & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            ' NumeroComponenti and NumeroAssiemi arrive as 0 from the public overload.
            strsql &= NumeroComponenti & ","
            strsql &= NumeroAssiemi & ","

            strsql &= "'" & Utility.ValidateString(Marca & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(Caratteristiche & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceGriglia & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & DipendeDaGriglia.ToString.ToLower.Trim & "',"
            strsql &= "'" & Utility.ValidateString(AssoggettamentoIvaAcquisti & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(AssoggettamentoIvaVendita & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(Famiglia & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(Gruppo & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(SottoGruppo & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CriterioPubblicazione & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(TariffaDoganale & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= Math.Round(LottoMinimo, 6).ToString.Replace(",", ".") & ","
            strsql &= "'" & UtilizzaMultipliLottoMin.ToString.ToLower & "',"
            ' These four values are only escaped by doubling single quotes, not passed through
            ' Utility.ValidateString like the other text fields; A'B is written as 'A''B'. Modello
            ' is "" on the public path.
            strsql &= "'" & (Modello & "").Replace("'", "''") & "',"
            strsql &= "'" & (MagazzinoPrelievoDefault & "").Replace("'", "''") & "',"
            strsql &= "'" & (ContoStandardAcquisti & "").Replace("'", "''") & "',"
            strsql &= "'" & (ContoStandardVendite & "").Replace("'", "''") & "',"

            strsql &= Math.Round(DimensioniLun, 6).ToString.Replace(",", ".") & ","
            strsql &= Math.Round(DimensioniLar, 6).ToString.Replace(",", ".") & ","
            strsql &= Math.Round(DimensioniAlt, 6).ToString.Replace(",", ".") & ","
            strsql &= Math.Round(Volume, 6).ToString.Replace(",", ".") & ","
            strsql &= "'" & Utility.ValidateString(EdizioneTavola & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            ' CESPITE is the unquoted integer returned by Utility.Convert_BooleanToInt.
            strsql &= Utility.Convert_BooleanToInt(Cespite) & ","
            ' DATAVAREDIZIONE records today's date as a yyyyMMdd number when EdizioneTavola is
            ' given, and 0 when it is blank or only spaces.
            If (EdizioneTavola & "").Trim <> "" Then
                strsql &= DateTime.Now.ToString("yyyyMMdd") & ","
            Else
                strsql &= "0,"
            End If
            strsql &= "'" & Utility.ValidateString(ProdottoSostitutivo & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Math.Round(PesoConai, 6).ToString.Replace(",", ".") & ","
            strsql &= Utility.Convert_BooleanToInt(UsaXCalcConai) & ","
            ' Enum parameters (LivelloProd, Rae, UtilConf, UsaAdr, OriPrefEu) are joined with &,
            ' which writes their underlying numeric value, unquoted.
            strsql &= LivelloProd & ","
            strsql &= "'" & Utility.ValidateString(Tipologia & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodiceLineaCommer & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(EAN13 & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"
            strsql &= "'" & Utility.ValidateString(CodCAteFisc & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Rae & ","

            strsql &= UtilConf & ","

            strsql &= "'" & Utility.ValidateString(VoceCosto & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","

            strsql &= "'" & Utility.ValidateString(VoceDiRicavo & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Utility.Convert_BooleanToInt(Kit) & ","

            strsql &= "'" & Utility.ValidateString(EdizioneDistinta & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= "'" & Utility.ValidateString(CategRae & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Math.Round(PesoRae, 6).ToString.Replace(",", ".") & ","

            ' PWINUSER and PWINDATE hold the current user and today's date as a yyyyMMdd number
            ' from the application's clock. PWDATA, by contrast, uses the database's
            ' CURRENT_TIMESTAMP.
            strsql &= "'" & Login.Utente & "', " & DateTime.Now.ToString("yyyyMMdd") & ","

            ' CategAdr, and Scomparto below, are trimmed before validation; the other free-text
            ' fields are passed untrimmed.
            strsql &= UsaAdr & ", '" & Utility.ValidateString((CategAdr & "").Trim, TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= "'" & Utility.ValidateString(ImballoAdr & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            ' The quantity and size fields from here on round half away from zero instead of to
            ' even: 0.0000005 becomes 0.000001 here, but zero for PESO.
            strsql &= Math.Round(PezziConf, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","

            strsql &= Math.Round(PezziPallet, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","

            strsql &= "'" & Utility.ValidateString((Scomparto & "").Trim, TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= Math.Round(AreaIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","

            strsql &= Math.Round(VolumeIngombro, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","

            strsql &= "'" & Utility.ValidateString(CategConai & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= "'" & Utility.ValidateString(CentroDiCosto & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            strsql &= OriPrefEu & ","

            strsql &= "'" & Utility.ValidateString(CodONU & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "',"

            ' The last value has no trailing comma; the closing parenthesis follows.
            strsql &= "'" & Utility.ValidateString(AliasImport & "", TelnoVan.TelnoVan.MatchType.StringaLibera) & "'"

            strsql &= ")"
            ' The command always runs in the supplied transaction, so DBdataTran must belong to
            ' DBdata. Nothing is committed here.
            Dim objODBCCommand As New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            ' Any affected-row count other than 1 is treated as a failure.
            If objODBCCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_an_prod")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' After the exception, the full statement is logged at debug level under "PWNET".
            Utility.LogRecord("strsql", strsql, TelnoVan.TelnoVan.LogLevel.LivelloLogDebug, "PWNET")
            Return False
        End Try
    End Function

#End Region

End Class
