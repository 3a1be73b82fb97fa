' Splits one manually entered production deposit (a time span, total pieces, scraps, checked
' pieces, pauses and defect codes) across the open production orders for a product and line,
' oldest requested delivery first. For each order it takes, it finds or creates a production
' schedule entry, inserts an hours record for a share of the time span, and attaches defects and
' the pauses that fall in that share. Any quantity left over, and any pauses not placed, go onto
' the last record. The phases are then exploded and, for automatic-deposit plants, stock
' withdrawals are checked and deposits inserted. When the "MODALITAELCO" parameter is true, dates
' are also written to a second company database in its own transaction.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports OfficeOpenXml.Style


Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Returns True when every step succeeded and False after logging any exception. All writes to
    ''' the company database go through the caller's DBdata/DBdataTran, which this function never
    ''' commits or rolls back. ErroriConfermaVersamenti is appended to, not cleared, and a
    ''' withdrawal error placed there does not make the result False. DifettiOrigineDaInserire is
    ''' emptied of the defects it hands out, and since the ArrayList is passed by reference value,
    ''' the caller sees those removals.
    ''' </summary>
    Public Function InserisciVersamentoManualeProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaParametri As Dictionary(Of String, String), ByVal KOrdine As Integer, ByVal CodiceProdotto As String, ByVal CodiceImpianto As String, ByVal LineaProduzione As String, ByVal DataOraInizioOrigine As Date, ByVal DataOraFineOrigine As Date, ByVal QuantitaTotDaDistribuire As Decimal, ByVal QuantitaTotScartiDaDistribuire As Decimal, ByVal QuantitaTotControllatiDaDistribuire As Decimal, ByVal ListaPauseOrigine As ArrayList, ByVal NumeroDipendenti As Decimal, ByVal Dipendenti As String, ByVal NumeroMacchine As Decimal, ByVal DifettiOrigineDaInserire As ArrayList, ByRef ErroriConfermaVersamenti As String, ByVal Peso As Decimal) As Boolean
        ' Separate connection with no transaction, used for the plant lookup and passed to helpers
        ' that need a second connection.
        Dim DbTemp As New OdbcConnection
        ' Second company database, opened only when MODALITAELCO is true; the transaction opened
        ' on it is committed only at the very end.
        Dim DbVelvoro As New OdbcConnection
        Dim DBTranVelvoro As OdbcTransaction = Nothing
        Try
            DbTemp.ConnectionString = Login.DBAziendaString
            DbTemp.Open()
            Dim FunzionalitaAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim SQLString As String = ""
            Dim InserimentoIndex As Integer = 0
            ' Boolean.Parse throws on any text other than True/False, which lands in the Catch and
            ' makes the call return False.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                DbVelvoro.ConnectionString = Login.DBAzienda2String
                DbVelvoro.Open()
                DBTranVelvoro = DbVelvoro.BeginTransaction()
            End If
            'Cerco l'impianto
            Dim ImpiantoProduzione As FunzioniAnagrafiche.ImpiantoProduzione = FunzionalitaAnagrafiche.RecuperaImpiantoProduzione(DbTemp, CodiceImpianto)
            ' A plant with an empty or missing code counts as not found; the exception text
            ' carries the requested code.
            If (If(ImpiantoProduzione.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & CodiceImpianto)
            ' Hours between start and end as a Decimal; pauses are taken off next, so the working
            ' time spread over the pieces excludes them.
            Dim TotaleOrePosizione As Decimal = DataOraFineOrigine.Subtract(DataOraInizioOrigine).TotalHours
            Dim TotaleOrePause As New Decimal(0)
            Dim TotalePezziPause As New Decimal(0)
            Dim DataInizialeRilevazoineCalcolata As Date = DataOraInizioOrigine
            Dim ListaIdRilevazioneOreInseriti As New ArrayList
            Dim ListaIDFaseDaEsplodere As New ArrayList
            'Calcolo le ore di pausa
            For Each PausaOrigine As PausaRilevazioneOre In ListaPauseOrigine
                TotaleOrePause += PausaOrigine.TotaleOre
            Next

            ' Example: a span of 9 h with a single 1 h pause leaves 8 working hours to spread over
            ' the pieces.
            Dim TotaleOreVersamentiTotale As Decimal = TotaleOrePosizione - TotaleOrePause

            ' Working hours per piece. With 8 h and 100 pieces this is 0.08 h, so an order
            ' receiving 67 pieces gets a window of 5.36 h.
            Dim CoefficienteTemporeTotaleVersamenti As Decimal = TotaleOreVersamentiTotale / QuantitaTotDaDistribuire
            ' Share of each deposited piece counted as checked, e.g. 50 checked out of 100 gives
            ' 0.5.
            Dim CoefficienteControllatiTotaleVersamenti As Decimal = (QuantitaTotControllatiDaDistribuire / QuantitaTotDaDistribuire)
            Dim CoefficienteScartiTotaleVersamenti As Decimal = 0
            ' When every piece is scrap the ratio below has no good pieces to divide by, so each
            ' piece is given one scrap instead.
            If ((QuantitaTotDaDistribuire - QuantitaTotScartiDaDistribuire) = 0) Then
                CoefficienteScartiTotaleVersamenti = 1
            Else
                ' Scraps per good piece: 10 scraps in 100 pieces gives 10 / 90 ≈ 0.111.
                CoefficienteScartiTotaleVersamenti = QuantitaTotScartiDaDistribuire / (QuantitaTotDaDistribuire - QuantitaTotScartiDaDistribuire)
            End If
            ' Empty by default, so the parameter loop below adds nothing when no warehouses are
            ' excluded.
            Dim ListaMagazziniEsclusi As String() = New String() {}
            ' Only orders in states C, V or R that still have an open quantity (ordered minus
            ' produced net of scraps) are candidates.
            SQLString = "SELECT * FROM dt_ordprz WHERE LINEAPRODUZIONE=?"
            SQLString &= " AND STATOORDINE IN('C','V','R') "
            SQLString &= " AND CODICEPRODOTTO=?"
            SQLString &= " AND QUANTITA>(QUANTITAPRODOTTA-QUANTITASCARTI)"
            ' A positive KOrdine narrows the search to that single order; zero or less spreads
            ' over every matching order.
            If KOrdine > 0 Then
                SQLString &= " AND CHIAVE=" & KOrdine
            End If
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso (If(ListaParametri("ESCLUDIMAGAMODALITAELCO"), "").Trim <> "") Then
                    ListaMagazziniEsclusi = (If(ListaParametri("ESCLUDIMAGAMODALITAELCO"), "")).Trim.Split(","c)
                    ' One "?" per excluded warehouse. ODBC binds parameters by position, so the
                    ' values must be added in this order: line, product, then the warehouses.
                    SQLString &= " AND MAGAZZINO not in(" & String.Join(",", Enumerable.Repeat("?", ListaMagazziniEsclusi.Length)) & ")"
                End If
            End If
            ' Orders with the earliest requested delivery are filled first.
            SQLString &= " ORDER BY DATACONSEGNARICHIESTA"
            Dim MyCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The parameter names are ignored by ODBC; only the order in which they are added
            ' matters.
            MyCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", If(LineaProduzione, "").Trim())
            MyCommand.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, "").Trim())
            For Each MagazzinoEscluso As String In ListaMagazziniEsclusi
                MyCommand.Parameters.AddWithValue("@MAGAZZINO", MagazzinoEscluso)
            Next
            ' The whole result is loaded into memory first, so the loop reads from the DataTable
            ' and not from an open cursor on DBdata while it runs further commands on that
            ' connection.
            Dim MyDA As New OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim Reader As IDataReader = MyDT.CreateDataReader
            While Reader.Read
                Dim QuantitaVersamentoTemp As Decimal = 0
                Dim QuantitaVersamentoScarti As Decimal = 0
                ' Open quantity still missing on this order; the WHERE clause guarantees it is
                ' above zero.
                Dim QuantitaVersatoSuOrdine As Decimal = CDec(Reader("QUANTITA") - (Reader("QUANTITAPRODOTTA") - Reader("QUANTITASCARTI")))
                'Controllo le quantita da versare sull'ordine
                If QuantitaTotDaDistribuire > QuantitaVersatoSuOrdine Then
                    QuantitaVersamentoTemp = QuantitaVersatoSuOrdine
                Else
                    QuantitaVersamentoTemp = QuantitaTotDaDistribuire
                End If
                ' QuantitaTotDaDistribuire is a local copy (ByVal), so these decrements only track
                ' what is still unassigned.
                QuantitaTotDaDistribuire -= QuantitaVersamentoTemp
                'Calcolo le quantita di scarto da distruibuire
                Dim QuantitaScartiTemp As Decimal = Math.Ceiling(CoefficienteScartiTotaleVersamenti * QuantitaVersamentoTemp)
                If QuantitaTotScartiDaDistribuire < QuantitaScartiTemp Then QuantitaScartiTemp = QuantitaTotScartiDaDistribuire
                QuantitaTotScartiDaDistribuire -= QuantitaScartiTemp
                ' Scraps are added on top of the good pieces, taken from what is left. With 40
                ' left and 7 scraps the order gets 67 pieces and 33 remain. If fewer remain, the
                ' order takes only what is left.
                If QuantitaScartiTemp > 0 Then
                    If QuantitaTotDaDistribuire > QuantitaScartiTemp Then
                        QuantitaVersamentoTemp += QuantitaScartiTemp
                        QuantitaTotDaDistribuire -= QuantitaScartiTemp
                    Else
                        QuantitaVersamentoTemp += QuantitaTotDaDistribuire
                        QuantitaTotDaDistribuire = 0
                    End If
                End If
                'Calcolo i controllati da inserire
                Dim QuantitaControllatiTemp As Decimal = CoefficienteControllatiTotaleVersamenti * QuantitaVersamentoTemp
                If QuantitaTotControllatiDaDistribuire < QuantitaControllatiTemp Then QuantitaControllatiTemp = QuantitaTotControllatiDaDistribuire
                QuantitaTotControllatiDaDistribuire -= QuantitaControllatiTemp
                ' A zero share means nothing is left to distribute, so the loop stops and later
                ' orders are left untouched.
                If QuantitaVersamentoTemp > 0 Then
                    Dim TotaleOreTemp As Decimal = CoefficienteTemporeTotaleVersamenti * QuantitaVersamentoTemp
                    ' Windows are laid end to end: each one starts where the previous ended,
                    ' including any pause time added further down.
                    Dim DataRilevazioneTemp As Date = DataInizialeRilevazoineCalcolata
                    Dim DataFineRilevazioneTemp As Date = DataInizialeRilevazoineCalcolata.Add(TimeSpan.FromHours(Convert.ToDouble(TotaleOreTemp)))
                    DataInizialeRilevazoineCalcolata = DataFineRilevazioneTemp
                    Dim ListaFasiProduzione As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, Reader("CHIAVE"))
                    ' Only the first phase returned for the order is used; a key of zero or less
                    ' counts as not found.
                    Dim FaseProduzione As FasediProduzione = ListaFasiProduzione(0)
                    If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_FasediProduzione")
                    'Cerco le prenotazioni da qui perche dovrebbe essere una sola (l'ordine di produzione e univoco per codice prodotto e faseorigine (ricerche) ed e per cliente-ordine)
                    Dim ChiaveProgrammaProduzione As Integer = 0
                    ' For a single chosen order, the most recent existing schedule entry of the
                    ' phase is reused, and one is created only if none exists. When orders are
                    ' spread automatically, a new entry is always created.
                    If KOrdine > 0 Then
                        Dim ListaProgrammaProduzione As ArrayList = RecuperaProgrammaProduzioneDaChiaveFase(DBdata, DBdataTran, FaseProduzione.Chiave)
                        ' The ArrayList is compared with DBNull.Value only by reference, so in
                        ' practice the test is "not Nothing and not empty".
                        If Not ListaProgrammaProduzione Is Nothing AndAlso ListaProgrammaProduzione IsNot DBNull.Value AndAlso ListaProgrammaProduzione.Count > 0 Then
                            ChiaveProgrammaProduzione = ListaProgrammaProduzione(ListaProgrammaProduzione.Count - 1).chiave
                        Else
                            ChiaveProgrammaProduzione = InserisciProgrammaProduzione(DbTemp, DBdata, DBdataTran, Reader("CHIAVE"), FaseProduzione.Chiave, FaseProduzione.CodiceProdotto, FaseProduzione.UnitaMisura, QuantitaVersamentoTemp, ImpiantoProduzione.Codice, FaseProduzione.LineaProduzione, FaseProduzione.Reparto, DataRilevazioneTemp, DataFineRilevazioneTemp, "GI", NumeroDipendenti, NumeroMacchine, "", False, StatoOrdineProduzione.Confermato, False, False, False, 1)
                            If ChiaveProgrammaProduzione <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
                        End If
                    Else
                        ChiaveProgrammaProduzione = InserisciProgrammaProduzione(DbTemp, DBdata, DBdataTran, Reader("CHIAVE"), FaseProduzione.Chiave, FaseProduzione.CodiceProdotto, FaseProduzione.UnitaMisura, QuantitaVersamentoTemp, ImpiantoProduzione.Codice, FaseProduzione.LineaProduzione, FaseProduzione.Reparto, DataRilevazioneTemp, DataFineRilevazioneTemp, "GI", NumeroDipendenti, NumeroMacchine, "", False, StatoOrdineProduzione.Confermato, False, False, False, 1)
                        If ChiaveProgrammaProduzione <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
                    End If

                    ' The hours record is inserted first; its quantities and final end time are
                    ' written by ModificaRilevazioneOreConDifettositaEPause at the end of this
                    ' iteration, after defects and pauses have been attached.
                    Dim IDRilevazioneOre As Integer = InserisciRilevazioneOre(DBdata, DBdataTran, DbTemp, Reader("CHIAVE"), FaseProduzione.Chiave, ChiaveProgrammaProduzione, _
                                                                              FaseProduzione.CodiceProdotto, DataRilevazioneTemp, _
                                                                              DataFineRilevazioneTemp, "", ImpiantoProduzione.Codice, "", _
                                                                              NumeroDipendenti, 0, 0, 0, _
                                                                              Reader("LINEAPRODUZIONE") & "", Reader("REPARTO") & "", NumeroMacchine, _
                                                                              FaseProduzione.CodiceCommessa, False, False, False)
                    If IDRilevazioneOre <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                    ' Both lists grow together, one entry per order served, and are used after the
                    ' loop for tolerance, explosion and withdrawal checks.
                    ListaIdRilevazioneOreInseriti.Add(IDRilevazioneOre)
                    ListaIDFaseDaEsplodere.Add(FaseProduzione.Chiave)
                    If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                        Dim AnnoProgPStart As Integer = 0
                        Dim AnnoProgPEnd As Integer = 0
                        Dim QtaTotPreced As Decimal = 0
                        ' Collects every schedule entry of the order, including the one just
                        ' created or reused, to find the earliest start, the latest end and the
                        ' total scheduled quantity.
                        Dim ListaProgrammaProduzioneVelvoro As ArrayList = RecuperaProgrammaProduzioneDaChiaveOrdine(DBdata, DBdataTran, Reader("CHIAVE"))
                        For Each Preced As ProgrammaProduzione In ListaProgrammaProduzioneVelvoro
                            ' Dates are compared as yyyyMMdd integers, so numeric order matches
                            ' calendar order. The first entry seeds the start, while the end
                            ' starts from 0 and only ever grows.
                            If AnnoProgPStart = 0 Then AnnoProgPStart = CInt(Preced.DataInizio.ToString("yyyyMMdd"))
                            If CDbl(Preced.DataInizio.ToString("yyyyMMdd")) < AnnoProgPStart Then AnnoProgPStart = CInt(Preced.DataInizio.ToString("yyyyMMdd"))
                            If CDbl(Preced.DataFine.ToString("yyyyMMdd")) > AnnoProgPEnd Then AnnoProgPEnd = CInt(Preced.DataFine.ToString("yyyyMMdd"))
                            QtaTotPreced += Preced.Quantita
                        Next
                        If (Reader("TIPOORDINE") & "").trim = "I" Then
                            SQLString = "UPDATE orpr200f"
                            SQLString &= " SET STAPP='R',"
                            SQLString &= " DAIEF=" & AnnoProgPStart & ","
                            SQLString &= " SETPI=" & Utility.WeekOfYear(AnnoProgPStart) & ","
                            ' The first four characters of the yyyyMMdd integer are its year.
                            SQLString &= " ANNPI=" & AnnoProgPStart.ToString.Substring(0, 4) & ","
                            ' End date fields are written only once the scheduled quantity covers
                            ' the ordered quantity. Until then only the state and start fields
                            ' change.
                            If Not (QtaTotPreced < Decimal.Parse(Reader("QUANTITA"))) Then
                                SQLString &= " DAFEF=" & AnnoProgPEnd & ","
                                SQLString &= " SETPF=" & Utility.WeekOfYear(AnnoProgPEnd) & ","
                                SQLString &= " ANNPF=" & AnnoProgPEnd.ToString.Substring(0, 4) & ","
                            End If
                            ' Every SET item ends with a comma, so the last one is always stripped
                            ' here before WHERE is appended.
                            If SQLString.EndsWith(",") Then
                                SQLString = SQLString.Remove(SQLString.Length - 1, 1)
                            End If
                            SQLString &= " WHERE CDDIT=? AND CDORD=?"
                            Dim MyCommandUpd As New OdbcCommand(SQLString, DbVelvoro, DBTranVelvoro)
                            ' Rows are matched by the login's company alias and the order number
                            ' from the production order row.
                            MyCommandUpd.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                            MyCommandUpd.Parameters.AddWithValue("@CDORD", Reader("NUMEROORDINE") & "")
                            MyCommandUpd.ExecuteNonQuery()

                            ' Also stores the earliest start date on the related row for the same
                            ' company alias and order number.
                            SQLString = "UPDATE impr2a1l"
                            SQLString &= " SET DASCI=" & AnnoProgPStart
                            SQLString &= " WHERE IMDIT=?"
                            SQLString &= " AND CDORD=?"
                            MyCommandUpd = New OdbcCommand(SQLString, DbVelvoro, DBTranVelvoro)
                            MyCommandUpd.Parameters.AddWithValue("@IMDIT", Login.AliasAzienda & "")
                            MyCommandUpd.Parameters.AddWithValue("@CDORD", Reader("NUMEROORDINE") & "")
                            MyCommandUpd.ExecuteNonQuery()

                        ElseIf (Reader("TIPOORDINE") & "").trim = "E" Then
                            SQLString = "UPDATE orte200f"
                            SQLString &= " SET STAPP='R',"
                            SQLString &= " DIPRT=" & AnnoProgPStart & ","
                            ' Same rule as for type I: the end and delivery date fields are
                            ' written only when the scheduled quantity reaches the ordered
                            ' quantity.
                            If Not (QtaTotPreced < Decimal.Parse(Reader("QUANTITA"))) Then
                                SQLString &= " DACEF=" & AnnoProgPEnd & ","
                                SQLString &= " DACON=" & AnnoProgPEnd & ","
                            End If
                            If SQLString.EndsWith(",") Then
                                SQLString = SQLString.Remove(SQLString.Length - 1, 1)
                            End If
                            SQLString &= " WHERE CDDIT=?"
                            SQLString &= " AND CDORT=?"
                            Dim MyCommandUpd As New OdbcCommand(SQLString, DbVelvoro, DBTranVelvoro)
                            MyCommandUpd.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                            MyCommandUpd.Parameters.AddWithValue("@CDORT", Reader("NUMEROORDINE") & "")
                            MyCommandUpd.ExecuteNonQuery()

                            ' Also stores the earliest start date on the related row for the same
                            ' company alias and order number.
                            SQLString = "UPDATE ortr2a5l"
                            SQLString &= " SET DUTTE=" & AnnoProgPStart
                            SQLString &= " WHERE ORDIT=?"
                            SQLString &= " AND CDORT=?"
                            MyCommandUpd = New OdbcCommand(SQLString, DbVelvoro, DBTranVelvoro)
                            MyCommandUpd.Parameters.AddWithValue("@ORDIT", Login.AliasAzienda & "")
                            MyCommandUpd.Parameters.AddWithValue("@CDORT", Reader("NUMEROORDINE") & "")
                            MyCommandUpd.ExecuteNonQuery()

                        End If

                    End If
                    ' DifettiOrigineDaInserire holds one defect code per scrap piece, possibly
                    ' repeated. This order takes the first QuantitaScartiTemp codes and counts
                    ' them by code. Example: codes {A, A, B, C} and 3 scraps give A=2 and B=1.
                    Dim HashTableDifettositaInserite As New Hashtable
                    Dim ListaDifettositaInserite As New ArrayList
                    For Each TipoDifettoDaRiporatre As String In DifettiOrigineDaInserire
                        If QuantitaScartiTemp > 0 Then
                            If Not HashTableDifettositaInserite.ContainsKey(TipoDifettoDaRiporatre) Then
                                HashTableDifettositaInserite.Add(TipoDifettoDaRiporatre, 1)
                            Else
                                HashTableDifettositaInserite(TipoDifettoDaRiporatre) += 1
                            End If
                            QuantitaScartiTemp -= 1
                            ListaDifettositaInserite.Add(TipoDifettoDaRiporatre)

                        Else
                            Exit For
                        End If
                    Next
                    'Rimuovo dagli originali per una successiva iterazione
                    For Each DifettoInseritoDaRimuovere As String In ListaDifettositaInserite
                        DifettiOrigineDaInserire.Remove(DifettoInseritoDaRimuovere)
                    Next
                    ' One defect record per distinct code, holding its count, linked to this
                    ' order, phase, schedule entry and hours record.
                    For Each KeyDifetto In HashTableDifettositaInserite
                        Dim IDDifettosita As Integer = InserisciDifettosita(DBdata, DBdataTran, Reader("CHIAVE"), FaseProduzione.Chiave, ChiaveProgrammaProduzione, _
                            IDRilevazioneOre, KeyDifetto.key, KeyDifetto.value, False)
                        If IDDifettosita <= 0 Then Throw New Exception("er_InserisciDifettosita")
                    Next

                    'Inserisco eventuali pause nel range dell'ordine
                    Dim ListaPauseDaEliminare As ArrayList = ListaPauseOrigine.Clone
                    For Each PausaOrigine As PausaRilevazioneOre In ListaPauseOrigine
                        ' A pause counts as belonging to this window only when it starts strictly
                        ' after the window start and before its current end. Because the end is
                        ' pushed back inside the loop, a later pause can fall into the stretched
                        ' part.
                        If PausaOrigine.DataOraInizio > DataRilevazioneTemp AndAlso PausaOrigine.DataOraInizio < DataFineRilevazioneTemp Then
                            Dim IDPausaRilevazioneOre As Integer = InserisciPausaRilevazioneOre(DbTemp, DBdata, DBdataTran, FaseProduzione.ChiaveOrdine, FaseProduzione.Chiave, IDRilevazioneOre, PausaOrigine.DataOraInizio, PausaOrigine.DataOraFine, PausaOrigine.Motivazione, False, False, False, False)
                            If IDPausaRilevazioneOre <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                            ' The window is stretched by the pause length, and the next order's
                            ' window starts after it, so the working time per window stays as
                            ' calculated.
                            DataFineRilevazioneTemp = DataFineRilevazioneTemp.Add(TimeSpan.FromHours(Convert.ToDouble(PausaOrigine.TotaleOre)))
                            DataInizialeRilevazoineCalcolata = DataFineRilevazioneTemp
                            ListaPauseDaEliminare.Remove(PausaOrigine)
                        End If
                    Next
                    'Se ci sono pause nell'ordine le tolgo perche le ho gestite qui
                    ListaPauseOrigine = ListaPauseDaEliminare.Clone

                    ' Writes the final window, staff, pieces, checked pieces and weight onto the
                    ' hours record just inserted.
                    If Not ModificaRilevazioneOreConDifettositaEPause(DbTemp, DBdata, DBdataTran, IDRilevazioneOre, _
                             DataRilevazioneTemp, DataFineRilevazioneTemp, _
                             NumeroDipendenti, Dipendenti, QuantitaVersamentoTemp, QuantitaVersamentoScarti, QuantitaControllatiTemp, _
                             "", NumeroMacchine, False, False, False, Peso) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
                Else
                    Exit While
                End If

            End While
            Reader.Close()

            ' The tolerance acts only as a switch: any positive value lets the whole quantity the
            ' open orders could not take go onto the last record. With a zero tolerance the excess
            ' is simply not deposited.
            If QuantitaTotDaDistribuire > 0 AndAlso ImpiantoProduzione.TolleranzaQuantitaVersamento > 0 AndAlso ListaIdRilevazioneOreInseriti.Count > 0 Then
                'gestisco la tolleranza sull'ultimo versamento
                Dim IDVersamentoUltimo As Integer = ListaIdRilevazioneOreInseriti.Item(ListaIdRilevazioneOreInseriti.Count - 1)
                Dim RilevazioneOreUltima As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, IDVersamentoUltimo)
                If RilevazioneOreUltima.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
                Dim DataOraFine As Date = RilevazioneOreUltima.DataOraFine
                ' Computed in hours per piece and applied with FromHours, so, for example, 5 extra
                ' pieces at 0.08 h add 0.4 h to the last window.
                Dim MinutiDaAggiungere As Decimal = CoefficienteTemporeTotaleVersamenti * QuantitaTotDaDistribuire
                Dim TimeDaAggiungere As New TimeSpan
                TimeDaAggiungere = TimeSpan.FromHours(Convert.ToDouble(MinutiDaAggiungere))
                DataOraFine = DataOraFine.Add(TimeDaAggiungere)
                Dim QuantitaTotVersamento As Decimal = RilevazioneOreUltima.Quantita + QuantitaTotDaDistribuire
                ' The specific quantity is scaled in proportion to the new piece count net of
                ' scraps still unassigned. Example: 33 pieces with specific 66, plus 5 pieces and
                ' no leftover scraps, gives 38 / 33 × 66 = 76.
                Dim QuantitaSpecificaTotVersamento As Decimal = ((QuantitaTotVersamento - QuantitaTotScartiDaDistribuire) / RilevazioneOreUltima.Quantita) * RilevazioneOreUltima.QuantitaSpecifica
                If Not ModificaRilevazioneOreConDifettositaEPause(DbTemp, DBdata, DBdataTran, RilevazioneOreUltima.Chiave, _
                          RilevazioneOreUltima.DataOraInizio, DataOraFine, RilevazioneOreUltima.NumDipendenti, RilevazioneOreUltima.CodiceDipendente, _
                          QuantitaTotVersamento - QuantitaTotScartiDaDistribuire, QuantitaSpecificaTotVersamento, RilevazioneOreUltima.QuantitaControllata + QuantitaTotControllatiDaDistribuire, _
                          "", RilevazioneOreUltima.NumeroMacchine, False, False, False, Peso) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If

            ' Pauses that fell in no window are attached to the last record, and its end is pushed
            ' back by their total length.
            If ListaPauseOrigine.Count > 0 Then
                Dim IDVersamentoUltimo As Integer = ListaIdRilevazioneOreInseriti.Item(ListaIdRilevazioneOreInseriti.Count - 1)
                Dim RilevazioneOreUltima As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, IDVersamentoUltimo)
                If RilevazioneOreUltima.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
                Dim DataOraFine As Date = RilevazioneOreUltima.DataOraFine
                For Each PausaOriginale As PausaRilevazioneOre In ListaPauseOrigine
                    Dim IDPausaRilevazioneOre As Integer = InserisciPausaRilevazioneOre(DbTemp, DBdata, DBdataTran, RilevazioneOreUltima.ChiaveOrdine, _
                               RilevazioneOreUltima.ChiaveFase, RilevazioneOreUltima.Chiave, PausaOriginale.DataOraInizio, PausaOriginale.DataOraFine, PausaOriginale.Motivazione, False, False, False, False)
                    If IDPausaRilevazioneOre <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                    Dim TimeDaAggiungere As New TimeSpan
                    TimeDaAggiungere = TimeSpan.FromHours(Convert.ToDouble(PausaOriginale.TotaleOre))
                    DataOraFine = DataOraFine.Add(TimeDaAggiungere)
                Next
                'modifico il versamento e ricalcolo le quantita
                If Not ModificaRilevazioneOreConDifettositaEPause(DbTemp, DBdata, DBdataTran, RilevazioneOreUltima.Chiave, _
                     RilevazioneOreUltima.DataOraInizio, DataOraFine, RilevazioneOreUltima.NumDipendenti, RilevazioneOreUltima.CodiceDipendente, _
                     RilevazioneOreUltima.Quantita, RilevazioneOreUltima.QuantitaSpecifica, RilevazioneOreUltima.QuantitaControllata, _
                     RilevazioneOreUltima.Nota, RilevazioneOreUltima.NumeroMacchine, False, False, False, Peso) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If
            'Effettuo finalmente l'esplosione delle fasi
            For Each IDVersamento As Integer In ListaIdRilevazioneOreInseriti
                'Lo effettuo sempre perche non andiamo a fare delle modifiche al versamento (ma un inserimento), quindi esplosione saldo a zero e impostazione versamenti totali.
                If Not AggiornaRilevazioneOre(DbTemp, DBdata, DBdataTran, IDVersamento, True, True, True) Then Throw New Exception("er_AggiornaRilevazioneOre")
            Next


            ' Read from USANUMORDPCOMENUMLOTTO and only passed on as a flag to
            ' InserisciVersamentoProduzione; a missing key means False.
            Dim ImpostaVersAuto As Boolean = False
            If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") Then
                If Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) Then
                    ImpostaVersAuto = True
                End If
            End If
            ' Deposits are inserted here only for plants marked VersAuto; for other plants the
            ' hours records stay without deposits.
            If ImpiantoProduzione.VersAuto Then
                ' Unless negative stock on withdrawals is allowed, each phase's outstanding
                ' quantity (produced minus deposited minus not recovered) is checked. The check
                ' stops at the first phase that reports an error.
                If Not ListaParametri.ContainsKey("PERMETTINEGATIVISUPRELIEVIMAGAZZINO") OrElse Not Boolean.Parse(ListaParametri("PERMETTINEGATIVISUPRELIEVIMAGAZZINO")) Then
                    For Each ChiaveFasePerControllo As Integer In ListaIDFaseDaEsplodere
                        If ChiaveFasePerControllo > 0 Then
                            Dim FasePerControllo As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFasePerControllo)
                            If FasePerControllo.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFasePerControllo)
                            ErroriConfermaVersamenti &= ControllaPrelieviPerVersamento(DBdata, DBdataTran, ChiaveFasePerControllo, 0, FasePerControllo.QuantitaProdotta - FasePerControllo.QuantitaVersata - FasePerControllo.QuantitaNonRecuperata, Nothing)
                            If (If(ErroriConfermaVersamenti, "")).Trim <> "" Then
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' Any error text, including text already in the ByRef string when the function was
                ' called, skips every deposit. The function still commits and returns True.
                If (If(ErroriConfermaVersamenti, "")).Trim = "" Then
                    'Inserisco i versamenti per gli scarti non restituiti
                    For Each IDRilevazione As Integer In ListaIdRilevazioneOreInseriti
                        Dim RilevazioneOre As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, IDRilevazione)
                        If RilevazioneOre.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
                        ' Good quantity is the record quantity minus its total defects, and the
                        ' defects go in as scraps.
                        If InserisciVersamentoProduzione(DBdata, DBdataTran, IDRilevazione, RilevazioneOre.Quantita - RilevazioneOre.TotaleDifettosita, 0, RilevazioneOre.TotaleDifettosita, New Hashtable, New Hashtable,
                                                  True, True, True, ImpostaVersAuto, False, Nothing) <= 0 Then Throw New Exception("er_InserisciVersamentoProduzione")
                    Next
                End If
            End If

            ' Committed only after everything above succeeded. An exception before this point
            ' leaves the second-database transaction uncommitted when Finally closes its
            ' connection.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                DBTranVelvoro.Commit()
                DbVelvoro.Close()
            End If
            ' The function returns True with the caller's transaction still open; committing
            ' DBdataTran is up to the caller.
            DbTemp.Close()
            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and swallowed; False is the only
            ' failure signal returned to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both paths, so the helper connections never outlive the call even when an
            ' exception left them open.
            If DbTemp.State <> ConnectionState.Closed Then
                DbTemp.Close()
            End If
            If DbVelvoro.State <> ConnectionState.Closed Then
                ' Closing the connection rolls back a transaction that was not committed.
                DbVelvoro.Close()
            End If
        End Try
    End Function

End Class
End Namespace
