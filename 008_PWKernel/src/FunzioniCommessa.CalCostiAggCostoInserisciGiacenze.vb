' Maintains cost figures for commesse and their yearly, month-by-month stock balances through
' ODBC. A lookup resolves the VOCEDICOSTO of a product or expense item, reading a caller-supplied
' Hashtable first. The component and row updaters write rounded own, derived and to-be-confirmed
' costs. The commessa updater then reads the rows back, sums them with the additional values and
' writes the header totals; the puntuali flag picks each target table through tabellaDettagli,
' tabellaRighe or tabellaCommessa. The stock method creates any missing yearly rows and applies a
' movement forward through the current year. The writers run on the caller's connection and
' transaction, log failures and return False instead of throwing, so commit or rollback is up to
' the caller.
Imports TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniCommessa


    ''' <summary>
    ''' Returns the VOCEDICOSTO for codProd, taken from hashVoceDiCosto when the key is present and
    ''' read from an_prod or an_vocidispesa (chosen by Tipo) otherwise. It returns an empty string
    ''' when no row matches or Tipo is another value, and Nothing only after a logged exception, so
    ''' callers can tell "no category" from "lookup failed". The query runs on dbDataRead without a
    ''' transaction.
    ''' </summary>
    Public Function CalCosti_CostiComm_CostiComM_RecVoceDiCosto(ByRef dbDataRead As OdbcConnection, _
                                                 Tipo As TipoProdotto, _
                                                 ByVal codProd As String, _
                                                 ByRef hashVoceDiCosto As Hashtable) As String
        Try
            Dim vDiC As String = ""

            ' The Hashtable is keyed by product code; a hit returns the stored value without
            ' touching the database.
            If hashVoceDiCosto.ContainsKey(codProd) Then
                vDiC = hashVoceDiCosto.Item(codProd)
            Else
                Select Case Tipo
                    Case TipoProdotto.Prodotto
                        ' ODBC binds "?" markers by position, so the "@CODICE" name is only a
                        ' label and the order of AddWithValue calls is what counts.
                        Dim strsqlP As String = "SELECT VOCEDICOSTO FROM an_prod WHERE CODICE=?"
                        Dim objcmdP As New OdbcCommand(strsqlP, dbDataRead)
                        objcmdP.Parameters.AddWithValue("@CODICE", If(codProd, ""))
                        ' Concatenating with "" turns a Nothing result (no matching row) into an
                        ' empty string before CStr.
                        vDiC = CStr(objcmdP.ExecuteScalar() & "")
                    Case TipoProdotto.VoceDiSpesa
                        Dim strsqlV As String = "SELECT VOCEDICOSTO FROM an_vocidispesa WHERE CODICE=?"
                        Dim objcmdV As New OdbcCommand(strsqlV, dbDataRead)
                        objcmdV.Parameters.AddWithValue("@CODICE", If(codProd, ""))
                        vDiC = CStr(objcmdV.ExecuteScalar() & "")
                End Select
            End If

            Return vDiC
        Catch ex As Exception
            ' The error is logged with the current user and swallowed; the Nothing return is the
            ' only failure signal.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the effective costs of one component into the table returned by tabellaDettagli for
    ''' the puntuali flag, using the caller's transaction. Own (CP) and derived (CD) costs are split
    ''' into purchases, subcontracting and production, plus totals, and the to-be-confirmed amounts
    ''' go to the DACONF columns.
    ''' </summary>
    Private Function CalCosti_CostiComm_AggCostoComponente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                           ChiaveComponente As Integer,
                                                        objCostoEff As FunzioniProdotti.CostoStandard,
                                                        CalcolaCostiPuntuali As Boolean) As Boolean
        Try


            Dim strSQL As String

            strSQL = "UPDATE " & tabellaDettagli(CalcolaCostiPuntuali) & " SET "
            ' Each amount is rounded to 6 decimals and any decimal comma is replaced by a dot, so
            ' the literal parses in SQL on machines whose culture uses a comma separator.
            strSQL = strSQL & " COSTOACQUISTI = " & Math.Round(objCostoEff.CPMateriale, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORO = " & Math.Round(objCostoEff.CPLavEsterna, 6).ToString.Replace(",", ".") & ","
            ' Production is labour plus machine cost: with CPManodopera 3 and CPMacchina 1.5,
            ' COSTOPRODUZIONE is 4.5.
            strSQL = strSQL & " COSTOPRODUZIONE = " & Math.Round(objCostoEff.CPManodopera + objCostoEff.CPMacchina, 6).ToString.Replace(",", ".") & ","
            ' The total is the sum of all four own components: with CPMateriale 10, CPLavEsterna 2
            ' and the production above, TOTALECOSTOPROPRIO is 16.5.
            strSQL = strSQL & " TOTALECOSTOPROPRIO = " & Math.Round(objCostoEff.CPMateriale + objCostoEff.CPLavEsterna + objCostoEff.CPManodopera + objCostoEff.CPMacchina, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOACQUISTI = " & Math.Round(objCostoEff.CDMateriale, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOCONTOLAVORO = " & Math.Round(objCostoEff.CDLavEsterna, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOPRODUZIONE = " & Math.Round(objCostoEff.CDManodopera + objCostoEff.CDMacchina, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTODERIVATO = " & Math.Round(objCostoEff.CDMateriale + objCostoEff.CDLavEsterna + objCostoEff.CDManodopera + objCostoEff.CDMacchina, 6).ToString.Replace(",", ".") & ","
            ' The DaConf totals cover only material and subcontracting, because there are no
            ' labour or machine to-be-confirmed fields.
            strSQL = strSQL & " COSTOACQUISTIDACONF = " & Math.Round(objCostoEff.Commesse_CPMaterialeDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORODACONF = " & Math.Round(objCostoEff.Commesse_CPLavEsternaDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTOPROPRIODACONF = " & Math.Round(objCostoEff.Commesse_CPMaterialeDaConf + objCostoEff.Commesse_CPLavEsternaDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOACQUISTIDACONF = " & Math.Round(objCostoEff.Commesse_CDMaterialeDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOCONTOLAVORODACONF = " & Math.Round(objCostoEff.Commesse_CDLavEsternaDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTODERIVATODACONF = " & Math.Round(objCostoEff.Commesse_CDMaterialeDaConf + objCostoEff.Commesse_CDLavEsternaDaConf, 6).ToString.Replace(",", ".")
            ' The integer key is concatenated directly into the statement, while the cost values
            ' are all literals.
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveComponente

            Dim cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one row must change; zero or several affected rows raise an exception, which
            ' the Catch logs and turns into False.
            If cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_CalCosti_CostiComm_AggCostoComponente_" & ChiaveComponente)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the component update, but writes only own and to-be-confirmed own costs to
    ''' the table from tabellaRighe. Derived costs are not set at row level.
    ''' </summary>
    Private Function CalCosti_CostiComm_AggCostoRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                    ChiaveRiga As Integer, _
                                                    objCostoEff As FunzioniProdotti.CostoStandard, CostiPuntuali As Boolean) As Boolean
        Try
            Dim strSQL As String = ""

            strSQL = "UPDATE " & tabellaRighe(CostiPuntuali) & " SET "
            strSQL = strSQL & " COSTOACQUISTI = " & Math.Round(objCostoEff.CPMateriale, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORO = " & Math.Round(objCostoEff.CPLavEsterna, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOPRODUZIONE = " & Math.Round(objCostoEff.CPManodopera + objCostoEff.CPMacchina, 6).ToString.Replace(",", ".") & ","
            ' TOTALECOSTOPROPRIO again equals material plus subcontracting plus labour plus
            ' machine, each rounded only after summing.
            strSQL = strSQL & " TOTALECOSTOPROPRIO = " & Math.Round(objCostoEff.CPMateriale + objCostoEff.CPLavEsterna + objCostoEff.CPManodopera + objCostoEff.CPMacchina, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOACQUISTIDACONF = " & Math.Round(objCostoEff.Commesse_CPMaterialeDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORODACONF = " & Math.Round(objCostoEff.Commesse_CPLavEsternaDaConf, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTOPROPRIODACONF = " & Math.Round(objCostoEff.Commesse_CPMaterialeDaConf + objCostoEff.Commesse_CPLavEsternaDaConf, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveRiga

            Dim cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' A single-row update is required; any other count is logged and reported as False.
            If cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_CalCosti_CostiComm_AggCostoRiga_" & ChiaveRiga)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a commessa's header totals from its stored rows and additional values and writes
    ''' them to the table from tabellaCommessa. Because the totals come from what
    ''' RecuperaRigheCommessa reads back, row costs have to be written before this runs for the
    ''' header to reflect them.
    ''' </summary>
    Private Function CalCosti_CostiComm_AggCostoCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, CalcolaCostiPuntuali As Boolean) As Boolean
        Try
            Dim lista As ArrayList
            ' A commessa without rows is an error, so a header is never zeroed from an empty row
            ' list.
            lista = RecuperaRigheCommessa(DBdata, DBdataTran, Codice, CalcolaCostiPuntuali)
            If lista Is Nothing OrElse lista.Count = 0 Then
                Throw New Exception("er_RecuperaRigheCommessa_" & Codice)
            End If
            Dim listaV As List(Of ValAggCommessa)
            ' Nothing means the read failed; an empty list is valid and simply gives zero
            ' additional costs.
            listaV = RecuperaListaValoriAggiuntiviCommessa(DBdata, DBdataTran, Codice)
            If listaV Is Nothing Then
                Throw New Exception("er_RecuperaRigheCommessa_" & Codice)
            End If
            Dim CostoAcquisti As Decimal = 0
            Dim CostoContoLavoro As Decimal = 0
            Dim CostoProduzione As Decimal = 0
            Dim CostoMateriale As Decimal = 0
            Dim TotaleCostoProprio As Decimal = 0
            Dim CostoDerivatoAcquisti As Decimal = 0
            Dim CostoDerivatoContoLavoro As Decimal = 0
            Dim CostoDerivatoProduzione As Decimal = 0
            Dim CostoDerivatoMateriale As Decimal = 0
            Dim TotaleCostoDerivato As Decimal = 0

            Dim CostoAcquistiDeclass As Decimal = 0
            Dim CostoContoLavoroDeclass As Decimal = 0
            Dim TotaleCostoProprioDeclass As Decimal = 0
            Dim CostoDerivatoAcquistiDeclass As Decimal = 0
            Dim CostoDerivatoContoLavoroDeclass As Decimal = 0
            Dim TotaleCostoDerivatoDeclass As Decimal = 0

            Dim TotaleCostiAggiuntivi As Decimal
            ' Sum is only called on a non-empty list; an empty list sets the total to 0.
            If listaV.Count <> 0 Then
                TotaleCostiAggiuntivi = listaV.Sum(Function(v) v.Valore)
            Else
                TotaleCostiAggiuntivi = 0
            End If

            ' Every cost field is summed across the rows: two rows with TotaleCostoProprio 16.5
            ' and 3.5 give a header value of 20.
            For Each objRiga As RigaCommessa In lista

                CostoAcquisti += objRiga.CostoAcquisti
                CostoContoLavoro += objRiga.CostoContoLavoro
                CostoProduzione += objRiga.CostoProduzione
                CostoMateriale += objRiga.CostoMateriale
                TotaleCostoProprio += objRiga.TotaleCostoProprio
                CostoDerivatoAcquisti += objRiga.CostoDerivatoAcquisti
                CostoDerivatoContoLavoro += objRiga.CostoDerivatoContoLavoro
                CostoDerivatoProduzione += objRiga.CostoDerivatoProduzione
                CostoDerivatoMateriale += objRiga.CostoDerivatoMateriale
                TotaleCostoDerivato += objRiga.TotaleCostoDerivato

                ' The Declass accumulators collect the rows' DaConfermare amounts and are written
                ' to the DACONF columns below.
                CostoAcquistiDeclass += objRiga.CostoAcquistiDaConfermare
                CostoContoLavoroDeclass += objRiga.CostoContoLavoroDaConfermare
                TotaleCostoProprioDeclass += objRiga.TotaleCostoProprioDaConfermare
                CostoDerivatoAcquistiDeclass += objRiga.CostoDerivatoAcquistiDaConfermare
                CostoDerivatoContoLavoroDeclass += objRiga.CostoDerivatoContoLavoroDaConfermare
                TotaleCostoDerivatoDeclass += objRiga.TotaleCostoDerivatoDaConfermare
            Next

            Dim strSQL As String

            ' Unlike the row and component updates, the header also sets COSTOMATERIALE and
            ' COSTODERIVATOMATERIALE, using values summed from the rows.
            strSQL = "UPDATE " & tabellaCommessa(CalcolaCostiPuntuali) & " SET "
            strSQL = strSQL & " COSTOACQUISTI = " & Math.Round(CostoAcquisti, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORO = " & Math.Round(CostoContoLavoro, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOPRODUZIONE = " & Math.Round(CostoProduzione, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOMATERIALE = " & Math.Round(CostoMateriale, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTOPROPRIO = " & Math.Round(TotaleCostoProprio, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOACQUISTI = " & Math.Round(CostoDerivatoAcquisti, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOCONTOLAVORO = " & Math.Round(CostoDerivatoContoLavoro, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOPRODUZIONE = " & Math.Round(CostoDerivatoProduzione, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOMATERIALE = " & Math.Round(CostoDerivatoMateriale, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTODERIVATO = " & Math.Round(TotaleCostoDerivato, 6).ToString.Replace(",", ".") & ","

            ' Additional values are stored in their own column and are not added into the own or
            ' derived totals.
            strSQL = strSQL & " TOTALECOSTIAGGIUNTIVI = " & Math.Round(TotaleCostiAggiuntivi, 6).ToString.Replace(",", ".") & ","


            strSQL = strSQL & " COSTOACQUISTIDACONF = " & Math.Round(CostoAcquistiDeclass, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTOCONTOLAVORODACONF = " & Math.Round(CostoContoLavoroDeclass, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTOPROPRIODACONF = " & Math.Round(TotaleCostoProprioDeclass, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOACQUISTIDACONF = " & Math.Round(CostoDerivatoAcquistiDeclass, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " COSTODERIVATOCONTOLAVORODACONF = " & Math.Round(CostoDerivatoContoLavoroDeclass, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALECOSTODERIVATODACONF = " & Math.Round(TotaleCostoDerivatoDeclass, 6).ToString.Replace(",", ".")

            ' The commessa code is bound as a parameter, and the totals are inlined as dot-decimal
            ' literals.
            strSQL = strSQL & " WHERE CODICE=?"

            Dim cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            ' The update must hit exactly one header row; any other count is logged and returns
            ' False.
            If cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_CalCosti_CostiComm_AggCostoRiga_" & Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Records a stock movement for one commessa, station and product in dt_commes_giac, which
    ''' keeps one row per year with twelve monthly quantity and value columns. Missing year rows are
    ''' created first, and the movement is then added or subtracted from month Mese of Anno through
    ''' month 12 of the current year. This keeps every later month consistent as a running balance.
    ''' Every command uses the caller's transaction; nothing is committed or rolled back here.
    ''' </summary>
    Public Function InserisciGiacenzeCommesse(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                               AzioneCosti As AzioneSuiCosti,
                                               Commessa As String, Stazione As String,
                                               Prodotto As String, Mese As Integer,
                                               Anno As Integer,
                                               Quantita As Decimal, Valore As Decimal) As Boolean

        Try
            Dim AnnoCorrente As Integer
            ' The system clock's year caps both the rows created and the months updated.
            AnnoCorrente = System.DateTime.Now.Year

            Dim sqlStr As String = "SELECT COUNT(*) FROM dt_commes_giac WHERE ANNO=" & Anno & " AND COMMESSA=? AND STAZIONE=? AND CODICEPRODOTTO =?"
            Dim objcmd As New OdbcCommand(sqlStr, DBdata, DBdataTran)
            objcmd.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
            objcmd.Parameters.AddWithValue("@STAZIONE", If(Stazione, ""))
            objcmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(Prodotto, ""))
            ' When a row already exists for Anno, creation is skipped and only the update loop
            ' below runs.
            If Not objcmd.ExecuteScalar() > 0 Then

                ' la riga dell'anno non esiste, la inserisco prelevando il costo iniziale dall'ultimo disponibile

                ' inizializzazione valori Giacenze Commesse
                sqlStr = "SELECT VOCEDICOSTO FROM an_prod WHERE CODICE=?"
                ' The product's VOCEDICOSTO is read from an_prod in the transaction; a missing
                ' product yields an empty string.
                objcmd = New OdbcCommand(sqlStr, DBdata, DBdataTran)
                objcmd.Parameters.AddWithValue("@CODICE", If(Prodotto, ""))
                Dim vDiC As String = CStr(objcmd.ExecuteScalar() & "")


                ' Opening values default to zero and the first year to create defaults to Anno,
                ' which is what happens when no earlier row exists.
                Dim ValoreIniziale As Decimal = 0
                Dim QuantitaIniziale As Decimal = 0
                Dim tempAnno As Integer = Anno
                ' Rows are sorted newest year first, so the first row read holds the latest
                ' month-12 closing balance for this key and cost category.
                sqlStr = "SELECT ANNO,VALORE12,QUANTITA12 FROM dt_commes_giac WHERE  COMMESSA=? AND STAZIONE=? AND CODICEPRODOTTO =? AND VOCEDICOSTO=? ORDER BY ANNO DESC"
                objcmd = New OdbcCommand(sqlStr, DBdata, DBdataTran)
                objcmd.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
                objcmd.Parameters.AddWithValue("@STAZIONE", If(Stazione, ""))
                objcmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(Prodotto, ""))
                objcmd.Parameters.AddWithValue("@VOCEDICOSTO", vDiC)

                Dim objDRVal As OdbcDataReader = objcmd.ExecuteReader
                ' Only the first row is used: its VALORE12 and QUANTITA12 become the opening
                ' balance, and creation starts the year after it.
                While objDRVal.Read
                    ValoreIniziale = CDec(objDRVal("VALORE12"))
                    QuantitaIniziale = CDec(objDRVal("QUANTITA12"))
                    tempAnno = CInt(objDRVal("ANNO")) + 1
                    Exit While
                End While
                ' The reader is closed before the next command runs on the same connection and
                ' transaction.
                objDRVal.Close()

                ' Creates one row per year from tempAnno to the current year. For example, if the
                ' latest row is two years before the current year with VALORE12 500 and QUANTITA12
                ' 20, two rows are inserted and every month of each is set to 500 and 20.
                For cAnno As Integer = tempAnno To AnnoCorrente
                    sqlStr = "INSERT INTO dt_commes_giac (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,ANNO,VOCEDICOSTO,COMMESSA,STAZIONE,CODICEPRODOTTO,"
                    sqlStr = sqlStr & "QUANTITA01,QUANTITA02,QUANTITA03,QUANTITA04,QUANTITA05,QUANTITA06,QUANTITA07,QUANTITA08,QUANTITA09,QUANTITA10,QUANTITA11,QUANTITA12,VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12) VALUES "
                    ' INUSE is 0 and the lock, user, program and STATO fields are empty. The year
                    ' is inlined, and the five "?" markers are DITTA, VOCEDICOSTO, COMMESSA,
                    ' STAZIONE and CODICEPRODOTTO in that order.
                    sqlStr = sqlStr & "(0,'','','','',?,''," & cAnno & ",?,?,?,?,"
                    ' All twelve quantity columns get the same opening quantity, because no
                    ' movements exist yet for a new year.
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & QuantitaIniziale.ToString.Replace(",", ".") & "," & QuantitaIniziale.ToString.Replace(",", ".") & ","
                    ' Likewise all twelve value columns get the opening value, using dot decimals
                    ' as in the other literals.
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ","
                    sqlStr = sqlStr & ValoreIniziale.ToString.Replace(",", ".") & "," & ValoreIniziale.ToString.Replace(",", ".") & ")"

                    objcmd = New OdbcCommand(sqlStr, DBdata, DBdataTran)
                    ' Parameters are added in the same positional order as the markers; reordering
                    ' these lines would put values into the wrong columns.
                    objcmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    objcmd.Parameters.AddWithValue("@VOCEDICOSTO", vDiC)
                    objcmd.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
                    objcmd.Parameters.AddWithValue("@STAZIONE", If(Stazione, ""))
                    objcmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(Prodotto, ""))
                    ' An insert that affects no row throws, ending the method with a logged False.
                    If objcmd.ExecuteNonQuery() <= 0 Then
                        Throw New Exception("impossibile inserire riga")
                    End If
                Next

            End If


            'ricerco con parmetri la riga di giacenza, ed aggiorno il valore

            ' aggiornamento giacenze commesse
            For tempAnno As Integer = Anno To AnnoCorrente
                ' Only the starting year begins at Mese; with Mese 10, months 10, 11 and 12 are
                ' updated.
                If tempAnno = Anno Then
                    For tempMese As Integer = Mese To 12
                        ' PadLeft builds the two-digit column suffix, so month 3 targets VALORE03.
                        sqlStr = "UPDATE dt_commes_giac SET VALORE" & tempMese.ToString.PadLeft(2, "0") & " = VALORE" & tempMese.ToString.PadLeft(2, "0") & " "

                        ' The operator comes from AzioneCosti: Aggiunta adds the movement and
                        ' Sottrazione subtracts it.
                        Select Case AzioneCosti
                            Case AzioneSuiCosti.Aggiunta
                                sqlStr = sqlStr & " + "
                            Case AzioneSuiCosti.Sottrazione
                                sqlStr = sqlStr & " - "
                        End Select

                        ' The movement value is inlined as a dot-decimal literal after the
                        ' operator.
                        sqlStr = sqlStr & Valore.ToString.Replace(",", ".")

                        sqlStr = sqlStr & ",QUANTITA" & tempMese.ToString.PadLeft(2, "0") & " = QUANTITA" & tempMese.ToString.PadLeft(2, "0") & " "

                        Select Case AzioneCosti
                            Case AzioneSuiCosti.Aggiunta
                                sqlStr = sqlStr & " + "
                            Case AzioneSuiCosti.Sottrazione
                                sqlStr = sqlStr & " - "
                        End Select
                        sqlStr = sqlStr & Quantita.ToString.Replace(",", ".")

                        ' Rows are matched by year, commessa, station and product, with the three
                        ' codes bound in that positional order.
                        sqlStr = sqlStr & " WHERE ANNO='" & tempAnno & "' AND COMMESSA=? AND STAZIONE=? AND CODICEPRODOTTO=?"

                        objcmd = New OdbcCommand(sqlStr, DBdata, DBdataTran)
                        objcmd.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
                        objcmd.Parameters.AddWithValue("@STAZIONE", If(Stazione, ""))
                        objcmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(Prodotto, ""))
                        ' Zero matched rows throws, so a year without a balance row makes the
                        ' whole call report False.
                        If objcmd.ExecuteNonQuery <= 0 Then
                            Throw New Exception("impossibile inserire valori")
                        End If
                    Next
                Else
                    ' Later years get all twelve months because the movement carries into their
                    ' balances. If Anno is one year before the current year and Mese is 10, that
                    ' gives 3 plus 12, or 15 updates.
                    For tempMese As Integer = 1 To 12
                        sqlStr = "UPDATE dt_commes_giac SET VALORE" & tempMese.ToString.PadLeft(2, "0") & " = VALORE" & tempMese.ToString.PadLeft(2, "0") & " "

                        Select Case AzioneCosti
                            Case AzioneSuiCosti.Aggiunta
                                sqlStr = sqlStr & " + "
                            Case AzioneSuiCosti.Sottrazione
                                sqlStr = sqlStr & " - "
                        End Select

                        ' Same value literal as in the starting year, applied to every month of
                        ' this year.
                        sqlStr = sqlStr & Valore.ToString.Replace(",", ".")

                        sqlStr = sqlStr & ",QUANTITA" & tempMese.ToString.PadLeft(2, "0") & " = QUANTITA" & tempMese.ToString.PadLeft(2, "0") & " "

                        Select Case AzioneCosti
                            Case AzioneSuiCosti.Aggiunta
                                sqlStr = sqlStr & " + "
                            Case AzioneSuiCosti.Sottrazione
                                sqlStr = sqlStr & " - "
                        End Select
                        sqlStr = sqlStr & Quantita.ToString.Replace(",", ".")

                        ' Same key filter as above, for the later year being updated.
                        sqlStr = sqlStr & " WHERE ANNO='" & tempAnno & "' AND COMMESSA=? AND STAZIONE=? AND CODICEPRODOTTO=?"

                        objcmd = New OdbcCommand(sqlStr, DBdata, DBdataTran)
                        objcmd.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
                        objcmd.Parameters.AddWithValue("@STAZIONE", If(Stazione, ""))
                        objcmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(Prodotto, ""))
                        ' As above, a missing row for a later year stops processing and returns
                        ' False.
                        If objcmd.ExecuteNonQuery <= 0 Then
                            Throw New Exception("impossibile inserire valori")
                        End If
                    Next
                End If
            Next
            ' fine aggiornamento giacenze commesse

            Return True
        Catch ex As Exception
            ' Any earlier statements in the caller's transaction are left as they are; the caller
            ' decides on rollback from the False result.
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

End Class
