' Checks whether a product quantity fits the weekly capacity of its commercial line, and suggests
' the earliest week that has room. Both functions work on the caller's ODBC connection and
' transaction. Each one loads the product, reads the line's calendar header for the reference year
' and shifts the reference date back by the header's offset weeks to find the calendar row. It
' then turns the product's production cycle into hours for the quantity. The first function
' answers for that one week and can add pending transit order rows to the stored usage. The second
' scans later calendar rows in order and fills a dictionary supplied by the caller.
Imports System.Data.Odbc
Imports System.IO
Imports System.Globalization
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniLogistica
#Region "Autorizzazioni"

#End Region
#Region "Strutture"

#End Region
#Region "Costruttori"
#End Region
#Region "Metodi"

#Region "Logistica"
    ''' <summary>
    ''' Returns Ok when the product has no commercial line, the header or shifted row has no line
    ''' code, the row is Sbloccato, or the quantity fits. It returns Errore when the week is blocked
    ''' or over capacity. Any exception is logged and gives OkMessage, so a failed lookup does not
    ''' produce Errore.
    ''' </summary>
    Public Function ControllaInserimentoLineaCommerciale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DataRiferimento As Date, ByVal ControllaRigheTransito As Boolean, ByVal ChiaveRigaTransito As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim pg As New FunzioniProdotti(Login)
            Dim pgLogistica As New FunzioniLogistica(Login)
            Dim pgCicliProduzione As New FunzioniCicliProduzione(Login)

            Dim pProdotto As FunzioniProdotti.Prodotto = pg.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A blank product code throws, and the catch turns that into OkMessage rather than
            ' Errore.
            If Trim(pProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            If Trim(pProdotto.CodiceLineaCommerciale) = "" Then Return TelnoVan.TelnoVan.stResult.Ok
            Dim pRecordTestataCalendarioLineaCommerciale As New FunzioniLogistica.TestataCalendarioLineaCommerciale
            Dim pRecordRigaCalendarioLineaCommerciale As New FunzioniLogistica.RigaCalendarioLineaCommerciale
            ' DataComp's year selects the header. DataComp is also the week that transit rows must
            ' fall in further down, while the capacity row comes from the shifted DataComp2.
            Dim DataComp As New TelnoVan.AnnoSettimana(DataRiferimento, False)
            If Not pgLogistica.RecuperaTestataCalendarioLineaComm(DBdata, DBdataTran, pProdotto.CodiceLineaCommerciale, DataComp.Anno, pRecordTestataCalendarioLineaCommerciale) Then Throw New Exception("er_RecuperaTestataCalendarioLineaComm_" & pProdotto.CodiceLineaCommerciale & "_" & DataComp.Anno)
            If Trim(pRecordTestataCalendarioLineaCommerciale.CodiceLinea) = "" Then Return TelnoVan.TelnoVan.stResult.Ok
            ' Moves the reference date back by SettimaneScostamento weeks. With an offset of 2 and
            ' a reference of 20 March, the row read is the one for the week holding 6 March. The
            ' header was still read for DataComp's year.
            Dim DataComp2 As New TelnoVan.AnnoSettimana(DataRiferimento.AddDays(-7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento), False)
            If Not pgLogistica.RecuperaRigaCalendarioLineaComm(DBdata, DBdataTran, pProdotto.CodiceLineaCommerciale, DataComp2.Anno, DataComp2.Settimana, pRecordRigaCalendarioLineaCommerciale) Then Throw New Exception("er_RecuperaRigaCalendarioLineaComm_" & pProdotto.CodiceLineaCommerciale & "_" & DataComp2.Anno & "_" & DataComp2.Settimana)
            If Trim(pRecordRigaCalendarioLineaCommerciale.CodiceLinea) = "" Then Return TelnoVan.TelnoVan.stResult.Ok
            ' An Sbloccato week is accepted here without any capacity check.
            If pRecordRigaCalendarioLineaCommerciale.Bloccato = TipoBlocco.Sbloccato Then Return TelnoVan.TelnoVan.stResult.Ok

            ' The block limit is now plus (SettimaneScostamentoBlocco - 1) weeks. A value of 3
            ' puts it 14 days ahead and a value of 1 puts it at the current week. A Standard week
            ' passes further down only when DataComp2 is strictly later than this limit.
            Dim DataCompBlocco As New TelnoVan.AnnoSettimana(DateTime.Now.AddDays(7 * (pRecordTestataCalendarioLineaCommerciale.SettimaneScostamentoBlocco - 1)), False)


            Dim TotOre As Decimal = 0
            Dim pArray As ArrayList = pgCicliProduzione.RecuperaCicloProdotto(DBdata, DBdataTran, pProdotto.Codice, "")
            If pArray Is Nothing Then Throw New Exception("er_RecuperaCicloProdotto_" & pProdotto.Codice)
            For Each pRecord As FunzioniCicliProduzione.FaseCicloProduzione In pArray
                ' Each phase adds its setup time plus machine and labour time per base quantity,
                ' minus overlap per base quantity. With setup 1, machine 10, labour 5, overlap 3
                ' and base 10, a phase adds 1 + 1 + 0.5 - 0.3 = 2.2. The product of the whole sum
                ' and Quantita below is TotOre, so 2.2 with quantity 5 gives 11.
                TotOre += pRecord.TempoAttrezzaggio + pRecord.TempoMacchina / pRecord.QuantitaBase + pRecord.TempoManodopera / pRecord.QuantitaBase - pRecord.TempoSovrapposizione / pRecord.QuantitaBase
            Next

            TotOre *= Quantita

            If ControllaRigheTransito Then
                'cerco eventuali righe che abbiano una data compresa nel range della settimana in cui è prevista la consegna 
                Dim pQueryt As String = "SELECT CODICEARTICOLO,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,QUANTITA FROM dt_ordven_tran WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "'"
                pQueryt &= " AND TIPORIGA = 1"
                ' A window of seven days either side of the reference date always covers the whole
                ' week that holds it. The week comparison in the loop then narrows the rows to
                ' that week. Rows whose confirmed date is 0 are matched on the requested date
                ' instead.
                pQueryt &= " AND ((DATACONSEGNACONFERMATA >= " & DataRiferimento.AddDays(-7).ToInt & " AND DATACONSEGNACONFERMATA <= " & DataRiferimento.AddDays(7).ToInt & ")"
                pQueryt &= " OR (DATACONSEGNACONFERMATA = 0 AND DATACONSEGNARICHIESTA >= " & DataRiferimento.AddDays(-7).ToInt & " AND DATACONSEGNARICHIESTA <= " & DataRiferimento.AddDays(7).ToInt & "))"
                ' A positive key leaves that one transit row out of the totals.
                If ChiaveRigaTransito > 0 Then pQueryt &= " AND CHIAVE <> " & ChiaveRigaTransito
                Dim Record As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, pQueryt, Nothing)
                While Record.MoveNext
                    Dim pRecord As TelnoVan.AnnoSettimana
                    ' The confirmed date is used when it is a valid date, otherwise the requested
                    ' date. Both are read as yyyyMMdd text.
                    If Utility.IsDate(Record.Current("DATACONSEGNACONFERMATA")) Then
                        pRecord = New TelnoVan.AnnoSettimana(Date.ParseExact(Record.Current("DATACONSEGNACONFERMATA"), "yyyyMMdd", New DateTimeFormatInfo()), False)
                    Else
                        pRecord = New TelnoVan.AnnoSettimana(Date.ParseExact(Record.Current("DATACONSEGNARICHIESTA"), "yyyyMMdd", New DateTimeFormatInfo()), False)
                    End If
                    ' The comparison is against DataComp, the unshifted week, not the DataComp2
                    ' week whose row holds the capacity.
                    If pRecord <> DataComp Then Continue While

                    pArray = pgCicliProduzione.RecuperaCicloProdotto(DBdata, DBdataTran, Record.Current("CODICEARTICOLO"), "")
                    If pArray Is Nothing Then Throw New Exception("er_RecuperaCicloProdotto_" & Record.Current("CODICEARTICOLO"))
                    ' Transit rows get their hours from TempoTotale of each phase at the row's own
                    ' quantity, not from the formula used for TotOre.
                    Dim CaricoOre = (From CICLOPROD As FunzioniCicliProduzione.FaseCicloProduzione In pArray).Sum(Function(f) f.TempoTotale(Record.Current("QUANTITA")))
                    ' Only the local copy of the row is increased, and nothing is written back.
                    ' Each transit row adds both its pieces and its hours, whichever TipoCalcolo
                    ' applies.
                    pRecordRigaCalendarioLineaCommerciale.UtilizzoSettimanalePezzi += Record.Current("QUANTITA")
                    pRecordRigaCalendarioLineaCommerciale.UtilizzoSettimanaleOre += CaricoOre
                End While
            End If

            ' Only Riaperto weeks, or Standard weeks later than the block limit, reach the
            ' capacity test. Bloccato, NonImpostato, Standard weeks at or before the limit, and a
            ' TipoCalcolo matching neither case all fall through to Errore.
            If pRecordRigaCalendarioLineaCommerciale.Bloccato = TipoBlocco.Riaperto OrElse (pRecordRigaCalendarioLineaCommerciale.Bloccato = TipoBlocco.Standard AndAlso DataComp2.ToInt > DataCompBlocco.ToInt) Then
                Select Case pRecordRigaCalendarioLineaCommerciale.TipoCalcolo
                    Case TipoCalcolo.Pezzi
                        ' Reaching the maximum exactly still fits. With a maximum of 100, usage of
                        ' 80 and a quantity of 20, the result is Ok.
                        If pRecordRigaCalendarioLineaCommerciale.UtilizzoSettimanalePezzi + Quantita <= pRecordRigaCalendarioLineaCommerciale.ValoreMaxSettimanalePezzi Then
                            Return TelnoVan.TelnoVan.stResult.Ok
                        End If
                    Case TipoCalcolo.Ore
                        If pRecordRigaCalendarioLineaCommerciale.UtilizzoSettimanaleOre + TotOre <= pRecordRigaCalendarioLineaCommerciale.ValoreMaxSettimanaleOre Then
                            Return TelnoVan.TelnoVan.stResult.Ok
                        End If
                End Select
            End If
            Return TelnoVan.TelnoVan.stResult.Errore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and reported as OkMessage rather than Errore.
            Return TelnoVan.TelnoVan.stResult.OkMessage
        End Try
    End Function


    ''' <summary>
    ''' Returns False only when an exception is caught and logged, otherwise True. DatePossibili
    ''' must be an existing dictionary. It receives "primadispcompleta" for the first week with full
    ''' room, and "primadispparziale" for the first partly free week while the dictionary is still
    ''' empty. When no week has full room, it receives "nessunadatacompletatrovata" set to
    ''' Date.MinValue. Dictionary.Add throws on a key already present, so a dictionary that already
    ''' holds one of these keys ends in False.
    ''' </summary>
    Public Function CalcolaSuggerimentoDataLibera(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DataRiferimento As Date, ByRef DatePossibili As Dictionary(Of String, Date)) As Boolean
        Try
            Dim pg As New FunzioniProdotti(Login)
            Dim pgLogistica As New FunzioniLogistica(Login)
            Dim pgCicliProduzione As New FunzioniCicliProduzione(Login)
            Dim pProdotto As FunzioniProdotti.Prodotto = pg.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            If Trim(pProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            ' Unlike the check above, a product without a commercial line is an error here.
            If Trim(pProdotto.CodiceLineaCommerciale) = "" Then Throw New Exception("er_CodiceLineaComm_vuota_" & CodiceProdotto)
            Dim pRecordTestataCalendarioLineaCommerciale As New FunzioniLogistica.TestataCalendarioLineaCommerciale
            Dim pRecordRigaCalendarioLineaCommerciale As New FunzioniLogistica.RigaCalendarioLineaCommerciale
            Dim DataComp As New TelnoVan.AnnoSettimana(DataRiferimento, False)
            If Not pgLogistica.RecuperaTestataCalendarioLineaComm(DBdata, DBdataTran, pProdotto.CodiceLineaCommerciale, DataComp.Anno, pRecordTestataCalendarioLineaCommerciale) Then Throw New Exception("er_RecuperaTestataCalendarioLineaComm_" & pProdotto.CodiceLineaCommerciale & "_" & DataComp.Anno)
            If Trim(pRecordTestataCalendarioLineaCommerciale.CodiceLinea) = "" Then Throw New Exception("er_RecuperaTestataCalendarioLineaComm_" & pProdotto.CodiceLineaCommerciale & "_" & DataComp.Anno)

            Dim DataComp2 As New TelnoVan.AnnoSettimana(DataRiferimento.AddDays(-7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento), False)
            If Not pgLogistica.RecuperaRigaCalendarioLineaComm(DBdata, DBdataTran, pProdotto.CodiceLineaCommerciale, DataComp2.Anno, DataComp2.Settimana, pRecordRigaCalendarioLineaCommerciale) Then Throw New Exception("er_RecuperaRigaCalendarioLineaComm_" & pProdotto.CodiceLineaCommerciale & "_" & DataComp2.Anno & "_" & DataComp2.Settimana)
            ' The shifted week's row must exist, and its TipoCalcolo drives the test for every row
            ' scanned below.
            If Trim(pRecordRigaCalendarioLineaCommerciale.CodiceLinea) = "" Then Throw New Exception("er__" & pProdotto.CodiceLineaCommerciale & "_" & DataComp.Anno & "_" & DataComp2.Settimana)

            ' This limit has no "- 1", unlike the check above. With SettimaneScostamentoBlocco set
            ' to 3 it lies 21 days ahead.
            Dim DataCompBlocco As New TelnoVan.AnnoSettimana(DateTime.Now.AddDays(7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamentoBlocco), False)

            Dim TotOre As Decimal = 0
            Dim pArray As ArrayList = pgCicliProduzione.RecuperaCicloProdotto(DBdata, DBdataTran, pProdotto.Codice, "")
            If pArray Is Nothing Then Throw New Exception("er_RecuperaCicloProdotto_" & pProdotto.Codice)
            For Each pRecord As FunzioniCicliProduzione.FaseCicloProduzione In pArray
                TotOre += pRecord.TempoAttrezzaggio + pRecord.TempoMacchina / pRecord.QuantitaBase + pRecord.TempoManodopera / pRecord.QuantitaBase - pRecord.TempoSovrapposizione / pRecord.QuantitaBase
            Next
            TotOre *= Quantita


            'ricerco le righe del calendario della linea commerciale a partire da quella attuale e senza date di blocco
            Dim pQuery As String = "SELECT * FROM dt_lincom_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "') AND  (STATO IS NULL OR STATO = '') "
            ' Rows with a blank company are read together with the current company's rows, and
            ' only rows with an empty STATO are scanned.
            pQuery &= " AND CODICELINEA = '" & Utility.ValidateString(pProdotto.CodiceLineaCommerciale, TelnoVan.TelnoVan.MatchType.Exact) & "' "
            ' The search starts from the shifted production week.
            pQuery &= " AND ((ANNO = " & DataComp2.Anno & " AND SETTIMANA >= " & DataComp2.Settimana & ") OR ANNO > " & DataComp2.Anno & ")"
            ' Ordering by year and week makes the first fitting row the earliest week.
            pQuery &= " ORDER BY ANNO, SETTIMANA"
            Dim DataSettimana As Date
            Dim Record As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, pQuery, Nothing)
            While Record.MoveNext
                ' A week is skipped when it is Bloccato, or Standard and still before the block
                ' limit. Its year and week, padded to two digits, are joined as text and parsed,
                ' so 2024 and 5 give 202405. Riaperto and Sbloccato weeks are always considered.
                If Record.Current("BLOCCATO") = TipoBlocco.Bloccato OrElse (Record.Current("BLOCCATO") = TipoBlocco.Standard AndAlso DataCompBlocco.ToInt > Integer.Parse(Record.Current("ANNO") & CInt(Record.Current("SETTIMANA")).ToString("00"))) Then
                    'se bloccata salto
                    Continue While
                End If

                ' The calculation type comes from the shifted week's row, not from each scanned
                ' row, so a NonImpostato value matches neither case and the loop only ends in the
                ' fallback entry.
                Select Case pRecordRigaCalendarioLineaCommerciale.TipoCalcolo
                    Case TipoCalcolo.Pezzi
                        ' The test includes the new quantity, so usage of 90, a maximum of 100 and
                        ' a quantity of 10 is a full fit.
                        If Record.Current("VALUTILIZZATOPZSETT") + Quantita <= Record.Current("VALMAXPZSETT") Then
                            'se il nuovo valore impegnato non supera il massimo termino
                            Dim pDataCom As New TelnoVan.AnnoSettimana(Record.Current("ANNO"), Byte.Parse(Record.Current("SETTIMANA")), False)
                            'ricavo la data della prima data utile e la ricavo dal primo giorno disponibile per le spedizioni partendo dalla prima settimana con giacenza libera
                            DataSettimana = Utility.GetFirstDayOfWeek(pDataCom.Anno, pDataCom.Settimana)
                            'recupero il primo giorno di approvvigionamento disponibile
                            DataSettimana = DataSettimana.AddDays((pRecordTestataCalendarioLineaCommerciale.GiornoConsegna + 6) Mod 7)
                            'aggiungo le settimane di scostamento del calendario produzione
                            Dim DataOk As Date = DataSettimana.AddDays(7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento)
                            ' (GiornoConsegna + 6) Mod 7 turns DayOfWeek, where Sunday is 0, into
                            ' days after a Monday: Monday gives 0, Wednesday 2 and Sunday 6. For
                            ' week 10 with Wednesday delivery and 2 offset weeks, the date is the
                            ' first day of week 10 plus 2 days plus 14 days. A date earlier than
                            ' DataRiferimento is raised to DataRiferimento.
                            If DataRiferimento > DataOk Then DataOk = DataRiferimento

                            ' The first full fit ends the scan, and any partial date already
                            ' recorded stays in the dictionary.
                            DatePossibili.Add("primadispcompleta", DataOk)
                            Return True
                        ElseIf Record.Current("VALUTILIZZATOPZSETT") < Record.Current("VALMAXPZSETT") AndAlso DatePossibili.Count = 0 Then
                            'se uggerisco solo il primo utile e lo ricavo dalla prima settimana con giacenza disponibile
                            Dim pDataCom As New TelnoVan.AnnoSettimana(Record.Current("ANNO"), Byte.Parse(Record.Current("SETTIMANA")), False)
                            'ricavo la data della prima data utile e la ricavo dal primo giorno disponibile per le spedizioni partendo dalla prima settimana con giacenza libera
                            DataSettimana = Utility.GetFirstDayOfWeek(pDataCom.Anno, pDataCom.Settimana)
                            'recupero il primo giorno di approvvigionamento disponibile
                            DataSettimana = DataSettimana.AddDays((pRecordTestataCalendarioLineaCommerciale.GiornoConsegna + 6) Mod 7)
                            'aggiungo le settimane di scostamento del calendario produzione
                            Dim DataOk As Date = DataSettimana.AddDays(7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento)
                            If DataRiferimento > DataOk Then DataOk = DataRiferimento
                            ' A week is partly free when usage is below the maximum but the new
                            ' quantity does not fit, for example usage 90, maximum 100 and
                            ' quantity 20. The Count = 0 test keeps only the first such week, and
                            ' a week already at its maximum gets neither entry.
                            DatePossibili.Add("primadispparziale", DataOk)

                        End If
                    Case TipoCalcolo.Ore
                        ' Same scan in hours, comparing the stored hour usage plus TotOre with the
                        ' weekly hour maximum.
                        If Record.Current("VALUTILIZZATOORESETT") + TotOre <= Record.Current("VALMAXORESETT") Then
                            'se il nuovo valore impegnato non supera il massimo termino
                            Dim pDataCom As New TelnoVan.AnnoSettimana(Record.Current("ANNO"), Byte.Parse(Record.Current("SETTIMANA")), False)
                            'ricavo la data della prima data utile e la ricavo dal primo giorno disponibile per le spedizioni partendo dalla prima settimana con giacenza libera
                            DataSettimana = Utility.GetFirstDayOfWeek(pDataCom.Anno, pDataCom.Settimana)
                            'recupero il primo giorno di approvvigionamento disponibile
                            DataSettimana = DataSettimana.AddDays((pRecordTestataCalendarioLineaCommerciale.GiornoConsegna + 6) Mod 7)
                            'aggiungo le settimane di scostamento del calendario produzione
                            Dim DataOk As Date = DataSettimana.AddDays(7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento)
                            If DataRiferimento > DataOk Then DataOk = DataRiferimento

                            ' Same early return as the piece case, so the dictionary then holds at
                            ' most one partial and one full date.
                            DatePossibili.Add("primadispcompleta", DataOk)
                            Return True
                        ElseIf Record.Current("VALUTILIZZATOORESETT") < Record.Current("VALMAXORESETT") AndAlso DatePossibili.Count = 0 Then
                            'se uggerisco solo il primo utile e lo ricavo dalla prima settimana con giacenza disponibile
                            Dim pDataCom As New TelnoVan.AnnoSettimana(Record.Current("ANNO"), Byte.Parse(Record.Current("SETTIMANA")), False)
                            'ricavo la data della prima data utile e la ricavo dal primo giorno disponibile per le spedizioni partendo dalla prima settimana con giacenza libera
                            DataSettimana = Utility.GetFirstDayOfWeek(pDataCom.Anno, pDataCom.Settimana)
                            'recupero il primo giorno di approvvigionamento disponibile
                            DataSettimana = DataSettimana.AddDays((pRecordTestataCalendarioLineaCommerciale.GiornoConsegna + 6) Mod 7)
                            'aggiungo le settimane di scostamento del calendario produzione
                            Dim DataOk As Date = DataSettimana.AddDays(7 * pRecordTestataCalendarioLineaCommerciale.SettimaneScostamento)
                            If DataRiferimento > DataOk Then DataOk = DataRiferimento
                            DatePossibili.Add("primadispparziale", DataOk)

                        End If
                End Select
            End While

            ' Reached only when no week had full room. The result is still True, so callers must
            ' look for this key, which may sit next to a partial date.
            DatePossibili.Add("nessunadatacompletatrovata", Date.MinValue)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure above, including duplicate keys in DatePossibili, ends here after
            ' logging.
            Return False
        End Try
    End Function



