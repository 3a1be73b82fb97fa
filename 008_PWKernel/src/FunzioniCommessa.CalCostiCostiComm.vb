' Rebuilds the stored costs of one job (commessa), or, in temporary mode, only clears its
' temporary cost rows. In full mode each detail component is priced from the warehouse movements
' tied to it, using the per-movement values in the temporary cost table. Any quantity left
' uncovered is priced at the latest standard cost, and the component then adds its children's
' costs and the labour and machine cost from work recordings. Components run highest LIVELLO
' first, so children come before parents and each parent reads child costs already written in the
' same transaction. After that the job rows are priced, then the job header. With
' CalcolaCostiPuntuali set, detail, row and header data are first copied into the point-cost
' tables, and all later work targets the tables chosen by that flag.
Imports System.Data.Odbc
Imports System.IO
Imports Ionic.Zip
Imports TelnoVan
Imports ClsPWFileManager

Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Returns True on success and False after logging; no exception reaches the caller. Writes and
    ''' transaction-bound reads go through DBdata with DBdataTran, while lookups of headers,
    ''' movements, temporary costs and standard costs use dbDataRead. CommessaSel must name an
    ''' existing job header; otherwise the run stops before anything is deleted. The caller must
    ''' treat False as a reason to discard the transaction.
    ''' </summary>
    Public Function CalCosti_CostiComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                       ByRef dbDataRead As OdbcConnection, ByVal CalcoloTemp As Boolean, ByVal CommessaSel As String,
                                       ByVal FiltroDataInzio As Integer, ByVal FiltroDataFine As Integer, ByVal CalcolaCostiPuntuali As Boolean) As Boolean
        ' The whole calculation sits in one Try and no Rollback is issued here. Statements that
        ' ran before a failure stay pending in DBdataTran, and the caller decides whether to
        ' commit or roll them back.
        Try
            ' Helper objects share the current Login. Products supplies standard costs, warehouse
            ' supplies movements, and production orders supplies the labour and machine totals.
            ' Each one is created once per call and reused for every component and row.
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniOrdini As New FunzioniOrdiniProduzione(Login)

            Dim objImpianto As New FunzioniAnagrafiche.ImpiantoProduzione()
            Dim dicImpianti As New Dictionary(Of String, FunzioniAnagrafiche.ImpiantoProduzione)

            Dim strSQL As String = ""
            Dim odbcCommand As OdbcCommand = Nothing
            Dim dtbSource As DataTable = Nothing

            Dim PWParametri As Dictionary(Of String, String)
            ' Production-order parameters are read once and passed unchanged to every labour and
            ' machine cost call below, both per component and per job row.
            PWParametri = Utility.GetParameters("GestioneOrdiniProduzione", "", True)

            ' The header is read through the read connection. Its Codice is later used to load the
            ' job rows, and its DataChiusura sets the default costing date.
            Dim objTestataCommessa = RecuperaTestataCommessa(dbDataRead, CommessaSel, False)
            ' An empty code means no header was found. Throwing here, before the first DELETE,
            ' means an unknown job leaves every table untouched.
            If (objTestataCommessa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTestataCommessa_" & CommessaSel)
            ' Temporary mode ends after this single delete, because all the recalculation below
            ' runs only when CalcoloTemp is False. The function still returns True.
            If CalcoloTemp = True Then
                ' CANCELLA TUTTO
                strSQL = "DELETE FROM tm_comm_costi WHERE COMMESSA=?"
                odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                ' Only a negative affected-row count counts as failure. Deleting zero rows, as for
                ' a job never costed before, passes.
                If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_delete_tm_comm_costi_" & CommessaSel)
            Else
                ' Point-cost mode works on copies. Each snapshot table is cleared for the job and
                ' then refilled from the live table, so a rerun replaces the earlier copy instead
                ' of duplicating it.
                If CalcolaCostiPuntuali = True Then
                    ' Clears the job's previous detail snapshot, so the INSERT below cannot meet
                    ' rows left from an earlier point-cost run.
                    strSQL = "DELETE FROM dt_commes_detail_costpunt WHERE CODICECOMMESSA=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_DELETE FROM dt_commes_detail_costpunt " & CommessaSel)

                    ' INSERT ... SELECT copies the live detail rows column for column. Both lists
                    ' are matched by position, so a column added to one list must go in the same
                    ' place in the other.
                    strSQL = "INSERT INTO dt_commes_detail_costpunt(" &
                            "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICECOMMESSA, CHIAVERIGACOMMESSA, CHIAVEPADRE, CODICEPRODOTTO, QUANTITA, " &
                            "DESCRIZIONEPRODOTTO, UM, MATERIALE, MARCA, DIMENSIONI, CODICECOMMERCIALE, CARATTERISTICHE, PRESENZAFIGLI, OBSOLETO, NECESSITAELIMINAZIONE, STAMPATO, " &
                            "FIGLISTAMPATI, LIVELLO, CODICECOMPLETO, QUANTITAINCOMMESSA, QUANTITAINORDINEACQUISTO, QUANTITAINORDINECONTOLAVORO, QUANTITAINALLESTIMENTO, QUANTITAINLAVORAZIONE, " &
                            "QUANTITAIMPEGNATAPERCONTOLAVORO, QUANTITAIMPEGNATAPERPRODUZIONE, QUANTITAINORDINEACQUISTOINTRANSITO, QUANTITAINORDINECONTOLAVOROINTRANSITO, QUANTITAUTILIZZATA, " &
                            "DATACONSEGNA, CHIAVEORDINE, TIPOORDINE, NUMEROORDINE, DATAORDINE, CODICEFORNITORE, DESCRIZIONEFORNITORE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, " &
                            "TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, ORIGINE, STAZIONE, QTAEREDITATA, " &
                            "QTAEREDITATAACQ, RECUPERO, IMPEGNASOTTO, QTAPRENOTATA, QTAPRENOTATAEREDITATA, COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, " &
                            "COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF, MATRICOLA)"
                    strSQL = strSQL & " SELECT " &
                            "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICECOMMESSA, CHIAVERIGACOMMESSA, CHIAVEPADRE, CODICEPRODOTTO, QUANTITA, " &
                            "DESCRIZIONEPRODOTTO, UM, MATERIALE, MARCA, DIMENSIONI, CODICECOMMERCIALE, CARATTERISTICHE, PRESENZAFIGLI, OBSOLETO, NECESSITAELIMINAZIONE, STAMPATO, " &
                            "FIGLISTAMPATI, LIVELLO, CODICECOMPLETO, QUANTITAINCOMMESSA, QUANTITAINORDINEACQUISTO, QUANTITAINORDINECONTOLAVORO, QUANTITAINALLESTIMENTO, QUANTITAINLAVORAZIONE, " &
                            "QUANTITAIMPEGNATAPERCONTOLAVORO, QUANTITAIMPEGNATAPERPRODUZIONE, QUANTITAINORDINEACQUISTOINTRANSITO, QUANTITAINORDINECONTOLAVOROINTRANSITO, QUANTITAUTILIZZATA, " &
                            "DATACONSEGNA, CHIAVEORDINE, TIPOORDINE, NUMEROORDINE, DATAORDINE, CODICEFORNITORE, DESCRIZIONEFORNITORE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, " &
                            "TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, ORIGINE, STAZIONE, QTAEREDITATA, " &
                            "QTAEREDITATAACQ, RECUPERO, IMPEGNASOTTO, QTAPRENOTATA, QTAPRENOTATAEREDITATA, COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, " &
                            "COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF, MATRICOLA"
                    ' Detail tables are keyed by CODICECOMMESSA. The header tables further down
                    ' use CODICE for the same job code.
                    strSQL = strSQL & " FROM dt_commes_detail WHERE CODICECOMMESSA=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    ' A job with no detail rows inserts zero rows and still passes, since only a
                    ' negative count fails.
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_INSERT INTO dt_commes_detail_costpunt " & CommessaSel)

                    ' Same clear-then-copy pattern for the job rows, which feed the row-level pass
                    ' further down.
                    strSQL = "DELETE FROM dt_commes_rows_costpunt WHERE CODICECOMMESSA=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_DELETE FROM dt_commes_rows_costpunt " & CommessaSel)

                    ' This row column list has no CHIAVERIGACOMMESSA, CHIAVEPADRE, ORIGINE or
                    ' MATRICOLA columns. It must stay aligned by position with the SELECT list
                    ' that follows.
                    strSQL = "INSERT INTO dt_commes_rows_costpunt(" &
                            "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, " &
                            "DESCRIZIONEPRODOTTO, UM, MATERIALE, MARCA, DIMENSIONI, CODICECOMMERCIALE, PRESENZAFIGLI, OBSOLETO, NECESSITAELIMINAZIONE, STAMPATO, " &
                            "FIGLISTAMPATI, LIVELLO, CODICECOMPLETO, QUANTITAINCOMMESSA, QUANTITAINORDINEACQUISTO, QUANTITAINORDINECONTOLAVORO, QUANTITAINALLESTIMENTO, QUANTITAINLAVORAZIONE, " &
                            "QUANTITAIMPEGNATAPERCONTOLAVORO, QUANTITAIMPEGNATAPERPRODUZIONE, QUANTITAINORDINEACQUISTOINTRANSITO, QUANTITAINORDINECONTOLAVOROINTRANSITO, QUANTITAUTILIZZATA, " &
                            "DATACONSEGNA, CHIAVEORDINE, TIPOORDINE, NUMEROORDINE, DATAORDINE, CODICEFORNITORE, DESCRIZIONEFORNITORE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, " &
                            "TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, " &
                            "COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF)"
                    strSQL = strSQL & " SELECT " &
                            "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, " &
                            "DESCRIZIONEPRODOTTO, UM, MATERIALE, MARCA, DIMENSIONI, CODICECOMMERCIALE, PRESENZAFIGLI, OBSOLETO, NECESSITAELIMINAZIONE, STAMPATO, " &
                            "FIGLISTAMPATI, LIVELLO, CODICECOMPLETO, QUANTITAINCOMMESSA, QUANTITAINORDINEACQUISTO, QUANTITAINORDINECONTOLAVORO, QUANTITAINALLESTIMENTO, QUANTITAINLAVORAZIONE, " &
                            "QUANTITAIMPEGNATAPERCONTOLAVORO, QUANTITAIMPEGNATAPERPRODUZIONE, QUANTITAINORDINEACQUISTOINTRANSITO, QUANTITAINORDINECONTOLAVOROINTRANSITO, QUANTITAUTILIZZATA, " &
                            "DATACONSEGNA, CHIAVEORDINE, TIPOORDINE, NUMEROORDINE, DATAORDINE, CODICEFORNITORE, DESCRIZIONEFORNITORE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, " &
                            "TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, " &
                            "COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF"
                    ' The copy keeps CHIAVE values, so the row keys returned later by
                    ' RecuperaRigheCommessa still identify rows in the snapshot.
                    strSQL = strSQL & " FROM dt_commes_rows WHERE CODICECOMMESSA=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_INSERT INTO dt_commes_rows_costpunt " & CommessaSel)

                    ' The header snapshot is keyed by CODICE. The parameter is still named
                    ' CodiceCommessa, but ODBC binds ? markers by position, so the name has no
                    ' effect.
                    strSQL = "DELETE FROM dt_commes_costpunt WHERE CODICE=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_DELETE FROM dt_commes_costpunt " & CommessaSel)

                    ' The header copy also carries TOTALECOSTIAGGIUNTIVI and the planning dates.
                    ' The header-level update at the end of the calculation therefore starts from
                    ' the live header values.
                    strSQL = "INSERT INTO dt_commes_costpunt(INUSE, USERINUSE, PRGINUSE, DITTA, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, CODICE, REVISIONE, DESCRIZIONE, " &
                     "TIPOELEMENTO, CODICEELEMENTO, TIPOCOMMESSA, TipoProdotto, RIFORDINECLIENTE, GUADAGNOPREVISTO, DATACONSEGNA, AVANZAMENTO, DATAAPERTURA, DATACHIUSURA, ALLINEAMENTODISTINTA, AbilitaMontaggio, " &
                     "AbilitaProgettazione, COMPONENTIDAELIMINARE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, " &
                     "COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, AbilitaStoccaggio, INIZIOMONTAGGIOPREV, FINEMONTAGGIOPREV, INIZIOPROGETTAZIONEPREV, FINEPROGETTAZIONEPREV, " &
                     "RICAVOEFFETTIVO, COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF, MATRICOLA, " &
                     "TOTALECOSTIAGGIUNTIVI)"
                    strSQL = strSQL & " SELECT INUSE, USERINUSE, PRGINUSE, DITTA, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, CODICE, REVISIONE, DESCRIZIONE, " &
                     "TIPOELEMENTO, CODICEELEMENTO, TIPOCOMMESSA, TipoProdotto, RIFORDINECLIENTE, GUADAGNOPREVISTO, DATACONSEGNA, AVANZAMENTO, DATAAPERTURA, DATACHIUSURA, ALLINEAMENTODISTINTA, AbilitaMontaggio, " &
                     "AbilitaProgettazione, COMPONENTIDAELIMINARE, COSTOACQUISTI, COSTOCONTOLAVORO, COSTOPRODUZIONE, COSTOMATERIALE, TOTALECOSTOPROPRIO, COSTODERIVATOACQUISTI, COSTODERIVATOCONTOLAVORO, " &
                     "COSTODERIVATOPRODUZIONE, COSTODERIVATOMATERIALE, TOTALECOSTODERIVATO, AbilitaStoccaggio, INIZIOMONTAGGIOPREV, FINEMONTAGGIOPREV, INIZIOPROGETTAZIONEPREV, FINEPROGETTAZIONEPREV, " &
                     "RICAVOEFFETTIVO, COSTOACQUISTIDACONF, COSTOCONTOLAVORODACONF, TOTALECOSTOPROPRIODACONF, COSTODERIVATOACQUISTIDACONF, COSTODERIVATOCONTOLAVORODACONF, TOTALECOSTODERIVATODACONF, MATRICOLA, " &
                     "TOTALECOSTIAGGIUNTIVI"
                    strSQL = strSQL & " FROM dt_commes WHERE CODICE=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    ' With all three snapshots in place, every table chosen by
                    ' CalcolaCostiPuntuali from here on has current data for the job.
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_INSERT INTO dt_commes_costpunt " & CommessaSel)
                Else
                    ' Outside point-cost mode the job's dt_commes_costi rows are cleared instead,
                    ' and the snapshot tables are not touched.
                    strSQL = "DELETE FROM dt_commes_costi WHERE COMMESSA=?"
                    odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                    If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_delete_dt_commes_costi_" & CommessaSel)
                End If

                ' All own, derived and to-confirm cost columns of the chosen detail table are
                ' zeroed for the job. Parents read their children's stored costs, so the reset
                ' keeps a child that the main loop skips, such as one with a non-empty STATO, from
                ' passing on costs from an earlier run.
                strSQL = "UPDATE " & tabellaDettagli(CalcolaCostiPuntuali) & " SET "
                strSQL = strSQL & " COSTOACQUISTI=0,COSTOCONTOLAVORO=0,COSTOPRODUZIONE=0,COSTOMATERIALE=0,TOTALECOSTOPROPRIO=0,"
                strSQL = strSQL & " COSTODERIVATOACQUISTI=0,COSTODERIVATOCONTOLAVORO=0,COSTODERIVATOPRODUZIONE=0,COSTODERIVATOMATERIALE=0,TOTALECOSTODERIVATO=0,"
                strSQL = strSQL & " COSTOACQUISTIDACONF=0,COSTOCONTOLAVORODACONF=0,TOTALECOSTOPROPRIODACONF=0,"
                strSQL = strSQL & " COSTODERIVATOACQUISTIDACONF=0,COSTODERIVATOCONTOLAVORODACONF=0,TOTALECOSTODERIVATODACONF=0"
                ' The reset covers every detail row of the job, including rows the main loop will
                ' not visit.
                strSQL = strSQL & " WHERE CODICECOMMESSA=?"
                odbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                ' The error text includes the resolved table name, which shows whether the live
                ' table or the snapshot table failed.
                If odbcCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_update " & tabellaDettagli(CalcolaCostiPuntuali) & " " & CommessaSel)
            End If

            ' Full recalculation. This branch runs only when CalcoloTemp is False, after the reset
            ' above.
            If CalcoloTemp = False Then
                ' Every standard-cost lookup and every row-level movement query below uses this
                ' fixed warehouse code.
                Dim CodiceMagazzinoManuale As String = "01"

                'O prendo la data di chiusura della commessa o la data di oggi
                Dim DataCalcoloCosti = CInt(Date.Now.ToString("yyyyMMdd"))
                ' Costs are dated at the closing date for a closed job, otherwise today, both as
                ' yyyyMMdd integers. A component's latest movement date can replace it for that
                ' component's lookup below.
                If objTestataCommessa.DataChiusura > 0 Then
                    ' A positive closing date on the header replaces today's date. A zero closing
                    ' date keeps today's date.
                    DataCalcoloCosti = objTestataCommessa.DataChiusura
                End If

                ' Accumulator for the component or job row currently being costed. It is reset
                ' with Nothing before each one, so no amounts carry over from the previous item.
                Dim CostoStandardFase As FunzioniProdotti.CostoStandard = Nothing

                Dim ListaMovimentiComponenti As ArrayList = Nothing
                ' Holds the origin movement of an unload. That origin movement, not the unload
                ' itself, supplies the value used for pricing.
                Dim ObjMovimentoComponenteOrigine As FunzioniMagazzino.MovimentoMagazzino = Nothing
                ' Latest date among the movements examined for the current component. It stays 0
                ' when no movement was examined, and it can replace DataCalcoloCosti for the
                ' standard-cost lookup.
                Dim DataIntervento As Integer = 0 'mi serve per prendere il costo standard

                'Apro il cursore dei figli da partire dai figli
                strSQL = "SELECT * FROM " & tabellaDettagli(CalcolaCostiPuntuali) & " WHERE CODICECOMMESSA=? AND STATO='' ORDER BY LIVELLO DESC"
                ' Only detail rows with an empty STATO are costed, highest LIVELLO first. The
                ' query runs inside the transaction, so it sees the zeroed costs written just
                ' above.
                odbcCommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                odbcCommand.Parameters.AddWithValue("CodiceCommessa", CommessaSel)
                ' The adapter fills the table once. The outer rows are a fixed snapshot, and their
                ' own cost columns are not read again during the loop.
                Dim ObjAdapter = New Odbc.OdbcDataAdapter(odbcCommand)
                Dim ObjDatatable = New DataTable

                ' Quantity the component must be priced for, taken from three quantity columns of
                ' the detail row.
                Dim QtaEquivalente As Decimal 'quantita ancora da coprire in commessa
                'Faccio un ciclo per recuperare le quantita per prodotto, poi devo fare un ciclo con i
                'soli movimenti e quindi spezzo le richieste anche quando il prodotto è duplicato
                ObjAdapter.Fill(ObjDatatable)
                ' Each pass prices one component: it covers the quantity with movements, prices
                ' any gap at standard cost, then adds the children's costs and the labour and
                ' machine cost, and finally writes the result.
                For Each objDataRowSource As DataRow In ObjDatatable.Rows
                    ' Example: 5 in commessa, 2 used and 1 in allestimento give 8 units to price.
                    ' The sum is late-bound on the column values before CDec converts it.
                    QtaEquivalente = CDec(objDataRowSource("QUANTITAINCOMMESSA") + objDataRowSource("QUANTITAUTILIZZATA") + objDataRowSource("QUANTITAINALLESTIMENTO"))
                    ' Clears the accumulator so every component starts from zero amounts.
                    CostoStandardFase = Nothing
                    ' QtaMancante goes down as movements cover units. Whatever is left after the
                    ' movement scan is priced at standard cost.
                    Dim QtaMancante = QtaEquivalente 'inizio la quantita da recuperare nei movimenti
                    ' DataIntervento is reset per component, so one component's movement dates
                    ' never set the standard-cost date of another.
                    DataIntervento = 0

                    'qua prendo tutti i movimenti dove è stato scaricato il componente
                    ListaMovimentiComponenti = objFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa(dbDataRead, CInt(objDataRowSource("CHIAVE")), False)
                    ' Only two kinds of movement contribute: unloads that have an origin movement,
                    ' and loads. Any other movement is ignored and does not affect DataIntervento.
                    For Each ObjMovimentoComponente As FunzioniMagazzino.MovimentoMagazzino In ListaMovimentiComponenti
                        ' An unload is priced through the movement it came from. An unload with
                        ' ChiaveMovimentoOrigine of 0 or less is skipped entirely.
                        If ObjMovimentoComponente.Segno = "-" AndAlso ObjMovimentoComponente.ChiaveMovimentoOrigine > 0 Then
                            ' The date is taken before the VaTot check, so an origin movement
                            ' without value still moves the standard-cost date forward.
                            DataIntervento = Math.Max(DataIntervento, ObjMovimentoComponente.Data)
                            ObjMovimentoComponenteOrigine = objFunzioniMagazzino.RecuperaMovimentoMagazzino(dbDataRead, ObjMovimentoComponente.ChiaveMovimentoOrigine)
                            ' A missing origin movement (key 0 or less) aborts the whole
                            ' calculation, with both the origin key and the job code in the
                            ' message.
                            If ObjMovimentoComponenteOrigine.Chiave <= 0 Then Throw New Exception("er_objMovMagaOri_" & ObjMovimentoComponente.ChiaveMovimentoOrigine & "_" & CommessaSel)
                            ' An origin movement without a positive total value adds neither cost
                            ' nor covered quantity. Its units are left for later movements or for
                            ' the standard cost.
                            If ObjMovimentoComponenteOrigine.VaTot > 0 Then 'il movimento di origine deve avere il costo
                                ' At most the origin quantity and at most what is still missing.
                                ' Example: 8 still missing and an origin of 6 gives 6 here. The
                                ' next origin, say of 10, then gives 2.
                                Dim QtaAPrezzo As Decimal = Math.Min(QtaMancante, ObjMovimentoComponenteOrigine.Quantita)

                                'qua prendo i dati dalla tabella temporanea
                                strSQL = "SELECT * FROM " & tabellaTmpCosti(CalcolaCostiPuntuali) & " WHERE KMOVMAGA=" & ObjMovimentoComponenteOrigine.Chiave
                                ' Temporary costs are read by movement key through the read
                                ' connection. The numeric key is concatenated into the SQL text
                                ' rather than bound.
                                odbcCommand = New OdbcCommand(strSQL, dbDataRead)
                                ' Using disposes the reader when the block ends. The explicit
                                ' Close before End Using is redundant but harmless.
                                Using ObjDataReaderCommessa As OdbcDataReader = odbcCommand.ExecuteReader()
                                Do While ObjDataReaderCommessa.Read
                                    ' Each amount is a unit cost, column divided by the row's
                                    ' QUANTITA, times the priced quantity. Example: CPMANODOPERA
                                    ' 30 over QUANTITA 6, priced for 6 units, adds 30. Priced for
                                    ' 2 units, it adds 10.
                                    CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + ObjDataReaderCommessa("CPMANODOPERA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + ObjDataReaderCommessa("CPMACCHINA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPIndiretto = CostoStandardFase.CPIndiretto + ObjDataReaderCommessa("CPINDIRETTO") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPAltri = CostoStandardFase.CPAltri + ObjDataReaderCommessa("CPALTRI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPDirezionali = CostoStandardFase.CPDirezionali + ObjDataReaderCommessa("CPDIREZIONALI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPAgg1 = CostoStandardFase.CPAgg1 + ObjDataReaderCommessa("CPAGG1") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPAgg2 = CostoStandardFase.CPAgg2 + ObjDataReaderCommessa("CPAGG2") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CPAgg3 = CostoStandardFase.CPAgg3 + ObjDataReaderCommessa("CPAGG3") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    ' The CD columns are prorated the same way as the CP columns,
                                    ' and the two families stay in separate accumulator fields.
                                    CostoStandardFase.CDManodopera = CostoStandardFase.CDManodopera + ObjDataReaderCommessa("CDMANODOPERA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDMacchina = CostoStandardFase.CDMacchina + ObjDataReaderCommessa("CDMACCHINA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDIndiretto = CostoStandardFase.CDIndiretto + ObjDataReaderCommessa("CDINDIRETTO") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDAltri = CostoStandardFase.CDAltri + ObjDataReaderCommessa("CDALTRI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDDirezionali = CostoStandardFase.CDDirezionali + ObjDataReaderCommessa("CDDIREZIONALI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDAgg1 = CostoStandardFase.CDAgg1 + ObjDataReaderCommessa("CDAGG1") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDAgg2 = CostoStandardFase.CDAgg2 + ObjDataReaderCommessa("CDAGG2") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    CostoStandardFase.CDAgg3 = CostoStandardFase.CDAgg3 + ObjDataReaderCommessa("CDAGG3") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    ' MATERIALEDACONF chooses where material goes. NonConfermato
                                    ' sends both amounts to the regular fields. ConfermatoAttuale
                                    ' moves only the CP amount to its DaConf field,
                                    ' ConfermatoFuturo moves only the CD amount, and
                                    ' ConfermatoEntrambi moves both. Any other value adds no
                                    ' material cost at all.
                                    Select Case ObjDataReaderCommessa("MATERIALEDACONF")
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                            CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                            CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                            CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                            CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    End Select
                                    ' External work follows the same four-way routing, driven by
                                    ' LAVESTERNADACONF and the LavEsterna fields.
                                    Select Case ObjDataReaderCommessa("LAVESTERNADACONF")
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                            CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                            CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                            CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                            CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                            CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    End Select

                                    ' The subtraction sits inside the read loop. When the movement
                                    ' has no temporary cost row, nothing is subtracted and those
                                    ' units stay open for later movements or the standard cost.
                                    QtaMancante = QtaMancante - QtaAPrezzo
                                Loop
                                ObjDataReaderCommessa.Close()
                                End Using
                                ' Once the quantity is covered, the remaining movements are
                                ' neither priced nor used for DataIntervento.
                                If QtaMancante <= 0 Then Exit For
                            End If
                        ElseIf ObjMovimentoComponente.Segno = "+" Then
                            ' A load tied to this detail row is priced on itself, with no VaTot
                            ' check and no origin lookup.
                            DataIntervento = Math.Max(DataIntervento, ObjMovimentoComponente.Data)
                            ' Same cap as for unloads: at most the movement quantity and at most
                            ' what is still missing.
                            Dim QtaAPrezzo As Decimal = Math.Min(QtaMancante, ObjMovimentoComponente.Quantita)
                            'qua prendo i dati dalla tabella temporanea
                            strSQL = "SELECT * FROM " & tabellaTmpCosti(CalcolaCostiPuntuali) & " WHERE KMOVMAGA=" & ObjMovimentoComponente.Chiave
                            ' The key used here is the load movement's own Chiave, not an origin
                            ' key.
                            odbcCommand = New OdbcCommand(strSQL, dbDataRead)
                            Using ObjDataReaderCommessa As OdbcDataReader = odbcCommand.ExecuteReader()
                            ' Prorating and confirmation-state routing match the unload branch
                            ' exactly. A change to one branch has to be copied into the other.
                            Do While ObjDataReaderCommessa.Read
                                CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + ObjDataReaderCommessa("CPMANODOPERA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + ObjDataReaderCommessa("CPMACCHINA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPIndiretto = CostoStandardFase.CPIndiretto + ObjDataReaderCommessa("CPINDIRETTO") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPAltri = CostoStandardFase.CPAltri + ObjDataReaderCommessa("CPALTRI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPDirezionali = CostoStandardFase.CPDirezionali + ObjDataReaderCommessa("CPDIREZIONALI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPAgg1 = CostoStandardFase.CPAgg1 + ObjDataReaderCommessa("CPAGG1") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPAgg2 = CostoStandardFase.CPAgg2 + ObjDataReaderCommessa("CPAGG2") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CPAgg3 = CostoStandardFase.CPAgg3 + ObjDataReaderCommessa("CPAGG3") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDManodopera = CostoStandardFase.CDManodopera + ObjDataReaderCommessa("CDMANODOPERA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDMacchina = CostoStandardFase.CDMacchina + ObjDataReaderCommessa("CDMACCHINA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDIndiretto = CostoStandardFase.CDIndiretto + ObjDataReaderCommessa("CDINDIRETTO") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDAltri = CostoStandardFase.CDAltri + ObjDataReaderCommessa("CDALTRI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDDirezionali = CostoStandardFase.CDDirezionali + ObjDataReaderCommessa("CDDIREZIONALI") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDAgg1 = CostoStandardFase.CDAgg1 + ObjDataReaderCommessa("CDAGG1") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDAgg2 = CostoStandardFase.CDAgg2 + ObjDataReaderCommessa("CDAGG2") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                CostoStandardFase.CDAgg3 = CostoStandardFase.CDAgg3 + ObjDataReaderCommessa("CDAGG3") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                Select Case ObjDataReaderCommessa("MATERIALEDACONF")
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                        CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                        CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                        CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                        CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + ObjDataReaderCommessa("CDMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                End Select
                                Select Case ObjDataReaderCommessa("LAVESTERNADACONF")
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                        CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                        CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                        CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                    Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                        CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                        CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + ObjDataReaderCommessa("CDLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaAPrezzo
                                End Select
                                ' A load that has no temporary cost row leaves QtaMancante
                                ' unchanged, just as an unload does.
                                QtaMancante = QtaMancante - QtaAPrezzo
                            Loop
                            ObjDataReaderCommessa.Close()
                            End Using
                            ' Exits the movement scan as soon as the component's quantity is
                            ' covered.
                            If QtaMancante <= 0 Then Exit For
                        End If
                    Next
                    ' Units still uncovered, including every unit when no movement applies, are
                    ' priced at the product's most recent standard cost.
                    If QtaMancante > 0 Then
                        'per la quanità mancante devo prendere il costo standard piu recente
                        Dim DataCostoStandard As Integer = DataCalcoloCosti
                        ' The latest date of the examined movements is used only if Utility.IsDate
                        ' accepts its text. Otherwise the job's costing date applies.
                        If Utility.IsDate(CStr(DataIntervento)) Then
                            DataCostoStandard = DataIntervento
                        End If
                        ' The standard cost comes from the table that tabellaCostiEff returns for
                        ' the flag, for this product, warehouse "01" and the chosen date. Its
                        ' values are unit amounts.
                        Dim CostoStandardPiuRecente = objFunzioniProdotti.RecuperaLastCostoStandard(dbDataRead, tabellaCostiEff(CalcolaCostiPuntuali), CType(objDataRowSource("CODICEPRODOTTO"), String), CodiceMagazzinoManuale, DataCostoStandard, "", False)
                        ' Unit standard costs are multiplied by the open quantity. Example: 4
                        ' missing units at CPManodopera 5 add 20.
                        CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + CostoStandardPiuRecente.CPManodopera * QtaMancante
                        CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + CostoStandardPiuRecente.CPMacchina * QtaMancante
                        CostoStandardFase.CPIndiretto = CostoStandardFase.CPIndiretto + CostoStandardPiuRecente.CPIndiretto * QtaMancante
                        CostoStandardFase.CPAltri = CostoStandardFase.CPAltri + CostoStandardPiuRecente.CPAltri * QtaMancante
                        CostoStandardFase.CPDirezionali = CostoStandardFase.CPDirezionali + CostoStandardPiuRecente.CPDirezionali * QtaMancante
                        CostoStandardFase.CPAgg1 = CostoStandardFase.CPAgg1 + CostoStandardPiuRecente.CPAgg1 * QtaMancante
                        CostoStandardFase.CPAgg2 = CostoStandardFase.CPAgg2 + CostoStandardPiuRecente.CPAgg2 * QtaMancante
                        CostoStandardFase.CPAgg3 = CostoStandardFase.CPAgg3 + CostoStandardPiuRecente.CPAgg3 * QtaMancante
                        CostoStandardFase.CDManodopera = CostoStandardFase.CDManodopera + CostoStandardPiuRecente.CDManodopera * QtaMancante
                        CostoStandardFase.CDMacchina = CostoStandardFase.CDMacchina + CostoStandardPiuRecente.CDMacchina * QtaMancante
                        CostoStandardFase.CDIndiretto = CostoStandardFase.CDIndiretto + CostoStandardPiuRecente.CDIndiretto * QtaMancante
                        CostoStandardFase.CDAltri = CostoStandardFase.CDAltri + CostoStandardPiuRecente.CDAltri * QtaMancante
                        CostoStandardFase.CDDirezionali = CostoStandardFase.CDDirezionali + CostoStandardPiuRecente.CDDirezionali * QtaMancante
                        CostoStandardFase.CDAgg1 = CostoStandardFase.CDAgg1 + CostoStandardPiuRecente.CDAgg1 * QtaMancante
                        CostoStandardFase.CDAgg2 = CostoStandardFase.CDAgg2 + CostoStandardPiuRecente.CDAgg2 * QtaMancante
                        CostoStandardFase.CDAgg3 = CostoStandardFase.CDAgg3 + CostoStandardPiuRecente.CDAgg3 * QtaMancante
                        ' The standard cost's own MaterialeDaConf flag routes its material
                        ' amounts, with the same four-way rule used for movement rows.
                        Select Case CostoStandardPiuRecente.MaterialeDaConf
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + CostoStandardPiuRecente.CPMateriale * QtaMancante
                                CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + CostoStandardPiuRecente.CDMateriale * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + CostoStandardPiuRecente.CPMateriale * QtaMancante
                                CostoStandardFase.CDMateriale = CostoStandardFase.CDMateriale + CostoStandardPiuRecente.CDMateriale * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + CostoStandardPiuRecente.CPMateriale * QtaMancante
                                CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + CostoStandardPiuRecente.CDMateriale * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + CostoStandardPiuRecente.CPMateriale * QtaMancante
                                CostoStandardFase.Commesse_CDMaterialeDaConf = CostoStandardFase.Commesse_CDMaterialeDaConf + CostoStandardPiuRecente.CDMateriale * QtaMancante
                        End Select
                        ' External work from the standard cost follows the same routing, driven by
                        ' LavEsternaDaConf.
                        Select Case CostoStandardPiuRecente.LavEsternaDaConf
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato
                                CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + CostoStandardPiuRecente.CPLavEsterna * QtaMancante
                                CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + CostoStandardPiuRecente.CDLavEsterna * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale
                                CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + CostoStandardPiuRecente.CPLavEsterna * QtaMancante
                                CostoStandardFase.CDLavEsterna = CostoStandardFase.CDLavEsterna + CostoStandardPiuRecente.CDLavEsterna * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + CostoStandardPiuRecente.CPLavEsterna * QtaMancante
                                CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + CostoStandardPiuRecente.CDLavEsterna * QtaMancante
                            Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + CostoStandardPiuRecente.CPLavEsterna * QtaMancante
                                CostoStandardFase.Commesse_CDLavEsternaDaConf = CostoStandardFase.Commesse_CDLavEsternaDaConf + CostoStandardPiuRecente.CDLavEsterna * QtaMancante
                        End Select
                    End If
                    ' Children are queried again for every parent, inside the transaction, so they
                    ' show the costs written for them earlier in this run. Unlike the outer query,
                    ' this one has no STATO filter.
                    strSQL = "SELECT * FROM " & tabellaDettagli(CalcolaCostiPuntuali) & " WHERE CHIAVEPADRE=" & objDataRowSource("CHIAVE")
                    ' The child key comes from the parent row's CHIAVE and is concatenated into
                    ' the SQL text.
                    odbcCommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                    ObjAdapter = New Odbc.OdbcDataAdapter(odbcCommand)
                    Dim ObjDatatableFigli = New DataTable
                    'Scorro le righe dei figli e sommo i loro costi
                    ObjAdapter.Fill(ObjDatatableFigli)
                    ' Child costs land only in the parent's CD fields. Purchases go to
                    ' CDMateriale, outside work to CDLavEsterna, production to CDManodopera, and
                    ' the to-confirm amounts to the two DaConf fields.
                    For Each ObjDataRowSourceFIGLI As DataRow In ObjDatatableFigli.Rows
                        ' The child quantity is the same three-column sum used for the parent's
                        ' QtaEquivalente.
                        Dim QtaFiglio As Decimal = CDec(ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA") + ObjDataRowSourceFIGLI("QUANTITAUTILIZZATA") + ObjDataRowSourceFIGLI("QUANTITAINALLESTIMENTO"))
                        ' A child with zero quantity passes on its derived totals in full, and its
                        ' own costs are not added. This also avoids dividing by zero.
                        If QtaFiglio = 0 Then
                            CostoStandardFase.CDMateriale += ObjDataRowSourceFIGLI("COSTODERIVATOACQUISTI")
                            CostoStandardFase.CDLavEsterna += ObjDataRowSourceFIGLI("COSTODERIVATOCONTOLAVORO")
                            CostoStandardFase.CDManodopera += ObjDataRowSourceFIGLI("COSTODERIVATOPRODUZIONE")
                            CostoStandardFase.Commesse_CDMaterialeDaConf += ObjDataRowSourceFIGLI("COSTODERIVATOACQUISTIDACONF")
                            CostoStandardFase.Commesse_CDLavEsternaDaConf += ObjDataRowSourceFIGLI("COSTODERIVATOCONTOLAVORODACONF")
                        Else
                            ' Otherwise the parent gets the part of the child's own plus derived
                            ' cost that matches the child's QUANTITAINCOMMESSA. Example: 50 + 30 =
                            ' 80 over QtaFiglio 4, with 3 in commessa, adds 60.
                            CostoStandardFase.CDMateriale += (ObjDataRowSourceFIGLI("COSTOACQUISTI") + ObjDataRowSourceFIGLI("COSTODERIVATOACQUISTI")) / QtaFiglio * ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA")
                            CostoStandardFase.CDLavEsterna += (ObjDataRowSourceFIGLI("COSTOCONTOLAVORO") + ObjDataRowSourceFIGLI("COSTODERIVATOCONTOLAVORO")) / QtaFiglio * ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA")
                            CostoStandardFase.CDManodopera += (ObjDataRowSourceFIGLI("COSTOPRODUZIONE") + ObjDataRowSourceFIGLI("COSTODERIVATOPRODUZIONE")) / QtaFiglio * ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA")
                            CostoStandardFase.Commesse_CDMaterialeDaConf += (ObjDataRowSourceFIGLI("COSTOACQUISTIDACONF") + ObjDataRowSourceFIGLI("COSTODERIVATOACQUISTIDACONF")) / QtaFiglio * ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA")
                            CostoStandardFase.Commesse_CDLavEsternaDaConf += (ObjDataRowSourceFIGLI("COSTOCONTOLAVORODACONF") + ObjDataRowSourceFIGLI("COSTODERIVATOCONTOLAVORODACONF")) / QtaFiglio * ObjDataRowSourceFIGLI("QUANTITAINCOMMESSA")
                        End If
                    Next

                    ' Labour and machine cost from work recordings, found by job, detail key and
                    ' product, with Date.MinValue for both date arguments. Item1 and Item2 are
                    ' added to the CP labour and machine fields.
                    Dim giortempo = objFunzioniOrdini.CalcolaCostiManodoperaMacchinaRilevazioniLavorazioni(dbDataRead, CStr(objDataRowSource("CODICECOMMESSA")), CInt(objDataRowSource("CHIAVE")), CStr(objDataRowSource("CODICEPRODOTTO")), PWParametri, Date.MinValue, Date.MinValue)
                    ' A Nothing result aborts the calculation and reports the detail key.
                    If giortempo Is Nothing Then Throw New Exception("er_CalcolaCostiManodoperaMacchinaRilevazioniLavorazioni_" & objDataRowSource("CHIAVE"))
                    CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + giortempo.Item1
                    CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + giortempo.Item2

                    ' Writes the accumulator to the detail row with this key in the chosen table.
                    ' This has to happen before the parent's turn, because the parent reads this
                    ' row's stored costs through its CHIAVEPADRE query.
                    If CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, CInt(objDataRowSource("CHIAVE")), CostoStandardFase, CalcolaCostiPuntuali) = False Then Throw New Exception("er_CalCosti_CostiComm_AggCostoComponente_" & CommessaSel & "_" & objDataRowSource("CHIAVE"))
                Next
                'fine figli, ora vado sulle righe
                Dim ListaRigheCommessa As ArrayList
                ' Job rows are read through the transaction connection. A job with no rows aborts
                ' the whole run, even after every component has been costed.
                ListaRigheCommessa = RecuperaRigheCommessa(DBdata, DBdataTran, objTestataCommessa.Codice, False)
                ' The check treats a Nothing list and an empty list the same way.
                If ListaRigheCommessa Is Nothing OrElse ListaRigheCommessa.Count = 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & objTestataCommessa.Codice)
                ' A job row is priced only from its own warehouse loads and its labour. Detail
                ' component costs are not added in this loop.
                For Each objRigheCommessa As RigaCommessa In ListaRigheCommessa
                    'Solo i componenti di origine
                    'recupero le quantita prodotte (QuantitaEsterna Inclusa)
                    strSQL = "SELECT * FROM dt_maga_mov WHERE" &
                                    " (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND" &
                                    " (STATO IS NULL OR STATO = '') " &
                                    " AND MAGAZZINO = '" & Utility.ValidateString(CodiceMagazzinoManuale, TelnoVan.TelnoVan.MatchType.Esatto) & "' " &
                                    " AND PRODOTTO = '" & Utility.ValidateString(objRigheCommessa.CodiceProdotto, TelnoVan.TelnoVan.MatchType.Esatto) & "' " &
                                    " AND CODICECOMMESSA = '" & Utility.ValidateString(objRigheCommessa.CodiceCommessa, TelnoVan.TelnoVan.MatchType.Esatto) & "' " &
                                    " AND CHIAVEDETTAGLIORIGACOMMESSA = 0 AND SEGNO = '+' AND VATOT > 0"
                    ' Matching loads must have the same company (or none), an empty status,
                    ' warehouse "01", the row's product and job, no link to a detail row, a '+'
                    ' sign and a positive total value. The no-link condition keeps out movements
                    ' already priced by the component pass.
                    odbcCommand = New Odbc.OdbcCommand(strSQL, dbDataRead)
                    ' Only the company is a bound parameter. Warehouse, product and job are
                    ' concatenated after Utility.ValidateString with an exact match type.
                    odbcCommand.Parameters.AddWithValue("Ditta", Login.Azienda)
                    ObjAdapter = New Odbc.OdbcDataAdapter(odbcCommand)
                    ObjDatatable = New DataTable
                    'Faccio un ciclo per recuperare le quantita per prodotto, poi devo fare un ciclo con i
                    'soli movimenti e quindi spezzo le richieste anche quando il prodotto è duplicato
                    ObjAdapter.Fill(ObjDatatable)
                    'riutilizzo questa variabile
                    CostoStandardFase = Nothing
                    ' Every matching load is priced in full, with no limit from a remaining
                    ' quantity, and only the CP fields are filled.
                    For Each objDataRowMovCom As DataRow In ObjDatatable.Rows
                        'qua prendo i dati dalla tabella temporanea
                        strSQL = "SELECT * FROM " & tabellaTmpCosti(CalcolaCostiPuntuali) & " WHERE KMOVMAGA = " & objDataRowMovCom("CHIAVE")
                        odbcCommand = New OdbcCommand(strSQL, dbDataRead)
                        Using ObjDataReaderCommessa As OdbcDataReader = odbcCommand.ExecuteReader()
                        ' Uses the movement's whole quantity. Example: 10 units with a temporary
                        ' row of CPALTRI 40 over QUANTITA 10 add 40.
                        Dim QtaApprovvigionata As Decimal = CDec(objDataRowMovCom("QUANTITA"))
                        Do While ObjDataReaderCommessa.Read
                            CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + ObjDataReaderCommessa("CPMANODOPERA") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + ObjDataReaderCommessa("CPMACCHINA") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPIndiretto = CostoStandardFase.CPIndiretto + ObjDataReaderCommessa("CPINDIRETTO") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPAltri = CostoStandardFase.CPAltri + ObjDataReaderCommessa("CPALTRI") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPDirezionali = CostoStandardFase.CPDirezionali + ObjDataReaderCommessa("CPDIREZIONALI") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPAgg1 = CostoStandardFase.CPAgg1 + ObjDataReaderCommessa("CPAGG1") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPAgg2 = CostoStandardFase.CPAgg2 + ObjDataReaderCommessa("CPAGG2") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            CostoStandardFase.CPAgg3 = CostoStandardFase.CPAgg3 + ObjDataReaderCommessa("CPAGG3") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            ' Only CP amounts exist here, so the routing reduces to two cases:
                            ' NonConfermato and ConfermatoFuturo go to the regular field, while
                            ' ConfermatoAttuale and ConfermatoEntrambi go to the DaConf field.
                            Select Case ObjDataReaderCommessa("MATERIALEDACONF")
                                Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato, TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                    CostoStandardFase.CPMateriale = CostoStandardFase.CPMateriale + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                                Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale, TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                    CostoStandardFase.Commesse_CPMaterialeDaConf = CostoStandardFase.Commesse_CPMaterialeDaConf + ObjDataReaderCommessa("CPMATERIALE") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            End Select
                            ' External work is split into the same two cases, driven by
                            ' LAVESTERNADACONF.
                            Select Case ObjDataReaderCommessa("LAVESTERNADACONF")
                                Case TelnoVan.TelnoVan.StatoConfermaCosti.NonConfermato, TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoFuturo
                                    CostoStandardFase.CPLavEsterna = CostoStandardFase.CPLavEsterna + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                                Case TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoAttuale, TelnoVan.TelnoVan.StatoConfermaCosti.ConfermatoEntrambi
                                    CostoStandardFase.Commesse_CPLavEsternaDaConf = CostoStandardFase.Commesse_CPLavEsternaDaConf + ObjDataReaderCommessa("CPLAVESTERNA") / ObjDataReaderCommessa("QUANTITA") * QtaApprovvigionata
                            End Select
                        Loop
                        ObjDataReaderCommessa.Close()
                        End Using
                    Next
                    'manodopera e macchina
                    Dim giortempo = objFunzioniOrdini.CalcolaCostiManodoperaMacchinaRilevazioniLavorazioni(dbDataRead, objRigheCommessa.CodiceCommessa, 0, objRigheCommessa.CodiceProdotto, PWParametri, Date.MinValue, Date.MinValue)
                    ' The row-level labour call passes detail key 0 and the row's product. A
                    ' Nothing result aborts the run and reports the row key.
                    If giortempo Is Nothing Then Throw New Exception("er_CalcolaCostiManodoperaMacchinaRilevazioniLavorazioni_RIGA_" & objRigheCommessa.Chiave)
                    ' Labour and machine are added to whatever the load pricing left in the
                    ' accumulator. With no matching loads, only these two amounts are written.
                    CostoStandardFase.CPManodopera = CostoStandardFase.CPManodopera + giortempo.Item1
                    CostoStandardFase.CPMacchina = CostoStandardFase.CPMacchina + giortempo.Item2

                    ' Writes the row's accumulated costs first. The row-level cost update then
                    ' runs on the same row key, passed as a string.
                    If CalCosti_CostiComm_AggCostoRiga(DBdata, DBdataTran, objRigheCommessa.Chiave, CostoStandardFase, CalcolaCostiPuntuali) = False Then Throw New Exception("er_CalCosti_CostiComm_AggCostoRiga_" & objRigheCommessa.Chiave)
                    ' A failure here stops the run with the row key, and rows later in the list
                    ' stay uncosted.
                    If AggiornaCostiRigheCommessa(DBdata, DBdataTran, CStr(objRigheCommessa.Chiave), CalcolaCostiPuntuali, False) = False Then Throw New Exception("er_AggiornaCostiRigheCommessa_" & objRigheCommessa.Chiave)
                Next

                ' Runs only after every component and every row has been written, so the header
                ' update sees the final values in the chosen tables.
                If CalCosti_CostiComm_AggCostoCommessa(DBdata, DBdataTran, CommessaSel, CalcolaCostiPuntuali) = False Then Throw New Exception("er_CalCosti_CostiComm_AggCostoCommessa_" & CommessaSel)
            End If
            ' Reached both after the temporary-mode delete and after a full recalculation.
            Return True
        Catch ex As Exception
            ' Each exception message starts with er_ and carries the job code or key, which
            ' identifies the failing step in the log along with the current user.
            Utility.LogRecord(ex, Login.Utente)
            ' False is the only failure signal. The transaction stays open with any writes made
            ' before the error.
            Return False
        End Try
    End Function

End Class
