' Recalculates and saves the header of one supplier invoice, identified by Chiave, inside the
' caller's ODBC connection and transaction. It reads the header and its rows, either standard
' invoice rows or down-payment rows, and builds comma-separated references to job orders, purchase
' orders, work orders and delivery notes from them. It then hands the header object _Testata to
' sibling calculation methods for totals, COAN, asset, withholding and Enasarco data, and writes
' everything in a single UPDATE on dt_fatfor_head. Follow-up steps run in a fixed order after
' that: print obsolescence, deletion of empty auto-created headers, due dates, job-order costs,
' exemption plafond, customs tariff, accounting checks and approval state. Every failure becomes
' an exception that is logged and turned into False; the method never commits or rolls back
' DBdataTran itself.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Web
Imports System.IO
Imports PWKernel.FunzioniRapportiDiRiga
Imports System.Runtime.Serialization.Formatters.Binary
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniTrasporto
Imports PWKernel.FunzioniCommessa
Imports PWKernel.FunzioniImpostazioni
Imports System.Windows.Forms
Imports PWKernel.FunzioniOrdiniClienti
Imports System.Drawing.Imaging
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdiniFornitore
Imports PWKernel.FunzioniOrdiniAcquisto
Imports System.Drawing

Partial Public Class FunzioniFattureFornitore

#Region "Proprieta Fatture Fornitore"
    ''' <summary>
    ''' The three connections play different roles: DBdata with DBdataTran carries every read and
    ''' write that belongs to the transaction, while DBdataRead goes to the calculation helpers and
    ''' the purchase-reason lookup. The Boolean flags switch optional steps on or off.
    ''' AzioneProvenienza is compared against "modificatestata" and "transfercontabilita" to skip
    ''' the competence-date update and the accounting check. The method returns True only after
    ''' every enabled step succeeds.
    ''' </summary>
    Public Function AggiornaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal Chiave As Integer, ByVal aggFlagStampato As Boolean, ByVal AzioneProvenienza As String, ByVal aggTariffaDogana As Boolean, _