#End Region

#End Region
#Region "Strutture"
    Public Structure LineaCommerciale
        Dim Codice As String
        Dim Descrizione As String
    End Structure
    Public Structure Mancante
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim DescrizioneProdotto As String
        Dim LineaImpegno As String
        Dim ChiaveImpegno As Integer
        Dim TipoImpegno As FunzioniLogistica.TipoComponenteImpegno
        Dim ChiaveRigaOrdineImpegno As Integer
        Dim ChiaveOrdineImpegno As Integer
        Dim TipoOrdineImpegno2 As TelnoVan.TelnoVan.TipoOrdine
        Dim NumeroOrdineImpegno As String
        Dim DataOrdineImpegno As Integer
        Dim Anno As Integer
        Dim Settimana As Integer
        Dim DataImpegno As Integer
        Dim MagazzinoImpegno As String
        Dim UM As String
        Dim GiacenzaMagImpegno As Decimal
        Dim QuantitaImpegnataOrdine As Decimal
        Dim QuantitaMancanteSuOrdine As Decimal
        Dim QuantitaMancanteSettimana As Decimal
        Dim TipoLineaApprovvigionamento As String
        Dim LineaApprovvigionamento As String
        Dim CodiceCommessa As String
        Dim CodArtFabb As String
        Dim DataPrimoApprovv As Integer
        Dim FornitoreApprovv As String
        Dim QtaApprovv As Decimal
    End Structure
    ''' <summary>
    ''' Repeats Mancante's fields up to LineaApprovvigionamento. Instead of the order, supplier and
    ''' commessa fields, it carries Priorita and three quantity fields.
    ''' </summary>
    Public Structure MancanteTer

