' Saves edits to a supplier invoice header inside the caller's ODBC transaction and then brings
' dependent data back in line with it. A snapshot of the old header is read first, and the new
' values are compared against it to decide what else must change: row references, row currency
' amounts, due dates, VAT exemption plafonds and the protocol counter. Each of these steps sets
' flags, and a single header recalculation reads them at the end. The utility region adds
' overloads that open their own connection for a ticket-key update and for forcing invoice totals.
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniScadenze
Imports System.Math
Imports System.IO
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.Data
Imports Siberix.ReportWriter.Source
Imports OfficeOpenXml
Imports System.Web
Partial Public Class FunzioniFattureFornitore

#Region "Fatture Fornitore"
    ''' <summary>
    ''' Modifica i valori della testata di una fattura fornitore
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione database</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da modifica</param>
    ''' <param name="NumeroFattutra">Numero della fattura</param>
    ''' <param name="DataFattura">Data della fattura completa in formato intero AAAAMMDD</param>
    ''' <param name="Protocollo">Numero di protocollo</param>
    ''' <param name="Valuta">Valuta della fattura</param>
    ''' <param name="Cambio">Cambio della fattura</param>
    ''' <param name="DataRegistrazione">Data di registrazione della fattura completa in formato intero AAAAMMDD</param>
    ''' <param name="ModalitaPagamento">Modalita di pagamento</param>
    ''' <param name="EsenzioneIva">Chiave della dichiarazzione di esensione IVA</param>
    ''' <param name="BolloVirtuale">Indica se la fattura è soggetta a bollo virtuale</param>
    ''' <param name="Cig">Valore del CIG</param>
    ''' <param name="Cup">Valore del CUP</param>
    ''' <param name="IdSdi">Valore dell'identificativo SDI</param>
    ''' <param name="BancaAppPag">Chiave della banca di appoggio di pagamento</param>
    ''' <param name="BancaForn">Stringa contenente le coordinate bancarie forntiore</param>
    ''' <param name="DataCompetenza">Data di competenza della fattura completa in formato intero AAAAMMDD. Se <paramref name="DataCompetenza" /> = 0 non si aggiorna</param>
    ''' <param name="CodCausCont">Codice causale contabile. Se <paramref name="CodCausCont" /> = "" non si aggiorna</param>
    ''' <param name="BancaappForz">True per forzare la banca di appoggio impostanda nella modalità di pagamento. False per mantenere la banca di appoggio standard</param>
    ''' <param name="CodiceContProto">Codice contatore protocollo fattura</param>
    ''' <param name="ListaParametriFatFor">Dictioronary contenente tutti i parametri di configurazione fatture fornitore</param>
    ''' <returns>Restituisce True in caso di successo, false in caso contrario</returns>
    Public Function ModificaTestataFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer, ByVal NumeroFattutra As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal EsenzioneIva As Integer, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal IdSdi As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal DataCompetenza As Integer, ByVal CodCausCont As String, ByVal BancaappForz As Boolean, ByVal CodiceContProto As String, ByVal ListaParametriFatFor As Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer, Optional ByVal SettaContatoreProtocollo As Boolean = True) As Boolean

        Try
            ' Both helper instances are created up front so that the exemption-plafond block and
            ' the protocol-counter block can use them later.
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            ' The old header must be read before the UPDATE below, because every later "has it
            ' changed" test compares this snapshot with the new arguments. If it were read after
            ' the UPDATE, currency, payment method, exemption and counter changes would never be
            ' detected.
            Dim TestataFatturaFornitore As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A key of zero or less means no header was found. The error text carries the invoice
            ' key, so the failing record can be identified in the log.
            If TestataFatturaFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)

            Dim Provider As System.Globalization.NumberFormatInfo = New System.Globalization.NumberFormatInfo()
            Provider.CurrencyDecimalSeparator = "," 'Indico al parseFloat che il separatore deve essere la ,

            ' The stamp amount stays 0 unless the invoice is marked for virtual stamp and the
            ' parameter IMPORTOBOLLODEF exists and is not empty. A header without virtual stamp
            ' always stores IMPORTOBOLLO=0.
            Dim ImportoBollo As Decimal = 0.0
            If BolloVirtuale = True Then
                If ListaParametriFatFor.ContainsKey("IMPORTOBOLLODEF") AndAlso ListaParametriFatFor("IMPORTOBOLLODEF") <> "" Then
                    ' The configured amount is normalised to a dot separator before parsing, so
                    ' "2,00" becomes "2.00" and parses to 2.
                    ImportoBollo = Decimal.Parse(ListaParametriFatFor("IMPORTOBOLLODEF").Replace(",", "."), Provider)
                End If
            End If

            Dim SQLquery As String
            SQLquery = "UPDATE dt_fatfor_head"
            SQLquery = SQLquery & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLquery = SQLquery & " PWUTENTE='" & Login.Utente & "',"
            SQLquery = SQLquery & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Each text argument that is Nothing becomes "" and is passed through ValidateString
            ' in SQL format before it is placed between quotes.
            SQLquery = SQLquery & " NUMEROFATTURA='" & Utility.ValidateString(If(NumeroFattutra Is Nothing, "", NumeroFattutra), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " DATAFATTURA=" & DataFattura & ","
            SQLquery = SQLquery & " PROTOCOLLO='" & Utility.ValidateString(If(Protocollo Is Nothing, "", Protocollo), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " VALUTA='" & Utility.ValidateString(If(Valuta Is Nothing, "", Valuta), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            ' The rate is rounded to 6 decimals and any comma from the current culture is turned
            ' into a dot for the SQL literal. For example, 1.08451239 becomes 1.084512, which may
            ' print as "1,084512" and is written as 1.084512.
            SQLquery = SQLquery & " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLquery = SQLquery & " MODALITAPAGAMENTO='" & Utility.ValidateString(If(ModalitaPagamento Is Nothing, "", ModalitaPagamento), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " DATAREGISTRAZIONE=" & DataRegistrazione & ","
            ' Every header edit clears the printed flag and the due-date alignment flag, whatever
            ' else changed.
            SQLquery = SQLquery & " STAMPATO='false',"
            SQLquery = SQLquery & " ESENZIONEIVA=" & EsenzioneIva & ","
            SQLquery = SQLquery & " BOLLOVIRTUALE=" & Utility.Convert_BooleanToInt(BolloVirtuale) & ","
            SQLquery = SQLquery & " IMPORTOBOLLO=" & Math.Round(ImportoBollo, 6).ToString.Replace(",", ".") & ","
            SQLquery = SQLquery & " ALLINEAMENTOSCADENZE='false',"
            SQLquery = SQLquery & " CIG='" & Utility.ValidateString(If(Cig Is Nothing, "", Cig), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " CUP='" & Utility.ValidateString(If(Cup Is Nothing, "", Cup), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " IDSDI='" & Utility.ValidateString(If(IdSdi Is Nothing, "", IdSdi), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " BANCAAPPOGGIO='" & Utility.ValidateString(If(BancaAppPag Is Nothing, "", BancaAppPag), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " BANCAFORN='" & Utility.ValidateString(If(BancaForn Is Nothing, "", BancaForn), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            ' The competence date and the accounting causal code are written exactly as passed,
            ' including 0 or an empty string. The causal code and counter code are trimmed first.
            SQLquery = SQLquery & " DATACOMPETENZA=" & DataCompetenza & ","
            SQLquery = SQLquery & " CAUSCONT='" & Utility.ValidateString(If(CodCausCont Is Nothing, "", CodCausCont.Trim), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " CODICECONTPROTO='" & Utility.ValidateString(If(CodiceContProto Is Nothing, "", CodiceContProto.Trim), TelnoVan.TelnoVan.MatchType.FormatoSql) & "',"
            SQLquery = SQLquery & " BANCAAPPFORZ=" & Utility.Convert_BooleanToInt(BancaappForz) & ","
            SQLquery = SQLquery & " FATTDARICE=" & Utility.Convert_BooleanToInt(FattDaRice) & ","
            SQLquery = SQLquery & " DATAFATTDARICE=" & DataFattDaRice & ","
            SQLquery = SQLquery & " RIFERIMENTI='" & Utility.ValidateString(If(Riferimenti Is Nothing, "", Riferimenti), TelnoVan.TelnoVan.MatchType.FormatoSql) & "'"

            ' The update targets a single invoice by its key.
            SQLquery = SQLquery & " WHERE CHIAVE=" & ChiaveFattura

            ' The command runs on the caller's connection and transaction, so nothing is committed
            ' here.
            Dim OdbcComm As New Odbc.OdbcCommand(SQLquery, DBdata, DBdataTran)
            ' Exactly one row must be affected. Zero rows, meaning an unknown key, or more than
            ' one row raises an error and ends in False.
            If OdbcComm.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataFatturaFornitore")

            ' These four flags collect the reasons for a final recalculation. They are passed
            ' positionally to AggiornaTestataFatturaFornitore near the end of the method.
            Dim ForzareModificaImponibileImposteFatt As Boolean = False
            Dim ForzareModificaImponibiliStatisticiIVA As Boolean = False
            Dim ForzareModificaImponibiliStatisticiIVAVA As Boolean = False

            Dim ForzareModificaImposteStatisticiIVA As Boolean = False

            ' Invoice number and date are copied onto the rows, using the row routine that matches
            ' the invoice type. Other invoice types skip this step.
            If TestataFatturaFornitore.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                If Not AggiornaRifermientiTestataFatturaSuRigheFattura(DBdata, DBdataTran, ChiaveFattura, NumeroFattutra, DataFattura) Then Throw New Exception("er_AggiornaRifermientiTestataFatturaSuRigheFattura")
            ElseIf TestataFatturaFornitore.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                If Not AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto(DBdata, DBdataTran, ChiaveFattura, NumeroFattutra, DataFattura) Then Throw New Exception("er_AggiornaRifermientiTestataFatturaSuRigheFatturaAcconto")
            End If

            ' A change of either currency or exchange rate triggers the row rework. Equality is
            ' exact, so any difference in the Double rate counts as a change.
            If TestataFatturaFornitore.Valuta <> Valuta OrElse TestataFatturaFornitore.Cambio <> Cambio Then

                ' All rows of the invoice are reloaded inside the same transaction, so they
                ' reflect the current stored state.
                Dim ListaRigheFatturaFornitore As ArrayList = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, False, ModalitaRestituzioneNota.TextBox, "")

                Dim FunzioniListini As New FunzioniListini(Login)

                ' Each row is saved again with its own product, quantity, price in invoice
                ' currency and cost data, but with the new currency and rate. Any single failure
                ' aborts the whole edit.
                For Each RigaFattura As RigaFattura In ListaRigheFatturaFornitore
                    If Not ModificaRigaFatturaFornitore(DBdata, DBdataTran, RigaFattura.Chiave, RigaFattura.Prodotto, RigaFattura.Quantita, Valuta,
                                           Cambio, RigaFattura.PrezzoInValutaFattura, False, True, True,
                                           RigaFattura.CodiceIva, RigaFattura.DescProdotto, False, RigaFattura.Omaggio, RigaFattura.ContoStandard,
                                           RigaFattura.CentroDiCosto, RigaFattura.VoceDiCosto, RigaFattura.Magazzino, RigaFattura.DataCompetenzaRiga, True) Then Throw New Exception("er_ModificaRigaFatturaFornitore")
                Next

                'Indico che ho bisogno di rifare i calcoli per il cambio o la valuta
                ForzareModificaImponibileImposteFatt = True
                ' A currency or rate change sets all four recalculation flags, the only branch
                ' that does so.
                ForzareModificaImponibiliStatisticiIVA = True
                ForzareModificaImponibiliStatisticiIVAVA = True
                ForzareModificaImposteStatisticiIVA = True
            End If

            ' Due dates are regenerated only when the invoice has no notification key. That case
            ' also forces the header recalculation.
            If TestataFatturaFornitore.ChiaveNotifica = 0 Then
                If Not AggiornaScadenzeFatturaFornitore(DBdata, DBdataTran, DBDataRead, ChiaveFattura) Then Throw New Exception("er_AggiornaScadenzeFatturaFornitore_" & ChiaveFattura)
                'Indico che ho bisogno di rifare i calcoli per le scadenze
                ForzareModificaImponibileImposteFatt = True
            End If

            ' Nothing is treated as "" and both sides are trimmed, so Nothing compared with "  "
            ' counts as unchanged. A real change of payment method forces the recalculation.
            If (If(TestataFatturaFornitore.ModalitaPagamento, "")).Trim <> (If(ModalitaPagamento, "").Trim) Then
                'Indico che ho bisogno di rifare i calcoli per le scadenze
                ForzareModificaImponibileImposteFatt = True
            End If

            ' The exemption block runs only when the exemption key changed. It first recalculates
            ' the rows' exemption, then moves plafond usage from the old declaration to the new
            ' one.
            If TestataFatturaFornitore.EsenzioneIva <> EsenzioneIva Then
                'Indico che ho bisogno di rifare i calcoli per le statistiche
                ForzareModificaImponibiliStatisticiIVAVA = True
                ForzareModificaImposteStatisticiIVA = True
                ' This call is made before any plafond arithmetic, and its failure aborts the
                ' edit.
                If Not RicalcolaEsenzioneIVA(DBDataRead, DBdata, DBdataTran, ChiaveFattura, EsenzioneIva) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveFattura)

                ' The causal code of the invoice decides the sign of plafond movements: credit
                ' notes move usage in the opposite direction to invoices.
                Dim CausaleFatturaFornitore As FunzioniAnagrafiche.CausaleAcquisto = New FunzioniAnagrafiche(Login).RecuperaCausaleAcquisto(DBdata, DBdataTran, TestataFatturaFornitore.Causale)
                ' When the old header had a declaration, its used amount is restored by reversing
                ' the stored exemption total. For example, with 10000 used and a total of 1500, an
                ' invoice leaves 8500 and a credit note leaves 11500.
                If TestataFatturaFornitore.EsenzioneIva > 0 Then
                    'Ripristino il plafond della dichiarazione di esenzione della fattura da modificare 
                    Dim DichiarazioneEsenzione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, TestataFatturaFornitore.EsenzioneIva)
                    ' A declaration code of zero or less means it could not be loaded.
                    If DichiarazioneEsenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFatturaFornitore.EsenzioneIva)

                    Dim NuovoValoreUtilizzatoEsenzione As Decimal = 0.0
                    If CausaleFatturaFornitore.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleFatturaFornitore.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                        NuovoValoreUtilizzatoEsenzione = DichiarazioneEsenzione.ValoreUtilizzato + TestataFatturaFornitore.TotEsenzione
                    Else 'TipoCausaleAcquisto.FatturaFornitore, TipoCausaleAcquisto.FatturaFornitoreServizi
                        NuovoValoreUtilizzatoEsenzione = DichiarazioneEsenzione.ValoreUtilizzato - TestataFatturaFornitore.TotEsenzione
                    End If

                    ' All other declaration fields are passed back unchanged, so that only the
                    ' used amount differs.
                    If Not FunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DichiarazioneEsenzione.Codice,
                                                                           DichiarazioneEsenzione.NumeroEsenzione, DichiarazioneEsenzione.Protocollo,
                                                                           DichiarazioneEsenzione.RilasciatoDa, DichiarazioneEsenzione.AssoggettamentoFiscale,
                                                                           DichiarazioneEsenzione.DataInizio, DichiarazioneEsenzione.DataFine, DichiarazioneEsenzione.Nota,
                                                                           DichiarazioneEsenzione.ValorePlafond, NuovoValoreUtilizzatoEsenzione, DichiarazioneEsenzione.DataRilascio) Then
                        Throw New Exception("er_ModificaDichiarazioneEsenzione_" & DichiarazioneEsenzione.Codice)
                    End If
                End If

                ' A new declaration updates the plafond here only when the old header also had
                ' one. Otherwise the recalculation flag is set instead.
                If EsenzioneIva > 0 Then
                    If TestataFatturaFornitore.EsenzioneIva > 0 Then
                        'Aggiorno plafond della dichiarazione di esenzione della fattura da modificare 
                        Dim DichiarazioneEsenzione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIva)
                        ' The check compares the new declaration, but the error text reports the
                        ' old key.
                        If DichiarazioneEsenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFatturaFornitore.EsenzioneIva)

                        Dim TotaleEsenzione As Decimal = 0.0

                        ' Only rows matching the declaration's fiscal subjection are returned, and
                        ' the row type in the list depends on the invoice type.
                        Dim ListaRigheFatturaConEsenzione As ArrayList = RecuperaRigheFatturaConEsenzione(DBdata, DBdataTran, TestataFatturaFornitore.TipoFattura, TestataFatturaFornitore.Chiave, DichiarazioneEsenzione.AssoggettamentoFiscale, False, ModalitaRestituzioneNota.Html)
                        If Not IsNothing(ListaRigheFatturaConEsenzione) AndAlso ListaRigheFatturaConEsenzione.Count > 0 Then
                            ' Each row is rounded to 2 decimals away from zero before summing. For
                            ' example, 100.005 and 50.004 give 100.01 + 50.00 = 150.01. Invoice
                            ' types other than these two leave the total at 0.
                            Select Case TestataFatturaFornitore.TipoFattura
                                Case TipoFatturaFornitore.FatturaAcconto
                                    For Each RigaFatturaAcconto As RigaFatturaAcconto In ListaRigheFatturaConEsenzione
                                        TotaleEsenzione = TotaleEsenzione + Math.Round(RigaFatturaAcconto.ValoreAssoluto, 2, MidpointRounding.AwayFromZero)
                                    Next
                                Case TipoFatturaFornitore.FatturaFornitore
                                    For Each RigaFattura As RigaFattura In ListaRigheFatturaConEsenzione
                                        ' Gift rows are left out of the exemption total for
                                        ' standard invoices.
                                        If Not RigaFattura.Omaggio Then TotaleEsenzione = TotaleEsenzione + Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero)
                                    Next
                            End Select
                        End If

                        Dim NuovoValoreUtilizzatoEsenzione As Decimal = 0.0
                        ' The signs are the reverse of the restore above: an invoice adds the new
                        ' total to the used amount and a credit note subtracts it.
                        If CausaleFatturaFornitore.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleFatturaFornitore.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                            NuovoValoreUtilizzatoEsenzione = DichiarazioneEsenzione.ValoreUtilizzato - TotaleEsenzione
                        Else 'TipoCausaleAcquisto.FatturaFornitore, TipoCausaleAcquisto.FatturaFornitoreServizi
                            NuovoValoreUtilizzatoEsenzione = DichiarazioneEsenzione.ValoreUtilizzato + TotaleEsenzione
                        End If

                        If Not FunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DichiarazioneEsenzione.Codice,
                                                                               DichiarazioneEsenzione.NumeroEsenzione, DichiarazioneEsenzione.Protocollo,
                                                                               DichiarazioneEsenzione.RilasciatoDa, DichiarazioneEsenzione.AssoggettamentoFiscale,
                                                                               DichiarazioneEsenzione.DataInizio, DichiarazioneEsenzione.DataFine, DichiarazioneEsenzione.Nota,
                                                                               DichiarazioneEsenzione.ValorePlafond, NuovoValoreUtilizzatoEsenzione, DichiarazioneEsenzione.DataRilascio) Then
                            Throw New Exception("er_ModificaDichiarazioneEsenzione_" & DichiarazioneEsenzione.Codice)
                        End If

                    Else 'Fattura originale senza esenzione
                        'Indico che ho bisogno di rifare i calcoli perchè presente l'esenzione
                        ForzareModificaImponibileImposteFatt = True

                    End If
                Else 'Nuova fattura senza esenzione

                    'In ogni caso azzero il TotEsenzione
                    If Not ImpostaTotEsenzione(DBdata, DBdataTran, TestataFatturaFornitore, 0.0) Then Throw New Exception("er_ImpostaTotEsenzione_" & TestataFatturaFornitore.Chiave)
                End If
            End If

            ' The header recalculation runs once, after every flag has been set, so the order of
            ' the earlier blocks does not matter for it.
            If ForzareModificaImponibileImposteFatt Then
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, DBDataRead, ChiaveFattura, True, "modificatestata", ForzareModificaImponibiliStatisticiIVA, True, ForzareModificaImponibiliStatisticiIVAVA, ForzareModificaImposteStatisticiIVA) Then Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            'Se esisteva il conto e il nuovo numero di conto è diverso del conto e posso modificare il numeratore proto
            If SettaContatoreProtocollo AndAlso (If(TestataFatturaFornitore.CodContatoreProto, "")).Trim <> (If(CodiceContProto, "")).Trim Then

                ' The year source comes from NUMPROTOCOLLO. A missing key, an empty value or
                ' "datafattura" uses the invoice date, "dataregistrazione" uses the registration
                ' date, and any other value falls back to the invoice date.
                Dim AnnoProto As Integer = 0
                If ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso (ListaParametriFatFor("NUMPROTOCOLLO") = "" OrElse ListaParametriFatFor("NUMPROTOCOLLO") = "datafattura") Then
                    AnnoProto = DataFattura
                ElseIf ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso ListaParametriFatFor("NUMPROTOCOLLO") = "dataregistrazione" Then
                    AnnoProto = DataRegistrazione
                Else
                    AnnoProto = DataFattura 'Qualcosa è andato storto
                End If

                ' Code configuration is read for type "DOC" and the new counter code. An empty
                ' list is treated as an error.
                Dim ListaConfCodici = FunzioniPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, "DOC", CodiceContProto, Nothing)
                If ListaConfCodici.Count <= 0 Then
                    Throw New Exception("er_listConfNumDoc_" & CodiceContProto)
                End If

                ' The first four digits of the AAAAMMDD integer give the year string. A value
                ' shorter than four digits makes Substring throw, which ends in False.
                If Not SettaContatoreProtocolloFattura(DBdata, DBdataTran, Protocollo, AnnoProto.ToString.Substring(0, 4), ListaConfCodici) Then Throw New Exception("ER_SettaContatoreProtocolloFattura")

            End If

            ' True is returned only when every step above has succeeded inside the caller's
            ' transaction.
            Return True
        Catch ex As Exception
            ' Any failure is logged and reported as False. No rollback happens here, so the caller
            ' must roll back its transaction, since the header UPDATE may already have run.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region
