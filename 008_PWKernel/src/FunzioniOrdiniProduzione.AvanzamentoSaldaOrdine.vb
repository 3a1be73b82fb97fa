' Recomputes a production order's progress from its phases and writes the totals and derived
' status back to the order row, optionally forcing the order to finished. It also checks whether
' an order may be settled, and it wraps the settle and delete operations in their own connections
' and transactions. The overloads without connection arguments open a write connection with a
' transaction plus a separate read connection. They delegate to the overload that takes those
' connections, then commit or roll back. The core progress routine sums storage-phase quantities
' and hours, chooses a status, writes it through a private UPDATE helper and, when the result is
' finished-confirmed, closes out components, stock, phases, programs and quality lots. Settling is
' the same progress update with the settle flag on, so both paths share one set of rules.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniProduzione

#Region "Aggiornamento avanzamento"

    ''' <summary>
    ''' Aggiorna l'avanzamento degli ordini di produzione (quantità prodotte, scarti, ore lavorate, etc.)
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare. Se 0 verranno aggiornati tutti gli ordini</param>
    ''' <param name="SaldaRigaOrdine">Indica se la riga d'ordine viene forzata come saldata</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoOrdineProduzione(ByVal ChiaveOrdine As Integer, ByVal SaldaRigaOrdine As Boolean) As Boolean
        ' Write connection that carries the transaction; every change made by the inner overload
        ' is committed or rolled back here as a single unit.
        Dim DBAzienda As New OdbcConnection()
        Dim DBAziendaTran As OdbcTransaction = Nothing
        ' Second connection used for reads outside the transaction, such as phase master-data
        ' lookups and component settling in the inner overload.
        Dim DBAziendaRead As New OdbcConnection()

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            DBAziendaRead.ConnectionString = Login.DBAziendaString
            DBAziendaRead.Open()

            ' A False result from the inner overload is turned into an exception so that the catch
            ' block rolls back everything done on the transaction.
            If AggiornaAvanzamentoOrdineProduzione(DBAziendaRead, DBAzienda, DBAziendaTran, ChiaveOrdine, SaldaRigaOrdine) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")

            DBAziendaTran.Commit()
            DBAzienda.Close()
            DBAziendaRead.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection or beginning the
            ' transaction failed, and then there is nothing to roll back.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed on every path, including a failure before Commit.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBAziendaRead.State <> ConnectionState.Closed Then DBAziendaRead.Close()
        End Try
    End Function


    ''' <summary>
    ''' Aggiorna l'avanzamento degli ordini di produzione (quantità prodotte, scarti, ore lavorate, etc.)
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare. Se 0 verranno aggiornati tutti gli ordini</param>
    ''' <param name="SaldaRigaOrdine">Indica se la riga d'ordine viene forzata come saldata</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoOrdineProduzione(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal SaldaRigaOrdine As Boolean = False) As Boolean

        ' Runs inside the caller's transaction and never commits or rolls back itself; any failure
        ' is logged and returned as False, so the caller decides whether to roll back.
        Try
            Dim App As New FunzioniAnagrafiche(Login)
            ' The order row is read through the transaction connection, so it sees changes already
            ' made earlier in the same transaction.
            Dim RigaOrdine As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A returned key of zero or less is treated as order not found and aborts the update.
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' Running totals are summed only over phases whose master record is flagged as
            ' storage, and they become the order's quantities and hours.
            Dim QuantitaProgrammataAlStoccaggio As Decimal = 0D
            Dim QuantitaProdottaAlStoccaggio As Decimal = 0D
            Dim QuantitaScartiAlStoccaggio As Decimal = 0D
            Dim QuantitaRecuperataAlStoccaggio As Decimal = 0D
            Dim QuantitaNonRecuperataAlStoccaggio As Decimal = 0D
            Dim QuantitaVersataAlStoccaggio As Decimal = 0D
            Dim TotaleOre As Decimal = 0D
            Dim TotOrePausaOr As Decimal = 0D
            Dim TotOrePausaSt As Decimal = 0D
            ' Flags gathered over all phases are used below to pick a status when no phase is
            ' paused, running or in production.
            Dim HaProgrammaRilasciato As Boolean = False
            Dim HaProgrammaProdotto As Boolean = False
            Dim HaProgrammaProdottoAStampaggio As Boolean = False
            Dim HaProgrammiDiversiDaNonIniziato As Boolean = False
            ' The status starts from the stored value, so it stays unchanged when none of the
            ' rules below applies.
            Dim StatoOrdine As StatoOrdineProduzione = RigaOrdine.StatoOrdine
            If RigaOrdine.StatoOrdine <> StatoOrdineProduzione.NonIniziato Then HaProgrammiDiversiDaNonIniziato = True
            Dim StatoOrdineTrovato As Boolean = False

            Dim ElencoFasi As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, RigaOrdine.Chiave)

            Dim AnagraficaFaseProduzione As New FunzioniAnagrafiche.AnagraficaFasediProduzione
            For Each RigaFasi As FasediProduzione In ElencoFasi

                ' A phase without a code gets an empty master record, so it counts toward neither
                ' the storage totals nor the pressing flag. A code that does not resolve to a
                ' master record aborts the whole update.
                If If(RigaFasi.CodiceFase, "").Trim <> "" Then
                    AnagraficaFaseProduzione = App.RecuperaAnagraficaFasediProduzione(dbDataRead, If(RigaFasi.CodiceFase, "").Trim)
                    If If(AnagraficaFaseProduzione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & If(RigaFasi.CodiceFase, "").Trim)
                Else
                    AnagraficaFaseProduzione = New FunzioniAnagrafiche.AnagraficaFasediProduzione
                End If

                If If(AnagraficaFaseProduzione.Codice, "").Trim <> "" AndAlso AnagraficaFaseProduzione.isStoccaggio Then
                    QuantitaProgrammataAlStoccaggio += RigaFasi.QuantitaProgrammata
                    QuantitaProdottaAlStoccaggio += RigaFasi.QuantitaProdotta
                    QuantitaScartiAlStoccaggio += RigaFasi.QuantitaScarti
                    QuantitaRecuperataAlStoccaggio += RigaFasi.QuantitaRecuperata
                    QuantitaNonRecuperataAlStoccaggio += RigaFasi.QuantitaNonRecuperata
                    QuantitaVersataAlStoccaggio += RigaFasi.QuantitaVersata
                    TotaleOre += RigaFasi.TotaleOre
                    TotOrePausaOr += RigaFasi.TotOrePausaOr
                    TotOrePausaSt += RigaFasi.TotOrePausaSt
                End If

                'Definisce lo stato dell'ordine
                If StatoOrdineTrovato = False Then
                    ' The first phase in list order that is paused, running or in production fixes
                    ' the order status, and later phases cannot override it; for example, phases
                    ' Paused then Running give Paused.
                    Select Case RigaFasi.StatoFase
                        Case StatoOrdineProduzione.Pausa
                            StatoOrdine = StatoOrdineProduzione.Pausa
                            StatoOrdineTrovato = True
                        Case StatoOrdineProduzione.Incorso
                            StatoOrdine = StatoOrdineProduzione.Incorso
                            StatoOrdineTrovato = True
                        Case StatoOrdineProduzione.InProduzione
                            StatoOrdine = StatoOrdineProduzione.InProduzione
                            StatoOrdineTrovato = True
                    End Select
                End If

                ' These two flags look at every phase, not only storage phases.
                If RigaFasi.QuantitaProgrammata > 0 Then HaProgrammaRilasciato = True
                If RigaFasi.QuantitaProdotta > 0 Then HaProgrammaProdotto = True
                If If(AnagraficaFaseProduzione.Codice, "").Trim <> "" AndAlso AnagraficaFaseProduzione.isStampaggio = True Then
                    ' A pressing phase counts as produced only while it is not yet
                    ' finished-confirmed and has a positive produced quantity.
                    If RigaFasi.StatoFase <> StatoOrdineProduzione.FinitoConfermato AndAlso RigaFasi.QuantitaProdotta > 0 Then HaProgrammaProdottoAStampaggio = True
                End If

                'Se è attivo il flag "Salda riga ordine", forziamo anche la chiusura delle righe d'ordine dei contoterzisti
                If SaldaRigaOrdine = True AndAlso RigaFasi.OperazioneEsterna = True AndAlso RigaFasi.QuantitaProgrammata > RigaFasi.QuantitaProdotta Then

                    ' Only when settling, and only for external phases with less produced than
                    ' programmed: each linked subcontracting order row with a key above zero is
                    ' unlinked from the phase, and any failed unlink aborts the update.
                    Dim App2 As New FunzioniOrdiniContoLavoro(Login)
                    Dim RigheCL As ArrayList = App2.RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(DBdata, DBdataTran, RigaFasi.Chiave)
                    For Each RigaCL As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In RigheCL
                        If RigaCL.Chiave > 0 Then
                            'Sleghiamo le fasi di produzione e le righe d'ordine di C/L
                            If App2.SlegaRigaOrdineContoLavoroAFaseProduzione(DBdata, DBdataTran, RigaCL.Chiave) = False Then Throw New Exception("er_SlegaRigaOrdineContoLavoroAFaseProduzione")
                        End If
                    Next

                End If

            Next

            ' The quantity rules apply only when no phase set the status above; the branches are
            ' tested in order and the first match wins.
            If StatoOrdineTrovato = False Then

                ' Example: order quantity 100, produced at storage 100, deposited 95, not
                ' recovered 5. Then 100 equals 95 + 5, but 95 is below 100, so the order becomes
                ' In production rather than Finished confirmed.
                If QuantitaProdottaAlStoccaggio >= RigaOrdine.Quantita Then
                    'L'ordine si deve forzare come finito se sono state rispettate le seguenti condizioni:
                    '	- quantità prodotta al fine stampaggio maggiore o uguale alla quantità dell'ordine
                    '	- quantità versata al magazzino maggiore o uguale alla quantità dell'ordine
                    '	- quantità prodotta al fine stampaggio = quantità non recuperata + quantità versata in magazzino
                    If (QuantitaProdottaAlStoccaggio = QuantitaVersataAlStoccaggio + QuantitaNonRecuperataAlStoccaggio) AndAlso (QuantitaVersataAlStoccaggio >= RigaOrdine.Quantita) Then
                        StatoOrdine = StatoOrdineProduzione.FinitoConfermato
                    Else
                        StatoOrdine = StatoOrdineProduzione.InProduzione
                    End If
                ElseIf QuantitaProdottaAlStoccaggio > 0 Then
                    StatoOrdine = StatoOrdineProduzione.InProduzione
                ElseIf HaProgrammaProdottoAStampaggio = True Then
                    StatoOrdine = StatoOrdineProduzione.InFasePrincipale
                ElseIf HaProgrammaProdotto = True Then
                    StatoOrdine = StatoOrdineProduzione.InProduzione
                ElseIf HaProgrammaRilasciato = True Then
                    StatoOrdine = StatoOrdineProduzione.Rilasciato
                ElseIf HaProgrammiDiversiDaNonIniziato = True Then
                    ' Reached only when nothing was programmed or produced and the stored status
                    ' is not not-started. If the stored status is not-started, no branch matches
                    ' and it stays not-started.
                    StatoOrdine = StatoOrdineProduzione.Confermato
                End If

                StatoOrdineTrovato = True
            End If

            'Se è attivo il flag "Salda riga ordine", forziamo lo stato dell'ordine a Finito Confermato
            If SaldaRigaOrdine = True Then StatoOrdine = StatoOrdineProduzione.FinitoConfermato

            'Aggiorniamo data inizio produzione effettiva
            Dim DataInizioProdEffettiva As Integer = RigaOrdine.DataInizioProdEffettiva
            ' The actual start date is recalculated only for a running order or once something has
            ' reached storage; otherwise the stored value is written back unchanged.
            If StatoOrdine = StatoOrdineProduzione.Incorso OrElse QuantitaProdottaAlStoccaggio > 0 Then
                DataInizioProdEffettiva = CalcolaDataInizioProdEffettiva(DBdata, DBdataTran, RigaOrdine.Chiave)
            End If

            'Aggiorniamo data fine produzione effettiva
            Dim DataFineProdEffettiva As Integer = RigaOrdine.DataFineProdEffettiva
            ' Settling always recalculates the end date, because it forces Finished confirmed even
            ' when the storage quantity is below the order quantity.
            If QuantitaProdottaAlStoccaggio >= RigaOrdine.Quantita OrElse StatoOrdine = StatoOrdineProduzione.FinitoConfermato Then
                DataFineProdEffettiva = CalcolaDataFineProdEffettiva(DBdata, DBdataTran, RigaOrdine.Chiave)
            End If

            'Aggiorniamo i dati dell'ordine produzione
            If AggiornaAvanzamentoOrdineProduzione_Dati(DBdata, DBdataTran, ChiaveOrdine, QuantitaProgrammataAlStoccaggio, QuantitaProdottaAlStoccaggio, QuantitaScartiAlStoccaggio, QuantitaRecuperataAlStoccaggio, QuantitaNonRecuperataAlStoccaggio, QuantitaVersataAlStoccaggio, TotaleOre, TotOrePausaOr, TotOrePausaSt, StatoOrdine, SaldaRigaOrdine, DataInizioProdEffettiva, DataFineProdEffettiva) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_Dati")

            '*** A questo punto, se lo stato finale dell'ordine è uguale a "Finito Confermato", proseguiamo ***
            If StatoOrdine = StatoOrdineProduzione.FinitoConfermato Then

                'Se presente aggiorniamo la movimentazione di magazzino
                Dim EsitoCheck As TelnoVan.TelnoVan.stResult = ControllaPresenzaFaseMovimentazioneMagazzino(DBdata, DBdataTran, ChiaveOrdine)
                ' The check has three outcomes. Error aborts the update, and success means the
                ' components and stock are settled. Any other result skips the stock work, but
                ' phases, programs and lots are still closed below.
                If EsitoCheck = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_ControllaPresenzaFaseMovimentazioneMagazzino_" & ChiaveOrdine)
                If EsitoCheck = TelnoVan.TelnoVan.stResult.Successo Then

                    ' Each bill-of-materials line of the order is settled using both the read
                    ' connection and the transaction.
                    Dim ListaDistinta As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, ChiaveOrdine, "")
                    For Each DistintaOrdine As DistintaOrdine In ListaDistinta
                        'Saldo distinta
                        If SaldaComponenteDistintaOrdineProduzione(dbDataRead, DBdata, DBdataTran, DistintaOrdine) = False Then Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")
                    Next

                    ' Each packaging line of the order is settled inside the transaction.
                    Dim ListaImballaggio As ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, ChiaveOrdine, "")
                    For Each ImballoOrdine As ImballoOrdine In ListaImballaggio
                        'Saldo imballaggio
                        If SaldaComponenteImballoOrdine(DBdata, DBdataTran, ImballoOrdine) = False Then Throw New Exception("er_SaldaComponenteImballoOrdine")
                    Next

                    ' Example: order quantity 100 with 80 deposited gives DiffQuantita 20, so the
                    ' in-process stock of the product in the order's warehouse is lowered by 20.
                    ' This removes the committed quantity still outstanding on the phases.
                    If RigaOrdine.Quantita > QuantitaVersataAlStoccaggio Then
                        'Aggiorniamo le giacenze di magazzino per lo sconto della quantità impegnata sulle singole fasi di produzione
                        Dim AppMagazzino As New FunzioniMagazzino(Login)
                        Dim DiffQuantita As Decimal = RigaOrdine.Quantita - QuantitaVersataAlStoccaggio
                        If AppMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrdine.Magazzino, RigaOrdine.CodiceProdotto, -DiffQuantita, FunzioniMagazzino.TipologiaGiacenza.InLavorazione, False, 0I) = False Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If

                End If

                'Forziamo lo stato delle fasi e dei programmi di produzione a "Finito confermato"
                Dim ParWhere As New Collections.Specialized.StringCollection
                ' The same order-key filter closes both phases and programs. A negative count from
                ' SetFlag is treated as failure, while zero affected rows is accepted.
                ParWhere.Add("CHIAVEORDINE=" & RigaOrdine.Chiave)
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_fasi", "F", "STATOFASE", ParWhere) < 0 Then Throw New Exception("er_dt_ordiniproduzione_fasi")
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_prog", "F", "STATOPROGRAMMA", ParWhere) < 0 Then Throw New Exception("er_dt_ordiniproduzione_fasi")

                'Cicliamo sulle fasi per forzare lo stato delle pedane in "Finito confermato"
                For Each RigaFase As FasediProduzione In ElencoFasi
                    ' For each phase, its quality-control lot record, if any (key above zero), is
                    ' set to finished unless it is already finished. Exactly one row must change.
                    Dim control As New FunzioniControlloQualita(Login)
                    Dim RigaControlloQualita As FunzioniControlloQualita.ControlloQualitaLotti = control.RecuperaControlloQualitaLottoSuFaseProduzione(DBdata, DBdataTran, RigaFase)
                    If RigaControlloQualita.Chiave > 0 Then
                        If RigaControlloQualita.StatoControllo <> FunzioniControlloQualita.StatoControlloQualitaLotti.Finito Then
                            'Forziamo lo stato della pedana a Finito confermato
                            ParWhere = New Collections.Specialized.StringCollection
                            ParWhere.Add("CHIAVE=" & RigaControlloQualita.Chiave)
                            If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "F", "STATOCONTROLLO", ParWhere) <> 1 Then Throw New Exception("er_STATOCONTROLLO")
                        End If
                    End If
                Next

                'Se l'ordine è stato forzato a "Finito confermato" si deve andare a togliere l'impegno a carico prodotti previsto sugli ordini di produzione.
                If EliminaCaricoProduzionePrevistoProgrOrdineProd(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception("er_EliminaCaricoProduzionePrevistoProgrOrdineProd")

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the computed totals, status, settle flag and dates to the order row in one UPDATE.
    ''' User and program are passed as positional ODBC parameters, while the numbers and dates are
    ''' placed directly in the SQL text.
    ''' </summary>
    Private Function AggiornaAvanzamentoOrdineProduzione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal QuantitaProgrammata As Decimal, ByVal QuantitaProdotta As Decimal, ByVal QuantitaScartata As Decimal, ByVal QuantitaRecuperata As Decimal, ByVal QuantitaNonRecuperata As Decimal, ByVal QuantitaVersata As Decimal, ByVal TotaleOre As Decimal, ByVal TotOrePausaOr As Decimal, ByVal TotOrePausaSt As Decimal, ByVal StatoOrdine As StatoOrdineProduzione, ByVal SaldaRigaOrdine As Boolean, ByVal DataInizioProdEffettiva As Integer, ByVal DataFineProdEffettiva As Integer) As Boolean

        Try
            Dim k As Integer
            Dim Sql As String

            Sql = "UPDATE dt_ordprz"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            Sql = Sql & " PWPROGRAMMA=?,"
            ' Each value is rounded to six decimals and any comma is replaced with a dot, so a
            ' culture with a comma decimal separator still yields a numeric SQL literal; for
            ' example, 12,5 becomes 12.5.
            Sql = Sql & " QUANTITAPROGRAMMATA=" & (Math.Round(QuantitaProgrammata, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " QUANTITAPRODOTTA=" & (Math.Round(QuantitaProdotta, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " QUANTITASCARTI=" & (Math.Round(QuantitaScartata, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " QUANTITARECUPERATA=" & (Math.Round(QuantitaRecuperata, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " QUANTITANONRECUPERATA=" & (Math.Round(QuantitaNonRecuperata, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " QUANTITAVERSATA=" & (Math.Round(QuantitaVersata, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " TOTALEORE=" & (Math.Round(TotaleOre, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " TOTOREPAUSAOR=" & (Math.Round(TotOrePausaOr, 6)).ToString.Replace(",", ".") & ","
            Sql = Sql & " TOTOREPAUSAST=" & (Math.Round(TotOrePausaSt, 6)).ToString.Replace(",", ".") & ","
            ' Each handled status maps to a one-letter code. A status not listed here, such as
            ' not-started, adds no STATOORDINE assignment, and the column keeps its current value.
            Select Case StatoOrdine
                Case StatoOrdineProduzione.Confermato
                    Sql = Sql & " STATOORDINE='C',"
                Case StatoOrdineProduzione.Rilasciato
                    Sql = Sql & " STATOORDINE='R',"
                Case StatoOrdineProduzione.Incorso
                    Sql = Sql & " STATOORDINE='I',"
                Case StatoOrdineProduzione.Pausa
                    Sql = Sql & " STATOORDINE='P',"
                Case StatoOrdineProduzione.InProduzione
                    Sql = Sql & " STATOORDINE='V',"
                Case StatoOrdineProduzione.InFasePrincipale
                    Sql = Sql & " STATOORDINE='W',"
                Case StatoOrdineProduzione.FinitoConfermato
                    Sql = Sql & " STATOORDINE='F',"
            End Select
            ' The settle flag is stored as lowercase text, either true or false.
            Sql = Sql & " SALDARIGAORDINE='" & SaldaRigaOrdine.ToString.ToLower & "',"
            Sql = Sql & " DATAINIZIOPRODEFFETTIVA=" & DataInizioProdEffettiva & ","
            Sql = Sql & " DATAFINEPRODEFFETTIVA=" & DataFineProdEffettiva
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine

            Dim cmdWrite As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC parameters bind by position to the two question marks, so their order must
            ' match the SET clause. A Nothing user or program is sent as an empty string.
            cmdWrite.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdWrite.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            k = cmdWrite.ExecuteNonQuery()
            ' Exactly one row must be updated; zero rows, as with an unknown key, or several rows
            ' make the call fail.
            If k <> 1 Then Throw New Exception("er_ModificaMovimentoMagazzino_Dati")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload that opens its own connection without a transaction just for the check.
    ''' </summary>
    Public Function ControllaDatiSaldaOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim res As Boolean = ControllaDatiSaldaOrdineProduzione(DBdata, ChiaveOrdine)
            DBdata.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ControllaDatiSaldaOrdineProduzione(ByVal DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' Delegates to the full overload with no transaction.
            Return ControllaDatiSaldaOrdineProduzione(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no program of the order is running or paused and none has produced
    ''' more than deposited plus not recovered. The first offending program ends the scan, an order
    ''' with no programs passes, and any error also returns False.
    ''' </summary>
    Public Function ControllaDatiSaldaOrdineProduzione(ByVal DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try
            Dim QuantitaOk As Boolean = True
            Dim ArrProgrammi As ArrayList = RecuperaProgrammaProduzioneDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            For Each RigaProgramma As ProgrammaProduzione In ArrProgrammi

                'Controlla se tutti i programmi sono chiusi
                If RigaProgramma.StatoProgramma = StatoOrdineProduzione.Incorso OrElse RigaProgramma.StatoProgramma = StatoOrdineProduzione.Pausa Then
                    QuantitaOk = False
                    Exit For
                End If

                'Controlla se le quantità prodotte sono corrette con i versamenti e i non recuperati
                If RigaProgramma.QuantitaProdotta > (RigaProgramma.QuantitaVersata + RigaProgramma.QuantitaNonRecuperata) Then
                    QuantitaOk = False
                    Exit For
                End If

            Next

            Return QuantitaOk

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Saldo ordine produzione da pagina anagrafica dell'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave univoca dell'ordine produzione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean
        ' Uses the same connection, transaction and rollback handling as the progress wrapper
        ' above, but around the settle path.
        Dim DBAzienda As New OdbcConnection()
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBAziendaRead As New OdbcConnection()

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            DBAziendaRead.ConnectionString = Login.DBAziendaString
            DBAziendaRead.Open()

            If SaldaOrdineProduzione(DBAziendaRead, DBAzienda, DBAziendaTran, ChiaveOrdine) = False Then Throw New Exception("er_ConfermaFineProduzione")

            DBAziendaTran.Commit()
            DBAzienda.Close()
            DBAziendaRead.Close()

            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBAziendaRead.State <> ConnectionState.Closed Then DBAziendaRead.Close()
        End Try
    End Function

    Public Function SaldaOrdineProduzione(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        ' Settling is the progress update with the settle flag on. That forces Finished confirmed,
        ' unlinks subcontracting rows of unfinished external phases and runs every closing step;
        ' no data check is made here.
        Try
            'Andiamo ad aggiornare l'ordine forzandolo come saldato
            If AggiornaAvanzamentoOrdineProduzione(DBdataRead, DBdata, DBdataTran, ChiaveOrdine, True) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


#Region "Elimina Ordine"

    ''' <summary>
    ''' Opens two transactions, one on the company database and one on the archive database, plus a
    ''' read connection, and passes all of them to the overload that does the work.
    ''' </summary>
    Public Function EliminaOrdineProduzione(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection()
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection()
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Dim DBAziendaRead As New OdbcConnection()
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            DBAziendaRead.ConnectionString = Login.DBAziendaString
            DBAziendaRead.Open()

            If EliminaOrdineProduzione(DBAziendaRead, DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveOrdine) = False Then Throw New Exception("er_EliminaOrdineProduzione")

            ' Each transaction is set to Nothing right after its commit, so the catch block only
            ' tries to roll back a transaction that has not been committed yet.
            DBAziendaTran.Commit()
            DBAziendaTran = Nothing
            DBAzienda.Close()

            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBArchivio.Close()

            DBAziendaRead.Close()

            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' All three connections are closed on every path, whether the work succeeded or
            ' failed.
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBAziendaRead.State <> ConnectionState.Closed Then DBAziendaRead.Close()
        End Try

    End Function

#End Region

End Class
