' Posts the analytic breakdown of an accrual or deferral header ("rateo"/"risconto") into the
' journal, and posts its periodic entries. The key-based overload loads the header and passes it
' to the object-based overload. That overload writes a two-row extra-accounting journal
' registration. It then splits the header amount across the invoice's analytic lines and across
' the header's period rows, correcting any residue on the last row. The monthly method sends each
' period row to a per-row routine. All methods share the caller's connection, transaction and
' ByRef registration counter. Failures surface as -1 or False, except JobException, which is
' rethrown.
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan.Exceptions
Imports System.Web.HttpContext

Partial Public Class FunzioniContabilita

#Region "Class"

    ''' <summary>
    ''' Costruzione ripartizione analitica per rateo o risconto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBDataRead"></param>
    ''' <param name="KRatRis"></param>
    ''' <param name="ContaRegistrazioni"></param>
    ''' <param name="ObjConto"></param>
    ''' <param name="HashValoriDefConta"></param>
    ''' <param name="ChiaveTask"></param>
    ''' <param name="exParams"></param>
    ''' <returns></returns>
    Public Function PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal KRatRis As Integer, ByRef ContaRegistrazioni As Integer, ByVal ObjConto As FunzioniAnagraficheCoge.Conto, ByVal HashValoriDefConta As Hashtable, ByVal ChiaveTask As Integer, ByRef exParams As List(Of JobInfoParam)) As Integer

        ' A JobException is logged and rethrown, so a continuous job still sees its blocking
        ' error. Any other exception is logged and turned into -1, so callers must test for a
        ' result greater than 0.
        Try
            Dim ObjTestataRatRis As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, KRatRis)
            ' A header whose Chiave is not positive counts as not found. The exception is caught
            ' just below, and the caller gets -1.
            If Not ObjTestataRatRis.Chiave > 0 Then Throw New Exception("er_RecuperaTestataRateoRisconto_" & KRatRis)

            ' The object overload has its own catch blocks. It returns -1 on ordinary errors. Any
            ' JobException it rethrows is caught and logged a second time here before going up.
            Return PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(DBdata, DBdataTran, DBDataRead, ObjTestataRatRis, ContaRegistrazioni, ObjConto, HashValoriDefConta, ChiaveTask, exParams)

        Catch ex As JobException
            Utility.LogRecord(ex, "PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis")
            Throw ex
        Catch ex As Exception
            Utility.LogRecord(ex, "PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Costruzione ripartizione analitica per rateo o risconto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBDataRead"></param>
    ''' <param name="ObjRatRis"></param>
    ''' <param name="ContaRegistrazioni"></param>
    ''' <param name="ObjConto"></param>
    ''' <param name="HashValoriDefConta"></param>
    ''' <param name="ChiaveTask"></param>
    ''' <param name="exParams"></param>
    ''' <returns></returns>
    Public Function PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ObjRatRis As TestataRateoRisconto, ByRef ContaRegistrazioni As Integer, ByVal ObjConto As FunzioniAnagraficheCoge.Conto, ByVal HashValoriDefConta As Hashtable, ByVal ChiaveTask As Integer, ByRef exParams As List(Of JobInfoParam)) As Integer

        Try
            'DICTIONARY
            Dim Dizionario As Dictionary(Of String, String)
            ' The dictionary is used only to translate the "rateo" and "risconto" labels when the
            ' description fallback runs out of header text.
            Dizionario = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\Coge\Dictionary", "application")
            '

            Dim FunzioniAnagraficaCoge As New FunzioniAnagraficheCoge(Login)
            ' Holds the key of the first journal row. That key becomes the return value and the
            ' head key of the second row. All analytic rows inserted below are also attached to
            ' it.
            Dim ChiaveRecordGiornalePN As Integer = 0

            'Recupero righe rateo risconto
            Dim ListaRigheRatRis As ArrayList = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, DBdataTran, ObjRatRis.Chiave, AvanzamentoContabilizzazione.Nessuno)

            'Recupero record giornale contabilizzazione prima nota
            Dim ObjRecordGiornaleFatt As RecordGiornale = RecuperaRecordGiornale(DBdata, DBdataTran, ObjRatRis.KRegContFatt)
            ' The invoice's journal registration (KRegContFatt) supplies the sign, currency,
            ' document, registration and competence dates, payment code and invoice key reused by
            ' every row written here.
            If Not ObjRecordGiornaleFatt.Chiave > 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & ObjRatRis.KRegContFatt)

            'Causale contabile per la quadratura della prima nota
            Dim CausaleRipartiz As String = ""
            ' The causale comes from the CAUSCONTRIPARTIZ default when that key exists and is not
            ' blank. Otherwise it falls back to "GE".
            If HashValoriDefConta.ContainsKey("CAUSCONTRIPARTIZ") AndAlso (HashValoriDefConta.Item("CAUSCONTRIPARTIZ") & "").trim <> "" Then
                CausaleRipartiz = CStr((HashValoriDefConta.Item("CAUSCONTRIPARTIZ") & "").trim)
            End If
            'Verifico che sia stata selezionata
            If (CausaleRipartiz & "").Trim = "" Then CausaleRipartiz = "GE"
            ' The causale is read through the separate read connection, outside the transaction.
            Dim ObjCausRipartiz As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleRipartiz)
            'Verifico il recupero della causale di contabilizzazione
            If (ObjCausRipartiz.Codice & "").Trim = "" Then
                'Per il ciclo continuo ritorno errore bloccante
                If ChiaveTask > 0 Then
                    ' With a task key (continuous cycle, no user), the failing causale is appended
                    ' to the caller's exParams and a JobException is raised. The catch below
                    ' rethrows it. Without a task, a plain exception becomes -1.
                    exParams.Add(New JobInfoParam("CAUSCONT", CausaleRipartiz))
                    Throw New JobException("er_RecuperaCausaleContabileRipartiz", exParams, TelnoVan.TelnoVan.jobResultLevel.errore)
                Else
                    Throw New Exception("er_RecuperaCausaleContabile_" & CausaleRipartiz)
                End If
            End If

            'Individuazione dei Dare e Avere
            Dim SegnoRegDare As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Nessuno
            Dim SegnoRegAvere As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Nessuno
            ' The debit and credit signs mirror the invoice registration. Positivo gives a
            ' positive Dare and a negative Avere; Negativo swaps them. Any other sign leaves both
            ' as Nessuno.
            If ObjRecordGiornaleFatt.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                SegnoRegDare = FunzioniContabilita.SegnoRecord.Positivo
                SegnoRegAvere = FunzioniContabilita.SegnoRecord.Negativo
            ElseIf ObjRecordGiornaleFatt.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                SegnoRegDare = FunzioniContabilita.SegnoRecord.Negativo
                SegnoRegAvere = FunzioniContabilita.SegnoRecord.Positivo
            End If

            'Gestione estremi
            Dim StrEstremi As String = (ObjRatRis.Descrizione & "").Trim
            ' Description fallback chain: header Descrizione, then NumeroFattura, then the
            ' translated type label plus Numero. For example, blank Descrizione and NumeroFattura
            ' with Numero 12 on a deferral gives "risconto 12 - ".
            If (StrEstremi & "").Trim = "" Then
                StrEstremi = (ObjRatRis.NumeroFattura & "").Trim
            End If
            If (StrEstremi & "").Trim = "" Then
                If ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Rateo Then
                    StrEstremi = Dizionario.Translate("rateo", "")
                ElseIf ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Risconto Then
                    StrEstremi = Dizionario.Translate("risconto", "")
                End If
                StrEstremi = StrEstremi & " " & (ObjRatRis.Numero & "").Trim & " - " & ObjRatRis.Descrizione
            End If

            'Se il flag di input nn risulta assegnato recupero il valore corretto (scenario ciclo continuo senza utente collegato)
            If ContaRegistrazioni = 0 Then
                ' When the caller passes 0, numbering continues from the highest NUMREG already in
                ' dt_coge_lg. A NULL result (empty table) leaves 0, so the increment below makes
                ' this registration number 1.
                Dim Str = "Select MAX(NUMREG) FROM dt_coge_lg"
                ' The query runs inside the transaction, so registrations inserted earlier in the
                ' same transaction are counted.
                Using Comm As New Odbc.OdbcCommand(Str, DBdata, DBdataTran)
                    Dim conto = Comm.ExecuteScalar
                    If Not conto Is DBNull.Value Then
                        ContaRegistrazioni = Integer.Parse(conto)
                    End If
                End Using
            End If

            'Aggiornamento contatore numero registrazioni
            ContaRegistrazioni = ContaRegistrazioni + 1

            'PRIMA NOTA
            'Inserimento prima registrazione della partita doppia
            ChiaveRecordGiornalePN = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegDare, False, ContaRegistrazioni, 1, (ObjCausRipartiz.Codice & "").Trim, "T", StrEstremi, ObjRecordGiornaleFatt.Valuta, ObjRatRis.Importo, ObjRatRis.ImportoVa, ObjRatRis.Cambio, ObjRatRis.Conto, ObjRecordGiornaleFatt.DataDoc, ObjRatRis.Numero, ObjRecordGiornaleFatt.DataRegistrazione, ObjRecordGiornaleFatt.DataCompetenza, ObjRecordGiornaleFatt.CodModPag, ObjRecordGiornaleFatt.KFatt, "", "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, FunzioniContabilita.SezRegistrazione.RegExtraContabile, ObjConto.Descrizione, 0, "")
            ' Row 1 ("T", Dare sign) carries the full header amount on the header's account in the
            ' extra-accounting section. Its key is then made its own head key and stored on the
            ' header as its breakdown registration. Row 2 ("C", Avere sign) repeats the amounts
            ' under the same number.
            If Not ChiaveRecordGiornalePN > 0 Then Throw New Exception("er_InserisciRecordGiornale")
            'Aggiornamento Chiave testata registrazione per la prima
            If Not AttribuisciKregTestata(DBdata, DBdataTran, ChiaveRecordGiornalePN, ChiaveRecordGiornalePN) Then Throw New Exception("er_AttribuisciKregTestata_KREG_" & ChiaveRecordGiornalePN & "_KREGTESTATA_" & ChiaveRecordGiornalePN)
            'Assegnazione della chiave della registrazione di ripartizione analitica al rateo risconto
            If Not AttribuisciKRegRipartAnalitica(DBdata, DBdataTran, ObjRatRis.Chiave, ChiaveRecordGiornalePN) Then Throw New Exception("er_AttribuisciKRegRipartAnalitica_KRATRIS_" & ObjRatRis.Chiave & "_KREGTESTATA_" & ChiaveRecordGiornalePN)

            'Seconda riga dare, avere
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegAvere, False, ContaRegistrazioni, 2, (ObjCausRipartiz.Codice & "").Trim, "C", StrEstremi, ObjRecordGiornaleFatt.Valuta, ObjRatRis.Importo, ObjRatRis.ImportoVa, ObjRatRis.Cambio, ObjRatRis.Conto, ObjRecordGiornaleFatt.DataDoc, ObjRatRis.Numero, ObjRecordGiornaleFatt.DataRegistrazione, ObjRecordGiornaleFatt.DataCompetenza, ObjRecordGiornaleFatt.CodModPag, ObjRecordGiornaleFatt.KFatt, "", "", "", "", "", 0, 0, 0, 0, "", 0, ChiaveRecordGiornalePN, False, FunzioniContabilita.SezRegistrazione.RegExtraContabile, ObjConto.Descrizione, 0, "") <= 0 Then Throw New Exception("er_InserisciRecordGiornaleCC")

            'Recupero record giornale contabilizzazione analitica
            Dim ListaRecordGiornaleCoAn As ArrayList = RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, DBdataTran, ObjRecordGiornaleFatt.Chiave, (ObjConto.Codice & "").Trim, SegnoRegAvere)

            'Nel caso siano presenti righe di contabilizzazione analitica
            If Not ListaRecordGiornaleCoAn Is Nothing AndAlso ListaRecordGiornaleCoAn.Count > 0 Then
                ' The totals of the invoice's analytic lines for ObjConto, on the Avere side, are
                ' the denominators of the proportional split. If they sum to zero, the Decimal
                ' division below throws and the method returns -1.
                Dim ImportoTotale As Decimal = 0
                Dim ImportoVaTotale As Decimal = 0

                'Individuazione importo totale e importoVa totale
                For Each ObjRecordGiornaleCoAn As RecordGiornaleCoAn In ListaRecordGiornaleCoAn
                    ImportoTotale = ImportoTotale + ObjRecordGiornaleCoAn.Importo
                    ImportoVaTotale = ImportoVaTotale + ObjRecordGiornaleCoAn.ImportoVa
                Next

                'Elaborazione record giornale contabilizzazione analitica
                For Each ObjRecordGiornaleCoAn As RecordGiornaleCoAn In ListaRecordGiornaleCoAn
                    ' Per-analytic-line accumulators of the Avere amounts as stored. They are
                    ' compared with this line's share to find the residue.
                    Dim ImportoEleborazione As Decimal = 0
                    Dim ImportoVaEleborazione As Decimal = 0
                    Dim ContaInserimentoRateazione As Decimal = 0
                    Dim ContaInserimentoRateazioneVa As Decimal = 0

                    'Calcola i giorni di rateazione della registrazione analitica
                    Dim DataFrom As Date = Date.ParseExact(ObjRatRis.DataIniComp.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                    Dim DataTo As Date = Date.ParseExact(ObjRatRis.DataFinComp.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                    Dim giorni As Integer = DataTo.Subtract(DataFrom).TotalDays + 1


                    'Calcolo il totale da distribuire
                    Dim ImpRipartizione As Decimal = ObjRatRis.Importo * ObjRecordGiornaleCoAn.Importo / ImportoTotale
                    Dim ImpVaRipartizione As Decimal = ObjRatRis.ImportoVa * ObjRecordGiornaleCoAn.ImportoVa / ImportoVaTotale

                    ' The daily rate spreads the share over the header's whole period. For
                    ' example, 360 over 360 days gives 1 per day. The rate is fixed before the
                    ' loop reuses DataFrom, DataTo and giorni for each row.
                    Dim QuotaGiornaliera As Decimal = ImpRipartizione / giorni
                    Dim QuotaGiornalieraVa As Decimal = ImpVaRipartizione / giorni

                    'Inserimento Record giornalecoan
                    'Analizzo eventuali rateazioni 
                    If Not ListaRigheRatRis Is Nothing AndAlso ListaRigheRatRis.Count > 0 Then
                        ' After the loop this holds the key of the last Avere row inserted for
                        ' this analytic line. That is the row that receives the residue
                        ' correction.
                        Dim ChiaveInsRecCoAn As Integer = 0
                        ' Ensures exactly one Dare analytic row per analytic line. It is written
                        ' on the first period row and then switched off.
                        Dim InserisciRigaDare As Boolean = True
                        For Each ObjRigaRatRis As RigaRateoRisconto In ListaRigheRatRis
                            'Calcola i giorni di rateazione della registrazione analitica
                            DataFrom = Date.ParseExact(ObjRigaRatRis.DataIniComp.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                            DataTo = Date.ParseExact(ObjRigaRatRis.DataFinComp.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                            ' The row's own inclusive day count. It multiplies the header-wide
                            ' daily rate, not a rate computed per row.
                            giorni = DataTo.Subtract(DataFrom).TotalDays + 1

                            Dim ImportoRigaPN As Decimal = 0
                            Dim ImportoVaRigaPN As Decimal = 0
                            If InserisciRigaDare Then
                                'prima emtto il dare con tutto riempimento su di una riga, il totale del risconto/rateo (sufficiente e previsto solo x piano ammortam infrannulale in curso e x quindi x primo step!!)
                                ImportoRigaPN = ObjRatRis.Importo * ObjRecordGiornaleCoAn.Importo / ImportoTotale
                                ImportoVaRigaPN = ObjRatRis.ImportoVa * ObjRecordGiornaleCoAn.ImportoVa / ImportoVaTotale

                                ChiaveInsRecCoAn = InserisciRecordGiornaleCoAn(DBdata, DBdataTran, ChiaveRecordGiornalePN, (ObjRecordGiornaleCoAn.ContoDiCosto & "").Trim, (ObjRecordGiornaleCoAn.Contropartita & "").Trim, (ObjRecordGiornaleCoAn.CentroDiCosto & "").Trim, (ObjRecordGiornaleCoAn.VoceDiCosto & "").Trim, ImportoRigaPN, ImportoVaRigaPN, ObjRecordGiornaleFatt.DataRegistrazione, ObjRecordGiornaleFatt.DataCompetenza, SegnoRegDare, "", "")
                                If Not ChiaveInsRecCoAn > 0 Then Throw New Exception("er_InserisciRigaCoanRatRis_" & ObjRatRis.Chiave)

                                InserisciRigaDare = False
                            End If

                            ' A period row with zero amount and zero currency amount is posted at
                            ' 0. It acts as the balancing row, which the residue step can then
                            ' fill.
                            If ObjRigaRatRis.Importo = 0 AndAlso ObjRigaRatRis.ImportoVa = 0 Then  'riga residua a saldo (adeguamento)
                                ImportoRigaPN = 0
                                ImportoVaRigaPN = 0
                            Else
                                '-calcolo l'importo  convertendolo in base aggiuntiva
                                ImportoRigaPN = QuotaGiornaliera * giorni
                                ImportoVaRigaPN = QuotaGiornalieraVa * giorni
                            End If
                            ' Each Avere row takes its competence date from the period row's end
                            ' date, so the share is spread across periods.
                            ChiaveInsRecCoAn = InserisciRecordGiornaleCoAn(DBdata, DBdataTran, ChiaveRecordGiornalePN, (ObjRecordGiornaleCoAn.ContoDiCosto & "").Trim, (ObjRecordGiornaleCoAn.Contropartita & "").Trim, (ObjRecordGiornaleCoAn.CentroDiCosto & "").Trim, (ObjRecordGiornaleCoAn.VoceDiCosto & "").Trim, ImportoRigaPN, ImportoVaRigaPN, ObjRecordGiornaleFatt.DataRegistrazione, ObjRigaRatRis.DataFinComp, SegnoRegAvere, "", "")
                            If Not ChiaveInsRecCoAn > 0 Then Throw New Exception("er_InserisciRigaCoanRatRis_" & ObjRatRis.Chiave)

                            'Recupero record giornale contabilizzazione analitica
                            Dim ObjRecordGiornaleCoAnRateoRiscontto As RecordGiornaleCoAn = RecuperaRecordGiornaleCoAn(DBdata, DBdataTran, ChiaveInsRecCoAn)
                            If Not ObjRecordGiornaleCoAnRateoRiscontto.Chiave > 0 Then Throw New Exception("er_RecuperaRecordGiornaleCoAn_" & ChiaveInsRecCoAn)

                            'Conteggio quota inserita totale
                            ContaInserimentoRateazione += ObjRecordGiornaleCoAnRateoRiscontto.Importo
                            ContaInserimentoRateazioneVa += ObjRecordGiornaleCoAnRateoRiscontto.ImportoVa
                        Next
                        'verifica completamento riga risconto a residuo
                        If ImpRipartizione - ContaInserimentoRateazione <> 0 OrElse ImpVaRipartizione - ContaInserimentoRateazioneVa <> 0 Then
                            'Recupero record giornale contabilizzazione analitica
                            Dim ObjRecordGiornaleCoAnRateoRiscontto As RecordGiornaleCoAn = RecuperaRecordGiornaleCoAn(DBdata, DBdataTran, ChiaveInsRecCoAn)
                            ' Any gap between the share and the stored Avere rows is added to the
                            ' last inserted row. For example, a 360 share with rows totalling
                            ' 359.99 adds 0.01. A zero-amount final row then becomes exactly the
                            ' residue.
                            If Not ObjRecordGiornaleCoAnRateoRiscontto.Chiave > 0 Then Throw New Exception("er_RecuperaRecordGiornaleCoAn_" & ChiaveInsRecCoAn)
                            'aggiornamento riga con adeguamento sui residuai della rateazione
                            If Not ModificaRecordCOAN(DBdata, DBdataTran, ObjRecordGiornaleCoAnRateoRiscontto.Chiave, ObjRecordGiornaleCoAnRateoRiscontto.Importo + (ImpRipartizione - ContaInserimentoRateazione), ObjRecordGiornaleCoAnRateoRiscontto.ImportoVa + (ImpVaRipartizione - ContaInserimentoRateazioneVa)) Then Throw New Exception("er_ModificaRecordCOAN_" & ObjRecordGiornaleCoAnRateoRiscontto.Chiave)
                        End If
                    End If
                Next
            End If

            ' Success returns the first journal row's key, which is always positive here because
            ' lower keys throw earlier.
            Return ChiaveRecordGiornalePN
        Catch ex As JobException
            Utility.LogRecord(ex, "PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis")
            Throw ex
        Catch ex As Exception
            Utility.LogRecord(ex, "PegasoWeb_Transf_CostruisciRipartizAnaliticaRatRis")
            ' Any non-job failure returns -1. The inserts already made stay in the transaction,
            ' since nothing here rolls it back.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserimento record prima nota per ogni mese differente interessato dal rateo/risconto
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBDataRead"></param>
    ''' <param name="ObjRatRis"></param>
    ''' <param name="ObjConto"></param>
    ''' <param name="ContaRegistrazioni"></param>
    ''' <param name="HashValoriDefConta"></param>
    ''' <returns></returns>
    Public Function PegasoWeb_Transf_InserisciRilevazioniMensiliRatRis(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ObjRatRis As TestataRateoRisconto, ByRef ContaRegistrazioni As Integer, ByVal ObjConto As FunzioniAnagraficheCoge.Conto, ByVal HashValoriDefConta As Hashtable) As Boolean

        ' Every exception, including JobException, is logged here and turned into False. True
        ' means all period rows were posted and the header's progress was updated.
        Try
            'DICTIONARY
            Dim Dizionario As Dictionary(Of String, String)
            Dizionario = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\Coge\Dictionary", "application")
            '

            Dim ListaContiRicavoCosto As New Dictionary(Of String, FunzioniAnagraficheCoge.Conto)   'utilizzata come cache dei conti fatti oggetto delle fatture in quanto analizzato piu volte

            'Recupero ultima chiave record giornale
            Dim StrUltimaRapp As String = ""
            Dim ComGeneric As OdbcCommand = Nothing
            Dim ChiaveRecGiornale As Integer = 0

            'Recupero righe rateo risconto
            Dim ListaRigheRatRis As ArrayList = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, DBdataTran, ObjRatRis.Chiave, AvanzamentoContabilizzazione.Nessuno)

            'Causale contabile per la quadratura della prima nota
            Dim CausaleRatRis As String = ""
            Dim ObjCausRatRis As FunzioniAnagrafiche.CausaleContabile
            Dim ContoDeterminatoAttivo As String = ""
            Dim ContoDeterminatoPassivo As String = ""
            Dim ContoDetMov As String = ""

            ' Picks the asset and liability default accounts from the hash keys matching the
            ' header type. Missing or blank keys leave empty strings.
            If ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Risconto Then
                If HashValoriDefConta.ContainsKey("CONTODEFRISCATT") AndAlso (HashValoriDefConta.Item("CONTODEFRISCATT") & "").trim <> "" Then
                    ContoDeterminatoAttivo = CStr((HashValoriDefConta.Item("CONTODEFRISCATT") & "").Trim)
                End If

                If HashValoriDefConta.ContainsKey("CONTODEFRISCPAS") AndAlso (HashValoriDefConta.Item("CONTODEFRISCPAS") & "").trim <> "" Then
                    ContoDeterminatoPassivo = CStr((HashValoriDefConta.Item("CONTODEFRISCPAS") & "").Trim)
                End If

            ElseIf ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Rateo Then

                If HashValoriDefConta.ContainsKey("CONTODEFRATEOATT") AndAlso (HashValoriDefConta.Item("CONTODEFRATEOATT") & "").trim <> "" Then
                    ContoDeterminatoAttivo = CStr((HashValoriDefConta.Item("CONTODEFRATEOATT") & "").Trim)
                End If

                If HashValoriDefConta.ContainsKey("CONTODEFRATEOPAS") AndAlso (HashValoriDefConta.Item("CONTODEFRATEOPAS") & "").trim <> "" Then
                    ContoDeterminatoPassivo = CStr((HashValoriDefConta.Item("CONTODEFRATEOPAS") & "").Trim)
                End If

            End If

            'Causale di contabilizzazione storno ratei e risconti
            If HashValoriDefConta.ContainsKey("CAUSCONTRATRIS") AndAlso (HashValoriDefConta.Item("CAUSCONTRATRIS") & "").trim <> "" Then
                ' Unlike the breakdown causale, there is no "GE" fallback here. A missing
                ' CAUSCONTRATRIS passes an empty code to the lookup, and a lookup that returns no
                ' code throws.
                CausaleRatRis = CStr((HashValoriDefConta.Item("CAUSCONTRATRIS") & "").Trim)
            End If
            ObjCausRatRis = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleRatRis)

            'Verifico il recupero della causale di contabilizzazione
            If (ObjCausRatRis.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_ " & CausaleRatRis)
            End If

            'Determino il C/R coinvolto
            If ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Risconto Then
                ' Account selection: a deferral on costs uses the asset account, and on revenues
                ' the liability one. An accrual on costs uses the liability account, and on
                ' revenues the asset one. Any other section or type leaves ContoDetMov empty.
                If ObjConto.SezConto = FunzioniAnagraficheCoge.SezConto.Costi Then
                    ContoDetMov = ContoDeterminatoAttivo
                ElseIf ObjConto.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                    ContoDetMov = ContoDeterminatoPassivo
                End If
            ElseIf ObjRatRis.Tipo = FunzioniContabilita.TipoRateoRisconto.Rateo Then
                If ObjConto.SezConto = FunzioniAnagraficheCoge.SezConto.Costi Then
                    ContoDetMov = ContoDeterminatoPassivo
                ElseIf ObjConto.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                    ContoDetMov = ContoDeterminatoAttivo
                End If
            End If

            'Assegno la sezione a seconda che sia prima nota o registrazione extracontabile
            Dim SezRegistrazione As FunzioniContabilita.SezRegistrazione = FunzioniContabilita.SezRegistrazione.Nessuna
            ' Monthly prima nota mode posts to the prima nota section, and monthly
            ' extra-accounting mode to the extra-accounting section. Any other mode passes Nessuna
            ' to the per-row routine.
            If ObjRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensilePrimaNota Then
                SezRegistrazione = FunzioniContabilita.SezRegistrazione.PrimaNota
            ElseIf ObjRatRis.ModRilevazRatRis = FunzioniContabilita.ModRilevazRatRis.MensileExtraCont Then
                SezRegistrazione = FunzioniContabilita.SezRegistrazione.RegExtraContabile
            End If

            'Costruzione dei record giornale del rateo risconto

            'Analizzo eventuali rateazioni 
            If Not ListaRigheRatRis Is Nothing AndAlso ListaRigheRatRis.Count > 0 Then
                Dim InserisciRigaPN As Boolean = True
                For Each ObjRigaRatRis As RigaRateoRisconto In ListaRigheRatRis

                    ' ContaRegistrazioni is passed ByRef, so numbering advances across rows. The
                    ' first failing row stops the loop and skips the progress update. Rows already
                    ' written stay in the caller's transaction. With no period rows, progress is
                    ' still updated.
                    If Not PegasoWeb_Transf_InserisciRilevazioneMensileRatRis(DBdata, DBdataTran, DBDataRead, ObjRatRis, ObjRigaRatRis, ObjCausRatRis, ContaRegistrazioni, ContoDetMov, SezRegistrazione, HashValoriDefConta, ListaContiRicavoCosto) Then Throw New Exception("er_PegasoWeb_Transf_InserisciRilevazioneMensileRatRis_" & ObjRigaRatRis.Chiave)


                Next

            End If

            'Al termine dell'analisi, aggiornamento dello stato avanzamento contabilizzazione
            If Not AggiornaAvanzamentoContabilizzazioneRateo(DBdata, DBdataTran, ObjRatRis.Chiave) Then Throw New Exception("ER_AggiornaAvanzamentoContabilizzazioneRateo_" & ObjRatRis.Chiave)

            'se non ci sono errori l'operazione risulta eseguita con successo
            Return True
        Catch ex As Exception
            ' Logged under this method's name. False tells the caller that the transaction may
            ' hold partial inserts.
            Utility.LogRecord(ex, "PegasoWeb_Transf_InserisciRilevazioniMensiliRatRis")
            Return False
        End Try

    End Function

#End Region

End Class
