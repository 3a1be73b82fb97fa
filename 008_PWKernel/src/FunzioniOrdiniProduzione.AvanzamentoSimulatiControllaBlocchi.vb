' Keeps a program's simulated daily production loads in step with recorded work, computes labour
' and machine costs from work recordings, and checks movement blocks before production-order
' actions. AggiornaAvanzProdCarichiProdSimulati works inside the caller's connection and
' transaction: it rebuilds recorded-load rows, deletes programmed loads dated before the latest
' recorded day and reschedules the next one. The two cost methods read recordings and return
' tuples of two costs, signalling failure with Nothing or (-1, -1). The ControllaBlocchi overloads
' all end in the one taking a transaction, which builds a Hashtable of four block categories and
' passes it by reference to the element and product checks, which file each ResultBlk under a
' prefixed key. Errors are logged with Utility.LogRecord and turned into return values rather than
' rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "Metodi"

    ''' <summary>
    ''' Realigns the program's simulated loads with what has actually been recorded. Returns True
    ''' also when the program has no plant, and in that case nothing is touched. Any failure is
    ''' logged and gives False without rolling back DBdataTran, so the caller must undo writes
    ''' already made in the transaction.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdSimulati(ByRef DBdata As OdbcConnection,
                                                         ByRef DBdataTran As OdbcTransaction,
                                                         ProgrammaOrigine As ProgrammaProduzione) As Boolean


        Dim listaCarichiProduzione As ArrayList
        Dim SQL As String
        Dim Comando As OdbcCommand
        Dim QtaEliminate As Integer
        Dim QuantitaTOT As Decimal = 0
        Dim OreTot As Decimal = 0
        Dim CaricoProdProg As CaricoProduzione
        Dim DataInizioRil As Integer
        Dim TempoRil As Decimal
        Dim QtaRil As Decimal

        Try


            ' Only programs with a non-blank plant take part in simulated loads, and Nothing
            ' counts as blank.
            If (If(ProgrammaOrigine.Impianto, "").Trim <> "") Then

                Dim FaseProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase)
                ' The phase is fetched only to confirm it exists; a non-positive key aborts the
                ' whole update.
                If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")

                ' The list is read before the delete below, so it reflects the loads as they stood
                ' on entry.
                listaCarichiProduzione = RecuperaListaCarichiProduzioneSimulatoDaProgramma(DBdata, DBdataTran, ProgrammaOrigine.Chiave)

                ' Removes this company's 'OR' rows of the program before the recorded loads are
                ' inserted below.
                SQL = "DELETE FROM dt_ordprz_simu_gg " & _
                        " WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "'" & _
                        " AND CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave

                SQL = SQL & " AND TIPORIGA='OR'"
                Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
                QtaEliminate = Comando.ExecuteNonQuery()

                Dim QuantitaRil As Decimal = 0
                Dim OreRil As Decimal = 0

                Dim RigheRil As DataTable

                Dim CaricoRil As New CaricoProduzione
                Dim daRil As OdbcDataAdapter
                Dim dtRil As DataTable
                Dim drwRil As DataRow
                Dim QtaRilRow As Decimal
                Dim TempoRilRow As Decimal
                Dim DataRilRow As Integer
                Dim ChiaveCaricoRil As Integer

                ' Gives one row per distinct pair of start day and end day among the program's
                ' closed recordings. Hours exclude pause hours, so a recording of 8 hours with 1
                ' of pause counts 7. Work that crosses midnight falls into a different group from
                ' same-day work that starts on the same day. Open recordings, which have no end
                ' time, are left out.
                SQL = "SELECT " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & " AS DATAINIZIO," & Utility.SQL_DateTimeToDate("DATAORAFINE") & " AS DATAFINE,SUM(QUANTITA) AS QUANTITA,SUM(TOTALEORE-TOTOREPAUSAOR) AS TOTORE FROM dt_ordprz_ril"
                SQL = SQL & " WHERE CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave
                SQL = SQL & " AND DATAORAFINE IS NOT NULL"
                SQL = SQL & " GROUP BY " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & "," & Utility.SQL_DateTimeToDate("DATAORAFINE")

                Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
                daRil = New OdbcDataAdapter(Comando)
                dtRil = New DataTable
                daRil.Fill(dtRil)

                ' Each group becomes one recorded-load row, dated by its start day.
                For Each drwRil In dtRil.Rows
                    QtaRilRow = drwRil("QUANTITA")
                    QuantitaRil = QuantitaRil + QtaRilRow

                    TempoRilRow = drwRil("TOTORE")
                    OreRil = OreRil + TempoRilRow

                    ' Turns the start date into an eight-digit yyyyMMdd integer, so plain integer
                    ' comparison follows calendar order.
                    DataRilRow = Integer.Parse(DateTime.Parse(drwRil("DATAINIZIO")).ToString("yyyyMMdd"))
                    ChiaveCaricoRil = InserisciCaricoProduzioneSimulato(DBdata, DBdataTran, TipoRigaCaricoProduzione.OridineProduzioneRilevato,
                                                      DataRilRow, ProgrammaOrigine.ChiaveOrdine, ProgrammaOrigine.ChiaveFase, ProgrammaOrigine.Chiave,
                                                      ProgrammaOrigine.CodiceProdotto, ProgrammaOrigine.UM, QtaRilRow, TempoRilRow,
                                                      ProgrammaOrigine.Impianto, ProgrammaOrigine.LineaProduzione, ProgrammaOrigine.Reparto)
                    ' A non-positive key from the insert aborts the update.
                    If ChiaveCaricoRil <= 0 Then Throw New Exception("er_InserisciCaricoProduzioneSimulato")

                    ' CaricoRil.Data ends up as the latest recorded start day. Chiave, time and
                    ' quantity hold only the last group's values, and only Data is read
                    ' afterwards.
                    If CaricoRil.Data < DataRilRow Then CaricoRil.Data = DataRilRow
                    CaricoRil.Chiave = 1
                    CaricoRil.TempoTotale = TempoRilRow
                    CaricoRil.Quantita = QtaRilRow
                Next

                QuantitaTOT = QuantitaRil
                OreTot = OreRil

                Dim oracleDBT As Object
                Dim ChiaveProgCarico As Integer = 0
                ' Walks the loads in list order. Programmed loads dated before the latest recorded
                ' day are deleted, and the first one dated on or after it stops the walk and is
                ' rescheduled. Example: recorded days 10 and 12 give day 12, so programmed loads
                ' on days 9, 11 and 13, in that order, lose days 9 and 11, and day 13's load is
                ' rescheduled. Programmed loads after the stopping one are left alone, and rows of
                ' other types are skipped.
                For Each oracleDBT In listaCarichiProduzione
                    Dim DatiProg As CaricoProduzione = CType(oracleDBT, CaricoProduzione)

                    If DatiProg.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato Then
                        If DatiProg.Data < CaricoRil.Data Then

                            If Not EliminaCaricoProduzioneSimulato(DBdata, DBdataTran, DatiProg.Chiave) Then Throw New Exception("er_delete_CaricoOri_" & DatiProg.Chiave)
                        Else
                            ' Both branches do the same thing: they adopt the programmed day when
                            ' Utility.IsDate rejects the recorded one, and they remember this
                            ' load's key.
                            If DatiProg.Data = CaricoRil.Data Then
                                If Not Utility.IsDate(CaricoRil.Data) Then
                                    CaricoRil.Data = DatiProg.Data
                                End If
                                ChiaveProgCarico = DatiProg.Chiave
                                Exit For
                            Else
                                If Not Utility.IsDate(CaricoRil.Data) Then
                                    CaricoRil.Data = DatiProg.Data
                                End If
                                ChiaveProgCarico = DatiProg.Chiave
                                Exit For
                            End If
                        End If
                    End If
                Next

                ' Nothing is rescheduled when no programmed load falls on or after the latest
                ' recorded day.
                If ChiaveProgCarico > 0 Then
                    ' Parses the yyyyMMdd value back into a date.
                    Dim rifData As DateTime = DateTime.ParseExact(CaricoRil.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    ' A reference day in the past is moved to the current time, so rescheduling
                    ' never starts before now.
                    If rifData < DateTime.Now Then rifData = DateTime.Now

                    If Not RiproporCaricoProduzioneSimulato(DBdata, DBdataTran, ChiaveProgCarico, False, rifData) Then Throw New Exception("er_RiproporCaricoProduzioneSimulato")
                End If

            End If

            AggiornaAvanzProdCarichiProdSimulati = True


        Catch ex As Exception

            ' Errors, including the er_ codes thrown above, are logged and reported as False.
            Utility.LogRecord(ex, Login.Utente)
            AggiornaAvanzProdCarichiProdSimulati = False

        Finally

        End Try


    End Function

    ''' <summary>
    ''' Sums labour cost (hours × employees × hourly labour rate) and machine cost (hours × machines
    ''' × hourly machine rate). It uses active recordings of one order code and product that have no
    ''' component and no quantity, belong to departments of the product-quotation type, and belong
    ''' to orders with nothing yet deposited. Returns (labour, machine). On error it logs and
    ''' returns Nothing, so callers must test for it.
    ''' </summary>
    Public Function CalcolaCostiManodoperaMacchinaRilevazioniLavorazioni(ByRef DBDataRead As OdbcConnection,
                                                                         ByVal CodiceCommessa As String, ByVal ChiaveDettaglioCommessa As Integer, ByVal CodiceProdotto As String,
                                                                         ByVal ListaParametriODP As Dictionary(Of String, String),
                                                                         Optional FiltroDataDa As DateTime = Nothing,
                                                                         Optional FiltroDataA As DateTime = Nothing
                                                                         ) As Tuple(Of Decimal, Decimal)
        Dim SQL As String
        Dim dtrODP As IEnumerator(Of DataRow)
        Try

            ' Because the WHERE tests odp.QUANTITAVERSATA, a recording with no matching order is
            ' dropped despite the LEFT JOIN, since its NULL comparison is not true. Rows with a
            ' null or empty company also count as the current company's.
            SQL = "SELECT COALESCE(SUM(ril.TOTALEORE*ril.NUMDIPENDENTI*ril.COSTOORARIOMANODOPERA), 0) AS COSTOMANODOPERA," _
                & " COALESCE(SUM(ril.TOTALEORE*ril.NUMEROMACCHINE*ril.COSTOORARIO), 0) AS COSTOMACCHINA" _
                & " FROM dt_ordprz_ril as ril LEFT JOIN dt_ordprz as odp ON ril.CHIAVEORDINE=odp.CHIAVE" _
                & " WHERE (ril.DITTA IS NULL OR ril.DITTA='' OR ril.DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND (ril.STATO IS NULL OR ril.STATO='')" _
                & " AND ril.CODICECOMMESSA='" & Replace(CodiceCommessa, "'", "''") & "' AND ril.CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "' AND ril.CHIAVECOMPONENTE=0" _
                & " AND ril.QUANTITA=0 AND ril.REPARTO IN (" _
                & "     SELECT rep.CODICE FROM an_prz_reparti rep" _
                & "     WHERE (rep.DITTA IS NULL OR rep.DITTA = '' OR rep.DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (rep.STATO IS NULL OR rep.STATO = '')" _
                & "     AND rep.TIPO = " & FunzioniAnagrafiche.TipoReparto.PreventivazioneProdotto _
                & " )" _
                & " AND odp.QUANTITAVERSATA=0"

            ' A DateTime Optional that defaults to Nothing equals DateTime.MinValue, so an omitted
            ' bound adds no filter. Both bounds are cut to midnight: the lower one is inclusive
            ' and the upper one exclusive, so Da = day 1 and A = day 3 keep recordings that start
            ' on days 1 and 2.
            If FiltroDataDa <> Nothing Then
                SQL &= " AND ril.DATAORAINIZIO >= '" & FiltroDataDa.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If FiltroDataA <> Nothing Then
                SQL &= " AND ril.DATAORAINIZIO < '" & FiltroDataA.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            dtrODP = Utility.GetIEnumerator(DBDataRead, SQL, Nothing)

            If dtrODP Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQL)

            ' An aggregate query yields one row, and COALESCE turns an empty match into 0; the (0,
            ' 0) branch covers an enumerator that returns no rows.
            If dtrODP.MoveNext Then
                Return New Tuple(Of Decimal, Decimal)(dtrODP.Current.Item("COSTOMANODOPERA"), dtrODP.Current.Item("COSTOMACCHINA"))
            Else
                Return New Tuple(Of Decimal, Decimal)(0, 0)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing


        End Try
    End Function

    ''' <summary>
    ''' Works out the machine and labour cost charged to a deposit. It adds the costs of the
    ''' preceding internal phases, back to the last earlier deposit phase, to the deposit phase's
    ''' own costs, divides by the units recorded on the deposit phase and multiplies by the
    ''' deposited quantity. Returns (machine, labour), the reverse order of the previous method, and
    ''' (-1, -1) signals an error.
    ''' </summary>
    Public Function CalcolaPrezzoTotaleOreLavVersamento(ByRef dbDataRead As OdbcConnection,
                                                        objVersamento As VersamentoProduzione) As Tuple(Of Decimal, Decimal)
        Try
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            Dim objImpiantoVersamento As New FunzioniAnagrafiche.ImpiantoProduzione
            Dim CostoTotaleMacchina As Decimal = 0
            Dim CostoTotaleManodopera As Decimal = 0
            Dim QtaTotaleVersamento As Decimal = 0

            Dim ListaFasiCommessa = RecuperaFasidiProduzioneDaChiaveOrdine(dbDataRead, objVersamento.ChiaveOrdine)
            ' List.Find gives the type's default when no phase matches; the key check below, or
            ' access through an empty reference, then ends in the catch.
            Dim objFaseVersamento = ListaFasiCommessa.Find(Function(p) p.Chiave = objVersamento.ChiaveFase)


            If objFaseVersamento.Chiave <= 0 Then Throw New Exception("er_objFaseVersamento_" & objVersamento.ChiaveFase)

            ' Phases are taken in list order and the walk stops at the deposit phase, so phases
            ' listed after it are never considered, even if their sequence is lower.
            For Each ObjFaseOrdProd In ListaFasiCommessa
                If ObjFaseOrdProd.Chiave = objFaseVersamento.Chiave Then
                    ' Only the deposit phase's own recorded units divide the cost.
                    QtaTotaleVersamento = 0

                    ' Only recordings with positive hours add cost and units.
                    Dim RilevazioniFase As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveFase(dbDataRead, ObjFaseOrdProd.Chiave)

                    If RilevazioniFase.Count > 0 Then
                        For Each rilev In RilevazioniFase
                            If rilev.TotaleOre > 0 Then
                                CostoTotaleMacchina += rilev.CostoTotaleMacchina
                                CostoTotaleManodopera += rilev.CostoTotaleManodopera
                                QtaTotaleVersamento += rilev.Quantita
                            End If
                        Next
                    End If
                    Exit For
                Else

                    ' An internal phase with no deposit warehouse of its own, sequenced no later
                    ' than the deposit phase, contributes its costs. Its units are also added, but
                    ' they are wiped when the deposit phase is reached.
                    If ObjFaseOrdProd.MagazzinoVersamento = "" AndAlso ObjFaseOrdProd.Sequenza <= objFaseVersamento.Sequenza AndAlso Not ObjFaseOrdProd.OperazioneEsterna Then


                        Dim RilevazioniFase As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveFase(dbDataRead, ObjFaseOrdProd.Chiave)

                        If RilevazioniFase.Count > 0 Then
                            For Each rilev In RilevazioniFase
                                If rilev.TotaleOre > 0 Then
                                    CostoTotaleMacchina += rilev.CostoTotaleMacchina
                                    CostoTotaleManodopera += rilev.CostoTotaleManodopera
                                    QtaTotaleVersamento += rilev.Quantita
                                End If
                            Next
                        End If

                    ElseIf ObjFaseOrdProd.MagazzinoVersamento <> "" AndAlso ObjFaseOrdProd.Sequenza < objFaseVersamento.Sequenza Then

                        ' An earlier phase that itself deposits to a warehouse restarts all the
                        ' sums, so costs before an intermediate deposit are not charged here.
                        ' Example, with the list in sequence order: internal phase 10, depositing
                        ' phase 20, internal phase 30 and deposit phase 40 leave only phases 30
                        ' and 40 counted.
                        CostoTotaleMacchina = 0
                        CostoTotaleManodopera = 0
                        QtaTotaleVersamento = 0

                    End If

                End If

            Next

            ' Example: earlier phases cost 200 machine and 100 labour, and the deposit phase costs
            ' 100 and 50 over 10 recorded units. Depositing 4 units gives 300/10×4 = 120 machine
            ' and 150/10×4 = 60 labour. With no cost or no recorded units, the unscaled totals are
            ' returned.
            If (CostoTotaleMacchina + CostoTotaleManodopera) > 0 AndAlso QtaTotaleVersamento > 0 Then
                CostoTotaleMacchina = (CostoTotaleMacchina / QtaTotaleVersamento) * objVersamento.Quantita
                CostoTotaleManodopera = (CostoTotaleManodopera / QtaTotaleVersamento) * objVersamento.Quantita
            End If

            Return New Tuple(Of Decimal, Decimal)(CostoTotaleMacchina, CostoTotaleManodopera)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New Tuple(Of Decimal, Decimal)(-1, -1)

        Finally

        End Try


    End Function


#Region "Blocchi"


    ''' <summary>
    ''' Controlla blocchi movimentazione su elementi e contratti di un ordine.
    ''' </summary>
    ''' <param name="Azione"></param>
    ''' <param name="Elemento"></param>
    ''' <returns></returns>
    Public Function ControllaBlocchi(ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveFase As Integer) As Collections.Hashtable

        ' This overload opens its own connection on the company database and runs without a
        ' transaction. An exception here, such as a failed open, returns the empty table created
        ' above, which has none of the category keys.
        Dim DBData As New OdbcConnection
        Dim Ris As New Collections.Hashtable
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Ris = Me.ControllaBlocchi(DBData, DBDataTran, Azione, Elemento, Prodotto, ChiaveFase)
            DBData.Close()
            ControllaBlocchi = Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaBlocchi = Ris
        Finally
            ' Closes the connection on every path, including when the open or the check failed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' This overload uses a connection the caller owns, with no transaction, and leaves that
    ''' connection open.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveFase As Integer) As Collections.Hashtable

        Dim Ris As New Collections.Hashtable
        Try

            Ris = Me.ControllaBlocchi(DBData, Nothing, Azione, Elemento, Prodotto, ChiaveFase)
            ControllaBlocchi = Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaBlocchi = Ris
        End Try

    End Function

    ''' <summary>
    ''' Builds the result as a Hashtable keyed by TipoBloccoMov, with one inner Hashtable each for
    ''' single-function, warning, error and ERR results, filled by the check methods. An unknown
    ''' Azione returns the four empty tables. On any exception the result is replaced by a table
    ''' holding only ERR, as an ArrayList with one 'er_controllablocchi' ResultBlk.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, ByVal ChiaveFase As Integer) As Collections.Hashtable

        Dim w As New Collections.Hashtable
        Try

            Dim W2 As New FunzioniPegasoWeb(Login)

            w.Add(TipoBloccoMov.FunzioneSingola, New Collections.Hashtable)
            w.Add(TipoBloccoMov.Avviso, New Collections.Hashtable)
            w.Add(TipoBloccoMov.Errore, New Collections.Hashtable)
            w.Add(TipoBloccoMov.ERR, New Collections.Hashtable)
            Select Case Azione
                Case "inserisciordine"
                    ' A new order is checked on the product alone; ChiaveFase 0 keeps the check
                    ' from resolving a phase.
                    ControllaBlocchi_ProdottoOrdineProduzione(DBData, DBDataTran, w, FunzioniPegasoWeb.BloccoMov_Funzione.OrdPrz, Prodotto, 0)
                Case "creacontolavorodafase"

                    ' The subcontract element is checked first.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, w, FunzioniPegasoWeb.BloccoMov_Funzione.OrdPrz, Elemento)

                    ' The product is checked only when the element produced no error. If the
                    ' element check itself failed, w no longer holds Errore, so Count throws here
                    ' and the catch below returns the ERR-only table.
                    If w.Item(TipoBloccoMov.Errore).Count = 0 AndAlso w.Item(TipoBloccoMov.ERR).Count = 0 Then

                        ControllaBlocchi_ProdottoOrdineProduzione(DBData, DBDataTran, w, FunzioniPegasoWeb.BloccoMov_Funzione.OrdPrz, Prodotto, ChiaveFase)

                    End If

            End Select
            ControllaBlocchi = w

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            w = New Collections.Hashtable
            Dim aTmp As New ResultBlk
            aTmp.Messaggi = "er_controllablocchi"
            Dim listaErr As New ArrayList
            listaErr.Add(aTmp)
            w.Add(TipoBloccoMov.ERR, listaErr)
            ControllaBlocchi = w
        End Try

    End Function
    ''' <summary>
    ''' Checks the movement block for one an_enti code and files the ResultBlk under 'EL_' plus the
    ''' code. Messages containing 'be_' go to errors, 'ba_' to warnings, and all others to
    ''' single-function results. An element already filed in any of the three is not checked again.
    ''' On failure HashControlli is replaced by a table holding only ERR, which the caller sees
    ''' through ByRef.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Collections.Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal Elemento As String)

        Try

            Dim W2 As New FunzioniPegasoWeb(Login)

            Dim HTFunz As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.FunzioneSingola)
            Dim HTErrore As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.Errore)
            Dim HTAvviso As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.Avviso)
            Dim ATmp As New ResultBlk


            If If(Elemento, "").Trim() <> "" Then
                ATmp.Parametri = Elemento
                ' Parametri2 appends the RAGIONE of the matching an_enti row as ' - name'; this
                ' lookup goes through Login.DBAziendaString, not DBData or the transaction.
                ATmp.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Elemento, "").Trim(), "CODICE", "RAGIONE", True, Nothing, "") & ""
            End If

            ' Runs only when an element code was set above.
            If ATmp.Parametri <> "" Then
                If Not HTFunz.ContainsKey("EL_" & ATmp.Parametri) AndAlso Not HTAvviso.ContainsKey("EL_" & ATmp.Parametri) AndAlso Not HTErrore.ContainsKey("EL_" & ATmp.Parametri) Then
                    ATmp.Nota = ""
                    ATmp.Messaggi = W2.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, ATmp.Parametri, ATmp.Nota)
                    If ATmp.Messaggi.Contains("be_") Then
                        HTErrore.Add("EL_" & ATmp.Parametri, ATmp.Clone)
                    ElseIf ATmp.Messaggi.Contains("ba_") Then
                        HTAvviso.Add("EL_" & ATmp.Parametri, ATmp.Clone)
                    Else
                        HTFunz.Add("EL_" & ATmp.Parametri, ATmp.Clone)
                    End If
                End If
            End If
            ' The inner tables were changed in place, so these assignments store the same
            ' references back.
            HashControlli.Item(TipoBloccoMov.FunzioneSingola) = HTFunz
            HashControlli.Item(TipoBloccoMov.Avviso) = HTAvviso
            HashControlli.Item(TipoBloccoMov.Errore) = HTErrore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Collections.Hashtable
            Dim blkErrore As New ResultBlk
            blkErrore.Messaggi = "er_controllablocchi"
            Dim listaErr As New ArrayList
            listaErr.Add(blkErrore)
            HashControlli.Item(TipoBloccoMov.ERR) = listaErr
        End Try

    End Sub

    ''' <summary>
    ''' Esegue il controllo dei blocchi di movimentazione sul prodotto, sulle fasi di lavorazione, sui materiali, sulle attrezzature, i collaudi ed i documenti associati.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="HashControlli"></param>
    ''' <param name="FunzioneDaControllare"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="ChiaveFase">la chiave della fase di produzione. passare 0 se si vuole controllare solo il prodotto o i documenti ed i collaudi agganciati al prodotto.</param>
    Public Sub ControllaBlocchi_ProdottoOrdineProduzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Collections.Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal Prodotto As String, ByVal ChiaveFase As Integer)

        Try

            Dim W2 As New FunzioniPegasoWeb(Login)

            Dim HTFunz As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.FunzioneSingola)
            Dim HTErrore As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.Errore)
            Dim HTAvviso As Collections.Hashtable = HashControlli.Item(TipoBloccoMov.Avviso)
            Dim ATmp As New ResultBlk


            ' A product code given directly takes precedence. Otherwise a positive ChiaveFase is
            ' followed to its phase and then to its order row to get the product code. With
            ' neither, the check runs with Parametri as ResultBlk leaves it.
            If Prodotto <> "" Then
                ATmp.Parametri = Prodotto
            ElseIf ChiaveFase > 0 Then
                Dim FaseProduzione = RecuperaFasediProduzione(DBData, DBDataTran, ChiaveFase)

                ' A missing phase, or a missing order row below, aborts with the key in the
                ' message and ends in the catch.
                If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)

                Dim OrdineProdotto = RecuperaRigaOrdineProduzione(DBData, DBDataTran, FaseProduzione.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If OrdineProdotto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & FaseProduzione.ChiaveOrdine)

                ATmp.Parametri = OrdineProdotto.CodiceProdotto
            End If
            ATmp.Nota = ""
            ATmp.Messaggi = W2.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ATmp.Parametri, ATmp.Nota)
            ' Unlike the element check, nothing first tests for an existing 'PR_' key, and
            ' Hashtable.Add throws on a duplicate, so checking the same product twice into one
            ' table ends in the catch.
            If ATmp.Messaggi.Contains("be_") Then
                HTErrore.Add("PR_" & ATmp.Parametri, ATmp.Clone)
            ElseIf ATmp.Messaggi.Contains("ba_") Then
                HTAvviso.Add("PR_" & ATmp.Parametri, ATmp.Clone)
            Else
                HTFunz.Add("PR_" & ATmp.Parametri, ATmp.Clone)
            End If

            HashControlli.Item(TipoBloccoMov.FunzioneSingola) = HTFunz
            HashControlli.Item(TipoBloccoMov.Avviso) = HTAvviso
            HashControlli.Item(TipoBloccoMov.Errore) = HTErrore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The caller's table is replaced by one holding only ERR, as an ArrayList, which drops
            ' any results filed before the failure.
            HashControlli = New Collections.Hashtable
            Dim blkErrore As New ResultBlk
            blkErrore.Messaggi = "er_controllablocchi"
            Dim listaErr As New ArrayList
            listaErr.Add(blkErrore)
            HashControlli.Item(TipoBloccoMov.ERR) = listaErr
        End Try

    End Sub


#End Region
#End Region

End Class