ByVal CalcolaApprovazione As Boolean, ByVal AggTotali As Boolean, ByVal AggDatiCoan As Boolean) As Boolean
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            ' Passive-cycle settings are read once here, but they are used only in the approval
            ' step at the end, through the USAAPPROVAZIONEDOC key.
            Dim dctImpostazioni As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
            Dim TestataOrdineAcquisto As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim TestataOrdineContoLavoro As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            ' These caches map an order key to its loaded header. They are filled while the order
            ' references are built and then passed to ControllaApprovazioneRigheFattura, so
            ' approval can work from the same headers.
            Dim HashtableOrdiniAcquisto As New Dictionary(Of Integer, FunzioniOrdiniAcquisto.TestataOrdineAcquisto)
            Dim HashtableOrdiniContoLavoro As New Dictionary(Of Integer, FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)
            Dim TestataFattura As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, Chiave)
            ' A header key of zero or less means the invoice could not be loaded. The exception
            ' text carries the requested key so the log shows which invoice failed.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Chiave)
            End If

            ' This sums the value of rows that carry no job-order code, at full precision, and is
            ' rounded to 6 decimals only when written to TOTALEAMAGAZZINO.
            Dim TotaleAMagazzino As Double = 0
            ' The string is built as "code," tokens, and the trailing comma is removed after both
            ' row branches have run.
            Dim RiferimentoCommesse As String = ""
            ' This flag turns True as soon as any taxable, exempt or expense row exists, or any
            ' down-payment row at all. When it stays False on an auto-created header, that header
            ' is deleted near the end.
            Dim exitsRigheConValore As Boolean = False
            Dim listRigheDDT As New ArrayList()
            Dim listRigheOrdineAcquisto As New ArrayList()
            Dim listRigheOrdineContoLavoro As New ArrayList()
            Dim listRigheDettaglio As New ArrayList()
            ' Keyed by CodiceIva, each value is the sum of row amounts rounded to 2 decimals one
            ' row at a time. For example, a quantity of 3 at 1.111 adds 3.33.
            Dim hshTotaliIva As New Hashtable()
            Dim hshValCommesse As New Hashtable()
            ' Keyed by job-order code, these sums are unrounded. Each entry is later sent to
            ' AggiornaTotaleCostiPerCommessa as the invoiced cost of that job order.
            Dim _hshSommePerCommesse As New Hashtable()
            Dim _RigheFattura As ArrayList = Nothing
            Dim _RigheFatturaAcconto As ArrayList = Nothing
            Dim _RigheFatturaStornoAcconto As ArrayList = Nothing
            ' Row competence dates are compared as integers, and the largest one ends up here. It
            ' stays 0 when no row has a positive date, which includes every down-payment invoice
            ' because they never enter this loop.
            Dim dataMaxRiga As Integer = 0
            ' Only standard invoices and down-payment invoices collect rows. For any other invoice
            ' type, all lists stay empty and the references are written as empty strings.
            If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                _RigheFattura = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                For Each Riga As RigaFattura In _RigheFattura
                    If Riga.DataCompetenzaRiga > dataMaxRiga Then
                        dataMaxRiga = Riga.DataCompetenzaRiga
                    End If
                    ' Taxable and exempt rows are valued as Quantita × PrezzoInValutaFattura.
                    ' Expense rows further down use the price alone.
                    If Riga.TipoRiga = TipoRigaCicloAttivo.RigaEsenteIva Or Riga.TipoRiga = TipoRigaCicloAttivo.RigaImponibile Then
                        If hshTotaliIva.ContainsKey(Riga.CodiceIva) Then
                            Dim OldValue As Decimal = hshTotaliIva.Item(Riga.CodiceIva)
                            OldValue += Math.Round(Riga.Quantita * Riga.PrezzoInValutaFattura, 2)
                            hshTotaliIva.Item(Riga.CodiceIva) = OldValue
                        Else
                            Dim NewValue As Decimal = 0
                            NewValue += Math.Round(Riga.Quantita * Riga.PrezzoInValutaFattura, 2)
                            hshTotaliIva.Add(Riga.CodiceIva, NewValue)
                        End If
                        exitsRigheConValore = True
                        'creo un array dei ddt presenti nelle righe
                        If Riga.ChiaveDDT <> 0 Then
                            If Not listRigheDDT.Contains(Riga.ChiaveDDT) Then
                                listRigheDDT.Add(Riga.ChiaveDDT)
                            End If
                        End If
                        'ordini acquisto
                        If Riga.ChiaveOrdine <> 0 AndAlso Riga.TipoOrdine = TipoOrdine.OrdineFornitore Then
                            If Not listRigheOrdineAcquisto.Contains(Riga.ChiaveOrdine) Then
                                listRigheOrdineAcquisto.Add(Riga.ChiaveOrdine)
                            End If
                        ElseIf Riga.ChiaveOrdine <> 0 AndAlso Riga.TipoOrdine = TipoOrdine.OrdineContoLavorazione Then
                            'ordini lavoro
                            If Not listRigheOrdineContoLavoro.Contains(Riga.ChiaveOrdine) Then
                                listRigheOrdineContoLavoro.Add(Riga.ChiaveOrdine)
                            End If
                        End If
                        'calcolo i riferimenti alle commesse
                        If Not String.IsNullOrWhiteSpace(Riga.CodiceCommessa) Then
                            ' Putting a comma in front of both strings makes the test match whole
                            ' tokens only. For example, with "A12,B7," already stored, the search
                            ' for ",A1," in ",A12,B7," fails, so A1 is appended and is not
                            ' mistaken for part of A12.
                            If ("," & RiferimentoCommesse).IndexOf("," & Riga.CodiceCommessa & ",") = -1 Then
                                RiferimentoCommesse += Riga.CodiceCommessa & ","
                            End If
                            If _hshSommePerCommesse.ContainsKey(Riga.CodiceCommessa) Then
                                ' The Hashtable stores Object values, so += here depends on
                                ' late-bound addition of the stored number and the new amount.
                                _hshSommePerCommesse.Item(Riga.CodiceCommessa) += (Riga.Quantita * Riga.PrezzoInValutaFattura)
                            Else
                                _hshSommePerCommesse.Add(Riga.CodiceCommessa, (Riga.Quantita * Riga.PrezzoInValutaFattura))
                            End If
                        Else
                            'calcolo l'impegno a magazzino nel caso sopra che in pratica corrisponde al caso di righe normali nella fattura
                            TotaleAMagazzino += Riga.Quantita * Riga.PrezzoInValutaFattura
                        End If
                    ElseIf Riga.TipoRiga = TipoRigaCicloAttivo.SpeseRitenuta Or Riga.TipoRiga = TipoRigaCicloAttivo.SpeseSoggette Then 'riga di spesa
                        If hshTotaliIva.ContainsKey(Riga.CodiceIva) Then
                            Dim OldValue As Decimal = hshTotaliIva.Item(Riga.CodiceIva)
                            OldValue += Math.Round(Riga.PrezzoInValutaFattura, 2)
                            hshTotaliIva.Item(Riga.CodiceIva) = OldValue
                        Else
                            Dim NewValue As Decimal = 0
                            NewValue += Math.Round(Riga.PrezzoInValutaFattura, 2)
                            hshTotaliIva.Add(Riga.CodiceIva, NewValue)
                        End If
                        exitsRigheConValore = True
                        If Riga.ChiaveOrdine > 0 AndAlso Riga.TipoOrdine = TipoOrdine.OrdineFornitore Then
                            If Not listRigheOrdineAcquisto.Contains(Riga.ChiaveOrdine) Then
                                listRigheOrdineAcquisto.Add(Riga.ChiaveOrdine)
                            End If
                        ElseIf Riga.ChiaveOrdine > 0 AndAlso Riga.TipoOrdine = TipoOrdine.OrdineContoLavorazione Then
                            If Not listRigheOrdineContoLavoro.Contains(Riga.ChiaveOrdine) Then
                                listRigheOrdineContoLavoro.Add(Riga.ChiaveOrdine)
                            End If
                        End If
                        'calcolo i riferimenti alle commesse
                        If Not String.IsNullOrWhiteSpace(Riga.CodiceCommessa) Then
                            ' An expense row can name several job orders separated by commas, and
                            ' its price is split equally among them. The divisor is the number of
                            ' pieces Split returns for the whole string, so "C1,C2" at 100 gives
                            ' 50 to each job order.
                            For Each tmpCommessa As String In Riga.CodiceCommessa.Split(",")
                                If Not String.IsNullOrWhiteSpace(tmpCommessa) Then
                                    If ("," & RiferimentoCommesse).IndexOf("," & tmpCommessa & ",") = -1 Then
                                        RiferimentoCommesse += tmpCommessa & ","
                                    End If
                                    If _hshSommePerCommesse.ContainsKey(tmpCommessa) Then
                                        _hshSommePerCommesse.Item(tmpCommessa) += (Riga.PrezzoInValutaFattura / Riga.CodiceCommessa.Split(",").Length)
                                    Else
                                        _hshSommePerCommesse.Add(tmpCommessa, (Riga.PrezzoInValutaFattura / Riga.CodiceCommessa.Split(",").Length))
                                    End If
                                End If
                            Next
                        Else
                            'le spese sono considerate come impegnate a magazzino (le stornerà il magazzino stesso)
                            TotaleAMagazzino += (Riga.PrezzoInValutaFattura)
                        End If
                    End If
                Next
                ' The down-payment rows reversed by this standard invoice are loaded only here.
                ' They are passed to the COGE, COAN and asset calculations below as their third
                ' row set.
                _RigheFatturaStornoAcconto = RecuperaRigheFatturaAccontoStornate(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ElseIf TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                ' Down-payment rows count as valued rows and contribute order references. They do
                ' not touch the VAT totals, the warehouse total or the job-order cost sums, so no
                ' job-order cost update follows for this invoice type.
                _RigheFatturaAcconto = RecuperaRigheFatturaAcconto(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each RigaFattura As RigaFatturaAcconto In _RigheFatturaAcconto
                    exitsRigheConValore = True
                    If RigaFattura.ChiaveOrdine > 0 AndAlso RigaFattura.TipoOrdine = TipoOrdine.OrdineFornitore Then
                        If Not listRigheOrdineAcquisto.Contains(RigaFattura.ChiaveOrdine) Then
                            listRigheOrdineAcquisto.Add(RigaFattura.ChiaveOrdine)
                        End If
                    ElseIf RigaFattura.ChiaveOrdine > 0 AndAlso RigaFattura.TipoOrdine = TipoOrdine.OrdineContoLavorazione Then
                        If Not listRigheOrdineContoLavoro.Contains(RigaFattura.ChiaveOrdine) Then
                            listRigheOrdineContoLavoro.Add(RigaFattura.ChiaveOrdine)
                        End If
                    End If
                    'calcolo i riferimenti alle commesse
                    If Not String.IsNullOrWhiteSpace(RigaFattura.RiferimentiCommesse) Then
                        For Each tmpCommessa As String In RigaFattura.RiferimentiCommesse.Split(",")
                            If Not String.IsNullOrWhiteSpace(tmpCommessa) Then
                                ' Job-order codes from down-payment rows are appended as they are
                                ' found, without the whole-token check used for standard rows.
                                RiferimentoCommesse += tmpCommessa & ","
                            End If
                        Next
                    End If
                Next
            End If
            ' This drops the single trailing comma, turning "A12,B7," into "A12,B7". An empty
            ' string is left as it is.
            If RiferimentoCommesse.EndsWith(",") Then
                RiferimentoCommesse = RiferimentoCommesse.Remove(RiferimentoCommesse.Length - 1, 1)
            End If
            Dim rifOrdiniAcquisto As String = ""
            ' Each distinct purchase-order key is turned into its order number. A header not yet
            ' in the cache is loaded and stored, and a missing header (key ≤ 0) aborts the whole
            ' update with the offending key in the message.
            If listRigheOrdineAcquisto.Count > 0 Then
                For Each ChiaveOrdine As Integer In listRigheOrdineAcquisto
                    If Not HashtableOrdiniAcquisto.ContainsKey(ChiaveOrdine) Then
                        TestataOrdineAcquisto = FunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
                        If TestataOrdineAcquisto.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
                        Else
                            HashtableOrdiniAcquisto.Add(TestataOrdineAcquisto.Chiave, TestataOrdineAcquisto)
                        End If
                    Else
                        TestataOrdineAcquisto = HashtableOrdiniAcquisto.Item(ChiaveOrdine)
                    End If
                    ' Order numbers are concatenated in the order the keys first appeared among
                    ' the rows. The trailing comma is removed further down.
                    rifOrdiniAcquisto &= TestataOrdineAcquisto.NumeroOrdine & ","
                Next
            End If
            Dim RifOrdiniContoLavoro As String = ""
            ' Work orders are resolved the same way as purchase orders, with their own cache and
            ' their own error message.
            If listRigheOrdineContoLavoro.Count > 0 Then
                For Each ChiaveOrdine As Integer In listRigheOrdineContoLavoro
                    If Not HashtableOrdiniContoLavoro.ContainsKey(ChiaveOrdine) Then
                        TestataOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                        If TestataOrdineContoLavoro.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
                        Else
                            HashtableOrdiniContoLavoro.Add(TestataOrdineContoLavoro.Chiave, TestataOrdineContoLavoro)
                        End If
                    Else
                        TestataOrdineContoLavoro = HashtableOrdiniContoLavoro.Item(ChiaveOrdine)
                    End If
                    RifOrdiniContoLavoro &= TestataOrdineContoLavoro.NumeroOrdine & ","
                Next
            End If
            Dim riferimentoNumeroDDTFornitore As String = ""
            ' Delivery-note numbers are loaded without a cache, because listRigheDDT already holds
            ' each key only once.
            If listRigheDDT.Count > 0 Then
                Dim FunzioniDDTFornitore As New FunzioniDDTFornitore(Login)
                For Each chiaveDDT As Integer In listRigheDDT
                    Dim TestataDDTFornitore As FunzioniDDTFornitore.TestataDDTFornitore = FunzioniDDTFornitore.RecuperaTestataDDTFornitore(DBdata, DBdataTran, chiaveDDT)
                    If TestataDDTFornitore.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataDDTFornitore")
                    End If
                    riferimentoNumeroDDTFornitore &= TestataDDTFornitore.NumeroDDT & ","
                Next
            End If
            ' These three trims run only after all references are built, so each stored list looks
            ' like "N1,N2" with no trailing separator.
            If RifOrdiniContoLavoro.EndsWith(",") Then
                RifOrdiniContoLavoro = RifOrdiniContoLavoro.Remove(RifOrdiniContoLavoro.Length - 1, 1)
            End If
            If rifOrdiniAcquisto.EndsWith(",") Then
                rifOrdiniAcquisto = rifOrdiniAcquisto.Remove(rifOrdiniAcquisto.Length - 1, 1)
            End If
            If riferimentoNumeroDDTFornitore.EndsWith(",") Then
                riferimentoNumeroDDTFornitore = riferimentoNumeroDDTFornitore.Remove(riferimentoNumeroDDTFornitore.Length - 1, 1)
            End If

            ' _Testata is the header object that the calculation methods below receive, and its
            ' totals are the values written in the UPDATE.
            Dim _Testata As TestataFatturaFornitore = TestataFattura
            ' General-ledger data is recalculated only when AggTotali is set. Each invoice type
            ' passes its own row set, and down-payment invoices pass Nothing for the reversed
            ' rows.
            If AggTotali Then
                If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                    If Not calcDatiCOGEFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFattura, _RigheFatturaStornoAcconto) Then
                        Throw New Exception("er_calcDatiCOGEFatFor_" & _Testata.Chiave)
                    End If
                ElseIf TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                    If Not calcDatiCOGEFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFatturaAcconto, Nothing) Then
                        Throw New Exception("er_calcDatiCOGEFatFor_" & _Testata.Chiave)
                    End If
                End If
            End If
            ' COAN data depends on AggDatiCoan, but the asset calculation runs on every update of
            ' a standard or down-payment invoice.
            If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                If AggDatiCoan Then
                    If Not calcDatiCOANFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFattura, _RigheFatturaStornoAcconto) Then
                        Throw New Exception("er_calcDatiCOANFatFor_" & _Testata.Chiave)
                    End If
                End If

                If Not calcDatiCespFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFattura, _RigheFatturaStornoAcconto) Then
                    Throw New Exception("er_calcDatiCespFatFor_" & _Testata.Chiave)
                End If
            ElseIf TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                If AggDatiCoan Then
                    If Not calcDatiCOANFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFatturaAcconto, Nothing) Then
                        Throw New Exception("er_calcDatiCOANFatFor_" & _Testata.Chiave)
                    End If
                End If

                If Not calcDatiCespFatFor(DBdata, DBdataTran, DBdataRead, _Testata, _RigheFatturaAcconto, Nothing) Then
                    Throw New Exception("er_calcDatiCespFatFor_" & _Testata.Chiave)
                End If
            End If

            ' Withholding and Enasarco values are recalculated only for standard invoices, using
            ' their rows.
            If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                If Not CalcValoreRitenuta(_Testata, _RigheFattura) Then
                    Throw New Exception("er_CalcValoreRitenuta_" & _Testata.Chiave)
                End If
                If Not CalcValoreEnasarco(_Testata, _RigheFattura) Then
                    Throw New Exception("er_CalcValoreEnasarco_" & _Testata.Chiave)
                End If
            End If
            'sezione riguardante il controllo dei rateiRiscontiFatt
            Dim HasRateiRisconti As Boolean = _Testata.ControllaRatRis
            If VerificaPresenzaRatRisDaKfatt(DBdata, DBdataTran, _Testata.Chiave) = stResult.Ok Then
                'nel caso ci siano già ratei e risconti inseriti rimando il controllo alla aggiornaControlloRateiRiscontiFatt
                HasRateiRisconti = AggiornaControlloRateiRiscontiFatt(DBdataRead, DBdata, DBdataTran, _RigheFattura, _RigheFatturaAcconto, _RigheFatturaStornoAcconto)
            Else
                If AggTotali Then
                    'nel caso in cui non ci siano ratei e risconti inseriti imposto il controllo se sono già stati calcolati i totali (quindi modificato la testata)
                    HasRateiRisconti = True
                End If
            End If


            Dim Assoggettamento As New AssoggettamentoFiscale
            ' Numeric values are concatenated straight into the SQL text. Replace(",", ".") makes
            ' the decimal separator a dot even under a culture that formats 1234,5, so the value
            ' reaches the SQL as 1234.5.
            Dim sSql As String = "UPDATE dt_fatfor_head"
            sSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC placeholders are positional, so the two parameters added below must stay in the
            ' same order as these two "?" markers.
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?,"
            sSql &= " VALORETOTALE=" & Math.Round(_Testata.ValoreTotale, 6).ToString.Replace(",", ".") & ","
            sSql &= " TOTALEVALAZIENDA=" & Math.Round(_Testata.TotaleValAzienda, 6).ToString.Replace(",", ".") & ","
            ' The four tax totals are written without the 6-decimal rounding that the other totals
            ' get.
            sSql &= " TOTALEIMPOSTE=" & _Testata.Totaleimposte.ToString.Replace(",", ".") & ","
            sSql &= " TOTALEIMPSPLIT=" & _Testata.TotaleImpSplit.ToString.Replace(",", ".") & ","
            sSql &= " TOTALEIMPACCONTO=" & _Testata.TotaleImpAcconto.ToString.Replace(",", ".") & ","
            sSql &= " TOTALEIMPSPLITACCONTO=" & _Testata.TotaleImpSplitAcconto.ToString.Replace(",", ".") & ","
            sSql &= " TOTALEAMAGAZZINO=" & Math.Round(TotaleAMagazzino, 6).ToString.Replace(",", ".") & ","
            sSql &= " TOTALEACCONTO=" & Math.Round(_Testata.TotaleAcconto, 6).ToString.Replace(",", ".") & ","
            sSql &= " TOTALEOMAGGI=" & Math.Round(_Testata.TotaleOmaggi, 6).ToString.Replace(",", ".") & ","
            sSql &= " TOTALERITENUTA=" & Math.Round(_Testata.TotRitenuta, 6).ToString.Replace(",", ".") & ","
            sSql &= " TOTENASARCO=" & Math.Round(_Testata.TotEnasarco, 6).ToString.Replace(",", ".") & ","
            ' Reference strings are passed through Utility.ValidateString with
            ' MatchType.GeneralText before they are quoted into the statement. Appending & ""
            ' turns Nothing into an empty string.
            sSql &= " RIFERIMENTICOMMESSE='" & Utility.ValidateString(RiferimentoCommesse & "", MatchType.GeneralText) & "',"
            sSql &= " RIFERIMENTINUMEROORDINICONTOLAVORO='" & Utility.ValidateString(RifOrdiniContoLavoro & "", MatchType.GeneralText) & "',"
            sSql &= " RIFERIMENTINUMEROORDINIACQUISTO='" & Utility.ValidateString(rifOrdiniAcquisto & "", MatchType.GeneralText) & "',"
            sSql &= " RIFERIMENTINUMERODDTFORNITORE='" & Utility.ValidateString((riferimentoNumeroDDTFornitore & "").Trim, MatchType.GeneralText) & "',"
            ' Recalculating totals clears TOTALIFORZATI, and recalculating COAN clears
            ' ESEGUITOSUDDCOAN. When a flag is off, its column keeps its stored value.
            If AggTotali Then
                sSql &= " TOTALIFORZATI=0,"
            End If
            If AggDatiCoan Then
                sSql &= " ESEGUITOSUDDCOAN=0,"
            End If
            sSql &= " CONTROLLARATRIS=" & Utility.Convert_BooleanToInt(HasRateiRisconti) & ","
            ' ALLINEAMENTOSCADENZE is set to 'false' on every run.
            sSql &= " ALLINEAMENTOSCADENZE='false'"
            ' The competence date changes only when the call does not come from header editing or
            ' the accounting transfer. The latest row competence date wins, and the header Data is
            ' used when no row has one.
            If (AzioneProvenienza & "").Trim <> "modificatestata" AndAlso (AzioneProvenienza & "").Trim <> "transfercontabilita" Then
                If dataMaxRiga = 0 Then
                    sSql &= " ,DATACOMPETENZA=" & TestataFattura.Data
                Else
                    sSql &= " ,DATACOMPETENZA=" & dataMaxRiga
                End If
            End If
            sSql &= " WHERE CHIAVE=" & Chiave
            Dim cmdInsert As New OdbcCommand(sSql, DBdata, DBdataTran)
            cmdInsert.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim resultInst As Integer = cmdInsert.ExecuteNonQuery()
            ' Exactly one header row must be updated; zero or several affected rows abort the
            ' method.
            If resultInst <> 1 Then Throw New Exception("er_AggiornaTestataDDTFornitore")
            'se la stampa necessita di un aggiornamento e la fattura è stata stampata
            If aggFlagStampato AndAlso TestataFattura.Stampato Then
                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                'imposto tutte le stampe della fattura oggetto dell'aggiornamento come obsolete
                If Not FunzioniDocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "FATTURAFORNITORE", Chiave) Then
                    Throw New Exception("er_SettaObsoletoTutteVersioni_" & Chiave)
                End If
            End If
            'elimino la testata della fattura fornitore senza righe con valore se è stata creata in automatico
            If Not exitsRigheConValore AndAlso TestataFattura.CreataAutomaticamente Then
                Dim StringCollection As New Specialized.StringCollection
                StringCollection.Add("CHIAVE=" & Chiave)
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_head", StringCollection, True) <> 1 Then
                    Throw New Exception("er_eliminatestata")
                End If
            End If
            ' Due dates are recalculated only when neither header has a notification key and at
            ' least one of the eight compared totals differs between _Testata and TestataFattura.
            If TestataFattura.ChiaveNotifica <= 0 Then
                If Not _Testata.ChiaveNotifica > 0 Then
                    If _Testata.ValoreTotale <> TestataFattura.ValoreTotale OrElse _
                    _Testata.Totaleimposte <> TestataFattura.Totaleimposte OrElse _
                    _Testata.TotaleImpSplit <> TestataFattura.TotaleImpSplit OrElse _
                    _Testata.TotaleAcconto <> TestataFattura.TotaleAcconto OrElse _
                    _Testata.TotaleImpAcconto <> TestataFattura.TotaleImpAcconto OrElse _
                    _Testata.TotaleImpSplitAcconto <> TestataFattura.TotaleImpSplitAcconto OrElse _
                    _Testata.TotRitenuta <> TestataFattura.TotRitenuta OrElse _
                    _Testata.TotEnasarco <> TestataFattura.TotEnasarco Then
                        If Not AggiornaScadenzeFatturaFornitore(DBdata, DBdataTran, DBdataRead, TestataFattura.Chiave) Then
                            Throw New Exception("er_AggiornaScadenzeFatturaFornitore")
                        End If
                    End If
                End If
            End If
            ' Each job-order sum is sent as a Fatturato cost tied to this invoice. KEY and VALUE
            ' are resolved late-bound on the DictionaryEntry that the Hashtable enumerator
            ' returns.
            If _hshSommePerCommesse.Count > 0 Then
                Dim _FunzioniCommessa As New FunzioniCommessa(Login)
                Dim iEnumC As IEnumerator = _hshSommePerCommesse.GetEnumerator
                While iEnumC.MoveNext
                    If Not _FunzioniCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, Chiave, TipoChiaveTotaleCostiPerCommessa.FatturaFornitore, iEnumC.Current.KEY, TipoCostoTotaleCostiPerCommessa.Fatturato, iEnumC.Current.VALUE) Then
                        Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                    End If
                End While
            End If
            ' This block runs only when the header points to an exemption declaration. A
            ' declaration with code ≤ 0 means it was not found and aborts the method.
            If TestataFattura.EsenzioneIva > 0 Then
                Dim dichiarazione As DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, TestataFattura.EsenzioneIva)
                If Not dichiarazione.Codice > 0 Then
                    Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFattura.EsenzioneIva)
                End If
                Dim esenzioneUtilizzata As Decimal = 0
                ' Only rows under the declaration's tax treatment are returned. The amount used by
                ' this invoice is summed from them according to the invoice type.
                Dim RigheConEsenzione As ArrayList = RecuperaRigheFatturaConEsenzione(DBdata, DBdataTran, _Testata.TipoFattura, Chiave, dichiarazione.AssoggettamentoFiscale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Not RigheConEsenzione Is Nothing AndAlso RigheConEsenzione.Count > 0 Then
                    Select Case _Testata.TipoFattura
                        Case TipoFatturaFornitore.FatturaAcconto
                            For Each _Riga As RigaFatturaAcconto In RigheConEsenzione
                                Dim ValoreAssoluto As Decimal
                                Dim RigaNonOmaggio As RigaFatturaAcconto = CType(_Riga, RigaFatturaAcconto)

                                ' Rounding is 2 decimals, away from zero, so 12.125 counts as
                                ' 12.13.
                                ValoreAssoluto = Math.Round(RigaNonOmaggio.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                                esenzioneUtilizzata += ValoreAssoluto
                            Next
                        Case TipoFatturaFornitore.FatturaFornitore
                            For Each RigaNOmaggio As RigaFattura In RigheConEsenzione
                                Dim Riga As RigaFattura = CType(RigaNOmaggio, RigaFattura)
                                ' Gift rows are left out of the exempt amount used. Every other
                                ' row adds its VaTot rounded away from zero.
                                If Not Riga.Omaggio Then
                                    esenzioneUtilizzata = esenzioneUtilizzata + Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero)
                                End If
                            Next
                    End Select
                End If
                ' The purchase reason is read through DBdataRead. A blank code means it was not
                ' found and aborts the method.
                Dim causale As CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, _Testata.Causale)
                If (causale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleAcquisto_" & _Testata.Causale)
                End If
                Dim nuovoValoreUtilizzatoEsenzione As Decimal = 0
                ' The header's TotEsenzione is taken out and this run's amount is put in, with the
                ' signs reversed for credit notes. For example, used 10000, TotEsenzione 1500 and
                ' 2000 now gives 10500 for an invoice and 9500 for a credit note.
                If causale.TipoCausale = TipoCausaleAcquisto.NotaCreditoFornitore OrElse causale.TipoCausale = TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                    nuovoValoreUtilizzatoEsenzione = dichiarazione.ValoreUtilizzato + TestataFattura.TotEsenzione - esenzioneUtilizzata
                Else
                    nuovoValoreUtilizzatoEsenzione = dichiarazione.ValoreUtilizzato - TestataFattura.TotEsenzione + esenzioneUtilizzata
                End If

                ' Every declaration field is passed back unchanged except the used value.
                If Not FunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, dichiarazione.Codice, dichiarazione.NumeroEsenzione, dichiarazione.Protocollo, dichiarazione.RilasciatoDa, dichiarazione.AssoggettamentoFiscale, dichiarazione.DataInizio, dichiarazione.DataFine, dichiarazione.Nota, dichiarazione.ValorePlafond, nuovoValoreUtilizzatoEsenzione, dichiarazione.DataRilascio) Then
                    Throw New Exception("er_ModificaDichiarazioneEsenzione_" & dichiarazione.Codice)
                End If
                ' This run's exempt amount is then recorded on the invoice header through
                ' ImpostaTotEsenzione.
                If Not ImpostaTotEsenzione(DBdata, DBdataTran, _Testata, esenzioneUtilizzata) Then
                    Throw New Exception("er_ImpostaTotEsenzione_" & _Testata.Chiave)
                End If
            End If

            ' The customs tariff is recalculated only when the caller sets aggTariffaDogana.
            If aggTariffaDogana Then
                If Not RicalcolaTariffaDoganale(DBdata, DBdataTran, DBdataRead, Chiave) Then
                    Throw New Exception("er_RicalcolaTariffaDoganale_" & Chiave)
                End If
            End If
            ' The accounting error check is skipped when the call comes from the accounting
            ' transfer.
            If (AzioneProvenienza & "").Trim <> "transfercontabilita" Then
                If Not ControllaErroriContabilita(DBdataRead, DBdata, DBdataTran, _Testata.Chiave) Then
                    Throw New Exception("er_ControllaErroriContabilita_" & _Testata.Chiave)
                End If
            End If
            If CalcolaApprovazione Then
                Dim UsaApprovazioneDoc As Boolean
                ' A missing or blank USAAPPROVAZIONEDOC setting means no approval. Boolean.Parse
                ' accepts "True" or "False" in any letter case; any other text throws, which the
                ' Catch below turns into a False result.
                If dctImpostazioni.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Not String.IsNullOrWhiteSpace(dctImpostazioni("USAAPPROVAZIONEDOC")) Then
                    UsaApprovazioneDoc = Boolean.Parse(dctImpostazioni("USAAPPROVAZIONEDOC"))
                Else
                    UsaApprovazioneDoc = False
                End If
                If UsaApprovazioneDoc Then
                    ' The approval state is computed from the invoice rows together with the order
                    ' headers cached earlier, and the invoice header is then updated with that
                    ' state.
                    Dim statoApprovazioneRiga As StatoApprovazioneDoc = ControllaApprovazioneRigheFattura(DBdata, DBdataTran, Chiave, HashtableOrdiniAcquisto, HashtableOrdiniContoLavoro)
                    If statoApprovazioneRiga = -1 Then
                        Throw New Exception("er_ControllaApprovazioneRigheFattura_" & Chiave)
                    Else
                        If Not ModificaStatoApprovazioneFattura(DBdata, DBdataTran, Chiave, statoApprovazioneRiga) Then
                            Throw New Exception("er_ModificaStatoApprovazioneFattura_" & Chiave)
                        End If
                    End If
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
End Class
