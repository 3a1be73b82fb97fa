' Splits one saved labour-time record, chosen by the request field chiaverilevazione, across the
' program it came from and other open programs and orders for the same product and production
' line, using the quantities and scrap counts posted in the form per order and program. The source
' record is read together with its defects and pauses, deleted, and rebuilt as one new record per
' target in three passes: the source program, then other open programs, then open orders without a
' program, for which a program is created first. Every pass draws from shared running totals for
' quantity, checked quantity, next start time and the remaining defect codes and pauses, so pass
' order and row order decide who gets what. All writes to the main database share one transaction
' that is committed only when every step succeeds; any failure rolls it back and logs the error.
Imports Siberix.ReportWriter
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices.WindowsRuntime
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Private Sub DistribuisciQuantitaProd()

        ' Connessione carries the single transaction used for all main reads and writes below;
        ' ConnessioneLavoro is opened without a transaction and is passed alongside it to helper
        ' calls and to PrelevaProdotto; Connessione2 reaches the second company database and is
        ' opened only in the MODALITAELCO branch.
        Dim Connessione As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Dim Connessione2 As New System.Data.Odbc.OdbcConnection
        Dim Transazione2 As System.Data.Odbc.OdbcTransaction = Nothing
        Dim ConnessioneLavoro As New Data.Odbc.OdbcConnection
        ' Caches products read by PrelevaProdotto, keyed by product code, so the order pass
        ' fetches each product's weight once however many rows share that code.
        Dim TabellaProdotti As Hashtable
        Dim myRilevazioneOre As FunzioniOrdiniProduzione.RilevazioneOre
        Dim ListaDifettosita As ArrayList
        Dim ListaProgrammi As ArrayList
        Dim QuantitaResidua As Decimal
        Dim QuantitaDifettositaTotale As Decimal
        Dim MedioQuantitaDifettosita As Decimal
        Dim TempoMedioProdUnita As Decimal
        Dim MedioQuantitaControllata As Decimal
        Dim MedioPeso As Decimal
        ' Holds the highest NumeroDifettosita among the source defects; it bounds the interleaving
        ' loop below.
        Dim NomeColonna As Integer
        ' Pool of defect codes with one entry per defective unit, consumed from the front by each
        ' new record in turn.
        Dim ListaCodiciDifettosita As ArrayList

        Dim DataOraInizioProgramma As Date
        Dim QuantitaProgrammaResidua As Decimal
        Dim QuantitaControllataResidua As Decimal
        ' Keys of every record created here, in creation order; the last one receives any pauses
        ' that no window absorbed.
        Dim ListaChiaviRilevazioni As ArrayList
        ' True when the line is listed in one of the scrap-aware parameters, so open quantities in
        ' the queries are measured as produced minus scrap.
        Dim DistribuzioneDifetti As Boolean

        Dim myDifettosita As FunzioniOrdiniProduzione.Difettosita
        Dim y As Integer

        Dim DifettositaConvertita As Integer
        Dim PausaConvertita As Integer
        Dim myPausaRilevazioneOre As FunzioniOrdiniProduzione.PausaRilevazioneOre

        Dim ChiaveRilevazione As Integer

        Try

            TabellaProdotti = New Hashtable

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            ConnessioneLavoro.ConnectionString = Login.DBAziendaString
            ConnessioneLavoro.Open()

            ' A missing or unknown key yields a record whose Chiave is not positive, which is
            ' turned into an exception so the Catch rolls back and logs it.
            myRilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Transazione, Request("chiaverilevazione"))
            If myRilevazioneOre.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")

            Dim myProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione, Transazione, myRilevazioneOre.ChiaveProgramma)
            If myProgramma.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            ' Defects and pauses are loaded before EliminaRilevazioneOre runs further down,
            ' because they are rebuilt from these in-memory copies once the source record is gone.
            ListaDifettosita = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(Connessione, Transazione, myRilevazioneOre.Chiave)

            ' Despite the variable name, this holds the source record's pauses; entries are
            ' dropped from it as new records absorb them.
            ListaProgrammi = FunzioniOrdiniProduzione.RecuperaPauseRilevazioniDaChiaveRilevazione(Connessione, Transazione, myRilevazioneOre.Chiave)

            ' Per-unit ratios used to split the source proportionally. For example TotaleOre 10,
            ' TotOrePausaOr 2 and Quantita 100 give TempoMedioProdUnita 0.08 hours, so a target
            ' given 25 units gets a 2-hour window. A zero Quantita makes the Decimal division
            ' throw, which rolls everything back.
            QuantitaResidua = myRilevazioneOre.Quantita
            QuantitaDifettositaTotale = myRilevazioneOre.TotaleDifettosita
            MedioQuantitaDifettosita = QuantitaDifettositaTotale / QuantitaResidua
            TempoMedioProdUnita = CDec((myRilevazioneOre.TotaleOre - myRilevazioneOre.TotOrePausaOr) / QuantitaResidua)
            MedioQuantitaControllata = myRilevazioneOre.QuantitaControllata / myRilevazioneOre.Quantita
            MedioPeso = myRilevazioneOre.Peso / myRilevazioneOre.Quantita


            NomeColonna = 0
            ListaCodiciDifettosita = New ArrayList
            For Each myDifettosita In ListaDifettosita
                If myDifettosita.NumeroDifettosita > NomeColonna Then NomeColonna = myDifettosita.NumeroDifettosita
            Next

            ' Interleaves the defect codes: pass y adds every code whose count is at least y.
            ' Counts A=2, B=1, C=3 give A,B,C,A,C,C, so early targets receive a mix of defect
            ' kinds rather than all of one kind.
            For y = 1 To NomeColonna
                For Each myDifettosita In ListaDifettosita
                    If myDifettosita.NumeroDifettosita >= y Then ListaCodiciDifettosita.Add(myDifettosita.CodiceDifettosita)
                Next
            Next

            ' Running state shared by all three passes: each new record starts where the previous
            ' one ended, and quantity and checked quantity are drawn down from the source totals.
            DataOraInizioProgramma = myRilevazioneOre.DataOraInizio
            QuantitaProgrammaResidua = myRilevazioneOre.Quantita
            QuantitaControllataResidua = myRilevazioneOre.QuantitaControllata
            ListaChiaviRilevazioni = New ArrayList

            ' The source record is deleted inside the main transaction, so a failure anywhere
            ' later restores it on rollback; its data survives only in myRilevazioneOre and the
            ' lists loaded above.
            If FunzioniOrdiniProduzione.EliminaRilevazioneOre(ConnessioneLavoro, Connessione, Transazione, myRilevazioneOre.Chiave, False, False, False) = False Then Throw New Exception("er_EliminaRilevazioneOre")

            If myRilevazioneOre.Chiave > 0 Then

                ' The form posts one field per target named qprodotta followed by order key,
                ' underscore and program key, e.g. qprodotta12_34. An absent or non-numeric field
                ' makes Decimal.Parse throw and aborts the whole split.
                Dim QuantitaProdottaProgramma As Decimal = Decimal.Parse(Request("qprodotta" & myRilevazioneOre.ChiaveOrdine & "_" & myRilevazioneOre.ChiaveProgramma) & "")
                ' The request is capped at what is left of the source quantity: with 100 left and
                ' 130 requested, 100 is taken and nothing remains for later targets.
                If QuantitaProgrammaResidua < QuantitaProdottaProgramma Then QuantitaProdottaProgramma = QuantitaProgrammaResidua
                QuantitaProgrammaResidua = QuantitaProgrammaResidua - QuantitaProdottaProgramma
                ' A target that receives zero units gets no record and consumes no defects, pauses
                ' or time.
                If QuantitaProdottaProgramma > 0 Then
                    ' Window length is per-unit time times units; the end becomes the next
                    ' target's start, so records are laid end to end from the source's start.
                    Dim PesoProgramma As Decimal = MedioPeso * QuantitaProdottaProgramma
                    Dim TotaleOreProgramma As Decimal = TempoMedioProdUnita * QuantitaProdottaProgramma
                    Dim oDataInizio As Date = DataOraInizioProgramma
                    Dim oTimeSpan As New TimeSpan
                    oTimeSpan = TimeSpan.FromHours(CDbl(TotaleOreProgramma))
                    Dim oDataFine As Date = DataOraInizioProgramma.Add(oTimeSpan) : DataOraInizioProgramma = oDataFine
                    ' The record is first inserted with zero quantities; defects and pauses are
                    ' then attached to its new key, and the modify call further down writes the
                    ' real quantities, checked quantity, weight and final end time.
                    ChiaveRilevazione = FunzioniOrdiniProduzione.InserisciRilevazioneOre(Connessione, Transazione, myRilevazioneOre.ChiaveOrdine, myRilevazioneOre.ChiaveFase, myRilevazioneOre.ChiaveProgramma, myRilevazioneOre.CodiceProdotto, oDataInizio, oDataFine, myRilevazioneOre.CodiceDipendente, myRilevazioneOre.CentroDiLavoro, "", myRilevazioneOre.NumDipendenti, 0, 0, 0, myRilevazioneOre.LineaProduzione, myRilevazioneOre.Reparto, myRilevazioneOre.NumeroMacchine, myRilevazioneOre.CodiceCommessa, False, False, False)                    ' FIXSCARTI
                    If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                    ListaChiaviRilevazioni.Add(ChiaveRilevazione)

                    'AGGIORNA DIFETTOSITA'
                    Dim QuantitaDifetto As Decimal = Decimal.Parse(Request("qscarti" & myRilevazioneOre.ChiaveOrdine & "_" & myRilevazioneOre.ChiaveProgramma) & "")

                    ' Takes codes from the front of the pool, one per defective unit, and counts
                    ' them per code. A fractional request rounds up: 1.5 takes two codes, because
                    ' 0.5 is still above zero. If the pool runs out first, the target simply gets
                    ' fewer defects than asked.
                    Dim MyHash As New Hashtable
                    Dim ListaDaRimuovere As New ArrayList
                    For Each codicedifettosita As String In ListaCodiciDifettosita
                        If QuantitaDifetto > 0 Then
                            If Not MyHash.ContainsKey(codicedifettosita) Then
                                MyHash.Add(codicedifettosita, 1)
                            Else
                                MyHash(codicedifettosita) += 1
                            End If
                            QuantitaDifetto = QuantitaDifetto - 1
                            ListaDaRimuovere.Add(codicedifettosita)
                        Else
                            Exit For
                        End If
                    Next
                    ' Each Remove drops the first occurrence of a code; since the taken codes were
                    ' exactly the front of the pool, this removes that prefix. Removal waits until
                    ' after the loop because changing an ArrayList while enumerating it throws.
                    For Each elemento As String In ListaDaRimuovere
                        ListaCodiciDifettosita.Remove(elemento)
                    Next

                    ' One defect row per distinct code, carrying the count gathered above;
                    ' Hashtable enumeration order decides the insertion order.
                    For Each entry As DictionaryEntry In MyHash
                        DifettositaConvertita = FunzioniOrdiniProduzione.InserisciDifettosita(Connessione, Transazione, myRilevazioneOre.ChiaveOrdine, myRilevazioneOre.ChiaveFase, myRilevazioneOre.ChiaveProgramma, ChiaveRilevazione, entry.Key, entry.Value, False)
                        If DifettositaConvertita <= 0 Then Throw New Exception("er_InserisciDifettosita")
                    Next

                    'AGGIORNA PAUSE
                    Dim newListaProgrammi As ArrayList = ListaProgrammi.Clone
                    ' Iterates the original list and removes from the clone, since removing from a
                    ' list being enumerated throws. A pause moves to this record when it starts
                    ' strictly inside the window; because oDataFine grows with each moved pause, a
                    ' later pause in the list can fall inside the lengthened window too.
                    For Each myTempPausaRilevazioneOre As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In ListaProgrammi
                        If myTempPausaRilevazioneOre.DataOraInizio > CDate(oDataInizio) AndAlso myTempPausaRilevazioneOre.DataOraInizio < CDate(oDataFine) Then
                            'AGGIORNO PAUSA NUOVO PROGRAMMA
                            PausaConvertita = FunzioniOrdiniProduzione.InserisciPausaRilevazioneOre(ConnessioneLavoro, Connessione, Transazione, myRilevazioneOre.ChiaveOrdine, myRilevazioneOre.ChiaveFase, ChiaveRilevazione, myTempPausaRilevazioneOre.DataOraInizio, myTempPausaRilevazioneOre.DataOraFine, myTempPausaRilevazioneOre.Motivazione, False, False, False, False)      'FIXSCARTI
                            If PausaConvertita <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                            ' The window is stretched by the pause's TotaleOre so worked time
                            ' stays equal to the per-unit share, and the next target starts after
                            ' the stretched end.
                            oTimeSpan = New TimeSpan
                            oTimeSpan = TimeSpan.FromHours(CDbl(myTempPausaRilevazioneOre.TotaleOre))
                            oDataFine = oDataFine.Add(oTimeSpan)
                            DataOraInizioProgramma = oDataFine
                            newListaProgrammi.Remove(myTempPausaRilevazioneOre)
                        End If
                    Next
                    ' Pauses moved here leave the pool, so later targets cannot take them again.
                    ListaProgrammi = newListaProgrammi.Clone

                    Dim QuantitaControllata As Decimal = 0
                    ' Checked quantity is proportional to units and capped by what remains of the
                    ' source's QuantitaControllata, so the total handed out never exceeds it.
                    QuantitaControllata = MedioQuantitaControllata * QuantitaProdottaProgramma
                    If QuantitaControllataResidua < QuantitaControllata Then QuantitaControllata = QuantitaControllataResidua
                    QuantitaControllataResidua = QuantitaControllataResidua - QuantitaControllata

                    ' QuantitaSpecifica is split in the same proportion, e.g. 25 of 100 units
                    ' gives a quarter of it. The modify call that follows then writes final dates,
                    ' quantities and PesoProgramma onto the new record.
                    Dim QS As Decimal = (QuantitaProdottaProgramma / myRilevazioneOre.Quantita) * myRilevazioneOre.QuantitaSpecifica

                    'ECCO IL PROGRAMMA CORRENTE
                    If FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(ConnessioneLavoro, Connessione, Transazione, ChiaveRilevazione, oDataInizio, oDataFine, myRilevazioneOre.NumDipendenti, myRilevazioneOre.CodiceDipendente, QuantitaProdottaProgramma, QS, QuantitaControllata, "", myRilevazioneOre.NumeroMacchine, True, True, True, PesoProgramma) = False Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")

                End If

            End If

            ' The three parameters are strings searched with IndexOf for the line code, so a code
            ' that is a substring of a listed code also matches, and an empty line code matches
            ' any present parameter, since IndexOf of an empty string returns 0.
            DistribuzioneDifetti = False
            If ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTACONDOC") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTACONDOC").Trim.IndexOf(myRilevazioneOre.LineaProduzione & "") <> -1 Then
                DistribuzioneDifetti = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTA") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTA").Trim.IndexOf(myRilevazioneOre.LineaProduzione) <> -1 Then
                DistribuzioneDifetti = True
            ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOCONTASCARTI") AndAlso ListaParametri("ELCOLINEAVERSAMENTOCONTASCARTI").Trim.IndexOf(myRilevazioneOre.LineaProduzione) <> -1 Then
                DistribuzioneDifetti = True
            End If

            ' Second pass: other programs of the same product and line, excluding the source
            ' program, still short of their quantity and not in state F, whose order is also open
            ' or is the source order.
            Dim oStringaOrdini As String = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            oStringaOrdini &= "dt_ordprz_prog.CHIAVE as CHIAVEPROGRAMMA,dt_ordprz_prog.DATAINIZIO,dt_ordprz_prog.QUANTITA as QUANTITAPROGRAMMA,dt_ordprz_prog.IMPIANTO,dt_ordprz_prog.STATOPROGRAMMA,dt_ordprz_prog.CHIAVEFASE,"
            ' With DistribuzioneDifetti, produced quantities are net of scrap, so a program with
            ' scrap counts as more open and can receive units.
            If DistribuzioneDifetti Then
                oStringaOrdini &= "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE," ' FIXSCARTI
                oStringaOrdini &= "(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) as QUANTITAPRODOTTAPROGRAMMA" ' FIXSCARTI
            Else
                oStringaOrdini &= "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE," ' FIXSCARTI
                oStringaOrdini &= "dt_ordprz_prog.QUANTITAPRODOTTA as QUANTITAPRODOTTAPROGRAMMA" ' FIXSCARTI
            End If

            oStringaOrdini &= " FROM dt_ordprz inner join dt_ordprz_prog ON dt_ordprz_prog.CHIAVEORDINE=dt_ordprz.CHIAVE"

            ' ODBC placeholders are positional: the three parameters added below must stay in this
            ' order, whatever names they carry.
            oStringaOrdini &= " WHERE  dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            oStringaOrdini &= " AND dt_ordprz_prog.CHIAVE<>?"
            If DistribuzioneDifetti Then
                oStringaOrdini &= " AND dt_ordprz_prog.QUANTITA>(dt_ordprz_prog.QUANTITAPRODOTTA - dt_ordprz_prog.QUANTITASCARTI) AND dt_ordprz_prog.STATOPROGRAMMA<>'F'" ' FIXSCARTI
                ' The source order key is concatenated as a number, letting programs of that order
                ' through even when the order itself is already full or closed.
                oStringaOrdini &= " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & myRilevazioneOre.ChiaveOrdine & ")" ' FIXSCARTI
            Else
                oStringaOrdini &= " AND dt_ordprz_prog.QUANTITA>dt_ordprz_prog.QUANTITAPRODOTTA AND dt_ordprz_prog.STATOPROGRAMMA<>'F'"
                oStringaOrdini &= " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.STATOORDINE<>'F') OR dt_ordprz.CHIAVE=" & myRilevazioneOre.ChiaveOrdine & ")"
            End If
            ' Programs are served earliest start first, then by requested delivery date; since the
            ' quantity pool drains row by row, this order decides who receives units.
            oStringaOrdini &= " ORDER BY dt_ordprz_prog.DATAINIZIO,dt_ordprz.DATACONSEGNARICHIESTA"
            Dim oCommand As New Odbc.OdbcCommand(oStringaOrdini, Connessione, Transazione)
            oCommand.Parameters.AddWithValue("CODICEPRODOTTO", myRilevazioneOre.CodiceProdotto & "")
            oCommand.Parameters.AddWithValue("LINEAPRODUZIONE", myRilevazioneOre.LineaProduzione & "")
            oCommand.Parameters.AddWithValue("CHIAVEPROGRAMMA", myRilevazioneOre.ChiaveProgramma)
            Dim oAdapter As New Odbc.OdbcDataAdapter(oCommand)
            Dim oDataTable As New DataTable
            ' Fill loads all rows before the loop, so the inserts and updates run inside it on the
            ' same connection and transaction do not clash with an open reader.
            oAdapter.Fill(oDataTable)
            Dim oDataReader As Data.IDataReader = oDataTable.CreateDataReader
            While oDataReader.Read

                'CONTROLLO PRIMA PROGRAMMI
                Dim QuantitaProdottaProgramma As Decimal = Decimal.Parse(Request("qprodotta" & oDataReader("CHIAVEORDINE") & "_" & oDataReader("CHIAVEPROGRAMMA")) & "")
                If QuantitaProgrammaResidua < QuantitaProdottaProgramma Then QuantitaProdottaProgramma = QuantitaProgrammaResidua
                ' Weight uses the source's per-unit weight; it is computed before the zero check
                ' but only used when units are assigned.
                Dim PesoProgramma As Decimal = MedioPeso * QuantitaProdottaProgramma
                QuantitaProgrammaResidua = QuantitaProgrammaResidua - QuantitaProdottaProgramma

                If QuantitaProdottaProgramma > 0 Then

                    Dim TotaleOreProgramma As Decimal = TempoMedioProdUnita * QuantitaProdottaProgramma
                    Dim oDataInizio As Date = DataOraInizioProgramma
                    Dim oTimeSpan As New TimeSpan
                    oTimeSpan = TimeSpan.FromHours(CDbl(TotaleOreProgramma))
                    Dim oDataFine As Date = DataOraInizioProgramma.Add(oTimeSpan) : DataOraInizioProgramma = oDataFine

                    ' FIXSCARTI
                    ChiaveRilevazione = FunzioniOrdiniProduzione.InserisciRilevazioneOre(Connessione, Transazione, oDataReader("CHIAVEORDINE"), oDataReader("CHIAVEFASE"), oDataReader("CHIAVEPROGRAMMA"), oDataReader("CODICEPRODOTTO"), oDataInizio, oDataFine, myRilevazioneOre.CodiceDipendente, myRilevazioneOre.CentroDiLavoro, "", myRilevazioneOre.NumDipendenti, 0, 0, 0, myRilevazioneOre.LineaProduzione, myRilevazioneOre.Reparto, myRilevazioneOre.NumeroMacchine, myRilevazioneOre.CodiceCommessa, False, False, False)                    ' FIXSCARTI
                    ' The new record belongs to the row's order, phase, program and product, while
                    ' worker, work center, line, department, machines and job code are copied from
                    ' the source.
                    If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                    ListaChiaviRilevazioni.Add(ChiaveRilevazione)

                    'AGGIORNA DIFETTOSITA'
                    Dim QuantitaDifetto As Decimal = Decimal.Parse(Request("qscarti" & oDataReader("CHIAVEORDINE") & "_" & oDataReader("CHIAVEPROGRAMMA")) & "")

                    ' Defects come from the same shared pool as the first pass, so whatever
                    ' earlier targets took is no longer available here.
                    Dim MyHash As New Hashtable
                    Dim ListaDaRimuovere As New ArrayList
                    For Each codicedifettosita As String In ListaCodiciDifettosita
                        If QuantitaDifetto > 0 Then
                            If Not MyHash.ContainsKey(codicedifettosita) Then
                                MyHash.Add(codicedifettosita, 1)
                            Else
                                MyHash(codicedifettosita) += 1
                            End If
                            QuantitaDifetto = QuantitaDifetto - 1
                            ListaDaRimuovere.Add(codicedifettosita)
                        Else
                            Exit For
                        End If
                    Next
                    For Each elemento As String In ListaDaRimuovere
                        ListaCodiciDifettosita.Remove(elemento)
                    Next

                    For Each entry As DictionaryEntry In MyHash
                        ' Defect rows are filed under the row's order, phase and program, not the
                        ' source's.
                        DifettositaConvertita = FunzioniOrdiniProduzione.InserisciDifettosita(Connessione, Transazione, oDataReader("CHIAVEORDINE"), oDataReader("CHIAVEFASE"), oDataReader("CHIAVEPROGRAMMA"), ChiaveRilevazione, entry.Key, entry.Value, False)
                        If DifettositaConvertita <= 0 Then Throw New Exception("er_InserisciDifettosita")
                    Next

                    'AGGIORNA PAUSE
                    Dim newListaProgrammi As ArrayList = ListaProgrammi.Clone
                    ' Pause handling matches the first pass; only pauses still left in the pool
                    ' can move to this record.
                    For Each myTempPausaRilevazioneOre As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In ListaProgrammi
                        If myTempPausaRilevazioneOre.DataOraInizio > CDate(oDataInizio) AndAlso myTempPausaRilevazioneOre.DataOraInizio < CDate(oDataFine) Then
                            'AGGIORNO PAUSA NUOVO PROGRAMMA
                            PausaConvertita = FunzioniOrdiniProduzione.InserisciPausaRilevazioneOre(ConnessioneLavoro, Connessione, Transazione, oDataReader("CHIAVEORDINE"), oDataReader("CHIAVEFASE"), ChiaveRilevazione, myTempPausaRilevazioneOre.DataOraInizio, myTempPausaRilevazioneOre.DataOraFine, myTempPausaRilevazioneOre.Motivazione, False, False, False, False)      ' FIXSCARTI
                            If PausaConvertita <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                            oTimeSpan = New TimeSpan
                            oTimeSpan = TimeSpan.FromHours(CDbl(myTempPausaRilevazioneOre.TotaleOre))
                            oDataFine = oDataFine.Add(oTimeSpan)
                            DataOraInizioProgramma = oDataFine
                            newListaProgrammi.Remove(myTempPausaRilevazioneOre)
                        End If
                    Next
                    ListaProgrammi = newListaProgrammi.Clone


                    ' Checked quantity keeps drawing from the same residual used by earlier
                    ' targets.
                    Dim QuantitaControllata As Decimal = 0
                    QuantitaControllata = MedioQuantitaControllata * QuantitaProdottaProgramma
                    If QuantitaControllataResidua < QuantitaControllata Then QuantitaControllata = QuantitaControllataResidua
                    QuantitaControllataResidua = QuantitaControllataResidua - QuantitaControllata

                    ' Same QS proportion and final modify call as the first pass, applied to this
                    ' row's new record.
                    Dim QS As Decimal = (QuantitaProdottaProgramma / myRilevazioneOre.Quantita) * myRilevazioneOre.QuantitaSpecifica

                    If FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(ConnessioneLavoro, Connessione, Transazione, ChiaveRilevazione, oDataInizio, oDataFine, myRilevazioneOre.NumDipendenti, myRilevazioneOre.CodiceDipendente, QuantitaProdottaProgramma, QS, QuantitaControllata, "", myRilevazioneOre.NumeroMacchine, True, True, True, PesoProgramma) = False Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")

                End If
            End While
            ' Closing the reader over the DataTable leaves the connection untouched; it stays open
            ' for the order pass.
            oDataReader.Close()

            ' QUINDI INSERISCO ORDINI
            oStringaOrdini = "SELECT dt_ordprz.CHIAVE as CHIAVEORDINE,dt_ordprz.NUMEROORDINE,dt_ordprz.DATAORDINE,dt_ordprz.STATOORDINE,dt_ordprz.CODICEPRODOTTO,dt_ordprz.DATACONSEGNARICHIESTA,dt_ordprz.QUANTITA as QUANTITAORDINE,"
            ' Third pass: orders of the product and line whose QUANTITA exceeds
            ' QUANTITAPROGRAMMATA and whose state is not F; other orders must also be short of
            ' produced quantity, net of scrap when DistribuzioneDifetti holds, while the source
            ' order needs only the unprogrammed quantity.
            If DistribuzioneDifetti Then oStringaOrdini &= "(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) as QUANTITAPRODOTTAORDINE," Else oStringaOrdini &= "dt_ordprz.QUANTITAPRODOTTA as QUANTITAPRODOTTAORDINE," ' FIXSCARTI
            ' Program columns are constants so rows match the second pass's shape: CHIAVEPROGRAMMA
            ' 0 makes the form keys end in _0. The work center name is inlined with single quotes
            ' doubled so a quote in it cannot end the literal.
            oStringaOrdini &= "0 as CHIAVEPROGRAMMA,0 AS DATAINIZIO,0 as QUANTITAPROGRAMMA,0 as QUANTITAPRODOTTAPROGRAMMA,'" & (myRilevazioneOre.CentroDiLavoro & "").Replace("'", "''") & "' AS IMPIANTO"
            oStringaOrdini &= " FROM dt_ordprz"
            oStringaOrdini &= " WHERE dt_ordprz.CODICEPRODOTTO=? AND dt_ordprz.LINEAPRODUZIONE=?"
            If DistribuzioneDifetti Then
                oStringaOrdini &= " AND ((dt_ordprz.QUANTITA>(dt_ordprz.QUANTITAPRODOTTA - dt_ordprz.QUANTITASCARTI) AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')" ' FIXSCARTI
            Else
                oStringaOrdini &= " AND ((dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPRODOTTA AND dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F')" ' FIXSCARTI
            End If
            oStringaOrdini &= " OR (dt_ordprz.QUANTITA>dt_ordprz.QUANTITAPROGRAMMATA AND dt_ordprz.STATOORDINE<>'F' AND dt_ordprz.CHIAVE=" & myRilevazioneOre.ChiaveOrdine & "))"
            ' Orders are served by requested delivery date only, since they have no program start.
            oStringaOrdini &= " ORDER BY dt_ordprz.DATACONSEGNARICHIESTA"
            oCommand = New Odbc.OdbcCommand(oStringaOrdini, Connessione, Transazione)
            ' Only two placeholders appear here, so only product and line are bound, in that
            ' order.
            oCommand.Parameters.AddWithValue("CODICEPRODOTTO", myRilevazioneOre.CodiceProdotto & "")
            oCommand.Parameters.AddWithValue("LINEAPRODUZIONE", myRilevazioneOre.LineaProduzione & "")
            oAdapter = New Odbc.OdbcDataAdapter(oCommand)
            Dim Tabella2 As New DataTable
            oAdapter.Fill(Tabella2)
            oDataReader = Tabella2.CreateDataReader
            While oDataReader.Read
                ' Form field for an order without a program, e.g. qprodotta12_0; capped and drawn
                ' down as in the other passes.
                Dim QuantitaProdottaProgramma As Decimal = Decimal.Parse(Request("qprodotta" & oDataReader("CHIAVEORDINE") & "_" & oDataReader("CHIAVEPROGRAMMA")) & "")
                If QuantitaProgrammaResidua < QuantitaProdottaProgramma Then QuantitaProdottaProgramma = QuantitaProgrammaResidua
                QuantitaProgrammaResidua = QuantitaProgrammaResidua - QuantitaProdottaProgramma

                If QuantitaProdottaProgramma > 0 Then

                    Dim TotaleOreProgramma As Decimal = TempoMedioProdUnita * QuantitaProdottaProgramma
                    Dim oDataInizio As Date = DataOraInizioProgramma
                    Dim oTimeSpan As New TimeSpan
                    oTimeSpan = TimeSpan.FromHours(CDbl(TotaleOreProgramma))
                    Dim oDataFine As Date = DataOraInizioProgramma.Add(oTimeSpan) : DataOraInizioProgramma = oDataFine

                    Dim ListaFasi As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
                    ' The target order needs a program before a record can be attached, so its
                    ' phases are read and the first one hosts the new program; the check below
                    ' requires that first phase to have a positive key.
                    ListaFasi = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Connessione, Transazione, oDataReader("CHIAVEORDINE"))
                    Dim PrimaFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = ListaFasi.FirstOrDefault()
                    If PrimaFase.Chiave <= 0 Then Throw New Exception("er_FasediProduzione")
                    ' Creates an executed program for the assigned units, with both date arguments
                    ' set to this window's start and the source's work center, line and
                    ' department; its key replaces the 0 program key for the record, defects and
                    ' pauses below.
                    Dim ProgrammaConvertito As Integer = FunzioniOrdiniProduzione.InserisciProgrammaProduzione(ConnessioneLavoro, Connessione, Transazione, oDataReader("CHIAVEORDINE"), PrimaFase.Chiave, PrimaFase.CodiceProdotto, PrimaFase.UnitaMisura, QuantitaProdottaProgramma, myRilevazioneOre.CentroDiLavoro, myRilevazioneOre.LineaProduzione, myRilevazioneOre.Reparto, oDataInizio, oDataInizio, "GI", myRilevazioneOre.NumDipendenti, 0, "", False, FunzioniOrdiniProduzione.StatoOrdineProduzione.EXECUTED, False, False, False, 1)
                    If ProgrammaConvertito <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")

                    ' Runs only when MODALITAELCO parses as true; a value that is neither True nor
                    ' False makes Boolean.Parse throw and aborts the split.
                    If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then

                        Dim myOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Transazione, oDataReader("CHIAVEORDINE"), False, FunzioniCommenti.ModalitaRestituzioneNota.SoloTesto)
                        If myOrdine.Chiave <= 0 Then Throw New Exception("er_ RecuperaRigaOrdineProduzione")
                        ' Continues only when ESCLUDIMAGAMODALITAELCO exists and its text does not
                        ' contain the order's warehouse; Contains is a substring test, and an
                        ' empty or missing warehouse is always contained, so such orders are
                        ' skipped.
                        If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso Not ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains(If(myOrdine.Magazzino, "").Trim) Then

                            ' Separate connection and transaction on the second company database,
                            ' opened per order row and closed after commit so a later row can
                            ' reopen it.
                            Connessione2.ConnectionString = Login.DBAzienda2String
                            Connessione2.Open()
                            Transazione2 = Connessione2.BeginTransaction

                            ' The date becomes an eight-digit yyyyMMdd integer by implicit
                            ' conversion; its first four characters supply the year fields and
                            ' Utility.WeekOfYear the week fields.
                            Dim DataInserimento As Integer = oDataInizio.ToString("yyyyMMdd")
                            Dim DataFineLavoro As Integer = oDataInizio.ToString("yyyyMMdd")
                            Dim QuantitaConsegnata As Decimal = 0
                            If myOrdine.TipoOrdine = "I" AndAlso QuantitaConsegnata > 0 Then
                                oStringaOrdini = "UPDATE orpr200f"
                                oStringaOrdini &= " SET STAPP='R'," ' riavvio
                                oStringaOrdini &= " DAIEF=" & DataInserimento & ","
                                oStringaOrdini &= " SETPI=" & Utility.WeekOfYear(DataInserimento) & ","
                                oStringaOrdini &= " ANNPI=" & DataInserimento.ToString.Substring(0, 4) & ","
                                If QuantitaConsegnata >= myOrdine.Quantita Then
                                    oStringaOrdini &= " DAFEF=" & DataFineLavoro & ","
                                    oStringaOrdini &= " SETPF=" & Utility.WeekOfYear(DataFineLavoro) & ","
                                    oStringaOrdini &= " ANNPF=" & DataFineLavoro.ToString.Substring(0, 4) & ","
                                Else
                                    oStringaOrdini &= " DAFEF=" & DataInserimento & ","
                                    oStringaOrdini &= " SETPF=" & Utility.WeekOfYear(DataInserimento) & ","
                                    oStringaOrdini &= " ANNPF=" & DataInserimento.ToString.Substring(0, 4) & ","
                                End If
                                ' Every SET fragment ends in a comma, so the last one is trimmed
                                ' before WHERE is appended.
                                If oStringaOrdini.EndsWith(",") Then oStringaOrdini = oStringaOrdini.Remove(oStringaOrdini.Length - 1, 1)
                                oStringaOrdini &= " WHERE CDDIT=?"
                                oStringaOrdini &= " AND CDORD=?"
                                oCommand = New Data.Odbc.OdbcCommand(oStringaOrdini, Connessione2, Transazione2)
                                oCommand.Parameters.AddWithValue("CDDIT", Login.AliasAzienda & "")
                                oCommand.Parameters.AddWithValue("CDORD", myOrdine.NumeroOrdine & "")
                                oCommand.ExecuteNonQuery()

                                oStringaOrdini = "UPDATE impr2a1l"
                                oStringaOrdini &= " SET DASCI=" & DataInserimento
                                oStringaOrdini &= " WHERE IMDIT=?"
                                oStringaOrdini &= " AND CDORD=?"
                                oCommand = New Data.Odbc.OdbcCommand(oStringaOrdini, Connessione2, Transazione2)
                                oCommand.Parameters.AddWithValue("IMDIT", Login.AliasAzienda & "")
                                oCommand.Parameters.AddWithValue("CDORD", myOrdine.NumeroOrdine & "")
                                oCommand.ExecuteNonQuery()
                            ElseIf myOrdine.TipoOrdine = "E" AndAlso QuantitaConsegnata > 0 Then
                                oStringaOrdini = "UPDATE orte200f"
                                oStringaOrdini &= " SET STAPP='R'," 'riavvio
                                oStringaOrdini &= " DIPRT=" & DataInserimento & ","
                                If QuantitaConsegnata >= myOrdine.Quantita Then
                                    oStringaOrdini &= " DACEF=" & DataFineLavoro & ","
                                    oStringaOrdini &= " DACON=" & DataFineLavoro & ","
                                Else
                                    oStringaOrdini &= " DACEF=" & DataInserimento & ","
                                End If
                                If oStringaOrdini.EndsWith(",") Then oStringaOrdini = oStringaOrdini.Remove(oStringaOrdini.Length - 1, 1)
                                oStringaOrdini &= " WHERE CDDIT=?"
                                oStringaOrdini &= " AND CDORT=?"
                                oCommand = New Data.Odbc.OdbcCommand(oStringaOrdini, Connessione2, Transazione2)
                                oCommand.Parameters.AddWithValue("CDDIT", Login.AliasAzienda & "")
                                oCommand.Parameters.AddWithValue("CDORT", myOrdine.NumeroOrdine & "")
                                oCommand.ExecuteNonQuery()

                                oStringaOrdini = "UPDATE ortr2a5l"
                                oStringaOrdini &= " SET DUTTE=" & DataInserimento
                                oStringaOrdini &= " WHERE ORDIT=?"
                                oStringaOrdini &= " AND CDORT=?"
                                oCommand = New Data.Odbc.OdbcCommand(oStringaOrdini, Connessione2, Transazione2)
                                oCommand.Parameters.AddWithValue("ORDIT", Login.AliasAzienda & "")
                                oCommand.Parameters.AddWithValue("CDORT", myOrdine.NumeroOrdine & "")
                                oCommand.ExecuteNonQuery()
                            End If

                            ' This commit happens before the main transaction commits, so a later
                            ' failure rolls back only the main database. Setting Transazione2 to
                            ' Nothing keeps the Catch from rolling back a finished transaction.
                            Transazione2.Commit()
                            Transazione2 = Nothing
                            Connessione2.Close()
                        End If
                    End If

                    ' FIXSCARTI
                    ChiaveRilevazione = FunzioniOrdiniProduzione.InserisciRilevazioneOre(Connessione, Transazione, oDataReader("CHIAVEORDINE"), PrimaFase.Chiave, ProgrammaConvertito, PrimaFase.CodiceProdotto, oDataInizio, oDataFine, myRilevazioneOre.CodiceDipendente, myRilevazioneOre.CentroDiLavoro, "", myRilevazioneOre.NumDipendenti, 0, 0, 0, myRilevazioneOre.LineaProduzione, myRilevazioneOre.Reparto, myRilevazioneOre.NumeroMacchine, myRilevazioneOre.CodiceCommessa, False, False, False)                    ' FIXSCARTI
                    ' The record is tied to the newly created program and its first phase, with
                    ' the product taken from that phase.
                    If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                    ListaChiaviRilevazioni.Add(ChiaveRilevazione)

                    'AGGIORNA DIFETTOSITA'
                    Dim QuantitaDifetto As Decimal = Decimal.Parse(Request("qscarti" & oDataReader("CHIAVEORDINE") & "_" & oDataReader("CHIAVEPROGRAMMA")) & "")

                    ' Defects and pauses are handed out exactly as in the earlier passes, but
                    ' filed under the new program and first phase.
                    Dim MyHash As New Hashtable
                    Dim ListaDaRimuovere As New ArrayList
                    For Each codicedifettosita As String In ListaCodiciDifettosita
                        If QuantitaDifetto > 0 Then
                            If Not MyHash.ContainsKey(codicedifettosita) Then
                                MyHash.Add(codicedifettosita, 1)
                            Else
                                MyHash(codicedifettosita) += 1
                            End If
                            QuantitaDifetto = QuantitaDifetto - 1
                            ListaDaRimuovere.Add(codicedifettosita)
                        Else
                            Exit For
                        End If
                    Next
                    For Each elemento As String In ListaDaRimuovere
                        ListaCodiciDifettosita.Remove(elemento)
                    Next

                    For Each entry As DictionaryEntry In MyHash
                        DifettositaConvertita = FunzioniOrdiniProduzione.InserisciDifettosita(Connessione, Transazione, oDataReader("CHIAVEORDINE"), PrimaFase.Chiave, ProgrammaConvertito, ChiaveRilevazione, entry.Key, entry.Value, False)
                        If DifettositaConvertita <= 0 Then Throw New Exception("er_InserisciDifettosita")
                    Next

                    'AGGIORNA PAUSE
                    Dim newListaProgrammi As ArrayList = ListaProgrammi.Clone
                    For Each myTempPausaRilevazioneOre As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In ListaProgrammi
                        If myTempPausaRilevazioneOre.DataOraInizio > CDate(oDataInizio) AndAlso myTempPausaRilevazioneOre.DataOraInizio < CDate(oDataFine) Then
                            'AGGIORNO PAUSA NUOVO PROGRAMMA
                            PausaConvertita = FunzioniOrdiniProduzione.InserisciPausaRilevazioneOre(ConnessioneLavoro, Connessione, Transazione, oDataReader("CHIAVEORDINE"), PrimaFase.Chiave, ChiaveRilevazione, myTempPausaRilevazioneOre.DataOraInizio, myTempPausaRilevazioneOre.DataOraFine, myTempPausaRilevazioneOre.Motivazione, False, False, False, False)      ' FIXSCARTI
                            If PausaConvertita <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                            oTimeSpan = New TimeSpan
                            oTimeSpan = TimeSpan.FromHours(CDbl(myTempPausaRilevazioneOre.TotaleOre))
                            oDataFine = oDataFine.Add(oTimeSpan)
                            DataOraInizioProgramma = oDataFine
                            newListaProgrammi.Remove(myTempPausaRilevazioneOre)
                        End If
                    Next
                    ListaProgrammi = newListaProgrammi.Clone

                    Dim QuantitaControllata As Decimal = 0
                    QuantitaControllata = MedioQuantitaControllata * QuantitaProdottaProgramma
                    If QuantitaControllataResidua < QuantitaControllata Then QuantitaControllata = QuantitaControllataResidua
                    QuantitaControllataResidua = QuantitaControllataResidua - QuantitaControllata

                    ' Unlike the other passes, weight comes from the target product's Peso, read
                    ' once per code and cached in TabellaProdotti; a product whose Codice comes
                    ' back blank aborts the split.
                    Dim myProdotto As FunzioniProdotti.Prodotto = Nothing
                    If TabellaProdotti.ContainsKey(oDataReader("CODICEPRODOTTO")) Then
                        myProdotto = TabellaProdotti(oDataReader("CODICEPRODOTTO"))
                    Else
                        myProdotto = FunzioniProdotti.PrelevaProdotto(ConnessioneLavoro, oDataReader("CODICEPRODOTTO"), False, False)
                        If (myProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & oDataReader("CODICEPRODOTTO"))
                        TabellaProdotti.Add(oDataReader("CODICEPRODOTTO"), myProdotto)
                    End If
                    Dim PesoProgramma As Decimal = myProdotto.Peso * QuantitaProdottaProgramma
                    ' QS still uses the source proportion, so quantity-specific shares stay
                    ' proportional to units across all targets.
                    Dim QS As Decimal = (QuantitaProdottaProgramma / myRilevazioneOre.Quantita) * myRilevazioneOre.QuantitaSpecifica

                    ' Final write for the order's record: dates, units, QS, checked quantity and
                    ' the product-based weight.
                    If FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(ConnessioneLavoro, Connessione, Transazione, ChiaveRilevazione, oDataInizio, oDataFine, myRilevazioneOre.NumDipendenti, myRilevazioneOre.CodiceDipendente, QuantitaProdottaProgramma, QS, QuantitaControllata, "", myRilevazioneOre.NumeroMacchine, True, True, True, PesoProgramma) = False Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")

                End If

            End While
            oDataReader.Close()


            ' INFINE CONTROLLO LE PAUSE, SE SONO RIMASTE ATTACCHI ALL'ULTIMO PROGRAMMA (togliere in caso non piaccia)
            '***********************************************************
            If ListaProgrammi.Count > 0 Then
                ' Pauses that no window absorbed go to the last record created. If no target
                ' received units the list is empty and this index throws, rolling the whole split
                ' back.
                Dim LastChiaveRilevazione As Integer = ListaChiaviRilevazioni(ListaChiaviRilevazioni.Count - 1)
                Dim myRilevazioneOre2 As FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Transazione, LastChiaveRilevazione)
                If myRilevazioneOre2.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
                ' The record is re-read for its stored end time; each leftover pause pushes that
                ' end out by its TotaleOre, e.g. a 9:00 end plus two half-hour pauses becomes
                ' 10:00.
                Dim DataOraInizioPausaDaConvertire As Date = myRilevazioneOre2.DataOraFine
                ' Pauses keep their original start and end; only the record they belong to
                ' changes.
                For Each myPausaRilevazioneOre In ListaProgrammi
                    Dim PausaResiduaConvertita As Integer = FunzioniOrdiniProduzione.InserisciPausaRilevazioneOre(ConnessioneLavoro, Connessione, Transazione, myRilevazioneOre2.ChiaveOrdine, myRilevazioneOre2.ChiaveFase, myRilevazioneOre2.Chiave, myPausaRilevazioneOre.DataOraInizio, myPausaRilevazioneOre.DataOraFine, myPausaRilevazioneOre.Motivazione, False, False, False, False)      ' FIXSCARTI
                    If PausaResiduaConvertita <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
                    Dim oTimeSpan As New TimeSpan
                    oTimeSpan = TimeSpan.FromHours(CDbl(myPausaRilevazioneOre.TotaleOre))
                    DataOraInizioPausaDaConvertire = DataOraInizioPausaDaConvertire.Add(oTimeSpan)
                Next
                ' Rewrites the last record with its own stored values and only the end time
                ' stretched, so its quantities and weight stay as set during the passes.
                If FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(ConnessioneLavoro, Connessione, Transazione, myRilevazioneOre2.Chiave, myRilevazioneOre2.DataOraInizio, DataOraInizioPausaDaConvertire, myRilevazioneOre.NumDipendenti, myRilevazioneOre.CodiceDipendente, myRilevazioneOre2.Quantita, myRilevazioneOre2.QuantitaSpecifica, myRilevazioneOre2.QuantitaControllata, myRilevazioneOre2.Nota, myRilevazioneOre2.NumeroMacchine, True, True, True, myRilevazioneOre2.Peso) = False Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If
            '***********************************************************

            If FunzioniOrdiniProduzione.AggiornaAvanzamentoProgrammaProduzione(Connessione, Transazione, myRilevazioneOre.ChiaveProgramma) = False Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione")
            ' After the program refresh just above, progress is recalculated for the source phase
            ' and then the source order, all inside the main transaction.
            If FunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(Connessione, Transazione, myRilevazioneOre.ChiaveFase) = False Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            If FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(ConnessioneLavoro, Connessione, Transazione, myRilevazioneOre.ChiaveOrdine, False) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")

            ' Committing only here makes the deletion and all new records, programs, defects and
            ' pauses land together.
            Transazione.Commit()
            Connessione.Close()
            ConnessioneLavoro.Close()

            ' Reached only on success; a failure leaves through the Catch without this call.
            VaiSchedaOrdine("ok_distribuisciquantita")

        Catch ex As Exception
            ' Rolls back whichever transactions are still pending, then logs with the current
            ' user; the exception is not rethrown.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            If Transazione2 IsNot Nothing Then Transazione2.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes whatever connection an exception left open; on success they are already
            ' closed and these checks do nothing.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If Connessione2.State <> ConnectionState.Closed Then Connessione2.Close()
            If ConnessioneLavoro.State <> ConnectionState.Closed Then ConnessioneLavoro.Close()
        End Try

    End Sub

End Class