#Region "Metodi"

#End Region
        Dim Chiave As Integer
        Dim CodiceProdotto As String
        Dim DescrizioneProdotto As String
        Dim LineaImpegno As String
        Dim ChiaveImpegno As Integer
        Dim TipoImpegno As FunzioniLogistica.TipoComponenteImpegno
        Dim ChiaveRigaOrdineImpegno As Integer
        Dim ChiaveOrdineImpegno As Integer
        Dim TipoOrdineImpegno2 As TelnoVan.TelnoVan.TipoOrdine
        Dim NumeroOrdineImpegno As String
        Dim DataOrdineImpegno As Integer
        Dim Anno As Integer
        Dim Settimana As Integer
        Dim DataImpegno As Integer
        Dim MagazzinoImpegno As String
        Dim UM As String
        Dim GiacenzaMagImpegno As Decimal
        Dim QuantitaImpegnataOrdine As Decimal
        Dim QuantitaMancanteSuOrdine As Decimal
        Dim QuantitaMancanteSettimana As Decimal
        Dim TipoLineaApprovvigionamento As String
        Dim LineaApprovvigionamento As String
        Dim Priorita As FunzioniAnagrafiche.Priorita
        Dim QtaInOrdTer As Decimal
        Dim QtaManConOrd As Decimal
        Dim QtaManSetConOrd As Decimal
        Dim CodArtFabb As String
    End Structure
    ''' <summary>
    ''' One week of a commercial line calendar. The check above reads Bloccato and TipoCalcolo from
    ''' it and adds transit rows to the usage fields in memory before comparing them with the weekly
    ''' maximums.
    ''' </summary>
    Public Structure RigaCalendarioLineaCommerciale
#Region "Attributi"
        Dim CodiceLinea As String
        Dim Anno As Integer
        Dim Settimana As Integer
        Dim TipoCalcolo As FunzioniLogistica.TipoCalcolo
        Dim ValoreMaxSettimanalePezzi As Decimal
        Dim ValoreMaxSettimanaleOre As Decimal
        Dim UtilizzoSettimanalePezzi As Decimal
        Dim UtilizzoSettimanaleOre As Decimal
        Dim Bloccato As FunzioniLogistica.TipoBlocco
#End Region
#Region "Metodi"

#End Region
    End Structure
    Public Structure RigaListaRichiamo
        Dim Chiave As Integer
        Dim ChiaveLista As Integer
        Dim Data As Integer
        Dim TipoImpegno As TelnoVan.TelnoVan.TipoOrdine
        Dim Ordine As String
        Dim Componente As String
        Dim DescrizioneComp As String
        Dim Quantita As Decimal
        Dim GiacenzaInterna As Decimal
        Dim GiacenzaEsterna As Decimal
        Dim Priorita As Integer
        Dim MagazzinoInterno As String
        Dim MagazzinoOrigine As String
        Dim QtaPrelievo As Decimal
        Dim QtaMancante As Decimal
        Dim Nota As String
        Dim FabbInterni As Decimal
        Dim FabbEsterni As Decimal
        Dim GiacenzaCO As Decimal
        Dim ChiaveListaMovimentazione As Integer
    End Structure
    ''' <summary>
    ''' Calendar header for one line and year. SettimaneScostamento shifts dates between delivery
    ''' and calendar weeks, and SettimaneScostamentoBlocco sets how many weeks from now Standard
    ''' weeks stay closed. GiornoConsegna places the suggested date inside a week.
    ''' </summary>
    Public Structure TestataCalendarioLineaCommerciale
        Dim CodiceLinea As String
        Dim Anno As Integer
        Dim TipoCalcolo As FunzioniLogistica.TipoCalcolo
        Dim ValoreGiornalieroPezzi As Decimal
        Dim ValoreGiornalieroOre As Decimal
        Dim GiornoApprovvigionamento As DayOfWeek
        Dim GiornoConsegna As DayOfWeek
        Dim SettimaneScostamento As Integer
        Dim SettimaneScostamentoBlocco As Integer
    End Structure

    Public Structure TestataListaRichiamo
