' Applies a manual quantity correction for one product on a job (commessa). It checks the job,
' product, traced lot, warehouse and location, then turns the requested quantity into warehouse
' movements against the job's detail rows and updates those rows' quantities. The validation
' lookups run on one connection. The lot stock step, the detail-row queries and every write run on
' a second connection inside one transaction, which is committed at the end or rolled back in the
' catch block. The caller learns the outcome only through Result: Success, plus a localized
' StrError on failure. Option Strict Off lets the Object values read from DataRow columns feed
' Math.Min and Decimal arithmetic through late-bound conversion.
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Math
Imports System.Security.Cryptography
Imports System.Data
Imports System.Data.Odbc
Imports Newtonsoft.Json
Imports System.Net.Http
Imports TelnoVanWS.Warehouse
Imports TelnoVanWS.InternalCall
Imports PWKernel
Imports System.Linq

Partial Public Class Warehouse
    Implements IWarehouse

    ''' <summary>
    ''' Manual order correction
    ''' Operation type (1 - decrease order total quantity/2 - increase order total quantity)
    ''' </summary>
    ''' <param name="JobCorrection">Job correction data</param>
    ''' <returns>Result object</returns>
    Public Function JobManualCorrection(ByVal JobCorrection As TelnoVanWS.Warehouse.JobManualCorrectionItem) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.JobManualCorrection
        'Inizializzazioni
        Dim Result As New TelnoVanWS.Warehouse.Result()

        ' Localized messages keyed by error code. Each error path looks its key up here and falls
        ' back to the key itself, so a missing entry still gives a non-empty StrError.
        Dim Dictionary As New Dictionary(Of String, String)

        ' Used for the read-only lookups that validate the request, outside the transaction.
        Dim CnLocal As New OdbcConnection
        ' Opened on the same company database string as CnLocal, but it carries TrEsterna. Every
        ' query and write that must commit or roll back together goes through this connection.
        Dim CnEsterna As New OdbcConnection
        ' Starts as Nothing so the catch block can tell whether the transaction had begun before
        ' the failure, and roll it back only then.
        Dim TrEsterna As OdbcTransaction = Nothing

        ' Every failure below is signalled by throwing. The exception text goes to the log, while
        ' the caller receives Result.StrError, which is set just before the throw wherever a
        ' specific reason is shown.
        Try

            'Connessione al database dell`azienda
            CnLocal.ConnectionString = Login.DBAziendaString
            CnLocal.Open()

            'Connessioni addizionali
            CnEsterna.ConnectionString = Login.DBAziendaString
            ' Both connections use Login.DBAziendaString, so the transactional reads below see the
            ' same database as the validations on CnLocal.
            CnEsterna.Open()

            'Transazione addizionali
            TrEsterna = CnEsterna.BeginTransaction

            ' The command text, command, adapter, table and row enumerator are shared by every
            ' query pass below. Each pass rebuilds them before use.
            Dim Comando As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim Adp As OdbcDataAdapter = Nothing
            Dim Dtb As DataTable = Nothing
            Dim Dtr As IEnumerator(Of DataRow) = Nothing

            'Retrieve application parameters
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            'Retrieve dictionary
            Dictionary = Utility.GetDictionary(Trim(ctx.IncomingRequest.Headers.[Get]("Language") & ""), Login.RootPath & "\PWNET\Applications\GestioneMagazzino\Dictionary", "application")
            ' When no dictionary comes back, an empty one is used so every later ContainsKey check
            ' still works. The Language header is trimmed and concatenated with an empty string,
            ' so a missing header becomes an empty language.
            If Dictionary Is Nothing Then Dictionary = New Dictionary(Of String, String)

            'Testata della commessa
            Dim TestataCommessa As PWKernel.FunzioniCommessa.TestataCommessa = FunzioniCommessa.RecuperaTestataCommessa(CnLocal, Trim(JobCorrection.JobCode), False)
            ' A blank Codice on the returned header is how an unknown job is detected. The
            ' requested code is trimmed before the lookup.
            If Trim(TestataCommessa.Codice) = "" Then
                Result.StrError = If(Dictionary.ContainsKey("er_codicecommessa"), Dictionary("er_codicecommessa"), "er_codicecommessa")
                Throw New Exception("er_RecuperaTestataCommessa_" & JobCorrection.JobCode)
            End If

            ' A closed job, one whose DataChiusura holds a valid date, rejects only
            ' DecreaseQuantity. IncreaseQuantity still goes ahead on it.
            If Utility.IsDate(CStr(TestataCommessa.DataChiusura)) AndAlso JobCorrection.OperationType = TelnoVanWS.Warehouse.OperationType.DecreaseQuantity Then
                Result.StrError = If(Dictionary.ContainsKey("er_commessachiusa"), Dictionary("er_commessachiusa"), "er_commessachiusa")
                Throw New Exception("er_CommessaChiusa_" & TestataCommessa.Codice)
            End If

            'Prodotto
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(CnLocal, JobCorrection.ProductCode, False, False)
            ' An unknown product is detected by a blank Codice, the same way as the job. The
            ' logged message carries the job code rather than the product code.
            If Trim(Prodotto.Codice) = "" Then
                Result.StrError = If(Dictionary.ContainsKey("er_codiceprodotto"), Dictionary("er_codiceprodotto"), "er_codiceprodotto")
                Throw New Exception("er_PrelevaProdotto_" & TestataCommessa.Codice)
            End If

            'Informazioni di controllo qualita' per il prodotto
            Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(CnLocal, Prodotto.Codice)

            'Testata lotto codificato
            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto

            ' Lot handling applies only to products whose quality-control parameters exist (Chiave
            ' above zero) and have traceability switched on. For any other product TestataLotto
            ' stays a fresh instance, and its Chiave is what the lot stock step and the movements
            ' later receive.
            If ParametriControlloQualita.Chiave > 0 AndAlso
                ParametriControlloQualita.Tracciabilita = True Then
                ' The request's LotNumber is matched as an internal lot number, together with the
                ' product code.
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(CnLocal, JobCorrection.LotNumber, Prodotto.Codice)
                ' A Chiave of zero or less means no lot was found by internal number. Only then is
                ' the empty-lot fallback below tried.
                If TestataLotto.Chiave <= 0 Then
                    'In caso di lotto vuoto, inserisco al volo un lotto in entrata.
                    'In caso di lotto esistente, lo recupero e verra' utilizzato
                    If JobCorrection.LotNumber = "".PadLeft(LunghezzaNumeroLotto, "0") Then
                        ' Reached only when LotNumber is a string of LunghezzaNumeroLotto zeros,
                        ' the empty-lot case. It is first looked up as an external lot of type
                        ' RispostaDaAcquisto before a new one is created. A non-zero lot number
                        ' that was not found skips all of this and hits the invalid-lot error
                        ' below.
                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(CnLocal, Prodotto.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.RispostaDaAcquisto, JobCorrection.LotNumber, "")
                        If TestataLotto.Chiave <= 0 Then
                            ' Creates an incoming lot header for the product with today's date as
                            ' a yyyyMMdd integer and the requested quantity. Unlike the stock and
                            ' movement calls, it is given neither CnEsterna nor TrEsterna.
                            Dim ChiaveInserimentoLotto As Integer = FunzioniControlloQualita.InserisciTestataLotto(PWKernel.FunzioniControlloQualita.TipoLotto.RispostaDaAcquisto,
                                                                                                                           "",
                                                                                                                           "",
                                                                                                                           Prodotto.Codice,
                                                                                                                           "",
                                                                                                                           CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                                                           0,
                                                                                                                           JobCorrection.Quantity,
                                                                                                                           PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno,
                                                                                                                           0,
                                                                                                                           0,
                                                                                                                           "")
                            ' Rereads the new lot by the key the insert returned, so a failed
                            ' insert shows up as Chiave <= 0 in the check below.
                            TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(CnLocal, ChiaveInserimentoLotto)
                        End If
                    End If
                End If

                ' Covers every way of ending without a lot: an unknown non-zero lot number, or a
                ' failed external lookup followed by a failed insert. The exception text reuses
                ' the product prefix, so only StrError names the lot problem.
                If TestataLotto.Chiave <= 0 Then
                    Result.StrError = If(Dictionary.ContainsKey("er_lottononvalido"), Dictionary("er_lottononvalido"), "er_lottononvalido")
                    Throw New Exception("er_PrelevaProdotto_" & TestataCommessa.Codice)
                End If

                ' Both codes are upper-cased and trimmed before the comparison, so the match
                ' does not depend on case.
                If TestataLotto.CodiceProdotto.ToUpper.Trim <> Prodotto.Codice.ToUpper.Trim Then
                    Result.StrError = If(Dictionary.ContainsKey("er_lottoprodottononcorretto"), Dictionary("er_lottoprodottononcorretto"), "er_lottoprodottononcorretto")
                    Throw New Exception("er_lotto_" & CStr(TestataLotto.Chiave) & "nonAssociatoAProdotto_" & Prodotto.Codice)
                End If
            End If

            'Magazzino
            Dim Magazzino As New PWKernel.FunzioniMagazzino.Magazzino
            ' An explicit warehouse wins. A blank one falls back to the company parameter
            ' MAGAZZINOPRINCIPALE when that is present and non-empty. Otherwise Magazzino stays
            ' empty and fails the check below.
            If Trim(JobCorrection.Warehouse & "") <> "" Then
                Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(CnLocal, JobCorrection.Warehouse)
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "") <> "" Then
                Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(CnLocal, Login.ParametriAziendali("MAGAZZINOPRINCIPALE"))
            End If
            If Trim(Magazzino.Codice) = "" Then
                Result.StrError = If(Dictionary.ContainsKey("er_codicemagazzino"), Dictionary("er_codicemagazzino"), "er_codicemagazzino")
                Throw New Exception("er_RecuperaInformazioniMazzino_" & JobCorrection.Warehouse)
            End If

            'Ubicazione
            Dim Ubicazione As New PWKernel.FunzioniMagazzino.Ubicazione
            ' Site is validated only for warehouses flagged to use locations. For other warehouses
            ' it is still passed, unchecked, to every movement below.
            If Magazzino.Ubicazioni Then
                Ubicazione = FunzioniMagazzino.RecuperaUbicazione(CnLocal, JobCorrection.Site)
                If Trim(Ubicazione.Codice) = "" Then
                    Result.StrError = If(Dictionary.ContainsKey("er_codiceubicazione"), Dictionary("er_codiceubicazione"), "er_codiceubicazione")
                    Throw New Exception("er_RecuperaUbicazione_" & JobCorrection.Site)
                End If
            End If

            ' The traced lot's stock in the warehouse (made when it has none there yet), which the movements move
            Dim ChiaveGiacenzaLotto As Integer = 0
            ' For untraced products ChiaveGiacenzaLotto stays 0 and is passed as such to the
            ' movements. For traced ones the lookup and any insert go through TrEsterna, so they
            ' are part of the same transaction as the movements.
            If TestataLotto.Chiave > 0 Then
                ChiaveGiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(CnEsterna, TrEsterna, TestataLotto.Chiave, Magazzino.Codice).Chiave
                ' Stock is kept per lot and warehouse. When the lot has no stock row in this
                ' warehouse yet, one is created from the lot header's own type, lot numbers and
                ' product.
                If ChiaveGiacenzaLotto <= 0 Then ChiaveGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(CnEsterna, TrEsterna, TestataLotto.Chiave, TestataLotto.TipoLotto, TestataLotto.LottoInterno, TestataLotto.LottoEsterno, TestataLotto.CodiceProdotto, Magazzino.Codice)
                If ChiaveGiacenzaLotto <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto_" & TestataLotto.Chiave & "_" & Magazzino.Codice)
            End If

            Dim ImputazioneInCommessa As Boolean = False

            Select Case FunzioniCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TelnoVan.TelnoVan.TipoOrdine.Nessuno)
                Case PWKernel.FunzioniCommessa.ModalitaCaricoInCommessa.Aggiuntivi, PWKernel.FunzioniCommessa.ModalitaCaricoInCommessa.Anticipi
                    ImputazioneInCommessa = True
            End Select

            'Select case operation type
            Dim CausaleMovimento As New PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino
            ' Both branches build Allocati, which maps a job detail row key (CHIAVE) to the
            ' quantity assigned to that row. JobCorrection.Quantity holds the amount still to
            ' assign and shrinks as rows are filled. The dictionary adds repeat hits on the same
            ' row together across passes.
            Select Case JobCorrection.OperationType
                ' Records quantity into the job under a reason with PrelievoInCommessa behaviour.
                ' For rows that get an allocation, each row's in-job quantity is raised and its
                ' reserved quantity lowered by the allocated amount.
                Case TelnoVanWS.Warehouse.OperationType.DecreaseQuantity

                    'Creo / aggiorno gli allocati sulla commessa in maniera automatica
                    Dim Allocati As New Dictionary(Of Integer, Decimal)

                    'Retrieve movement reason
                    CausaleMovimento = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(CnLocal, PWKernel.FunzioniMagazzino.ComportamentoCausale.PrelievoInCommessa)
                    ' Without a reason of this behaviour no movement can be written, so the
                    ' correction stops before any row is touched.
                    If Trim(CausaleMovimento.Codice) = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & CStr(PWKernel.FunzioniMagazzino.ComportamentoCausale.PrelievoInCommessa))

                    'L'ordine di riconciliazione delle quantita' e' il seguente:
                    '1) Cerco i componenti di anticipo nella commessa che non siano associati ad un pacchetto e che hanno qta prenotata

                    Comando = "SELECT CHIAVE, (QUANTITA-QUANTITAINCOMMESSA) AS QTARIM, QTAPRENOTATA FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                    Comando &= " AND CODICECOMMESSA = ?"
                    ' The leading tab separates this fragment from the previous one just as a
                    ' space would.
                    Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                    Comando &= " AND CODICEPRODOTTO = ?"
                    Comando &= " AND QTAPRENOTATA > 0"
                    Comando &= " ORDER BY LIVELLO"

                    ' Bound to CnEsterna and TrEsterna, so the read sees rows already changed in
                    ' this transaction. ODBC binds the ? markers by position, so the AddWithValue
                    ' calls must stay in marker order; their names are only labels.
                    Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                    Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                    Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-ANTICIPI%")
                    Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                    Adp = New OdbcDataAdapter(Cmd)
                    Dtb = New DataTable
                    Adp.Fill(Dtb)

                    Dtr = Dtb.Rows.GetEnumerator

                    Do While Dtr.MoveNext

                        ' Takes the smallest of three values: the amount still to assign, the
                        ' row's room left (QUANTITA minus QUANTITAINCOMMESSA), and its reserved
                        ' quantity. For example, 10 to assign with QTARIM 6 and QTAPRENOTATA 4
                        ' gives 4, leaving 6 for the next row.
                        Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Math.Min(Dtr.Current("QTARIM"), Dtr.Current("QTAPRENOTATA")))

                        ' Rows that are full, over-filled or have nothing reserved give zero or
                        ' less and are skipped.
                        If Quantita > 0 Then

                            If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                            Else
                                Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                            End If

                            ' Consuming the request here is how later passes and the fallback
                            ' branch know how much is still left.
                            JobCorrection.Quantity -= Quantita

                            ' Stops scanning once the request is covered, leaving later rows
                            ' untouched.
                            If JobCorrection.Quantity <= 0 Then
                                Exit Do
                            End If

                        End If

                    Loop

                    ' Pass 2 runs only if the reserved ANTICIPI quantity did not cover the
                    ' request.
                    If JobCorrection.Quantity > 0 Then

                        '2) Cerco i componenti di anticipo nella commessa che non siano associati ad un pacchetto

                        Comando = "SELECT CHIAVE, (QUANTITA-QUANTITAINCOMMESSA-QTAPRENOTATA) AS QTARIM FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        ' Pass 2 ignores reservations and counts the room left after both in-job
                        ' and reserved quantity. For example, QUANTITA 8, QUANTITAINCOMMESSA 2 and
                        ' QTAPRENOTATA 4 give QTARIM 2. Without the QTAPRENOTATA > 0 filter, the
                        ' rows from pass 1 come back as well.
                        Comando &= " AND CODICECOMMESSA = ?"
                        Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                        Comando &= " AND CODICEPRODOTTO = ?"
                        Comando &= " ORDER BY LIVELLO"

                        Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-ANTICIPI%")
                        Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                        Adp = New OdbcDataAdapter(Cmd)
                        Dtb = New DataTable
                        Adp.Fill(Dtb)

                        Dtr = Dtb.Rows.GetEnumerator

                        Do While Dtr.MoveNext

                            ' A row already given quantity in pass 1 can take more here, and the
                            ' dictionary adds it to the same key.
                            Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Dtr.Current("QTARIM"))

                            If Quantita > 0 Then

                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                                End If

                                JobCorrection.Quantity -= Quantita

                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                            End If

                        Loop

                        ' Any quantity still unassigned after the ANTICIPI rows are full is spread
                        ' over every row this second query returned, regardless of their room
                        ' left. As a result, the ANTICIPI rows absorb the whole request whenever
                        ' the query found at least one row.
                        If JobCorrection.Quantity > 0 AndAlso Dtb.Rows.Count > 0 Then
                            Dim RisultatiRilevati As Integer = Dtb.Rows.Count
                            ' CaricoDefault is the whole share per row. CiclistiRimasti is the
                            ' number of whole units left after those shares, given as one extra
                            ' unit to each of the first rows. CaricoBonus is the fractional part.
                            ' For example, 7.5 over 3 rows gives 2, 1 and 0.5.
                            Dim CaricoDefault As Decimal = Math.Floor(JobCorrection.Quantity / RisultatiRilevati)
                            ' Decimal Mod keeps the fraction (7.5 Mod 3 = 1.5), so Floor is needed
                            ' before the value can serve as a count of rows.
                            Dim CiclistiRimasti As Integer = Convert.ToInt32(Math.Floor(JobCorrection.Quantity Mod RisultatiRilevati))
                            Dim CaricoBonus As Decimal = JobCorrection.Quantity - (CaricoDefault * RisultatiRilevati) - CiclistiRimasti

                            Dim index As Integer = 0, IndiceUltimoRecord As Integer = 0

                            ' Restarts the enumerator over the same table, which still holds the
                            ' pass 2 rows in LIVELLO order.
                            Dtr.Reset()
                            Do While Dtr.MoveNext

                                'Rinvio del rimanente
                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += CaricoDefault
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), CaricoDefault)
                                End If

                                'Carico il ciclista del rimanente di default
                                If index <= CiclistiRimasti - 1 Then
                                    ' The first CiclistiRimasti rows get one extra unit each. For
                                    ' 7.5 over 3 rows, the first row reaches 3 and the others 2
                                    ' before the fraction is placed.
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += 1
                                    JobCorrection.Quantity -= 1
                                End If

                                'Assegno l'indice dell'ultimo riconoscimento
                                If index = CiclistiRimasti Then IndiceUltimoRecord = CInt(Dtr.Current("CHIAVE"))

                                ' After this subtraction on the last row, the amount left equals
                                ' CaricoBonus, so the loop always reaches the end when there is a
                                ' fraction to place. In the 7.5 example the amount goes 7.5, 4.5,
                                ' 2.5, 0.5.
                                JobCorrection.Quantity -= (CaricoDefault)

                                ' Exits early only when the whole units run out before the last
                                ' row. For example, 2 over 3 rows gives CaricoDefault 0: two rows
                                ' get one unit each and the third is never visited.
                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                                index += 1
                            Loop

                            ' The fraction goes to the row at position CiclistiRimasti, the first
                            ' row without an extra unit, whose key was saved in
                            ' IndiceUltimoRecord. In the 7.5 example the second row ends with 2.5
                            ' and the amount left drops to zero.
                            If CaricoBonus > 0 Then
                                'Carico sull'ultimo record il ciclista bonus
                                Allocati(IndiceUltimoRecord) += CaricoBonus
                                JobCorrection.Quantity -= CaricoBonus
                            End If

                        End If

                    End If

                    '3) Cerco i componenti aggiuntivi nella commessa che non siano associati ad un pacchetto e che hanno qta prenotata

                    If JobCorrection.Quantity > 0 Then

                        ' Passes 3 and 4 repeat passes 1 and 2 on AGGIUNTIVI rows. Pass 1 rows are
                        ' a subset of pass 2 rows, and the spread above leaves nothing over
                        ' whenever pass 2 found a row. So these passes only do work when the job
                        ' has no matching ANTICIPI row at all.
                        Comando = "SELECT CHIAVE, (QUANTITA-QUANTITAINCOMMESSA) AS QTARIM, QTAPRENOTATA FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        Comando &= " AND CODICECOMMESSA = ?"
                        Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                        Comando &= " AND CODICEPRODOTTO = ?"
                        Comando &= " AND QTAPRENOTATA > 0"
                        Comando &= " ORDER BY LIVELLO"

                        Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-AGGIUNTIVI%")
                        Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                        Adp = New OdbcDataAdapter(Cmd)
                        Dtb = New DataTable
                        Adp.Fill(Dtb)

                        Dtr = Dtb.Rows.GetEnumerator

                        Do While Dtr.MoveNext

                            ' Same limit as pass 1: the smallest of the amount left, the room left
                            ' and the reserved quantity.
                            Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Math.Min(Dtr.Current("QTARIM"), Dtr.Current("QTAPRENOTATA")))

                            If Quantita > 0 Then

                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                                End If

                                JobCorrection.Quantity -= Quantita

                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                            End If

                        Loop

                    End If

                    '4) Cerco i componenti aggiuntivi nella commessa che non siano associati ad un pacchetto

                    If JobCorrection.Quantity > 0 Then

                        ' Pass 4, like pass 2, uses the room left net of reservations and includes
                        ' rows already filled in pass 3.
                        Comando = "SELECT CHIAVE, (QUANTITA-QUANTITAINCOMMESSA-QTAPRENOTATA) AS QTARIM FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        Comando &= " AND CODICECOMMESSA = ?"
                        Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                        Comando &= " AND CODICEPRODOTTO = ?"
                        Comando &= " ORDER BY LIVELLO"

                        Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-AGGIUNTIVI%")
                        Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                        Adp = New OdbcDataAdapter(Cmd)
                        Dtb = New DataTable
                        Adp.Fill(Dtb)

                        Dtr = Dtb.Rows.GetEnumerator

                        Do While Dtr.MoveNext

                            Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Dtr.Current("QTARIM"))

                            If Quantita > 0 Then

                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                                End If

                                JobCorrection.Quantity -= Quantita

                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                            End If

                        Loop

                        ' Same even spread as for ANTICIPI, here over the AGGIUNTIVI rows, so any
                        ' amount still left ends up on these rows when at least one exists.
                        If JobCorrection.Quantity > 0 AndAlso Dtb.Rows.Count > 0 Then
                            Dim RisultatiRilevati As Integer = Dtb.Rows.Count
                            Dim CaricoDefault As Decimal = Math.Floor(JobCorrection.Quantity / RisultatiRilevati)
                            Dim CiclistiRimasti As Integer = Convert.ToInt32(Math.Floor(JobCorrection.Quantity Mod RisultatiRilevati))
                            Dim CaricoBonus As Decimal = JobCorrection.Quantity - (CaricoDefault * RisultatiRilevati) - CiclistiRimasti

                            Dim index As Integer = 0, IndiceUltimoRecord As Integer = 0

                            Dtr.Reset()
                            Do While Dtr.MoveNext

                                'Rinvio del rimanente
                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += CaricoDefault
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), CaricoDefault)
                                End If

                                'Carico il ciclista del rimanente di default
                                If index <= CiclistiRimasti - 1 Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += 1
                                    JobCorrection.Quantity -= 1
                                End If

                                'Assegno l'indice dell'ultimo riconoscimento
                                If index = CiclistiRimasti Then IndiceUltimoRecord = CInt(Dtr.Current("CHIAVE"))

                                JobCorrection.Quantity -= (CaricoDefault)

                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                                index += 1
                            Loop

                            ' As for ANTICIPI, the fractional part lands on the row at position
                            ' CiclistiRimasti, and the amount left reaches zero.
                            If CaricoBonus > 0 Then
                                'Carico sull'ultimo record il ciclista bonus
                                Allocati(IndiceUltimoRecord) += CaricoBonus
                                JobCorrection.Quantity -= CaricoBonus
                            End If

                        End If

                    End If

                    ' Allocati is empty only in two cases: the requested quantity was not
                    ' positive, or no ANTICIPI or AGGIUNTIVI row for this product passed the
                    ' filters. The even spread adds a key for every row it visits, even with a
                    ' zero share.
                    If Allocati.Count > 0 Then

                        'Creo un movimento per ogni componente allocato
                        For Each Riga As KeyValuePair(Of Integer, Decimal) In Allocati

                            ' Writes one movement per allocated row, dated today as a yyyyMMdd
                            ' integer. The row key is passed both as text and as an integer
                            ' alongside the job code. The movement also carries the lot stock key
                            ' and lot key (both 0 for untraced products) and the request's Site.
                            Dim ChiaveMovimento As Integer = FunzioniMagazzino.InserisciMovimentoMagazzino(CnEsterna, TrEsterna,
                                                                                                                    Magazzino.Codice, Prodotto.Codice, CausaleMovimento, Prodotto.UnitaMisura,
                                                                                                                    CDbl(Riga.Value), 0, CInt(Date.Now.ToString("yyyyMMdd")),
                                                                                                                    "", "", "0", CStr(Riga.Key), 0, 0, "", 0,
                                                                                                                    TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0,
                                                                                                                    TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0,
                                                                                                                    TelnoVan.TelnoVan.TipoFattura.Nessuno, "", 0,
                                                                                                                    TestataCommessa.Codice, Riga.Key, 0, Prodotto.VoceDiCosto,
                                                                                                                    0, ChiaveGiacenzaLotto, TestataLotto.Chiave, 0, "", "", JobCorrection.Site, 0)
                            ' A key of zero or less aborts the whole correction, so the movements
                            ' and row updates already written in this loop go down with the
                            ' transaction rollback.
                            If ChiaveMovimento <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                            'Aggiornamento delle quantita' in commessa
                            If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(CnEsterna,
                                                                                                   TrEsterna,
                                                                                                   Riga.Key,
                                                                                                   PWKernel.FunzioniCommessa.TipoQuantitaInCommessa.Commessa,
                                                                                                   CDbl(Riga.Value)) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & CStr(Riga.Key))
                            End If

                            ' The amount just added to the row's in-job quantity is taken off its
                            ' reserved quantity. This happens for every allocated amount,
                            ' whichever pass assigned it. Both updates must succeed for each row.
                            If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(CnEsterna,
                                                                                                   TrEsterna,
                                                                                                   Riga.Key,
                                                                                                   PWKernel.FunzioniCommessa.TipoQuantitaInCommessa.Prenotato,
                                                                                                   CDbl(-Riga.Value)) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & CStr(Riga.Key))
                            End If

                        Next

                    Else

                        'Recupero le informazioni sulle righe della commessa
                        Dim RigheCommessa As ArrayList = FunzioniCommessa.RecuperaRigheCommessa(CnEsterna,
                                                                                                         TrEsterna,
                                                                                                         TestataCommessa.Codice,
                                                                                                         False)

                        ' Fallback when no row was allocated: a product detail under the job's
                        ' AGGIUNTIVI group is found or created, hung under the first entry
                        ' returned here. A job with no rows therefore cannot be corrected this
                        ' way.
                        If RigheCommessa Is Nothing OrElse RigheCommessa.Count = 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & TestataCommessa.Codice)

                        ' Option Strict Off lets this ArrayList item be assigned to the typed
                        ' variable without an explicit cast.
                        Dim RigaCommessa As PWKernel.FunzioniCommessa.RigaCommessa = RigheCommessa(0)

                        'Routine per la verifica / inserimento / aggiornamento di un componente aggiuntivo
                        Dim DettaglioAggiuntivi As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(CnEsterna, TrEsterna, TestataCommessa.Codice, "", "AGGIUNTIVI")

                        ' The job's AGGIUNTIVI group detail is looked up by job code and the code
                        ' AGGIUNTIVI. When it does not exist, it is inserted under the first row
                        ' with quantity 1 and reread by its new key.
                        If DettaglioAggiuntivi.Chiave <= 0 Then
                            Dim ChiaveRigoAggiuntivi As Integer = FunzioniCommessa.InserisciDettaglioRigaCommessa(CnEsterna,
                                                                                                                           TrEsterna,
                                                                                                                           TestataCommessa.Codice,
                                                                                                                           CStr(RigaCommessa.Chiave),
                                                                                                                           "",
                                                                                                                           "AGGIUNTIVI",
                                                                                                                           1D,
                                                                                                                           False,
                                                                                                                           False,
                                                                                                                           "")
                            If ChiaveRigoAggiuntivi <= 0 Then Throw New Exception("er_InserisciDettaglioAggiunitivi_" & CStr(RigaCommessa.Chiave))

                            DettaglioAggiuntivi = FunzioniCommessa.RecuperaDettaglioRigaCommessa(CnEsterna,
                                                                                                          TrEsterna,
                                                                                                          ChiaveRigoAggiuntivi)
                            If DettaglioAggiuntivi.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_AGGIUNTIVI_" & CStr(ChiaveRigoAggiuntivi))
                        End If

                        ' Looks for this product's detail by passing the AGGIUNTIVI group's key as
                        ' the parent. When there is none, one is inserted with the full requested
                        ' quantity, which is still intact because nothing was allocated.
                        Dim DettaglioCedente As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(CnEsterna,
                                                                                                                                                         TrEsterna,
                                                                                                                                                         DettaglioAggiuntivi.CodiceCommessa, CStr(DettaglioAggiuntivi.Chiave), Prodotto.Codice)
                        If DettaglioCedente.Chiave <= 0 Then
                            Dim ChiaveNuovoAggiuntivo As Integer = FunzioniCommessa.InserisciDettaglioRigaCommessa(CnEsterna,
                                                                                                                            TrEsterna,
                                                                                                                            DettaglioAggiuntivi.CodiceCommessa,
                                                                                                                            CStr(DettaglioAggiuntivi.ChiaveRigaCommessa),
                                                                                                                            CStr(DettaglioAggiuntivi.Chiave),
                                                                                                                            Prodotto.Codice,
                                                                                                                            JobCorrection.Quantity,
                                                                                                                            False,
                                                                                                                            False,
                                                                                                                            "")
                            If ChiaveNuovoAggiuntivo <= 0 Then Throw New Exception("er_InserisciDettaglioAggiunitivi_" & CStr(DettaglioAggiuntivi.Chiave))

                            DettaglioCedente = FunzioniCommessa.RecuperaDettaglioRigaCommessa(CnEsterna,
                                                                                                       TrEsterna,
                                                                                                       ChiaveNuovoAggiuntivo)
                            If DettaglioCedente.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & CStr(ChiaveNuovoAggiuntivo))
                            End If
                        End If

                        ' The single movement in this branch covers the whole requested quantity
                        ' and points at the product detail found or created above. It uses the
                        ' same lot, stock and Site values as the allocated movements.
                        Dim MovimentoCarico As Integer = FunzioniMagazzino.InserisciMovimentoMagazzino(CnEsterna, TrEsterna,
                                                                                                                Magazzino.Codice, Prodotto.Codice, CausaleMovimento, Prodotto.UnitaMisura,
                                                                                                                CDbl(JobCorrection.Quantity), 0, CInt(Date.Now.ToString("yyyyMMdd")),
                                                                                                                "", "", "0", CStr(DettaglioCedente.Chiave), 0, 0, "", 0,
                                                                                                                TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0,
                                                                                                                TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0,
                                                                                                                TelnoVan.TelnoVan.TipoFattura.Nessuno, "", 0,
                                                                                                                DettaglioCedente.CodiceCommessa, DettaglioCedente.Chiave, 0, Prodotto.VoceDiCosto,
                                                                                                                0, ChiaveGiacenzaLotto, TestataLotto.Chiave, 0, "", "", JobCorrection.Site, 0)
                        ' A failed movement aborts everything. After it, only the detail's in-job
                        ' quantity is raised; its reserved quantity is left as it is, unlike the
                        ' allocated path.
                        If MovimentoCarico <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                        'Aggiornamento delle quantita' in commessa
                        If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(CnEsterna,
                                                                                               TrEsterna,
                                                                                               DettaglioCedente.Chiave,
                                                                                               PWKernel.FunzioniCommessa.TipoQuantitaInCommessa.Commessa,
                                                                                               CDbl(JobCorrection.Quantity)) Then
                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_AGGIUNTIVO_" & CStr(DettaglioCedente.Chiave))
                        End If

                    End If

                ' Gives quantity back from the job under a reason with
                ' CaricoDaSpostamentoDaCommessa behaviour. AGGIUNTIVI rows are taken first and
                ' ANTICIPI rows second, and reserved quantities are not touched.
                Case TelnoVanWS.Warehouse.OperationType.IncreaseQuantity

                    'Creo / aggiorno gli allocati sulla commessa in maniera automatica
                    Dim Allocati As New Dictionary(Of Integer, Decimal)

                    'Retrieve movement reason
                    CausaleMovimento = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(CnLocal, PWKernel.FunzioniMagazzino.ComportamentoCausale.CaricoDaSpostamentoDaCommessa)
                    If Trim(CausaleMovimento.Codice) = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & CStr(PWKernel.FunzioniMagazzino.ComportamentoCausale.CaricoDaSpostamentoDaCommessa))

                    'L'ordine di riconciliazione delle quantita' e' il seguente:
                    '1) Cerco i componenti aggiuntivi nella commessa che non siano associati ad un pacchetto

                    Comando = "SELECT CHIAVE, QUANTITAINCOMMESSA FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                    ' Each row can give back at most its current in-job quantity
                    ' (QUANTITAINCOMMESSA); reserved quantity plays no part here.
                    Comando &= " AND CODICECOMMESSA = ?"
                    Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                    Comando &= " AND CODICEPRODOTTO = ?"
                    Comando &= " ORDER BY LIVELLO"

                    Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                    Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                    Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-AGGIUNTIVI%")
                    Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                    Adp = New OdbcDataAdapter(Cmd)
                    Dtb = New DataTable
                    Adp.Fill(Dtb)

                    Dtr = Dtb.Rows.GetEnumerator

                    Do While Dtr.MoveNext

                        ' For example, returning 5 with rows holding 3 and 4 in LIVELLO order
                        ' takes 3 from the first row and 2 from the second.
                        Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Dtr.Current("QUANTITAINCOMMESSA"))

                        If Quantita > 0 Then

                            If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                            Else
                                Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                            End If

                            JobCorrection.Quantity -= Quantita

                            If JobCorrection.Quantity <= 0 Then
                                Exit Do
                            End If

                        End If

                    Loop

                    '3) Cerco i componenti di anticipo in commessa che sono associati ad un pacchetto

                    If JobCorrection.Quantity > 0 Then

                        ' ANTICIPI rows are used only for whatever the AGGIUNTIVI rows could not
                        ' give back.
                        Comando = "SELECT CHIAVE, QUANTITAINCOMMESSA FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        Comando &= " AND CODICECOMMESSA = ?"
                        Comando &= vbTab & "AND CODICECOMPLETO LIKE ?"
                        Comando &= " AND CODICEPRODOTTO = ?"
                        Comando &= " ORDER BY LIVELLO"

                        Cmd = New Odbc.OdbcCommand(Comando, CnEsterna, TrEsterna)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMMESSA", TestataCommessa.Codice & "")
                        Cmd.Parameters.AddWithValue("@CODICECOMPLETO", TestataCommessa.Codice & "-ANTICIPI%")
                        Cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice & "")
                        Adp = New OdbcDataAdapter(Cmd)
                        Dtb = New DataTable
                        Adp.Fill(Dtb)

                        Dtr = Dtb.Rows.GetEnumerator

                        Do While Dtr.MoveNext

                            Dim Quantita As Decimal = Math.Min(JobCorrection.Quantity, Dtr.Current("QUANTITAINCOMMESSA"))

                            If Quantita > 0 Then

                                If Allocati.ContainsKey(CInt(Dtr.Current("CHIAVE"))) Then
                                    Allocati(CInt(Dtr.Current("CHIAVE"))) += Quantita
                                Else
                                    Allocati.Add(CInt(Dtr.Current("CHIAVE")), Quantita)
                                End If

                                JobCorrection.Quantity -= Quantita

                                If JobCorrection.Quantity <= 0 Then
                                    Exit Do
                                End If

                            End If

                        Loop

                    End If

                    ' There is no even spread here. If the rows together hold less than requested,
                    ' the correction fails as a whole and the transaction is rolled back, so no
                    ' movement is kept.
                    If JobCorrection.Quantity > 0 Then
                        Result.StrError = If(Dictionary.ContainsKey("er_quantitanondisponibile"), Dictionary("er_quantitanondisponibile"), "er_quantitanondisponibile")
                        Throw New Exception("er_QuantitaNonDisponibile_" & JobCorrection.JobCode & "_" & JobCorrection.ProductCode)
                    End If

                    ' Allocati can be empty here only when the requested quantity was zero or
                    ' less. That case commits without writing any movement.
                    If Allocati.Count > 0 Then

                        'Creo un movimento per ogni componente allocato
                        For Each Riga As KeyValuePair(Of Integer, Decimal) In Allocati

                            ' Same movement layout as the decrease path, under the increase
                            ' reason, with one movement per row given back.
                            Dim ChiaveMovimento As Integer = FunzioniMagazzino.InserisciMovimentoMagazzino(CnEsterna, TrEsterna,
                                                                                                                    Magazzino.Codice, Prodotto.Codice, CausaleMovimento, Prodotto.UnitaMisura,
                                                                                                                    CDbl(Riga.Value), 0, CInt(Date.Now.ToString("yyyyMMdd")),
                                                                                                                    "", "", "0", CStr(Riga.Key), 0, 0, "", 0,
                                                                                                                    TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0,
                                                                                                                    TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0,
                                                                                                                    TelnoVan.TelnoVan.TipoFattura.Nessuno, "", 0,
                                                                                                                    TestataCommessa.Codice, Riga.Key, 0, Prodotto.VoceDiCosto,
                                                                                                                    0, ChiaveGiacenzaLotto, TestataLotto.Chiave, 0, "", "", JobCorrection.Site, 0)
                            ' After each movement the row's in-job quantity is lowered by the same
                            ' amount; the negative sign is the only difference from the decrease
                            ' path's first update.
                            If ChiaveMovimento <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                            'Aggiornamento delle quantita' in commessa
                            If Not FunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(CnEsterna,
                                                                                                   TrEsterna,
                                                                                                   Riga.Key,
                                                                                                   PWKernel.FunzioniCommessa.TipoQuantitaInCommessa.Commessa,
                                                                                                   CDbl(-Riga.Value)) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & CStr(Riga.Key))
                            End If

                        Next

                    End If

                ' Any OperationType other than the two handled values is rejected. This check
                ' comes only after validation and the lot stock step, so the writes made so far in
                ' TrEsterna end in the rollback too.
                Case Else
                    Result.StrError = If(Dictionary.ContainsKey("er_tipooperazione"), Dictionary("er_tipooperazione"), "er_tipooperazione")
                    Throw New Exception("er_JobCorrection.OperationType_" & CStr(JobCorrection.OperationType))
            End Select

            'Commit
            TrEsterna.Commit()

            'Chiudo le connessioni addizionali
            CnEsterna.Close()

            'Chiusura delle connessioni
            CnLocal.Close()

            ' Success is set only after the commit and both closes, so a failure in any of them
            ' returns Success False instead.
            Result.Success = True
            Return Result

        Catch ex As Exception
            ' Logs the exception under a tag built from the current user. The exception text, not
            ' StrError, carries the technical code.
            Utility.LogRecord(ex, "WebService_JobManualCorrection_" & Login.Utente)

            'Annullo la transazione
            If TrEsterna IsNot Nothing Then TrEsterna.Rollback()

            Result.Success = False
            ' StrError keeps the localized message set before the throw. Failures without one,
            ' such as database errors or failed inserts, report Generic error.
            If Trim(Result.StrError & "") = "" Then Result.StrError = "Generic error"
            Return Result
        Finally

            'Chiusure di sicurezza
            If CnEsterna.State <> ConnectionState.Closed Then CnEsterna.Close()
            ' Finally also runs after the Return statements above, so a connection left open by an
            ' early exception is closed here; connections already closed are skipped.
            If CnLocal.State <> ConnectionState.Closed Then CnLocal.Close()

        End Try

    End Function

End Class
