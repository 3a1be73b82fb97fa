' Recomputes and saves the header of a sales invoice, sets its printed and payment-progress flags,
' and deletes an invoice, all inside database transactions. AggiornaTestataFatturaVendita reads
' the header and rows through the caller's transaction. It adds up weights and parcels from free
' rows and from each distinct DDT, then lets the COGE, COAN, cespiti and ritenuta routines fill
' the header totals. It then runs one UPDATE and follows it with due-date, archive,
' exemption-plafond and customs-tariff steps. Overloads without a connection open their own,
' delegate to the transactional overload, and commit or roll back. Every method logs exceptions
' with Utility.LogRecord and returns False instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports Ionic.Zip
Imports System.Math
Imports System.Web
Imports System.Drawing
Imports PWPasswordManager.CryptDataRepository
Imports Siberix.ReportWriter


Partial Public Class FunzioniFattureVendita

#Region "Testata"

    ''' <summary>
    ''' Works inside the caller's transaction on DBdata/DBdataTran, using DbDataRead only for
    ''' lookups (causale, products, weight conversion, customer via DBdata). Returns True only if
    ''' every step succeeds; any failure is thrown internally, logged and turned into False, so the
    ''' caller must roll back. The optional flags switch steps on or off: resetting STAMPATO and
    ''' obsoleting archived prints, the customs tariff, Conai, writing weights and parcels, and COAN
    ''' data.
    ''' </summary>
    Public Function AggiornaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DbDataRead As OdbcConnection, ByVal ChiaveFattura As Integer,
                                                  Optional ByVal aggFlagStampato As Boolean = True,
                                                  Optional ByVal AzioneProvenienza As String = "",
                                                  Optional ByVal aggTariffaDogan As Boolean = True, Optional ByVal AggiornaConai As Boolean = True, Optional ByVal RicalcolaPesiColli As Boolean = False, Optional ByVal AggiornaDatiCoan As Boolean = True) As Boolean
        Try
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(login)
            Dim objFunzioniDDT As New FunzioniDDTVendita(login)

            ' A header whose Chiave is zero or negative is treated as not found.
            Dim fatt As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If fatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_ " & ChiaveFattura)
            'reperisco la causale fattura
            Dim Causale As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DbDataRead, fatt.Causale)
            ' An empty causale code means the lookup failed. The causale later decides which
            ' accounting steps run, the sign of the plafond adjustment, and whether the competence
            ' date is fixed.
            If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & fatt.Causale)

            '-----------------------------------------------
            '---INIZIALIZZO EVENTUALI DATI TESTATA
            Dim RigheDDTNellaFattura As New Hashtable
            ' ElencoDDT remembers DDT keys already counted, so several invoice rows from the same
            ' DDT add that DDT's totals only once.
            Dim ElencoDDT As New ArrayList
            Dim TotaleColli As Integer = 0
            Dim TotalePallets As Integer = 0
            Dim TotalePesoNetto As Decimal = 0
            Dim TotalePesoLordo As Decimal = 0
            Dim TotalePesoPallets As Decimal = 0
            Dim DataConsegnaMassima As Integer = 0
            ' Starts from the header's current competence date, so a DDT date can only move it
            ' later, never earlier.
            Dim DataCompetenzaMassima As Integer = fatt.DataCompetenza

            'carico le righe fattura
            Dim listarighe As ArrayList = RecuperaRigheFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
            Dim prodotto As FunzioniProdotti.Prodotto = Nothing
            Dim pesoprodotto As Decimal = 0
            ' Example: two Normale rows from DDT 10 with 5 parcels, plus a free row with 3
            ' parcels, give TotaleColli = 5 + 3 = 8, because the DDT is counted on its first row
            ' only.
            For Each myriga As RigaFattura In listarighe
                'non prendo in considerazione le eventuali righe descrittive
                If myriga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale AndAlso myriga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Info Then Continue For
                ' A row not tied to a DDT row adds its own weight to both net and gross. Its
                ' packaging below adds to gross only.
                If myriga.ChiaveRigaDDT = 0 Then
                    TotalePesoNetto += myriga.Peso
                    TotalePesoLordo += myriga.Peso
                    TotaleColli += myriga.Colli
                    Dim imballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, myriga.Chiave)
                    For Each imballo As ImballoRigaFattura In imballi
                        'recupero il peso dell'imballo x considerarlo solo nel caso in cui la riga origine dell'ordine non sia legata ad un ddt
                        If (imballo.CodiceComponente & "").Trim <> "" Then
                            prodotto = objFunzioniProdotti.PrelevaProdotto(DbDataRead, imballo.CodiceComponente, False, False)
                            If (prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & imballo.CodiceComponente)
                            ' The component weight is first converted by its weight unit. For
                            ' example, 4 packages at a converted weight of 0.5 add 2 to
                            ' TotalePesoLordo.
                            pesoprodotto = Utility.ConversionePesoProdotti(DbDataRead, prodotto.UnitaMisuraPeso, prodotto.Peso)
                            TotalePesoLordo += (imballo.QuantitaImballi * pesoprodotto)
                        End If
                    Next
                Else
                    'se è valorizzata solo la chiave riga ddt e non la chiave testata ddt significa che la riga origine dell'ordine
                    'è legata ad un ddt perciò non la considera nei peso legati alla riga
                    If myriga.ChiaveDDT > 0 Then
                        If ElencoDDT.Contains(myriga.ChiaveDDT) = False Then
                            Dim ddt As FunzioniDDTVendita.TestataDDTVendita = objFunzioniDDT.RecuperaTestataDDTVendita(DBdata, DBdataTran, myriga.ChiaveDDT)
                            If ddt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & myriga.ChiaveDDT)

                            TotaleColli += ddt.TotaleColli
                            TotalePesoNetto += ddt.PesoNetto
                            TotalePesoLordo += ddt.PesoLordo
                            TotalePallets += ddt.Pallet
                            TotalePesoPallets += ddt.PesoPallet
                            ' Only DDT dates later than the running maximum raise the competence
                            ' date.
                            If ddt.DataDDT > DataCompetenzaMassima Then DataCompetenzaMassima = ddt.DataDDT

                            ElencoDDT.Add(myriga.ChiaveDDT)
                        End If
                    End If
                End If
                ' The delivery date is the latest requested date over all Normale and Info rows,
                ' DDT-linked or not. It stays 0 if none is set.
                If DataConsegnaMassima < myriga.DataConsegnaRichiesta Then DataConsegnaMassima = myriga.DataConsegnaRichiesta
            Next

            ' The Conai exemption is recalculated only when the customer's Nazione equals 82. The
            ' rows are re-read in every case so that the later calculations see current data.
            If AggiornaConai Then
                Dim Cliente As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, fatt.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If (Cliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & fatt.ClienteFatturazione)
                If Cliente.Nazione = 82 Then
                    If RicalcolaEsenzioneConai(DBdata, DBdataTran, DbDataRead, ChiaveFattura, Cliente, Causale) = False Then Throw New Exception("er_RicalcolaEsenzioneConai_" & ChiaveFattura)
                End If
                'rirecupero le righe che ora sono aggiornate
                listarighe = RecuperaRigheFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
            End If

            ' When grouping is on, the grouped list replaces the rows for all totals below.
            ' Nothing is treated as a failure.
            If fatt.RaggruppaRighe = RaggrupaRighe.Raggruppa Then
                listarighe = RicalcolaRigheConRaggruppamento(listarighe, fatt)
                If listarighe Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento_" & ChiaveFattura)
            End If

            ' The totals written in the UPDATE are read from fatturadafunz after these calculation
            ' calls have filled it.
            Dim fatturadafunz As TestataFatturaVendita = fatt
            If calcDatiCOGEFatVen(DBdata, DBdataTran, DbDataRead, fatturadafunz, listarighe, Causale, False) = False Then Throw New Exception("er_calcDatiCOGEFatVen_" & fatturadafunz.Chiave)
            ' When the causale has InvertiImportoImposta set, only the COGE calculation runs.
            ' COAN, cespiti and ritenuta are skipped.
            If Causale.InvertiImportoImposta = False Then
                If AggiornaDatiCoan = True Then
                    If calcDatiCOANFatVen(DBdata, DBdataTran, DbDataRead, fatturadafunz, listarighe) = False Then Throw New Exception("er_calcDatiCOANFatVen_" & fatturadafunz.Chiave)
                End If
                If calcDatiCespFatVen(DBdata, DBdataTran, DbDataRead, fatturadafunz, listarighe) = False Then Throw New Exception("er_calcDatiCOANFatVen_" & fatturadafunz.Chiave)
                If CalcValoreRitenuta(DBdata, DBdataTran, fatturadafunz, listarighe) = False Then Throw New Exception("er_CalcValoreRitenuta_" & fatturadafunz.Chiave)
            End If
            ' DataCompetenzaFix overrides any DDT-derived date with the invoice date.
            If Causale.DataCompetenzaFix = True Then DataCompetenzaMassima = fatturadafunz.DataFattura
            'considero che gli acconti vengano valorizzati solo da programma quindi influenzino l'importo e siano emessi da un'altro documento
            Dim AccontiFatt As Decimal = 0
            ' With no advance rows, SUM returns NULL, so AccontiFatt stays 0.
            Dim sql As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=" & ChiaveFattura
            Dim oCmd As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim myReader As Object = oCmd.ExecuteScalar
            If Not myReader Is Nothing AndAlso Not myReader Is System.DBNull.Value Then
                AccontiFatt = Decimal.Parse(myReader)
            End If

            ' PWUTENTE and PWPROGRAMMA use positional ODBC placeholders, so the order of the
            ' AddWithValue calls further down must match their order here.
            sql = "UPDATE dt_fatven_head "
            sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            sql += " PWUTENTE=?,"
            sql += " PWPROGRAMMA=?,"

            sql += " DATACONSEGNA=" & DataConsegnaMassima & ","

            If RicalcolaPesiColli = True Then
                ' Decimal.ToString follows the current culture. Replacing the comma turns a value
                ' such as 12,5 into the SQL literal 12.5. PESODERIVATO receives the net weight.
                sql += " PESODERIVATO=" & TotalePesoNetto.ToString.Replace(",", ".") & ","
                sql += " PESONETTO=" & TotalePesoNetto.ToString.Replace(",", ".") & ","
                sql += " PESOLORDO=" & TotalePesoLordo.ToString.Replace(",", ".") & ","
                sql += " COLLI=" & TotaleColli.ToString.Replace(",", ".") & ","
                sql += " PALLET=" & TotalePallets.ToString.Replace(",", ".") & ","
                sql += " PESOPALLET=" & TotalePesoPallets.ToString.Replace(",", ".") & ","
            End If

            sql += " TOTALE=" & fatturadafunz.Totale.ToString.Replace(",", ".") & ","
            sql += " TOTALEACCONTI=" & AccontiFatt.ToString.Replace(",", ".") & ","
            sql += " TOTALEIMPOSTE=" & fatturadafunz.TotaleImposte.ToString.Replace(",", ".") & ","
            sql += " TOTALEIMPSPLIT=" & fatturadafunz.TotaleImpSplit.ToString.Replace(",", ".") & ","
            sql += " TOTALERITENUTA=" & fatturadafunz.TotRitenuta.ToString.Replace(",", ".") & ","
            If aggFlagStampato = True Then sql += " STAMPATO='false',"
            ' Company-currency values are rounded to 6 decimals before they are written.
            sql += " TOTALEVALAZIENDA=" & Math.Round(fatturadafunz.TotaleValAzienda, 6).ToString.Replace(",", ".") & ","
            sql += " VASCONTOPAG=" & Math.Round(fatturadafunz.vaScontoPag, 6).ToString.Replace(",", ".") & ","

            sql += " TOTALEOMAGGI=" & Math.Round(fatturadafunz.TotaleOmaggi, 6).ToString.Replace(",", ".") & ","

            ' Clearing ESEGUITOSUDDCOAN marks the COAN split as needing to be redone after COAN
            ' data was recalculated.
            If AggiornaDatiCoan = True Then sql += " ESEGUITOSUDDCOAN=0,"
            'se è una fattura con riferimento ad un insieme di ddt setta la data di competenza con la massima data trovata 
            'sui ddt
            If ((AzioneProvenienza & "").Trim <> "modificatestata" AndAlso (AzioneProvenienza & "").Trim <> "transfercontabilita" AndAlso
                (AzioneProvenienza & "").Trim <> "fatturazioneelettronica") Then
                ' The competence date is written unless AzioneProvenienza is modificatestata,
                ' transfercontabilita or fatturazioneelettronica. It can be 0 only if the header
                ' had none, no DDT was later, and DataCompetenzaFix is off. In that case the
                ' invoice date is used.
                If DataCompetenzaMassima = 0 Then
                    'se tutto fallisce metto sempre la data di competenza (nel caso non ci siano ddt)
                    sql += " DATACOMPETENZA=" & fatt.DataFattura
                Else
                    sql += " DATACOMPETENZA=" & DataCompetenzaMassima
                End If
            End If

            ' Every SET fragment except DATACOMPETENZA ends with a comma. When DATACOMPETENZA is
            ' skipped, the dangling comma is removed before WHERE.
            If sql.Trim.EndsWith(",") Then sql = sql.TrimEnd(",")
            sql += " WHERE CHIAVE=" & ChiaveFattura
            oCmd = New OdbcCommand(sql, DBdata, DBdataTran)
            oCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            oCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one header row must change. Zero rows (missing key) or more than one makes
            ' the method fail.
            Dim scadenzeDavalorizzare As Integer = oCmd.ExecuteNonQuery
            If scadenzeDavalorizzare <> 1 Then Throw New Exception("er_AggiornaTestataFatturaVendita")
            'se è variato uno dei valori di testata aggiorno le scadenze
            If fatturadafunz.Totale <> fatt.Totale OrElse fatt.TotaleImposte <> fatturadafunz.TotaleImposte OrElse fatt.TotaleAcconti <> AccontiFatt OrElse fatt.TotaleImpSplit <> fatturadafunz.TotaleImpSplit OrElse fatt.TotRitenuta <> fatturadafunz.TotRitenuta OrElse fatt.vaScontoPag <> fatturadafunz.vaScontoPag Then
                If AggiornaScadenzeFattura(DBdata, DBdataTran, DbDataRead, ChiaveFattura) = False Then Throw New Exception("er_AggiornaScadenzeFattura")
                Dim listachiavifatt As New Collections.Specialized.StringCollection
                listachiavifatt.Add("CHIAVE=" & ChiaveFattura)
                If Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", "false", "ALLINEAMENTOSCADENZE", listachiavifatt) <> 1 Then Throw New Exception("er_SetFlag_ALLINEAMENTOSCADENZE_KFatt_" & ChiaveFattura)
            End If

            'se ho modificato un documento che ha un file stampa allegato, setto da anche da stampare x forzare ristampa 
            If aggFlagStampato = True AndAlso fatt.Stampato = True Then
                'per prima cosa metto obsoleti tutti i files nell'archivio documentale
                Dim objdocumentale As New FunzioniDocumentale(Login)
                ' Runs only when the invoice was already printed and the printed flag is being
                ' reset. Every archived version under FATTURAVENDITA is marked obsolete so that a
                ' fresh print is needed.
                If objdocumentale.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "FATTURAVENDITA", ChiaveFattura) = False Then Throw New Exception("er_SettaObsoletoTutteVersioni_" & ChiaveFattura)
            End If

            '***************************************
            ' TENGO AGGIORNATO IL VALORE DELLA DICHIARAZIONE FISCALE CON LIMITE DI PLAFOND
            If fatt.EsenzioneIva > 0 Then
                Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = objFunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, fatt.EsenzioneIva)
                If Esenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & fatt.EsenzioneIva)

                Dim TotaliEsenzioneNoOmaggio As Decimal = 0
                Dim RigheConEsenzione As ArrayList = RecuperaRigheFatturaVenditaConEsenzione(DBdata, DBdataTran, fatt.Chiave, Esenzione.AssoggettamentoFiscale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Not RigheConEsenzione Is Nothing AndAlso RigheConEsenzione.Count > 0 Then
                    For Each riga As RigaFattura In RigheConEsenzione
                        If riga.Omaggio = False Then
                            ' Each non-gift row total is rounded to 2 decimals, away from zero,
                            ' before summing. For example, 10.005 counts as 10.01.
                            TotaliEsenzioneNoOmaggio += Math.Round(riga.VaTotVa, 2, MidpointRounding.AwayFromZero)
                        End If
                    Next
                End If


                Dim ValoreEsenzione As Decimal = 0
                ' The used plafond is corrected by the difference between the amount previously
                ' recorded on the invoice and the new one. With 1000 used, 200 old and 250 new, an
                ' invoice gives 1000 - 200 + 250 = 1050, and a credit note gives 1000 + 200 - 250
                ' = 950.
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    'se è una nota accredito devo togliere il valore 
                    ValoreEsenzione = Esenzione.ValoreUtilizzato + fatt.TotEsenzione - TotaliEsenzioneNoOmaggio
                Else
                    ValoreEsenzione = Esenzione.ValoreUtilizzato - fatt.TotEsenzione + TotaliEsenzioneNoOmaggio
                End If

                If objFunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, Esenzione.Codice,
                                                                      Esenzione.NumeroEsenzione, Esenzione.Protocollo,
                                                                      Esenzione.RilasciatoDa, Esenzione.AssoggettamentoFiscale,
                                                                      Esenzione.DataInizio, Esenzione.DataFine, Esenzione.Nota, Esenzione.ValorePlafond, ValoreEsenzione, Esenzione.DataRilascio) = False Then
                    Throw New Exception("er_ModificaDichiarazioneEsenzione_" & Esenzione.Codice)
                End If
                ' Must run after the plafond update, which still reads the old fatt.TotEsenzione.
                ' Storing the new total lets the next run subtract the right amount.
                If ImpostaTotEsenzione(DBdata, DBdataTran, fatt, TotaliEsenzioneNoOmaggio) = False Then Throw New Exception("er_ImpostaTotEsenzione_" & fatt.Chiave)
            End If

            ' The customs tariff is recalculated last, after the header and due dates have been
            ' saved.
            If aggTariffaDogan Then
                If RicalcolaTariffaDoganale(DBdata, DBdataTran, DbDataRead, ChiaveFattura) = False Then
                    Throw New Exception("er_RicalcolaTariffaDoganale_" & ChiaveFattura)
                End If
            End If

            Return True
        Catch ex As Exception
            ' Only logs the error. The caller's transaction is left open for the caller to roll
            ' back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction: it commits on success and rolls back on failure.
    ''' </summary>
    Public Function SettaFlagStampatoTestataFatturaVendita(ByVal ChiaveFattura As Integer, ByVal NewStato As Boolean) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SettaFlagStampatoTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, NewStato) = False Then Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A rollback happens only if the transaction was started. The Finally block closes the
            ' connection whether or not the open succeeded.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Utility.SetFlag must affect exactly one row. NewStato is written as lowercase "true" or
    ''' "false".
    ''' </summary>
    Public Function SettaFlagStampatoTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NewStato As Boolean) As Boolean
        Try
            'setto flag stampato senza modificare la data ultima modifica
            Dim listachiavifatt As New Collections.Specialized.StringCollection
            listachiavifatt.Add("CHIAVE=" & ChiaveFattura)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", NewStato.ToString.ToLower, "STAMPATO", listachiavifatt) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function SettaAvanzamentoPagamentoTestataFatturaVendita(ByVal ChiaveFattura As Integer, ByVal Stato As StatoPagamentoFattura) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SettaAvanzamentoPagamentoTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, Stato) = False Then Throw New Exception("er_SettaAvanzamentoPagamentoTestataFatturaVendita")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SettaAvanzamentoPagamentoTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal Stato As StatoPagamentoFattura) As Boolean
        Try
            Dim listachiavifatt As New Collections.Specialized.StringCollection
            listachiavifatt.Add("CHIAVE=" & ChiaveFattura)
            ' StatoPagamentoFattura values other than EmessaScadenza keep the default "N".
            Dim NewStato As String = "N"
            Select Case Stato
                Case StatoPagamentoFattura.NonGestita
                    NewStato = "N"
                Case StatoPagamentoFattura.EmessaScadenza
                    NewStato = "I"
            End Select
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", NewStato, "AVANZAMENTOPAGAMENTO", listachiavifatt) <> 1 Then Throw New Exception("er_SetFlag")
            ' Every change of payment progress also sets ALLINEAMENTOSCADENZE to true.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatven_head", "true", "ALLINEAMENTOSCADENZE", listachiavifatt) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Uses three connections: the company database with a transaction, the archive database with a
    ''' transaction, and a second company connection without a transaction, which is passed as the
    ''' first argument.
    ''' </summary>
    Public Function EliminaFatturaVendita(ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBarchivio As New System.Data.Odbc.OdbcConnection
        Dim DBarchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBtempdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            DBarchivioTran = DBarchivio.BeginTransaction

            DBtempdata.ConnectionString = Login.DBAziendaString
            DBtempdata.Open()

            If EliminaFatturaVendita(DBtempdata, DBdata, DBdataTran, DBarchivio, DBarchivioTran, ChiaveFattura) = False Then Throw New Exception("er_EliminaFatturaVendita")


            DBdataTran.Commit()
            ' Clearing the reference after commit stops the Catch block from rolling back a
            ' transaction that has already been committed if a later step fails.
            DBdataTran = Nothing
            DBdata.Close()

            DBarchivioTran.Commit()
            DBarchivio.Close()

            DBtempdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            ' The archive transaction is rolled back separately from the company one, because the
            ' two belong to different connections.
            If Not DBarchivioTran Is Nothing Then DBarchivioTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
            ' The Finally block closes all three connections whatever the outcome, including the
            ' one opened without a transaction.
            If DBtempdata.State <> ConnectionState.Closed Then DBtempdata.Close()
        End Try
    End Function

End Class