#Region "Utility"

    ''' <summary>
    ''' This overload opens its own connection from the company connection string, delegates without
    ''' a transaction, and always closes the connection in Finally, even when the update fails.
    ''' </summary>
    Public Function AggiornaKTicketCostApprFattura(ByVal Chiave As Integer, ByVal KTicketCostAppr As Integer) As Boolean

        'Creo la connessione 
        Dim DBData As New Odbc.OdbcConnection()

        Try

            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString 'Recupero la stringa di connessione
            DBData.Open()

            ' Returns the result of the overload that takes an existing connection.
            Return AggiornaKTicketCostApprFattura(DBData, Chiave, KTicketCostAppr)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed only if it is still open, which also covers the case where
            ' Open itself failed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the update runs in autocommit on the given connection.
    ''' </summary>
    Public Function AggiornaKTicketCostApprFattura(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal KTicketCostAppr As Integer) As Boolean

        Try

            Return AggiornaKTicketCostApprFattura(DBData, Nothing, Chiave, KTicketCostAppr)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the ticket key on the invoice header and, when that key is positive, recomputes the
    ''' approval state of the invoice from its rows.
    ''' </summary>
    Public Function AggiornaKTicketCostApprFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal KTicketCostAppr As Integer) As Boolean

        Try

            Dim FunzioniTicket As New FunzioniTicket(Login)
            Dim SQLString As String = "UPDATE dt_fatfor_head SET "
            SQLString = SQLString & " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', "
            SQLString = SQLString & " KTICKETCOSTAPP=" & KTicketCostAppr
            SQLString = SQLString & " WHERE CHIAVE = " & Chiave

            Dim Result As Integer = 0
            Dim myCommand As Odbc.OdbcCommand = Nothing
            ' The command constructor is chosen by whether a transaction was supplied, so the same
            ' method serves both the transactional and the plain path.
            If DBDataTran Is Nothing Then
                myCommand = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                myCommand = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            Result = myCommand.ExecuteNonQuery

            ' Exactly one header row must change. An unknown key gives 0 rows and returns False.
            If Result <> 1 Then Throw New Exception("er_AggiornaKTicketCostApprFattura_" & Chiave)

            ' A key of 0 or below only stores the value and leaves the approval state untouched.
            If KTicketCostAppr > 0 Then
                ' Fresh empty dictionaries are passed for purchase and subcontracting order
                ' headers, so the approval check starts with nothing cached.
                Dim NewStatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc = ControllaApprovazioneRigheFattura(DBData, DBDataTran, Chiave, New Dictionary(Of Integer, FunzioniOrdiniAcquisto.TestataOrdineAcquisto), New Dictionary(Of Integer, FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro))

                ' The computed state is written in the same transaction as the ticket key, so both
                ' changes succeed or fail together when a transaction is used.
                If Not ModificaStatoApprovazioneFattura(DBData, DBDataTran, Chiave, NewStatoApprovazione) Then Throw New Exception("er_ModificaStatoApprovazioneFattura_" & Chiave)

            End If

            ' Reached only after the update, and any approval change, have succeeded.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Permette di forzare i totali della fattura inserendo gli importi per le aliquote (IVA standard)
    ''' </summary>
    ''' <param name="KFattura">Chiave della fattura</param>
    ''' <param name="HashImponibili">Dictionary<chiave_iva,imponibile_iva>per inserire gli imponibili</param>
    ''' <param name="HashImponibiliVA">Dictionary<chiave_iva,ImponibiliVA_iva>per inserire gli imponibili VA</param>
    ''' <param name="HashImposte">Dictionary<chiave_iva,Imposte_iva>per inserire le imposte</param>
    ''' <param name="HashImposteVA">Dictionary<chiave_iva,ImposteVA_iva>per inserire le imposte VA</param>
    ''' <returns>Restituisce true se è stato possibile eseguire le modifiche, false altrimenti</returns>
    Public Function ForzaTotaliFattura(ByVal KFattura As Integer, ByVal HashImponibili As Dictionary(Of Integer, Decimal), ByVal HashImponibiliVA As Dictionary(Of Integer, Decimal),
                                 ByVal HashImposte As Dictionary(Of Integer, Decimal), ByVal HashImposteVA As Dictionary(Of Integer, Decimal)) As Boolean

        'Creo la connessione 
        Dim DBData As New Odbc.OdbcConnection()
        ' The transaction is declared outside Try so the Catch block can tell whether it was ever
        ' started before rolling back.
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try

            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString 'Recupero la stringa di connessione
            DBData.Open()

            ' All forced totals are written in one transaction that this method owns, unlike the
            ' header edit above, which uses the caller's.
            DBTran = DBData.BeginTransaction()

            ' A False result from the worker overload is turned into an exception so that it
            ' reaches the rollback path.
            If Not ForzaTotaliFattura(DBData, DBTran, KFattura, HashImponibili, HashImponibiliVA, HashImposte, HashImposteVA) Then Throw New Exception("er_ForzaTotaliFattura_" & KFattura)

            ' Commit comes before Close. The Finally block sees the connection already closed and
            ' does nothing more.
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if BeginTransaction succeeded. Open failures reach here with the
            ' transaction still Nothing.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the error paths, where the explicit Close was skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


#End Region
End Class