#Region "Attributi"
        Dim Chiave As Integer
        Dim GruppoMagazzino As String
        Dim DataElaborazione As Date
        Dim StatoAvanzamento As FunzioniMagazzino.AvanzPrelievo
#End Region

    End Structure
#End Region
#Region "Enumerativi"
    Public Enum PresenzaMancanti As Integer
        NessunMancante = 0
        MancantiSuOrdine = 1
        MancantiSuSettimana = 2
        ''' <summary>
        ''' Mancanti and Ordine share the value 1 with MancantiSuOrdine, and Settimana shares 2 with
        ''' MancantiSuSettimana. Enum.ToString on a shared value may return any of the names that
        ''' share it.
        ''' </summary>
        Mancanti = MancantiSuOrdine : Ordine = MancantiSuOrdine : Settimana = MancantiSuSettimana : MancantiSubOrdini = 3 : Quantita = 4 : QuantitaSettimane = 5
    End Enum
    ''' <summary>
    ''' The check accepts Sbloccato at once, tests capacity for Riaperto, and tests Standard only
    ''' beyond the block limit. The suggestion skips Bloccato rows and Standard rows before the
    ''' limit, and it tests capacity on every other row, Sbloccato included.
    ''' </summary>
    Public Enum TipoBlocco As Integer
        NonImpostato = -1
        Standard = 0
        Sbloccato = 1
        Bloccato = 2
        Riaperto = 3
    End Enum
    ''' <summary>
    ''' NonImpostato matches neither case in the two functions. The check then returns Errore and
    ''' the suggestion returns only the fallback entry.
    ''' </summary>
    Public Enum TipoCalcolo As Integer
        NonImpostato = -1
        Pezzi = 0
        Ore = 1
    End Enum
    Public Enum TipoComponenteImpegno As Integer
        Distinta = 0
        Imballo = 1
        ''' <summary>
        ''' ComponenteDistintaBase is another name for Distinta, value 0.
        ''' </summary>
        ComponenteDistintaBase = Distinta : Prodotto = 2 : Versato = 3
    End Enum
#End Region
End Class
