' Transfers sales invoices into accounting tables reached over ODBC, and builds single accounting
' rows for purchase documents. Lorrenix_JGalileo_Transf walks a comma-separated list of invoice
' keys and opens one transaction on the company database and one on the destination for each
' invoice. Lorrenix_JGalileo_Transf_CheckEsist decides whether the invoice is already posted. Only
' when it is not are the staging rows deleted and rewritten through Lorrenix_JGalileo_Transf_Dati.
' AS400_ACG_TransfFor_GVCO_ins writes one GVCO200F row inside a transaction the caller supplies,
' and reports failure through its return value instead of throwing.
' Lorrenix_JGalileo_Transf_CheckDati is a pre-check that returns readable error text, which is
' empty when the invoice's causal is complete.
Imports System.Data.Odbc
Imports PWKernel.TelnoVan
Imports TelnoVan.TelnoVan.Elementi
Imports TelnoVan.TelnoVan
Imports Siberix.EasyScript
Imports System.Math
Imports System.IO

Partial Public Class FunzioniContabilita

#Region "Funzioni Parametrizzate (Private)"

    ''' <summary>
    ''' Builds and runs one INSERT into GVCO200F for a purchase document row, inside the caller's
    ''' transaction on DBDest. It neither commits nor rolls back, so when it returns False the
    ''' caller decides what happens to rows already written. Dates arrive as yyyymmdd integers and
    ''' amounts may be signed.
    ''' </summary>
    Private Function AS400_ACG_TransfFor_GVCO_ins(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                       ByVal LibreriaContabilita As String, _
                                       ByVal NumeroProtocollo As String, ByVal NumeroFattura As String, ByVal NumFatturaOnlyNum As String, _
                                       ByVal DataFattura As Integer, ByVal DataRegistrazione As Integer, _
                                       ByVal ObjCausale As FunzioniAnagrafiche.CausaleAcquisto, _
                                       ByVal ObjIntestatario As FunzioniElementi.AnagraficaElementi, _
                                       ByVal TipoMovContabile As TipoMovContabile, ByVal NumeroRegistrazione As Integer, _
                                       ByVal NumRiga As Integer, ByVal CodConto As String, ByVal Imponibile As Decimal, ByVal Imposta As Decimal, _
                                       ByVal AssoggIVA As String, ByVal ValutaAS As String, ByVal Cambio As Decimal, _
                                       ByVal ModalitaPagamento As String, ByVal BancaABI As String, ByVal BancaCAB As String, _
                                       ByVal InvertiDareAvere As Boolean, ByVal CodiceDivisione As String, ByVal objCausaleFisc As FunzioniAnagrafiche.CausaleContabile, _
                                       ByVal ObjRegIva As FunzioniAnagrafiche.RegistroIVA, ByVal DataCompetenza As Integer, _
                                       ByVal InfoRitenuta As Boolean) As Boolean
        Try
            ' Dates are reshaped from yyyymmdd to ddmmyy, so 20240315 gives "15" & "03" & "24" =
            ' 150324. A value without eight digits makes Substring throw, which ends in the Catch
            ' and a False return.
            Dim DataReg As Integer = CInt(DataRegistrazione.ToString.Substring(6, 2) & DataRegistrazione.ToString.Substring(4, 2) & DataRegistrazione.ToString.Substring(2, 2))
            Dim DataFatt As Integer = CInt(DataFattura.ToString.Substring(6, 2) & DataFattura.ToString.Substring(4, 2) & DataFattura.ToString.Substring(2, 2))
            Dim DataNum As Integer = CInt(DataFattura.ToString.Substring(2, 2) & DataFattura.ToString.Substring(4, 4))
            Dim TipoRegistro As String = ""
            Dim DareAvere As String = ""
            Select Case TipoMovContabile
                Case TipoMovContabile.Testata
                    TipoRegistro = "F"
                    If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Then
                        DareAvere = "D"
                    Else
                        DareAvere = "A"
                    End If
                Case TipoMovContabile.Contropartite
                    TipoRegistro = "G"
                    If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Then
                        DareAvere = "A"
                    Else
                        DareAvere = "D"
                    End If
                Case TipoMovContabile.IVA
                    TipoRegistro = "I"
                    If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Then
                        DareAvere = "A"
                    Else
                        DareAvere = "D"
                    End If
            End Select
            ' The two flips are independent: InvertiDareAvere and a negative Imponibile each swap
            ' the side, so when both apply they cancel out and the original side stays. An empty
            ' side stays empty.
            If InvertiDareAvere Then
                If DareAvere = "A" Then
                    DareAvere = "D"
                ElseIf DareAvere = "D" Then
                    DareAvere = "A"
                End If
            End If
            ' For example, an invoice Contropartite row starts as D, and with Imponibile -100 it
            ' becomes A. The amount is still written as 100 because IMPRE takes the absolute
            ' value.
            If Imponibile < 0 Then
                If DareAvere = "A" Then
                    DareAvere = "D"
                ElseIf DareAvere = "D" Then
                    DareAvere = "A"
                End If
            End If

            Dim CodiceIntestatario As String = ObjIntestatario.Associazione
            Dim IndicatoreRegistroIVA As String = "V"
            Dim AnnoDiCompetenzaRegistroIVA As String = "S"
            Dim CodiceFissoTesto4 As String = ""
            ' TipoMovContabile <> 0 compares against the enum's underlying value. Rows whose kind
            ' is zero get an empty DESUP, and the others carry the supplier code text.
            If TipoMovContabile <> 0 Then CodiceFissoTesto4 = "CODICE FORNITORE: " & ObjIntestatario.Codice

            ' Values built from fixed strings or numbers are concatenated into the SQL, while
            ' free-text fields use ? placeholders. ODBC binds ? markers by position, not by the
            ' names given to AddWithValue, so each parameter must be added in the same order as
            ' its ? in the text. Moving a column means moving its AddWithValue with it.
            Dim DBInsert As New OdbcCommand("", DBDest, DBDestTran)
            Dim SqlIns As String = "INSERT INTO "
            If LibreriaContabilita <> "" Then SqlIns &= LibreriaContabilita & "."
            SqlIns &= "GVCO200F (ATG15, NRG15, NUG15,"
            SqlIns &= "TIRCD,NUREG,RIREG,DAMOV,CONTO,DARAV,IMPRE,IMPES,CDIVA,TREGI,NREGI,CAUSA,DESUP,DADOC,NUDOC,"
            SqlIns &= "CDVAL,CAMBI,AARIF,NURIF,COPAG,CBAAP,CAGAP,CATFI,FLVAL,FREDI,DAEFO,CDDVS,DTG15,DAOPE,DAVAL)"
            ' The first three columns get fixed values: an empty ATG15, zero in NRG15 and the
            ' literal IMPORT in NUG15.
            SqlIns &= " VALUES('',0,'IMPORT',"
            'TIRCD
            SqlIns &= "'" & TipoRegistro & "',"
            'NUREG
            SqlIns &= NumeroRegistrazione & ","
            'RIREG
            SqlIns &= NumRiga & ","
            'DAMOV
            SqlIns &= DataReg & ","
            'CONTO
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@CONTO", If(CodConto, ""))
            'DARAV
            SqlIns &= "'" & DareAvere & "',"
            'IMPRE
            SqlIns &= Abs(Round(Imponibile, 6)).ToString.Replace(",", ".") & ","
            'IMPES
            SqlIns &= Abs(Round(Imposta, 6)).ToString.Replace(",", ".") & ","
            'CDIVA
            SqlIns &= "?,"
            ' IMPRE and IMPES, appended just above, are absolute values rounded to six decimals.
            ' Any comma is turned into a dot so that a culture using comma decimals still produces
            ' a valid SQL number.
            DBInsert.Parameters.AddWithValue("@CDIVA", If(AssoggIVA, ""))
            'TREGI
            If If(ObjRegIva.Codice, "").Trim <> "" Then
                ' The IVA register code gives TREGI from its first character and NREGI from its
                ' second, each passed through ValidateString. A one-character code makes
                ' Substring(1, 1) throw, so the insert returns False. An empty or blank code
                ' writes two empty strings.
                SqlIns &= "'" & Utility.ValidateString(If(ObjRegIva.Codice, "").Trim.ToString.Substring(0, 1), TelnoVan.TelnoVan.MatchType.Lettera) & "',"
                'NREGI
                SqlIns &= "'" & Utility.ValidateString(If(ObjRegIva.Codice, "").Trim.ToString.Substring(1, 1), TelnoVan.TelnoVan.MatchType.Lettera) & "',"
            Else
                'TREGI
                SqlIns &= "'',"
                'NREGI
                SqlIns &= "'',"
            End If

            'CAUSA
            If InfoRitenuta Then
                ' With InfoRitenuta the fixed code FRA replaces the fiscal causal and
                ' objCausaleFisc is not read. No @CAUSA parameter is added, and the ? count
                ' shrinks with it, so positional binding stays aligned.
                SqlIns &= "'FRA',"
            Else
                SqlIns &= "?,"
                DBInsert.Parameters.AddWithValue("@CAUSA", If(objCausaleFisc.Codice, "").Trim)
            End If

            'DESUP
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@DESUP", If(CodiceFissoTesto4, ""))
            'DADOC
            SqlIns &= DataFatt & ","
            'NUDOC
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@NUDOC", If(NumeroProtocollo, ""))
            'CDVAL
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@CDVAL", If(ValutaAS, ""))
            'CAMBI
            SqlIns &= Round(Cambio, 6).ToString.Replace(",", ".") & ","
            'AARIF
            SqlIns &= DataFattura.ToString.Substring(0, 4) & ","
            'NURIF
            SqlIns &= " ?,"
            ' AARIF takes the first four digits of DataFattura, which is its year (2024 for
            ' 20240315), and NURIF takes the numeric-only invoice number. CAMBI is rounded to six
            ' decimals with the same comma-to-dot swap as the amounts.
            DBInsert.Parameters.AddWithValue("@NURIF", If(NumFatturaOnlyNum, ""))
            'COPAG
            If TipoMovContabile = TipoMovContabile.Testata Then
                SqlIns &= "?,"
                DBInsert.Parameters.AddWithValue("@COPAG", If(ModalitaPagamento, ""))
            Else
                SqlIns &= "'',"
            End If
            'CBAAP
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@CBAAP", If(BancaABI, ""))
            'CAGAP
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@CAGAP", If(BancaCAB, ""))
            'CATFI
            If TipoMovContabile = TipoMovContabile.Testata Then
                SqlIns &= "?,"
                ' CATFI is the holder's Associazione with every "AS" substring removed. A Nothing
                ' Associazione throws here, and the row is not written.
                DBInsert.Parameters.AddWithValue("@CATFI", ObjIntestatario.Associazione.Replace("AS", ""))
            Else
                SqlIns &= "'',"
            End If
            'FLVAL
            SqlIns &= "'" & IndicatoreRegistroIVA & "',"
            'FREDI
            SqlIns &= "'" & AnnoDiCompetenzaRegistroIVA & "',"
            'DAEFO
            SqlIns &= DataCompetenza.ToString.Substring(6, 2) & DataCompetenza.ToString.Substring(4, 2) & DataCompetenza.ToString.Substring(2, 2) & ","
            'CDDVS
            SqlIns &= "?,"
            ' DAEFO, appended just above, turns DataCompetenza from yyyymmdd into ddmmyy the same
            ' way as DataReg, but it is concatenated as text instead of going through CInt.
            DBInsert.Parameters.AddWithValue("@CDDVS", If(CodiceDivisione, ""))
            'DTG15
            Select Case If(Login.GruppoAzienda, "").Trim
                Case "airp"
                    SqlIns &= "'LORVAVEL',"
                Case Else
                    SqlIns &= "'',"
            End Select
            'DAOPE
            SqlIns &= "?,"
            DBInsert.Parameters.AddWithValue("@DAOPE", If(NumFatturaOnlyNum, ""))
            'DAVAL
            SqlIns &= DataFatt
            SqlIns &= ")"


            DBInsert.CommandText = SqlIns
            ' The row runs under DBDestTran and becomes permanent only when the caller commits.
            DBInsert.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' Every failure, from malformed dates to a rejected insert, is logged and turned into
            ' False instead of propagating.
            Utility.LogRecord(ex, "AS400_ACG")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks one sales invoice before transfer and returns the problems as HTML text, each
    ''' prefixed with &lt;BR&gt;. An empty string means the causal has a fiscal causal assigned. A
    ''' missing header or causal is thrown internally and comes back as the generic error text.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_CheckDati(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, _
                                             ByVal hashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita), _
                                             ByRef NumeroFattura As String) As String
        Try
            Dim Errore As String = ""
            Dim Fatture As New FunzioniFattureVendita(Login)
            Dim fattTest As FunzioniFattureVendita.TestataFatturaVendita = Fatture.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
            ' A header key of zero or less counts as not found.
            If fattTest.Chiave <= 0 Then Throw New Exception("er_TestataFattura_" & ChiaveFattura)
            'recupero l'oggetto della causale 
            If Not hashCausali.ContainsKey(fattTest.Causale) Then Throw New Exception("er_hashCausali_" & fattTest.Causale)
            Dim objCausaleV As FunzioniAnagrafiche.CausaleVendita = hashCausali.Item(fattTest.Causale)
            If If(objCausaleV.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleV_" & fattTest.Causale)
            ' A missing fiscal causal is not thrown. It is appended to the message with the
            ' invoice number, the causal code and its description read from an_causaliven.
            If If(objCausaleV.CausaleFiscale, "") = "" Then
                Errore &= "<BR>Causale fiscale su  " & fattTest.NumeroFattura & " non assegnata a causale " & fattTest.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", fattTest.Causale, "CODICE", "DESCRIZIONE")
            End If
            Return Errore
        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return "Errore generico"
        End Try
    End Function

    ''' <summary>
    ''' Transfers each invoice key in ListaChiaviFatt on its own pair of transactions, so a failing
    ''' invoice is rolled back and logged while the loop moves on. Per-invoice failures don't change
    ''' the result: True comes back once the loop ends. False is returned only when setup, the
    ''' lookups or a progress update outside the loop fails. Keys also listed in ListaKFattBollo
    ''' first get a virtual stamp.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf(ByRef DBDest As OdbcConnection, ByRef DbDataRead As OdbcConnection, ByRef DBsys As OdbcConnection, _
                                           ByVal ListaChiaviFatt As String, ByRef Errore As String, ByVal UtenteNotifica As String, _
                                           ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean
        Dim Sql As String = ""
        ' DBData is opened here from Login.DBAziendaString and carries the company-database
        ' transactions, while the lookup tables below are read through DbDataRead. The Finally
        ' closes DBData on every path.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDestTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim FunzPwWeb As New FunzioniPegasoWeb(Login)
            Dim Fatture As New FunzioniFattureVendita(Login)
            Dim Elementi As New FunzioniElementi(Login)
            Dim hashAssFiscale As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DbDataRead)
            Dim hashCausali As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DbDataRead, "")
            Dim hashNazioni As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(DbDataRead)
            ' hashElementi caches billing customers by trimmed code for the whole run, so a
            ' customer shared by many invoices is read once.
            Dim hashElementi As New Hashtable
            Dim objAngraficaElem As FunzioniElementi.AnagraficaElementi = Nothing
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = Nothing
            Dim objFatture As FunzioniFattureVendita.TestataFatturaVendita = Nothing


            Dim DBDestCount As OdbcCommand = Nothing
            Dim rowCount As Object = Nothing
            ' The staging tables and the already-posted check use LibreriaAnagrafica.
            ' LibreriaContabilita is only handed on to Lorrenix_JGalileo_Transf_Dati.
            Dim LibreriaContabilita As String = "PGS_FIL"
            Dim LibreriaAnagrafica As String = "LOM90DAT"


            Dim counter As Integer = 0


            If If(ListaChiaviFatt, "").Trim <> "" Then
                If ChiaveTask > 0 Then
                    ' Progress is reported as processed-total, for example 0-3 before starting a
                    ' list of three keys. The total is the Split count, which includes the blank
                    ' and null entries that are skipped, so the final counter can stay below it. A
                    ' failed update here aborts the run before any invoice is processed.
                    If Not FunzPwWeb.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, counter & "-" & If(ListaChiaviFatt, "").Trim.Split(",").Count, "") Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If
                For Each kf As String In If(ListaChiaviFatt, "").Trim.Split(",")
                    ' Blank items and the literal text null are skipped. Any other item must parse
                    ' as an integer, otherwise Integer.Parse throws inside the per-invoice Try and
                    ' only that invoice is rolled back.
                    If If(kf, "").Trim <> "" AndAlso If(kf, "").Trim <> "null" Then
                        Try
                            ' Both transactions begin before any work on the invoice, and the
                            ' steps below use them. The stamp, header update, staging writes and
                            ' sent flag are therefore kept or discarded together for each invoice,
                            ' one transaction per database.
                            DBDataTran = DBData.BeginTransaction
                            DBDestTran = DBDest.BeginTransaction

                            ' Wrapping both the list and the key in commas makes the match exact:
                            ' key 12 matches ",5,12," but not ",112,".
                            If ("," & ListaKFattBollo & ",").Contains("," & Integer.Parse(If(kf, "").Trim) & ",") Then
                                'inizializzo il bollo virtuale 
                                If Not Fatture.ApplicaBolloVirtuale(DBData, DBDataTran, kf, True) Then Throw New Exception("er_ApplicaBollo_" & kf)
                            End If

                            objFatture = Fatture.RecuperaTestataFatturaVendita(DBData, DBDataTran, Integer.Parse(If(kf, "").Trim))
                            If objFatture.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & If(kf, "").Trim)
                            ' The header update is asked to create movements only when
                            ' EseguitoSuddCoan is False.
                            Dim CreaMovVendite As Boolean = If(objFatture.EseguitoSuddCoan, False, True)

                            If Not Fatture.AggiornaTestataFatturaVendita(DBData, DBDataTran, DbDataRead, Integer.Parse(If(kf, "").Trim), False, "transfercontabilita", True, False, , CreaMovVendite) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & If(kf, "").Trim)
                            ' The header is read again after the update so the later steps see the
                            ' values AggiornaTestataFatturaVendita just wrote in the same
                            ' transaction.
                            objFatture = Fatture.RecuperaTestataFatturaVendita(DBData, DBDataTran, Integer.Parse(If(kf, "").Trim))
                            If objFatture.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & If(kf, "").Trim)

                            'Recupero l'elemento di fatturazione
                            If If(objFatture.ClienteFatturazione, "").Trim <> "" Then
                                If hashElementi.ContainsKey(If(objFatture.ClienteFatturazione, "").Trim) Then
                                    objAngraficaElem = CType(hashElementi.Item(If(objFatture.ClienteFatturazione, "").Trim), FunzioniElementi.AnagraficaElementi)
                                Else
                                    'Recupero l'elemento di fatturazione
                                    objAngraficaElem = Elementi.PrelevaAnagraficaElementi(DbDataRead, If(objFatture.ClienteFatturazione, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
                                    If If(objAngraficaElem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & If(objFatture.ClienteFatturazione, "").Trim)
                                    hashElementi.Add(If(objFatture.ClienteFatturazione, "").Trim, objAngraficaElem)
                                End If
                            Else
                                ' An invoice without a billing customer stops here and is rolled
                                ' back.
                                Throw New Exception("er_vuoto_objFattura.ClienteFatturazione_" & objFatture.Chiave)
                            End If

                            'recupero l'oggetto della causale 
                            If Not hashCausali.ContainsKey(objFatture.Causale) Then Throw New Exception("er_hashCausali_" & objFatture.Causale)
                            objCausale = hashCausali.Item(objFatture.Causale)
                            If If(objCausale.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleV_" & objFatture.Causale)

                            Dim TipoMovimento As String = ""
                            ' Sales map to document type 04, and credit and debit notes map to 05.
                            ' Any other causal type leaves the type empty, so the NIINT deletes
                            ' below then match an empty type.
                            Select Case objCausale.TipoCausale
                                Case FunzioniAnagrafiche.TipoCausaleVendita.Vendita
                                    TipoMovimento = "04"
                                Case FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito, FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito
                                    TipoMovimento = "05"
                            End Select
                            Dim LocaEst As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                            ' Comparing the customer's nation with the company's decides Locale or
                            ' Estero. Its integer value becomes TPGICM in every query on the CGMOV
                            ' tables.
                            If If(CStr(objAngraficaElem.Nazione), "").Trim = Login.NazioneAzienda Then
                                LocaEst = FunzioniAnagrafiche.LocaEst.Locale
                            Else
                                LocaEst = FunzioniAnagrafiche.LocaEst.Estero
                            End If

                            Dim LibreriaFatturazione As String = "FATVEN"

                            ' When the invoice is already in CGMOV00F, CheckEsist has queued a
                            ' notification in DBDataTran and nothing is written to the
                            ' destination. The commit below still keeps that notification and the
                            ' stamp and header changes, and the invoice is counted as done.
                            If Not Lorrenix_JGalileo_Transf_CheckEsist(DBData, DBDataTran, DBDest, DBDestTran, objFatture, objAngraficaElem, LibreriaAnagrafica, LocaEst, UtenteNotifica) Then

                                ' Before writing, earlier rows are deleted: those for the same
                                ' date, number and TPGICM in CGMOV00W, and those for the same
                                ' type, year and number in NIINT00F and NIINT01F. This keeps the
                                ' rows written next from landing on top of earlier ones for the
                                ' same document.
                                Sql = "SELECT COUNT(*) FROM "
                                If LibreriaAnagrafica <> "" Then Sql &= LibreriaAnagrafica & "."
                                Sql &= "CGMOV00W WHERE DTDOCM = " & objFatture.DataFattura & " AND NRDOCM = ? AND TPGICM = " & CInt(LocaEst)
                                DBDestCount = New OdbcCommand(Sql, DBDest, DBDestTran)
                                DBDestCount.Parameters.AddWithValue("@NRDOCM", If(objFatture.NumeroFattura, ""))
                                rowCount = DBDestCount.ExecuteScalar
                                If rowCount Is DBNull.Value OrElse rowCount Is Nothing Then Throw New Exception("er_Count_CGMOV00W_Contabilita_" & objFatture.Chiave)

                                ' The CGMOV00W delete runs only when the count is positive, while
                                ' the two NIINT deletes always run.
                                If Integer.Parse(CStr(rowCount)) > 0 Then
                                    Sql = "DELETE FROM " & LibreriaAnagrafica & ".CGMOV00W WHERE DTDOCM = " & objFatture.DataFattura & " AND NRDOCM = ? AND TPGICM = " & CInt(LocaEst) & ""
                                    DBDestCount = New OdbcCommand(Sql, DBDest, DBDestTran)
                                    DBDestCount.Parameters.AddWithValue("@NRDOCM", If(objFatture.NumeroFattura, ""))
                                    DBDestCount.ExecuteNonQuery()
                                End If

                                ' ANNOCY is the first four digits of DataFattura, its year.
                                Sql = "DELETE FROM " & LibreriaAnagrafica & ".NIINT00F WHERE TPDOCY = '" & TipoMovimento & "' AND ANNOCY = " & objFatture.DataFattura.ToString.Substring(0, 4) & " AND NRDOCY = ?"
                                DBDestCount = New OdbcCommand(Sql, DBDest, DBDestTran)
                                DBDestCount.Parameters.AddWithValue("@NRDOCY", If(objFatture.NumeroFattura, ""))
                                DBDestCount.ExecuteNonQuery()

                                Sql = "DELETE FROM " & LibreriaAnagrafica & ".NIINT01F WHERE TPDOCY = '" & TipoMovimento & "' AND ANNOCY = " & objFatture.DataFattura.ToString.Substring(0, 4) & " AND NRDOCY = ?"
                                DBDestCount = New OdbcCommand(Sql, DBDest, DBDestTran)
                                DBDestCount.Parameters.AddWithValue("@NRDOCY", If(objFatture.NumeroFattura, ""))
                                DBDestCount.ExecuteNonQuery()

                                ' Lorrenix_JGalileo_Transf_Dati receives both transactions. A
                                ' False result throws, so everything done for this invoice rolls
                                ' back.
                                If Not Lorrenix_JGalileo_Transf_Dati(DBData, DBDataTran, DBDest, DBDestTran, DbDataRead, LibreriaFatturazione, objFatture, hashCausali, hashAssFiscale, hashNazioni, LibreriaContabilita, LibreriaAnagrafica, objAngraficaElem) Then Throw New Exception("er_Lorrenix_JGalileo_Transf_Dati_" & objFatture.Chiave)

                                'setto flag contabilita
                                If Not Fatture.SettaFlagSentContabilita(DBData, DBDataTran, objFatture.Chiave, True) Then Throw New Exception("er_SettaFlagSentContabilita_" & objFatture.Chiave)
                            End If
                            ' The destination commits first, then the company database. The
                            ' counter only counts invoices that reach both commits.
                            DBDestTran.Commit()
                            DBDataTran.Commit()
                            counter += 1
                            If ChiaveTask > 0 Then
                                If Not FunzPwWeb.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, counter & "-" & If(ListaChiaviFatt, "").Trim.Split(",").Count, "") Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                            End If
                        Catch ex As Exception
                            Utility.LogRecord(ex, "Lorrenix_JGalileo")
                            ' After Commit a transaction's Connection is Nothing, so these checks
                            ' skip Rollback on transactions already committed. That happens, for
                            ' example, when the progress update after the commits throws.
                            If DBDataTran IsNot Nothing AndAlso DBDataTran.Connection IsNot Nothing Then DBDataTran.Rollback()
                            If DBDestTran IsNot Nothing AndAlso DBDestTran.Connection IsNot Nothing Then DBDestTran.Rollback()
                        End Try
                    End If
                Next
            End If
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' This returns True when the invoice is already in CGMOV00F, after adding a notification in
    ''' the invoice transaction. On any error it logs and rethrows to the caller.
    ''' </summary>
    Private Function Lorrenix_JGalileo_Transf_CheckEsist(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                     ByVal DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                          ByVal objFattura As FunzioniFattureVendita.TestataFatturaVendita, _
                                          ByVal objIntestatario As FunzioniElementi.AnagraficaElementi, _
                                          ByVal LibreriaContabilita As String, ByVal LocaleEstero As FunzioniAnagrafiche.LocaEst, ByVal UtenteNotifica As String) As Boolean
        Try
            Dim FunzPwWeb As New FunzioniPegasoWeb(Login)
            Dim Esiste As Boolean = False

            Dim Sql As String = ""
            Dim RowCount As Object = Nothing

            Sql = "SELECT COUNT(*) FROM "
            If LibreriaContabilita <> "" Then Sql &= LibreriaContabilita & "."
            Sql &= "CGMOV00F WHERE DTDOCM = " & objFattura.DataFattura & " AND NRDOCM = ? AND TPGICM = " & CInt(LocaleEstero)
            Dim DBDestCount As New OdbcCommand(Sql, DBDest)
            ' A command on a connection with an open transaction has to be enlisted in it, so the
            ' count uses DBDestTran whenever one is given and otherwise runs on DBDest alone.
            If DBDestTran IsNot Nothing Then DBDestCount = New OdbcCommand(Sql, DBDest, DBDestTran)
            DBDestCount.Parameters.AddWithValue("@NRDOCM", If(objFattura.NumeroFattura, ""))
            RowCount = DBDestCount.ExecuteScalar
            ' A null count throws, and Lorrenix_JGalileo_Transf then rolls back the invoice.
            If RowCount Is DBNull.Value OrElse RowCount Is Nothing Then Throw New Exception("er_Count_CGMOV00F_Contabilita_" & objFattura.Chiave)

            If Integer.Parse(CStr(RowCount)) > 0 Then
                Dim Oggetto As String = "Fattura gia contabilizzata"
                Dim Testo As String = "Fattura N. " & objFattura.NumeroFattura & " del " & objFattura.DataFattura & " gia in contabilita"
                ' An empty UtenteNotifica falls back to the logged-in user.
                If If(UtenteNotifica, "").Trim = "" Then UtenteNotifica = Login.Utente
                ' The notification is written in DBDataTran, so it survives only if the caller
                ' commits the invoice's company transaction. A returned id of zero or less counts
                ' as failure.
                If FunzPwWeb.InserisciNotifica(DBData, DBDataTran, Oggetto, Testo, UtenteNotifica, DateTime.Now, "", Login.TitoloApplicazioneDelTab, "", FunzioniPegasoWeb.SendMail.DaInviare, FunzioniPegasoWeb.TipoNotifica.Generica) <= 0 Then Throw New Exception("er_InserisciNotifica_FatturaVendita_" & objFattura.Chiave)
                Esiste = True
            End If

            Return Esiste
        Catch ex As Exception
            Utility.LogRecord(ex, "Lorrenix_JGalileo")
            ' Throw without an argument keeps the original stack trace, and the caller's Catch
            ' does the rollback.
            Throw
        End Try
    End Function

#End Region

End Class
