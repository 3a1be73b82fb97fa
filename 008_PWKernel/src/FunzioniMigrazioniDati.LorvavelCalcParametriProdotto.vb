' Computes measurement data for a product from a table of code parameters, and wraps product
' imports in their own database transaction. The calculation reads optional size and weight
' values, looks up coefficients by code in lookup tables, and fetches an ordered list of text
' formulas for the product's format and diameter. It fills bracketed placeholders in each formula
' with numbers and evaluates the result with DataTable.Compute. Each result is stored under its
' unit and can feed the formulas that follow. The three import overloads each open a company
' connection, begin a transaction on it, and hand off to the overload that takes that transaction.
' They commit on success and roll back on failure, and every function here catches its own
' exceptions, logs them through Utility.LogRecord, and returns Nothing or False.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMigrazioniDati

#Region "Classi"

    ''' <summary>
    ''' Funzione che calcola i parametri per prodotti LORVAVEL
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodProdotto"></param>
    ''' <param name="hashParamCod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Lorvavel_CalcParametriProdotto(ByRef DBData As Odbc.OdbcConnection, ByVal CodProdotto As String, ByVal hashParamCod As Hashtable) As Air_DatiMisure
        ' The Catch at the end turns each "er_..." code thrown below, and any database or formula
        ' error, into a log record and a Nothing result, so callers see only Nothing on failure.
        Try
            Lorvavel_CalcParametriProdotto = Nothing
            ' If FORMATO or DIAMETRO is missing or blank, the calculation is skipped and this
            ' empty Air_DatiMisure is returned as it is, not Nothing.
            Dim ExRet As New Air_DatiMisure
            'controlli precedenti
            If hashParamCod.ContainsKey("FORMATO") AndAlso (hashParamCod("FORMATO") & "").trim <> "" AndAlso
                hashParamCod.ContainsKey("DIAMETRO") AndAlso (hashParamCod("DIAMETRO") & "").trim <> "" Then
                ExRet = Nothing
                'valorizzaione di ingresso
                Dim MQ As Decimal = -1
                Dim MQI As Decimal = -1
                Dim MC As Decimal = -1
                Dim MCI As Decimal = -1
                Dim PE As Decimal = -1
                Dim ALT As Decimal = -1
                Dim ML As Decimal = -1
                Dim GR As Decimal = -1
                Dim varApp As Decimal = -1
                ' Length, height and weight are optional. When present, each must parse as a
                ' positive decimal under the current culture, or the product code is added to the
                ' error, e.g. "er_LUNGHEZZA_" plus the code. Missing values stay at -1 and fail
                ' only if a formula refers to them.
                If hashParamCod.ContainsKey("LUNGHEZZA") AndAlso (hashParamCod("LUNGHEZZA") & "").trim <> "" Then
                    If Not Decimal.TryParse((hashParamCod("LUNGHEZZA") & "").trim, varApp) OrElse varApp <= 0 Then
                        Throw New Exception("er_LUNGHEZZA_" & CodProdotto)
                    End If
                    ML = varApp
                    varApp = -1
                End If
                If hashParamCod.ContainsKey("ALTEZZA") AndAlso (hashParamCod("ALTEZZA") & "").trim <> "" Then
                    If Not Decimal.TryParse((hashParamCod("ALTEZZA") & "").trim, varApp) OrElse varApp <= 0 Then
                        Throw New Exception("er_ALTEZZA_" & CodProdotto)
                    End If
                    ALT = varApp
                    varApp = -1
                End If
                If hashParamCod.ContainsKey("GRAMMATURA") AndAlso (hashParamCod("GRAMMATURA") & "").trim <> "" Then
                    If Not Decimal.TryParse((hashParamCod("GRAMMATURA") & "").trim, varApp) OrElse varApp <= 0 Then
                        Throw New Exception("er_GRAMMATURA_" & CodProdotto)
                    End If
                    GR = varApp
                    varApp = -1
                End If

                ' -1 means the coefficient was not requested or not found; the placeholder checks
                ' treat any negative value as missing.
                Dim PT_COEFF As Decimal = -1
                Dim AC1_COEFF As Decimal = -1
                Dim AC2_COEFF As Decimal = -1
                Dim AC3_COEFF As Decimal = -1
                Dim CIM_COEFF As Decimal = -1
                Dim DF_COEFF As Decimal = -1
                'recupero dati da db PATELLA
                Dim strSQL As String = ""
                Dim cmd As Odbc.OdbcCommand = Nothing
                ' This lookup runs only when PATELLA is given. COALESCE turns a NULL column into
                ' -1, and If(...) turns the Nothing that ExecuteScalar returns when no row matches
                ' into -1, so both cases read as missing.
                If hashParamCod.ContainsKey("PATELLA") AndAlso (hashParamCod("PATELLA") & "").Trim <> "" Then
                    strSQL = ""
                    strSQL &= "SELECT COALESCE(COEFF, -1) FROM airp_patella WHERE CODICE = ?"
                    ' ODBC placeholders are matched by position, not by the "@CODICE" name. Each
                    ' query must therefore keep exactly one ? with its one parameter added.
                    cmd = New Odbc.OdbcCommand(strSQL, DBData)
                    cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("PATELLA") & "").Trim))
                    PT_COEFF = If(cmd.ExecuteScalar, -1D)
                End If
                'recupero dati da db DIAMETRO
                strSQL = ""
                ' The outer check has already ensured that DIAMETRO and FORMATO are not blank, so
                ' these two lookups always run.
                strSQL &= "SELECT COALESCE(COEFFFOAM, -1) FROM airp_diametro WHERE CODICE = ?"
                cmd = New Odbc.OdbcCommand(strSQL, DBData)
                cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("DIAMETRO") & "").Trim))
                DF_COEFF = If(cmd.ExecuteScalar, -1D)
                'recupero dati da db FORMATO
                strSQL = ""
                strSQL &= "SELECT COALESCE(COEFFIMB, -1) FROM airp_formato WHERE CODICE = ?"
                cmd = New Odbc.OdbcCommand(strSQL, DBData)
                cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("FORMATO") & "").Trim))
                CIM_COEFF = If(cmd.ExecuteScalar, -1D)
                'recupero dati da db ACCOPPIAMENTI 1,2,3
                If hashParamCod.ContainsKey("ACCOPP1") AndAlso (hashParamCod("ACCOPP1") & "").Trim <> "" Then
                    strSQL = ""
                    strSQL &= "SELECT COALESCE(PESO, -1) FROM airp_accopp WHERE CODICE = ?"
                    ' LIVELLO holds levels separated by commas. Wrapping it in commas lets the
                    ' pattern match a whole element only: "1,3" becomes ",1,3," and matches ",1,",
                    ' while "11" becomes ",11," and does not.
                    strSQL &= " AND CONCAT(',', LIVELLO ,',') LIKE '%,1,%'"
                    cmd = New Odbc.OdbcCommand(strSQL, DBData)
                    cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("ACCOPP1") & "").Trim))
                    ' If several rows match, ExecuteScalar takes the first column of the first row
                    ' returned.
                    AC1_COEFF = If(cmd.ExecuteScalar, -1D)
                End If

                If hashParamCod.ContainsKey("ACCOPP2") AndAlso (hashParamCod("ACCOPP2") & "").Trim <> "" Then
                    strSQL = ""
                    strSQL &= "SELECT COALESCE(PESO, -1) FROM airp_accopp WHERE CODICE = ?"
                    strSQL &= " AND CONCAT(',', LIVELLO ,',') LIKE '%,2,%'"
                    cmd = New Odbc.OdbcCommand(strSQL, DBData)
                    cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("ACCOPP2") & "").Trim))
                    AC2_COEFF = If(cmd.ExecuteScalar, -1D)
                End If

                If hashParamCod.ContainsKey("ACCOPP3") AndAlso (hashParamCod("ACCOPP3") & "").Trim <> "" Then
                    strSQL = ""
                    strSQL &= "SELECT COALESCE(PESO, -1) FROM airp_accopp WHERE CODICE = ?"
                    strSQL &= " AND CONCAT(',', LIVELLO ,',') LIKE '%,3,%'"
                    cmd = New Odbc.OdbcCommand(strSQL, DBData)
                    cmd.Parameters.AddWithValue("@CODICE", CStr((hashParamCod("ACCOPP3") & "").Trim))
                    AC3_COEFF = If(cmd.ExecuteScalar, -1D)
                End If
                'recupero parametri di calcolo
                Dim listADC As ArrayList = RecuperaListaAirDatiCalcolo(DBData, (hashParamCod("FORMATO") & "").trim, (hashParamCod("DIAMETRO") & "").trim)
                If listADC Is Nothing Then
                    Throw New Exception("er_RecuperaListaAirDatiCalcolo_" & (hashParamCod("FORMATO") & "").trim & "_" & (hashParamCod("DIAMETRO") & "").trim)
                End If
                Dim StringaFormula As String = ""
                Dim PesoFormula As Decimal = Nothing
                ' This DataTable holds no data; it is used only for its Compute expression
                ' evaluator.
                Dim objPScompute As New DataTable

                'applico formule letterali alle misure
                Dim isFirst As Boolean = True
                Dim ConvIN As Decimal = -1
                Dim ConvLU As Decimal = -1
                Dim AREAING As Decimal
                'cilco formule
                For Each arrADC As Air_DatiCalcolo In listADC
                    'prendo le dimensioni in centimetri
                    If isFirst Then
                        ConvLU = Utility.ConversioneDimensioni(DBData, Nothing, arrADC.UmLun, ML)
                        If ConvLU <= -1 Then
                            Throw New Exception("er_ConversioneDimensioni_" & arrADC.UmLun & "_" & ML)
                        End If
                        ConvIN = Utility.ConversioneDimensioni(DBData, Nothing, arrADC.UmAlt, ALT)
                        If ConvIN <= -1 Then
                            Throw New Exception("er_ConversioneDimensioni_" & arrADC.UmAlt & "_" & ALT)
                        End If
                        isFirst = False
                    End If
                    'controllo se i parametri sono stati valorizzati
                    If (arrADC.Formula & "").Trim.Contains("[ALT]") AndAlso ALT <= 0 Then
                        Throw New Exception("er_ALT_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[ML]") AndAlso ML <= 0 Then
                        Throw New Exception("er_ML_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[GR]") AndAlso GR <= 0 Then
                        Throw New Exception("er_GR_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[PT]") AndAlso PT_COEFF < 0 Then
                        Throw New Exception("er_PT_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[DF]") AndAlso DF_COEFF < 0 Then
                        Throw New Exception("er_DF_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[AC1]") AndAlso AC1_COEFF < 0 Then
                        Throw New Exception("er_AC1_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[AC2]") AndAlso AC2_COEFF < 0 Then
                        Throw New Exception("er_AC2_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[AC3]") AndAlso AC3_COEFF < 0 Then
                        Throw New Exception("er_AC3_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[MQ]") AndAlso MQ < 0 Then
                        Throw New Exception("er_MQ_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[MQI]") AndAlso MQI < 0 Then
                        Throw New Exception("er_MQI_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[MC]") AndAlso MC < 0 Then
                        Throw New Exception("er_MC_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[MCI]") AndAlso MCI < 0 Then
                        Throw New Exception("er_MCI_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[PE]") AndAlso PE < 0 Then
                        Throw New Exception("er_PE_NonCalcolato_" & CodProdotto)
                    End If
                    If (arrADC.Formula & "").Trim.Contains("[CIM]") AndAlso CIM_COEFF < 0 Then
                        Throw New Exception("er_CIM_NonCalcolato_" & CodProdotto)
                    End If
                    ' CoeffIng comes from the formula row itself, not from the database lookups
                    ' above.
                    If (arrADC.Formula & "").Trim.Contains("[CIN]") AndAlso arrADC.CoeffIng < 0 Then
                        Throw New Exception("er_CIN_NonPresente_" & CodProdotto)
                    End If

                    'sostituisco i parametri con il loro valore
                    StringaFormula = (arrADC.Formula & "").Trim
                    ' Decimal.ToString follows the current culture. Replacing "," with "." gives
                    ' the dot that Compute's expression syntax needs, e.g. 12,5 becomes 12.5. The
                    ' brackets stop [MQ] from matching inside [MQI], and [MC] inside [MCI].
                    StringaFormula = StringaFormula.Replace("[ALT]", ALT.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[ML]", ML.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[GR]", GR.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[PT]", PT_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[DF]", DF_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[AC1]", AC1_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[AC2]", AC2_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[AC3]", AC3_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[MQ]", MQ.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[MQI]", MQI.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[MC]", MC.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[MCI]", MCI.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[PE]", PE.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[CIM]", CIM_COEFF.ToString.Replace(",", "."))
                    StringaFormula = StringaFormula.Replace("[CIN]", arrADC.CoeffIng.ToString.Replace(",", "."))

                    'calcolo misura
                    PesoFormula = objPScompute.Compute(StringaFormula, Nothing)
                    ' The unit is trimmed and upper-cased here, and only MQ, MI, MC and KG feed
                    ' back into the variables. MI is stored in MCI, and any other unit is kept
                    ' only in the hashtable.
                    Select Case (arrADC.Um & "").Trim.ToUpper
                        Case "MQ"
                            MQ = PesoFormula
                        Case "MI"
                            MCI = PesoFormula
                        Case "MC"
                            MC = PesoFormula
                        Case "KG"
                            PE = PesoFormula
                    End Select
                    ' The hashtable key is the unit as written, trimmed but not upper-cased.
                    ' Hashtable.Add throws ArgumentException when two rows share a unit, which
                    ' ends in the Catch.
                    If (arrADC.Um & "").Trim <> "" Then
                        If ExRet.HashUmVal Is Nothing Then
                            ExRet.HashUmVal = New Hashtable
                        End If
                        ExRet.HashUmVal.Add((arrADC.Um & "").Trim, PesoFormula)
                    End If
                Next
                'imposto dati di calcolo
                AREAING = Decimal.Divide(MCI, Decimal.Divide(ConvIN, 100))
                ' Negative values, including the -1 of any measure that no formula produced, are
                ' stored as 0.
                ExRet.AreaIng = If(AREAING > 0D, AREAING, 0D)
                ExRet.Volume = If(MC > 0D, MC, 0D)
                ExRet.VolumeIng = If(MCI > 0D, MCI, 0D)
                ExRet.Peso = If(PE > 0D, PE, 0D)
                ExRet.PesoConai = If(PE > 0D, PE, 0D)
                ExRet.Dim_Altezza = ConvIN
                ' Treats the base as a square, with side = √area × 100. For example, an area of
                ' 2.5 gives about 158.11, and the width is set to the same value. Math.Sqrt works
                ' on Double, so the decimal is widened and the result narrowed back.
                ExRet.Dim_Lunghezza = Math.Sqrt(ExRet.AreaIng) * 100D
                ExRet.Dim_Larghezza = ExRet.Dim_Lunghezza
                ExRet.CodProdotto = (CodProdotto & "").Trim
            End If
            Return ExRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che gestisce l'import del prodotto in JALNENEX per quanto riguarda le singolarità e l'individ-> apre e chiude connessioni
    ''' </summary>
    ''' <param name="ChiaveTask"></param>
    ''' <param name="CodiceTask"></param>
    ''' <param name="CodArticolo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JALNENEX_ImportProdotto(ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal CodArticolo As String) As Boolean
        ' Opens and closes all three connections itself, so callers pass only the task identifiers
        ' and the article code.
        Dim DBWeltetia As New OdbcConnection '  Data
        Dim DBData As New OdbcConnection      ' Azienda
        Dim DBGlobal As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' DBGlobal uses the same connection string as DBData but is a separate connection. It
            ' is outside the transaction, so a rollback does not undo anything done through it or
            ' through DBWeltetia.
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            DBWeltetia.ConnectionString = Login.DBAzienda2String
            DBWeltetia.Open()
            ' The transaction starts on DBData only after all three connections are open. If an
            ' Open fails, tr is still Nothing, and the Catch skips the rollback.
            tr = DBData.BeginTransaction
            'effettuo import del prodotto
            If Not JALNENEX_ImportProdotto(DBWeltetia, DBData, tr, DBGlobal, ChiaveTask, CodiceTask, CodArticolo) Then
                Throw New Exception("er_JALNENEX_ImportProdotto_" & CodArticolo)
            End If
            tr.Commit()
            DBData.Close()
            DBGlobal.Close()
            DBWeltetia.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tr IsNot Nothing Then
                ' The rollback covers only the work done on DBData within tr.
                tr.Rollback()
            End If
            Return False
        Finally
            ' Finally runs on both success and failure. It closes any connection still open, such
            ' as one left open when an exception occurred after Open.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBGlobal.State <> ConnectionState.Closed Then
                DBGlobal.Close()
            End If
            If DBWeltetia.State <> ConnectionState.Closed Then
                DBWeltetia.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Importa una anagrafica in JALNENEX
    ''' </summary>
    ''' <param name="DBSqlServer">DB Weltetia</param>
    ''' <param name="DBDataRead">DB Azienda Global</param>
    ''' <param name="ChiaveTask">Chiave del task</param>
    ''' <param name="CodiceTask">Codice del sottoTask</param>
    ''' <param name="CodArticolo">CodArticolo nella tabella MO_ANAGRAFICA del DB Sqlserver</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JALNENEX_ImportProdotto(ByRef DBSqlServer As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal CodArticolo As String) As Boolean
        ' DBSqlServer and DBDataRead belong to the caller and stay open. Only DBData is created,
        ' given a transaction and closed here. DBDataRead fills the argument that the first
        ' overload fills with DBGlobal.
        Dim DBData As New OdbcConnection      ' Azienda
        Dim tr As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            tr = DBData.BeginTransaction
            'effettuo import del prodotto
            If Not JALNENEX_ImportProdotto(DBSqlServer, DBData, tr, DBDataRead, ChiaveTask, CodiceTask, CodArticolo) Then
                Throw New Exception("er_JALNENEX_ImportProdotto_" & CodArticolo)
            End If
            tr.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' tr is Nothing only when Open or BeginTransaction failed, in which case there is
            ' nothing to roll back.
            If tr IsNot Nothing Then
                tr.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Metodo che gestisce l'import del prodotto in JALNENEX per quanto riguarda le singolarità e l'individ-> apre e chiude connessioni
    ''' </summary>
    ''' <param name="DBSqlServer"></param>
    ''' <param name="DBDataRead"></param>
    ''' <param name="ChiaveTask"></param>
    ''' <param name="CodiceTask"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="DescrizioneProdotto"></param>
    ''' <param name="CodiceClsMerceologica"></param>
    ''' <param name="CodiceMarca"></param>
    ''' <param name="CodiceFamiglia"></param>
    ''' <param name="CodiceGruppo"></param>
    ''' <param name="CodiceSottoGruppo"></param>
    ''' <param name="UM"></param>
    ''' <param name="DataDismissione"></param>
    ''' <param name="CodFornitoreApprovv"></param>
    ''' <param name="StatoArticolo"></param>
    ''' <param name="AliasImportazione"></param>
    ''' <param name="DescrizioneClsMerceologica"></param>
    ''' <param name="DescrizioneFamiglia"></param>
    ''' <param name="DescrizioneMarca"></param>
    ''' <param name="DescrizioneGruppo"></param>
    ''' <param name="DescrizioneSottoGruppo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JALNENEX_ImportProdotto(ByRef DBSqlServer As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String,
                                        ByVal CodiceClsMerceologica As String, ByVal CodiceMarca As String, ByVal CodiceFamiglia As String, ByVal CodiceGruppo As String, ByVal CodiceSottoGruppo As String, ByVal UM As String,
                                        ByVal DataDismissione As String, ByVal CodFornitoreApprovv As String, ByVal StatoArticolo As String, ByVal AliasImportazione As String, Optional ByVal DescrizioneClsMerceologica As String = Nothing, Optional ByVal DescrizioneFamiglia As String = Nothing,
                                        Optional ByVal DescrizioneMarca As String = Nothing, Optional ByVal DescrizioneGruppo As String = Nothing, Optional ByVal DescrizioneSottoGruppo As String = Nothing) As Boolean
        ' Uses the same transaction pattern for callers that already hold the product's fields
        ' rather than an article code. All fields, including the optional descriptions that
        ' default to Nothing, are passed on unchanged.
        Dim DBData As New OdbcConnection      ' Azienda
        Dim tr As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            tr = DBData.BeginTransaction
            'effettuo import del prodotto
            If Not JALNENEX_ImportProdotto(DBSqlServer, DBData, tr, DBDataRead, ChiaveTask, CodiceTask, CodiceProdotto, DescrizioneProdotto, CodiceClsMerceologica, CodiceMarca, CodiceFamiglia, CodiceGruppo, CodiceSottoGruppo, UM, DataDismissione, CodFornitoreApprovv, StatoArticolo, AliasImportazione, DescrizioneClsMerceologica, DescrizioneFamiglia, DescrizioneMarca, DescrizioneGruppo, DescrizioneSottoGruppo) Then
                Throw New Exception("er_JALNENEX_ImportProdotto_" & CodiceProdotto)
            End If
            tr.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tr IsNot Nothing Then
                tr.Rollback()
            End If
            Return False
        Finally
            ' Closes DBData whether or not the commit ran. The caller's connections are left as
            ' they were.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region


End Class
