' Reads a financial-parameter record from the view vl_enti_pfinblk, and inserts new parameter
' records. A record can be looked up by numeric code, by element code, or by an element alias
' resolved through an_enti. Each lookup comes in three overloads: one opens and closes its own
' connection from Login.DBAziendaString, one reuses an open connection with no transaction, and
' the core one runs the query on a given connection and optional transaction. Every query keeps
' only rows whose DITTA is empty, null or equal to Login.Azienda. The outer insert overload wraps
' the connection overload in a transaction, committing on a positive code and rolling back
' otherwise; errors are logged with Login.Utente and turned into Nothing or -1 instead of being
' rethrown.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Self-contained lookup by numeric code: opens a private connection, delegates to the core
    ''' overload without a transaction, and closes it. Returns whatever the core overload returns,
    ''' so an empty ParametriFinanziari when nothing matches, or Nothing when the connection cannot
    ''' be opened or the query fails.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziari(ByVal Codice As Integer) As ParametriFinanziari

        ' Created outside the Try so the Finally block can still inspect its State when Open
        ' throws.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Anagrafica As ParametriFinanziari = PrelevaAnagraficaParametriFinanziari(DBData, Nothing, Codice)
            ' Closed here on the success path; the Finally check then finds the state Closed and
            ' does not close a second time.
            DBData.Close()
            Return Anagrafica

        Catch ex As Exception

            ' Query errors are already caught and logged inside the core overload, so what reaches
            ' this handler comes mostly from setting up or opening the connection.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Guarantees the private connection is released on every exit path, including a
            ' failure between Open and the explicit Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Variant for callers that already hold an open connection; the caller keeps ownership and
    ''' this method never closes it. Passing Nothing as the transaction makes the command run
    ''' outside any transaction, so it must not be used while the connection has a pending
    ''' transaction.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziari(ByRef DBData As OdbcConnection, ByVal Codice As Integer) As ParametriFinanziari

        Try
            Return PrelevaAnagraficaParametriFinanziari(DBData, Nothing, Codice)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Core lookup by numeric code; DBdata must already be open. Returns a freshly constructed
    ''' ParametriFinanziari with default contents when no row matches, the values of the last row
    ''' read when several match, and Nothing on any error.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziari(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As Integer) As ParametriFinanziari

        Try

            Dim Anagrafica As New ParametriFinanziari
            ' Codice is an Integer, so the concatenation can only add digits and an optional minus
            ' sign, e.g. 42 gives "CODICE=42" and -3 gives "CODICE=-3"; only the company value
            ' goes through a placeholder.
            Dim SQL As String = "SELECT * FROM vl_enti_pfinblk WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND CODICE=" & Codice

            Dim cmdNav As Odbc.OdbcCommand = Nothing

            ' An OdbcCommand used on a connection with a pending local transaction must be bound
            ' to that transaction or ADO.NET refuses to execute it, hence the two constructors.
            If DBDataTran Is Nothing Then
                cmdNav = New OdbcCommand(SQL, DBdata)
            Else
                cmdNav = New Odbc.OdbcCommand(SQL, DBdata, DBDataTran)
            End If
            ' ODBC placeholders are positional, so the name "@DITTA" is only a label and the order
            ' of AddWithValue calls must match the order of the ? marks. A null Login.Azienda
            ' becomes an empty string, which narrows the filter to rows with an empty or null
            ' DITTA.
            cmdNav.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' Because the connection is already open, Fill leaves it open after reading; Fill only
            ' opens and closes a connection itself when it finds it closed.
            Dim adpNav As New OdbcDataAdapter(cmdNav)
            Dim tblNav As New DataTable
            adpNav.Fill(tblNav)
            Dim rowNav As DataRow


            ' Each row overwrites the previous result, so the last row read wins. The query has no
            ' ORDER BY, so when both a shared row (empty DITTA) and a company row exist for the
            ' same code, which one is returned depends on the order the database delivers them.
            For Each rowNav In tblNav.Rows
                Anagrafica = RiempiStrutturaParametriFinanziari(rowNav)
            Next

            Return Anagrafica

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Self-contained lookup by element code, following the same open, delegate, close pattern and
    ''' the same Nothing-on-failure contract as the numeric-code version.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaElemento(ByVal CodiceElemento As String) As ParametriFinanziari

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The core overload catches its own errors, so the value here is either a populated
            ' record, an empty default record or Nothing.
            Dim Anagrafica As ParametriFinanziari = PrelevaAnagraficaParametriFinanziariDaElemento(DBData, Nothing, CodiceElemento)
            DBData.Close()
            Return Anagrafica

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Lookup by element code on a caller-owned open connection, outside any transaction.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaElemento(ByRef DBData As OdbcConnection, ByVal CodiceElemento As String) As ParametriFinanziari

        Try
            Return PrelevaAnagraficaParametriFinanziariDaElemento(DBData, Nothing, CodiceElemento)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Core lookup by element code; same result rules as the numeric-code core: empty default on no
    ''' match, last row on several, Nothing on error.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaElemento(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceElemento As String) As ParametriFinanziari

        Try

            Dim Anagrafica As New ParametriFinanziari
            ' Both values are bound as parameters here, so the two ? marks are filled strictly in
            ' order: company first, element code second.
            Dim SQL As String = "SELECT * FROM vl_enti_pfinblk WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND ELEMENTO = ?"

            Dim cmdNav As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmdNav = New OdbcCommand(SQL, DBdata)
            Else
                cmdNav = New Odbc.OdbcCommand(SQL, DBdata, DBDataTran)
            End If
            cmdNav.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A null CodiceElemento is sent as an empty string, so it can only match rows whose
            ' ELEMENTO is empty rather than failing on a null parameter.
            cmdNav.Parameters.AddWithValue("@ELEMENTO", If(CodiceElemento, ""))
            Dim adpNav As New OdbcDataAdapter(cmdNav)
            Dim tblNav As New DataTable
            adpNav.Fill(tblNav)
            Dim rowNav As DataRow


            ' If several rows match, for example a shared row and a company row for the same
            ' element, only the last one read survives.
            For Each rowNav In tblNav.Rows
                Anagrafica = RiempiStrutturaParametriFinanziari(rowNav)
            Next

            Return Anagrafica

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Self-contained lookup by element alias, opening and closing its own connection around the
    ''' core alias overload.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaAliasElemento(ByVal CodiceAlias As String) As ParametriFinanziari

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Failures inside the core overload come back as Nothing rather than an exception, so
            ' this line only throws if the call setup itself fails.
            Dim Anagrafica As ParametriFinanziari = PrelevaAnagraficaParametriFinanziariDaAliasElemento(DBData, Nothing, CodiceAlias)
            DBData.Close()
            Return Anagrafica

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Lookup by alias on a caller-owned open connection; the caller keeps ownership and must not
    ''' have a pending transaction on it.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaAliasElemento(ByRef DBData As OdbcConnection, ByVal CodiceAlias As String) As ParametriFinanziari

        Try
            Return PrelevaAnagraficaParametriFinanziariDaAliasElemento(DBData, Nothing, CodiceAlias)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Core lookup by alias: the subquery resolves the alias to element codes in an_enti, then the
    ''' outer query reads the parameters for those elements. Returns an empty default record when
    ''' the alias is unknown or has no parameters, and Nothing on error.
    ''' </summary>
    Function PrelevaAnagraficaParametriFinanziariDaAliasElemento(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceAlias As String) As ParametriFinanziari

        Try

            Dim Anagrafica As New ParametriFinanziari
            ' This statement has three placeholders in order: the company filter on the parameter
            ' view, the company filter inside the subquery, then the alias.
            Dim SQL As String = "SELECT * FROM vl_enti_pfinblk WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND ELEMENTO in ("
            SQL = SQL & " SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND ALIASCODICE= ?)"

            Dim cmdNav As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmdNav = New OdbcCommand(SQL, DBdata)
            Else
                cmdNav = New Odbc.OdbcCommand(SQL, DBdata, DBDataTran)
            End If
            ' The same company value is added twice because each ? needs its own positional
            ' parameter; DITTA1 and DITTA2 are only distinct labels.
            cmdNav.Parameters.AddWithValue("@DITTA1", If(Login.Azienda, ""))
            cmdNav.Parameters.AddWithValue("@DITTA2", If(Login.Azienda, ""))
            ' A null alias is sent as an empty string, matching only elements whose ALIASCODICE is
            ' empty.
            cmdNav.Parameters.AddWithValue("@ALIASCODICE", If(CodiceAlias, ""))
            Dim adpNav As New OdbcDataAdapter(cmdNav)
            Dim tblNav As New DataTable
            adpNav.Fill(tblNav)
            Dim rowNav As DataRow


            ' An alias that resolves to more than one element code can yield several rows; the
            ' loop keeps only the last one read.
            For Each rowNav In tblNav.Rows
                Anagrafica = RiempiStrutturaParametriFinanziari(rowNav)
            Next

            ' With no matching rows this is still the instance created at the start, not Nothing,
            ' so callers cannot use Nothing to detect "not found".
            Return Anagrafica

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Self-contained insert: opens a connection, starts a transaction, delegates every argument to
    ''' the connection overload, and commits only when it gets back a positive code. Returns that
    ''' code on success and -1 on any failure, after rolling back whatever the transaction had
    ''' written.
    ''' </summary>
    Function InserisciParametroFinanziario(ByVal TipoElemento As String,
                                            ByVal Elemento As String,
                                            ByVal ModalitaPagamento As String,
                                            ByVal ModCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad,
                                            ByVal ModalitaSpedizione As String,
                                            ByVal ModalitaConsegna As String,
                                            ByVal VettorePredefinito As String,
                                            ByVal DaysAntSped As Integer,
                                            ByVal IBAN As String,
                                            ByVal Banca As String,
                                            ByVal AssoggettamentiFiscali As String,
                                            ByVal ScontiIncondizionatiSuRighe As String,
                                            ByVal ListinoVendita As String,
                                            ByVal ListinoAcquisto As String,
                                            ByVal ListinoContoLavoro As String,
                                            ByVal ProvvigioneCapozona As Decimal,
                                            ByVal RimuoviProvvCapozona As Boolean,
                                            ByVal ProvvigioneAgente As Decimal,
                                            ByVal RimuoviProvvAgente As Boolean,
                                            ByVal ProvvigioneNegozio As Decimal,
                                            ByVal RimuoviProvvNegozio As Boolean,
                                            ByVal AliasRagioneSocialeContabilita As String,
                                            ByVal Etichette As String,
                                            ByVal ContoStandard As String,
                                            ByVal NonSolvente As Boolean,
                                            ByVal BlkOffVen As BloccoMovimento,
                                            ByVal BlkOrdVen As BloccoMovimento,
                                            ByVal BlkAllVen As BloccoMovimento,
                                            ByVal BlkDDTVen As BloccoMovimento,
                                            ByVal BlkFatVen As BloccoMovimento,
                                            ByVal BlkFatPro As BloccoMovimento,
                                            ByVal BlkNotCre As BloccoMovimento,
                                            ByVal BlkOrdTer As BloccoMovimento,
                                            ByVal BlkOrdAcq As BloccoMovimento,
                                            ByVal BlkDDTTra As BloccoMovimento,
                                            ByVal BlkCnsParRow As BloccoMovimento,
                                            ByVal BlkCnsParOrd As BloccoMovimento,
                                            ByVal BlkDDTinFat As BloccoMovimento,
                                            ByVal BlkOrdinDDT As BloccoMovimento,
                                            ByVal ValMinOrd As Decimal,
                                            ByVal ValMaxOrd As Decimal,
                                            ByVal NotaBlk As String,
                                            ByVal NotaImp As String,
                                            ByVal Note As String,
                                            ByVal BancaAppPag As String,
                                            ByVal FattCentr As FattCentralizzata,
                                            ByVal Assicurazione As String,
                                            ByVal ValFranchigia As Decimal,
                                            ByVal CodFornCorr As String,
                                            ByVal DataObsolescenza As Integer,
                                            ByVal TipoLiquidazioneProvv As TipoLiquidazioniProvv,
                                            ByVal Cig As String,
                                            ByVal Cup As String,
                                            ByVal MeseDaSost1Pag As String,
                                            ByVal GgDaSost1Pag As String,
                                            ByVal MeseSost1Pag As String,
                                            ByVal GgSost1Pag As String,
                                            ByVal MeseDaSost2Pag As String,
                                            ByVal GgDaSost2Pag As String,
                                            ByVal MeseSost2Pag As String,
                                            ByVal GgSost2Pag As String,
                                             ByVal MeseDaSost3Pag As String,
                                            ByVal GgDaSost3Pag As String,
                                            ByVal MeseSost3Pag As String,
                                            ByVal GgSost3Pag As String,
                                            ByVal ContoContropartita As String,
                                            ByVal SoggCONAI As Boolean,
                                            ByVal FattSingolaXClieSped As Boolean,
                                            ByVal PaPr As PaPr,
                                            ByVal CodDestFatEl As String,
                                            ByVal PECDestFatEl As String,
                                            ByVal ContrattoFornitura As String,
                                            ByVal BicSwift As String,
                                            ByVal DataContratto As Integer,
                                            ByVal CodiceAmm As String,
                                            ByVal CodRitenuta As String,
                                            ByVal CentroDiCosto As String,
                                            ByVal CadenzaLiquid As CadenzaLiquidProvv,
                                            ByVal EntitaLiquid As EntitaLiquidazione,
                                            ByVal VCostoStd As String,
                                            ByVal RegimeFiscale As String,
                                            ByVal NumeroREA As String,
                                            ByVal UfficioREA As String,
                                            ByVal SocioUnico As Boolean,
                                            ByVal Liquidazione As Boolean,
                                            ByVal CapitaleSociale As Decimal,
                                            ByVal TipoSocieta As FunzioniPegasoWeb.TipoSocietà,
                                            ByVal CausaleAcqDef As String,
                                            ByVal CausaleVenDef As String,
                                            ByVal Dogana As Boolean,
                                            ByVal ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta,
                                            ByVal CodElemSost As String,
                                            ByVal MagaImpegno As String,
                                            ByVal CodCassa As String,
                                            ByVal CodEnasarco As String,
                                            ByVal TipoRigaDefAcq As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                            ByVal ProdottoDefAcq As String,
                                            ByVal NonConsiderareScontoIncondizionato As Boolean,
                                            ByVal ContoRiepilogoA1 As String,
                                            ByVal ContoRiepilogoA2 As String,
                                            ByVal ContoRiepilogoA3 As String,
                                            ByVal DettagliRitiro As String,
                                            ByVal AspettoBeni1 As String,
                                            ByVal AspettoBeni2 As String,
                                            ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                            ByVal NotaBlkAuto As String,
                                            Optional ByVal AggiornaDateUsrLasMod As Boolean = True
                                          ) As Integer

        ' Declared outside the Try so the Finally block can close it whatever happens inside.
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was ever reached
        ' before trying to roll back.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Called without an isolation level, so the driver's default applies.
            DBDataTran = DBData.BeginTransaction

            ' The arguments are positional and must follow the parameter order of the connection
            ' overload exactly. Many neighbouring parameters share a type, such as the String and
            ' BloccoMovimento runs, so swapping two of them still compiles but stores values in
            ' the wrong columns.
            Dim CodParam As Integer = InserisciParametroFinanziario(DBData, DBDataTran, TipoElemento, Elemento, ModalitaPagamento, ModCalcDataScad, ModalitaSpedizione, ModalitaConsegna, VettorePredefinito, DaysAntSped, IBAN, Banca, AssoggettamentiFiscali, ScontiIncondizionatiSuRighe, ListinoVendita, ListinoAcquisto, ListinoContoLavoro, ProvvigioneCapozona, RimuoviProvvCapozona, ProvvigioneAgente, RimuoviProvvAgente, ProvvigioneNegozio, RimuoviProvvNegozio, AliasRagioneSocialeContabilita, Etichette, ContoStandard, NonSolvente, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, NotaImp, Note, BancaAppPag, FattCentr, Assicurazione, ValFranchigia, CodFornCorr, DataObsolescenza, TipoLiquidazioneProvv, Cig, Cup, MeseDaSost1Pag, GgDaSost1Pag, MeseSost1Pag, GgSost1Pag, MeseDaSost2Pag, GgDaSost2Pag, MeseSost2Pag, GgSost2Pag, MeseDaSost3Pag, GgDaSost3Pag, MeseSost3Pag, GgSost3Pag, ContoContropartita, SoggCONAI, FattSingolaXClieSped, PaPr, CodDestFatEl, PECDestFatEl, ContrattoFornitura, BicSwift, DataContratto, CodiceAmm, CodRitenuta, CentroDiCosto, CadenzaLiquid, EntitaLiquid, VCostoStd, RegimeFiscale, NumeroREA, UfficioREA, SocioUnico, Liquidazione, CapitaleSociale, TipoSocieta, CausaleAcqDef, CausaleVenDef, Dogana, ModRilevRitenuta, CodElemSost, MagaImpegno, CodCassa, CodEnasarco, TipoRigaDefAcq, ProdottoDefAcq, NonConsiderareScontoIncondizionato, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, DettagliRitiro, AspettoBeni1, AspettoBeni2, Priorita, NotaBlkAuto, AggiornaDateUsrLasMod)

            ' The connection overload reports failure by returning -1 instead of throwing, so a
            ' non-positive code is turned into an exception here to reach the rollback in the
            ' Catch block.
            If CodParam <= 0 Then Throw New Exception("er_InserisciParametroFinanziario")

            ' The commit must happen before the connection is closed, otherwise the inserted data
            ' is not kept.
            DBDataTran.Commit()
            DBData.Close()

            Return CodParam


        Catch ex As Exception

            ' If Open or BeginTransaction failed, the transaction is still Nothing and there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            ' A failure inside the delegated insert is logged once there and again here, because
            ' the -1 it returns becomes the exception thrown above.
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value; the check at the call site treats any code less than or
            ' equal to zero as a failure.
            Return -1

        Finally
            ' Closes the connection on every exit path, including after a rollback.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Insert on a caller-owned connection and transaction: it neither commits, rolls back nor
    ''' closes, so the caller decides the outcome. It returns the positive code produced by
    ''' InserisciParametroFinanziario_Dati, or -1 when that code is not positive or the call throws.
    ''' </summary>
    Function InserisciParametroFinanziario(ByRef DBdata As OdbcConnection,
                                            ByRef DBDataTran As OdbcTransaction,
                                            ByVal TipoElemento As String,
                                            ByVal Elemento As String,
                                            ByVal ModalitaPagamento As String,
                                            ByVal ModCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad,
                                            ByVal ModalitaSpedizione As String,
                                            ByVal ModalitaConsegna As String,
                                            ByVal VettorePredefinito As String,
                                            ByVal DaysAntSped As Integer,
                                            ByVal IBAN As String,
                                            ByVal Banca As String,
                                            ByVal AssoggettamentiFiscali As String,
                                            ByVal ScontiIncondizionatiSuRighe As String,
                                            ByVal ListinoVendita As String,
                                            ByVal ListinoAcquisto As String,
                                            ByVal ListinoContoLavoro As String,
                                            ByVal ProvvigioneCapozona As Decimal,
                                            ByVal RimuoviProvvCapozona As Boolean,
                                            ByVal ProvvigioneAgente As Decimal,
                                            ByVal RimuoviProvvAgente As Boolean,
                                            ByVal ProvvigioneNegozio As Decimal,
                                            ByVal RimuoviProvvNegozio As Boolean,
                                            ByVal AliasRagioneSocialeContabilita As String,
                                            ByVal Etichette As String,
                                            ByVal ContoStandard As String,
                                            ByVal NonSolvente As Boolean,
                                            ByVal BlkOffVen As BloccoMovimento,
                                            ByVal BlkOrdVen As BloccoMovimento,
                                            ByVal BlkAllVen As BloccoMovimento,
                                            ByVal BlkDDTVen As BloccoMovimento,
                                            ByVal BlkFatVen As BloccoMovimento,
                                            ByVal BlkFatPro As BloccoMovimento,
                                            ByVal BlkNotCre As BloccoMovimento,
                                            ByVal BlkOrdTer As BloccoMovimento,
                                            ByVal BlkOrdAcq As BloccoMovimento,
                                            ByVal BlkDDTTra As BloccoMovimento,
                                            ByVal BlkCnsParRow As BloccoMovimento,
                                            ByVal BlkCnsParOrd As BloccoMovimento,
                                            ByVal BlkDDTinFat As BloccoMovimento,
                                            ByVal BlkOrdinDDT As BloccoMovimento,
                                            ByVal ValMinOrd As Decimal,
                                            ByVal ValMaxOrd As Decimal,
                                            ByVal NotaBlk As String,
                                            ByVal NotaImp As String,
                                            ByVal Note As String,
                                            ByVal BancaAppPag As String,
                                            ByVal FattCentr As FattCentralizzata,
                                            ByVal Assicurazione As String,
                                            ByVal ValFranchigia As Decimal,
                                            ByVal CodFornCorr As String,
                                            ByVal DataObsolescenza As Integer,
                                            ByVal TipoLiquidazioneProvv As TipoLiquidazioniProvv,
                                            ByVal Cig As String,
                                            ByVal Cup As String,
                                            ByVal MeseDaSost1Pag As String,
                                            ByVal GgDaSost1Pag As String,
                                            ByVal MeseSost1Pag As String,
                                            ByVal GgSost1Pag As String,
                                             ByVal MeseDaSost2Pag As String,
                                            ByVal GgDaSost2Pag As String,
                                            ByVal MeseSost2Pag As String,
                                            ByVal GgSost2Pag As String,
                                             ByVal MeseDaSost3Pag As String,
                                            ByVal GgDaSost3Pag As String,
                                            ByVal MeseSost3Pag As String,
                                            ByVal GgSost3Pag As String,
                                            ByVal ContoContropartita As String,
                                            ByVal SoggCONAI As Boolean,
                                            ByVal FattSingolaXClieSped As Boolean,
                                            ByVal PaPr As PaPr,
                                            ByVal CodDestFatEl As String,
                                            ByVal PECDestFatEl As String,
                                            ByVal ContrattoFornitura As String,
                                            ByVal BicSwift As String,
                                            ByVal DataContratto As Integer,
                                            ByVal CodiceAmm As String,
                                            ByVal CodRitenuta As String,
                                            ByVal CentroDiCosto As String,
                                            ByVal CadenzaLiquid As CadenzaLiquidProvv,
                                            ByVal EntitaLiquid As EntitaLiquidazione,
                                            ByVal VCostoStd As String,
                                            ByVal RegimeFiscale As String,
                                            ByVal NumeroREA As String,
                                            ByVal UfficioREA As String,
                                            ByVal SocioUnico As Boolean,
                                            ByVal Liquidazione As Boolean,
                                            ByVal CapitaleSociale As Decimal,
                                            ByVal TipoSocieta As FunzioniPegasoWeb.TipoSocietà,
                                            ByVal CausaleAcqDef As String,
                                            ByVal CausaleVenDef As String,
                                            ByVal Dogana As Boolean,
                                            ByVal ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta,
                                            ByVal CodElemSost As String,
                                            ByVal MagaImpegno As String,
                                            ByVal CodCassa As String,
                                            ByVal CodEnasarco As String,
                                            ByVal TipoRigaDefAcq As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                            ByVal ProdottoDefAcq As String,
                                            ByVal NonConsiderareScontoIncondizionato As Boolean,
                                            ByVal ContoRiepilogoA1 As String,
                                            ByVal ContoRiepilogoA2 As String,
                                            ByVal ContoRiepilogoA3 As String,
                                            ByVal DettagliRitiro As String,
                                            ByVal AspettoBeni1 As String,
                                            ByVal AspettoBeni2 As String,
                                            ByVal Priorita As FunzioniAnagrafiche.Priorita,
                                            ByVal NotaBlkAuto As String,
                                            Optional ByVal AggiornaDateUsrLasMod As Boolean = True
                                          ) As Integer


        Try

            ' The same long positional argument list is forwarded unchanged to
            ' InserisciParametroFinanziario_Dati, so its order must match that method's parameters
            ' as well.
            Dim CodParam As Integer = InserisciParametroFinanziario_Dati(DBdata, DBDataTran, TipoElemento, Elemento, ModalitaPagamento, ModCalcDataScad, ModalitaSpedizione, ModalitaConsegna, VettorePredefinito, DaysAntSped, IBAN, Banca, AssoggettamentiFiscali, ScontiIncondizionatiSuRighe, ListinoVendita, ListinoAcquisto, ListinoContoLavoro, ProvvigioneCapozona, RimuoviProvvCapozona, ProvvigioneAgente, RimuoviProvvAgente, ProvvigioneNegozio, RimuoviProvvNegozio, AliasRagioneSocialeContabilita, Etichette, ContoStandard, NonSolvente, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, NotaImp, Note, BancaAppPag, FattCentr, Assicurazione, ValFranchigia, CodFornCorr, DataObsolescenza, TipoLiquidazioneProvv, Cig, Cup, MeseDaSost1Pag, GgDaSost1Pag, MeseSost1Pag, GgSost1Pag, MeseDaSost2Pag, GgDaSost2Pag, MeseSost2Pag, GgSost2Pag, MeseDaSost3Pag, GgDaSost3Pag, MeseSost3Pag, GgSost3Pag, ContoContropartita, SoggCONAI, FattSingolaXClieSped, PaPr, CodDestFatEl, PECDestFatEl, ContrattoFornitura, BicSwift, DataContratto, CodiceAmm, CodRitenuta, CentroDiCosto, CadenzaLiquid, EntitaLiquid, VCostoStd, RegimeFiscale, NumeroREA, UfficioREA, SocioUnico, Liquidazione, CapitaleSociale, TipoSocieta, CausaleAcqDef, CausaleVenDef, Dogana, ModRilevRitenuta, CodElemSost, MagaImpegno, CodCassa, CodEnasarco, TipoRigaDefAcq, ProdottoDefAcq, NonConsiderareScontoIncondizionato, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, DettagliRitiro, AspettoBeni1, AspettoBeni2, Priorita, NotaBlkAuto, AggiornaDateUsrLasMod)

            ' Any non-positive code, zero included, is treated as a failure and funnelled into the
            ' Catch block below.
            If CodParam <= 0 Then Throw New Exception("er_InserisciParametroFinanziario_Dati")

            Return CodParam

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Returning -1 instead of rethrowing keeps the caller's transaction usable; the outer
            ' overload rolls it back on this value.
            Return -1

        End Try

    End Function

End Class
