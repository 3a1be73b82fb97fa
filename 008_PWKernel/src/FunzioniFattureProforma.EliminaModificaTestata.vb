Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Aggiorna i dati di testata in base alle righe della fattura proforma di partenza
    ''' </summary>
    ''' <param name="DBdata">connessione a database dell'azienda</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="DBDataRead">Connessione per le sole letture</param>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma da aggiornare</param>
    ''' <param name="aggTariffaDogan">Indica se occorre ricalcolare la tariffa doganale</param>
    ''' <param name="AggiornaPesiColli">Indica se occorre ricalcolare i colli e i pesi</param>
    ''' <returns>restituisce se l'operazione è andata bene o meno</returns>
    ''' <remarks></remarks>
    Public Function AggiornaTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer, ByVal aggTariffaDogan As Boolean, ByVal AggiornaPesiColli As Boolean) As Boolean
        ' Runs inside the caller's transaction and never commits or rolls back. Writes go through
        ' DBdata/DBdataTran. DBDataRead is a separate connection, so reads made on it (causale,
        ' DDT header, products, weight conversion) do not take part in DBdataTran. On any failure
        ' it logs and returns False, and the caller must roll back.
        Try
            'istanzio le classi necessarie
            Dim FunzP As New FunzioniProdotti(Login)
            Dim FunzA As New FunzioniAnagrafiche(Login)
            Dim FunzO As New FunzioniOfferteVendita(Login)
            Dim FunzDDT As New FunzioniDDTTrasporto(Login)

            'recupero testata
            Dim TestataFat As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            'se non previsto rilascio una eccezione
            If TestataFat.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            'recupero la causale di vendita
            Dim CausVend As FunzioniAnagrafiche.CausaleVendita = FunzA.RecuperaCausaleVendita(DBDataRead, TestataFat.Causale)
            'se non previsto rilascio una eccezione
            If (CausVend.Codice Is Nothing OrElse CausVend.Codice.Trim = "") Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFat.Causale)

            'variabili che conterranno le sommatorie delle varie righe
            Dim TotaliColli As Integer = 0
            Dim TotaliPallet As Integer = 0
            Dim PesoSuColli As Decimal = 0
            Dim PesoLordo As Decimal = 0
            Dim PesoPallet As Decimal = 0
            ' Requested delivery dates are integers and the header gets the largest one over
            ' product and kit rows, whichever branch the row took. With no product or kit rows, 0
            ' is written to DATACONSEGNA.
            Dim MaggioreDataConsegnaRich As Integer = 0
            Dim Prodotto As FunzioniProdotti.Prodotto = Nothing      'prodotto
            Dim Multiplo As Decimal = 0             'moltiplicatore per conversione
            ' An offer's header totals are added once per distinct offer key. Without this list, a
            ' pro-forma with three rows from the same offer would count its packages and weights
            ' three times.
            Dim ChiaviOfferte As New ArrayList      'per tenermi le chiavi ordine già trattate in modo da non ripetere dati per proforme su più righe provenienti dalla stessa offerta
            Dim ChiaveDDT As Integer = 0

            'recupero le righe della fattura proforma di partenza
            Dim RigheDaFare As ArrayList = RecuperaRigheFatturaProforma(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            'leggo le righe e aggiungo i vari valori
            For Each RigaFatProforma As RigaFatturaProforma In RigheDaFare
                'se la riga è riferita a un articolo eseguo le sommatorie
                If RigaFatProforma.TipoRiga = TipoRigaCicloAttivo.Prodotto OrElse RigaFatProforma.TipoRiga = TipoRigaCicloAttivo.Kit Then
                    'se presente almeno un DDT allora, invece di calcolare i dati in base alle righe, prendo quelli del DDT
                    If TestataFat.ChiaveDDT > 0 AndAlso TestataFat.TipoDDT = TipoDDT.DDTTrasporto Then
                        ' The DDT branch depends only on the invoice header, so every product or
                        ' kit row enters it. This guard adds the DDT header totals once, on the
                        ' first product or kit row, and the rows' own weights are ignored. With no
                        ' product or kit rows, the DDT is not read and all totals stay zero.
                        If ChiaveDDT = 0 Then
                            'se non l'ho già fatto recupero la testata del DDT principale
                            Dim TestataDDTTrasp As FunzioniDDTTrasporto.TestataDDTTrasporto = FunzDDT.RecuperaTestataDDTTrasporto(DBDataRead, TestataFat.ChiaveDDT)
                            'se non previsto rilascio una eccezione
                            If TestataDDTTrasp.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto_" & CStr(TestataFat.ChiaveDDT))
                            'sommo i pesi
                            PesoSuColli += TestataDDTTrasp.PesoNetto
                            PesoLordo += TestataDDTTrasp.PesoLordo

                            'sommo le quantita colli
                            TotaliColli += TestataDDTTrasp.NumeroColli
                            'sommo le quantita pallet
                            TotaliPallet += TestataDDTTrasp.NumeroPallet
                            'sommo i pesi dei pallet
                            PesoPallet += TestataDDTTrasp.PesoPallet
                            'aggiorno la chiave del ddt
                            ChiaveDDT = TestataDDTTrasp.Chiave
                        End If
                        'se non c'è nessun ddt padre allora calcolo in base alle righe fatture proforma
                    Else
                        'se la riga non è collegata a ordini o offerte calcolo in base alla riga stessa
                        If RigaFatProforma.ChiaveOrdine = 0 AndAlso RigaFatProforma.ChiaveOfferta = 0 Then
                            'se la riga è riferita a un articolo eseguo le sommatorie
                            PesoSuColli += RigaFatProforma.Peso
                            ' The row weight counts towards both net and gross weight. Packaging
                            ' below adds to gross weight only. For example, a row weighing 10 with
                            ' packaging quantity 3 and multiplier 0.5 gives net 10 and gross 11.5.
                            PesoLordo += RigaFatProforma.Peso
                            TotaliColli += RigaFatProforma.Colli

                            'effettuo il controllo sugli imballi (differiscono dagli imballi ordine in quanto sono strutturati in altro modo)
                            Dim Imballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, RigaFatProforma.Chiave)
                            'leggo gli imballi della riga e aggiungo i vari valori
                            If (Not Imballi Is Nothing AndAlso Imballi.Count > 0) Then
                                ' Only packaging with a non-empty component code counts. An
                                ' unknown component product makes the whole recalculation fail
                                ' rather than skip that packaging.
                                For Each Imb As ImballoRigaFattura In Imballi
                                    'se la riga è riferita a un articolo eseguo le sommatorie
                                    If (Not Imb.CodiceComponente Is Nothing AndAlso Imb.CodiceComponente.Trim <> "") Then
                                        'recupero il prodotto quindi da "prodotti" e lo salvo 
                                        Prodotto = FunzP.PrelevaProdotto(DBDataRead, Imb.CodiceComponente, False, False)
                                        'se non previsto rilascio una eccezione
                                        If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then Throw New Exception("er_PrelevaProdotto_" & Imb.CodiceComponente)
                                        'recupero il multiplo
                                        Multiplo = Utility.ConversionePesoProdotti(DBDataRead, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                                        ' Multiplo is what ConversionePesoProdotti returns for the
                                        ' packaging product's weight and weight unit. It is
                                        ' multiplied by the packaging quantity and added to gross
                                        ' weight only.
                                        PesoLordo += (Imb.QuantitaImballi * Multiplo)
                                    End If
                                Next
                            End If
                            'altrimenti se è riferita a una riga ordine allora cerco la riga dell'ordine per le varie informazioni
                        ElseIf RigaFatProforma.ChiaveRigaOrdine > 0 Then
                            'se la riga è riferita a un articolo eseguo le sommatorie
                            PesoSuColli += RigaFatProforma.Peso
                            ' This branch takes precedence over the offer branch when a row has
                            ' both an order-row key and an offer key. A row with an order key but
                            ' neither an order-row key nor an offer key adds no weights or
                            ' packages.
                            PesoLordo += RigaFatProforma.Peso
                            TotaliColli += RigaFatProforma.Colli

                            'effettuo il controllo sugli imballi (differiscono dagli imballi ordine in quanto sono strutturati in altro modo)
                            Dim Imballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, RigaFatProforma.Chiave)
                            'leggo gli imballi della riga e aggiungo i vari valori
                            If (Not Imballi Is Nothing AndAlso Imballi.Count > 0) Then
                                For Each Imb As ImballoRigaFattura In Imballi
                                    'se la riga è riferita a un articolo eseguo le sommatorie
                                    If (Not Imb.CodiceComponente Is Nothing AndAlso Imb.CodiceComponente.Trim <> "") Then
                                        'recupero il prodotto quindi da "prodotti" e lo salvo 
                                        Prodotto = FunzP.PrelevaProdotto(DBDataRead, Imb.CodiceComponente, False, False)
                                        'se non previsto rilascio una eccezione
                                        If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then Throw New Exception("er_PrelevaProdotto_" & Imb.CodiceComponente)
                                        'recupero il multiplo
                                        Multiplo = Utility.ConversionePesoProdotti(DBDataRead, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                                        PesoLordo += (Imb.QuantitaImballi * Multiplo)
                                    End If
                                Next
                            End If
                            'se è riferita a una offerta recupero dati da questa
                        ElseIf RigaFatProforma.ChiaveOfferta > 0 Then
                            'controllo di non avere già trattato la stessa offerta
                            If Not ChiaviOfferte.Contains(RigaFatProforma.ChiaveOfferta) Then
                                'recupero la testata dell'offerta
                                Dim Offerta As FunzioniOfferteVendita.TestataOffertaVendita = FunzO.RecuperaTestataOffertaVendita(DBdata, DBdataTran, RigaFatProforma.ChiaveOfferta)
                                'se non previsto rilascio una eccezione
                                If Offerta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & RigaFatProforma.ChiaveOfferta)

                                ' Offer rows use the offer header's totals, including pallets,
                                ' instead of the row's own weight and packages.
                                TotaliColli += Offerta.Colli

                                PesoSuColli += Offerta.PesoNetto
                                PesoLordo += Offerta.PesoLordo

                                TotaliPallet += Offerta.Pallet
                                PesoPallet += Offerta.PesoPallet

                                'mi tengo il record per non acquisire dati più volte
                                ChiaviOfferte.Add(RigaFatProforma.ChiaveOfferta)
                            End If
                        End If
                    End If
                    'confronto la data consegna richiesta
                    If MaggioreDataConsegnaRich < RigaFatProforma.DataConsegnaRichiesta Then MaggioreDataConsegnaRich = RigaFatProforma.DataConsegnaRichiesta
                End If
            Next

            'copia della testata che verrà aggiornata con i nuovi totali
            Dim TestataAggiornata As TestataFatturaProforma = TestataFat
            'aggiorno i totali imposte non splittate, il totale imposte e il totale
            If Not calcDatiCOGEFatPro(DBdata, DBdataTran, DBDataRead, TestataAggiornata, RigheDaFare, CausVend) Then Throw New Exception("er_calcDatiCOGEFatPro_" & CStr(TestataAggiornata.Chiave))

            'preparo la stringa di update della fattura proforma di partenza
            Dim sqlQuery As String = "UPDATE dt_fatpro_head "
            'aggiorno la data 
            sqlQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            'aggiorno l'utente di modifica
            sqlQuery &= " PWUTENTE=?,"
            'aggiorno il programma di modifica
            sqlQuery &= " PWPROGRAMMA=?,"
            'aggiorno la data della data consegna richiesta della tesatata
            sqlQuery &= " DATACONSEGNA=" & CStr(MaggioreDataConsegnaRich) & ","

            ' The sums are always computed, but weights, packages and pallets are written only
            ' when requested. Otherwise the header keeps its current values. PESODERIVATO and
            ' PESONETTO both receive the net sum.
            If AggiornaPesiColli Then
                'aggiorno i pesi totali
                sqlQuery &= " PESODERIVATO=" & PesoSuColli.ToString.Replace(",", ".") & ","
                ' Decimal.ToString follows the current culture, so a comma separator is replaced
                ' with a period to form a valid SQL numeric literal. For example, 12,5 becomes
                ' 12.5.
                sqlQuery &= " PESONETTO=" & PesoSuColli.ToString.Replace(",", ".") & ","
                sqlQuery &= " PESOLORDO=" & PesoLordo.ToString.Replace(",", ".") & ","
                'aggiorno i colli e la tara
                sqlQuery &= " COLLI=" & TotaliColli.ToString.Replace(",", ".") & ","
                ' Integers have no separator, so the replace has no effect here. It only keeps the
                ' pattern uniform.
                sqlQuery &= " PALLET=" & TotaliPallet.ToString.Replace(",", ".") & ","
                sqlQuery &= " PESOPALLET=" & PesoPallet.ToString.Replace(",", ".") & ","
            End If

            'aggiorno il totale della fattura proforma
            sqlQuery &= " TOTALE=" & TestataAggiornata.Totale.ToString.Replace(",", ".") & ","
            'setto lo stato stampato a false
            sqlQuery &= " STAMPATO='false',"
            'aggiorno lo sconto pagamento
            sqlQuery &= " VASCONTOPAG=" & Math.Round(TestataAggiornata.VaScontoPag, 6).ToString.Replace(",", ".") & ","
            'aggiorno il totale imposte
            sqlQuery &= " TOTALEIMPOSTE=" & TestataAggiornata.TotaleImposte.ToString.Replace(",", ".") & ","
            'aggiorno il totale imposte split
            sqlQuery &= " TOTALEIMPSPLIT=" & TestataAggiornata.TotaleImpSplit.ToString.Replace(",", ".") & ","
            'aggiorno il totale da assegnare alla COGE
            sqlQuery &= " TOTALEVALAZIENDA=" & Math.Round(TestataAggiornata.TotaleValAzienda, 6).ToString.Replace(",", ".")

            ' The two '?' placeholders must stay in SET order, PWUTENTE then PWPROGRAMMA, because
            ' ODBC binds parameters by position and ignores their names.
            sqlQuery &= " WHERE CHIAVE=" & ChiaveFattura

            Dim DBCmd As New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            ' A missing user or program name is stored as an empty string, not NULL.
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one header row must be updated. Zero rows means the key no longer exists,
            ' and the method fails.
            If Not (DBCmd.ExecuteNonQuery() = 1) Then Throw New Exception("er_AggiornaTestataFatturaProforma")

            'se il totale è cambiato occorre ricalcolare le scadenze
            If TestataAggiornata.Totale <> TestataFat.Totale OrElse TestataFat.TotaleImposte <> TestataAggiornata.TotaleImposte OrElse TestataFat.TotaleImpSplit <> TestataAggiornata.TotaleImpSplit Then
                ' Payment due dates are rebuilt only when the total, the taxes or the split taxes
                ' differ between the header read at the start and the recalculated one.
                If Not AggiornaScadenzeFatturaProforma(DBdata, DBdataTran, DBDataRead, ChiaveFattura) Then Throw New Exception("e_rAggiornaScadenzeFatturaProformaa")
            End If

            'se era gia stata stampata occorre mettere come non aggiornato il documento collegato
            If (TestataFat.Stampato) Then
                ' Stampato is taken from the header as read before the update, which has just set
                ' STAMPATO to false. Archived documents of an invoice that was already printed no
                ' longer match its content, so all their versions are marked obsolete.
                Dim FunzD As New FunzioniDocumentale(Login)
                If Not FunzD.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "FATTURAPROFORMA", ChiaveFattura) Then Throw New Exception("er_SettaObsoletoTutteVersioni_FATPRO_" & CStr(ChiaveFattura))
            End If

            'se presente esenzione ritiro gli importi, vado a aggiornare il dato e lo rimetto al suo posto
            If TestataFat.EsenzioneIVA > 0 Then
                ' The invoice's old company-currency total is removed from the exemption's used
                ' amount and the new total is added. For example, used 5000, old 1200 and new 1500
                ' give 5300. This relies on TestataFat still holding the pre-recalculation
                ' TotaleValAzienda.
                Dim FunzE As New FunzioniElementi(Login)
                'recupero il record corrispondente alla ns chiave
                Dim DichEsenzione As FunzioniElementi.DichiarazioneEsenzione = FunzE.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, TestataFat.EsenzioneIVA)
                'se non viene trovato un risultato rilascio un eccezione
                If DichEsenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & CStr(TestataFat.EsenzioneIVA))
                'aggiorno l'utilizzato ricalcolando
                Dim Utilizzato As Decimal = (DichEsenzione.ValoreUtilizzato - TestataFat.TotaleValAzienda) + TestataAggiornata.TotaleValAzienda

                'modifico il dato
                If Not FunzE.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DichEsenzione.Codice, DichEsenzione.NumeroEsenzione, DichEsenzione.Protocollo, DichEsenzione.RilasciatoDa, DichEsenzione.AssoggettamentoFiscale, DichEsenzione.DataInizio, DichEsenzione.DataFine, DichEsenzione.Nota, DichEsenzione.ValorePlafond, Utilizzato, DichEsenzione.DataRilascio) Then Throw New Exception("er_ModificaDichiarazioneEsenzione_" & CStr(DichEsenzione.Codice))
            End If

            'se richiesto ricalcolo la tariffa doganale
            If aggTariffaDogan Then
                ' The customs tariff is recalculated last, after the header and due dates have
                ' been updated.
                If Not RicalcolaTariffaDoganale(DBdata, DBdataTran, DBDataRead, ChiaveFattura) Then Throw New Exception("er_RicalcolaTariffaDoganale_" & CStr(ChiaveFattura))
            End If

            Return True

        Catch ex As Exception
            ' Any exception, including the coded ones thrown above, is logged with the current
            ' user and turned into False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Imposta il flag di stampato
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma</param>
    ''' <param name="NewStato">Nuovo stato del flag</param>
    ''' <returns>Vero o falso se l'operazione è andata a buon fine o meno</returns>
    ''' <remarks></remarks>
    Public Function SettaFlagStampatoTestataFatturaProforma(ByVal ChiaveFattura As Integer, ByVal NewStato As Boolean) As Boolean
        ' Opens its own connection and transaction on the company database and commits only if the
        ' overload succeeds.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apro le connessioni
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'imposto il flag
            If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, NewStato) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma")

            'committo e chiudo
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            'rollback e chiudo
            If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta il flag di stampato
    ''' </summary>
    ''' <param name="DBdata">connessione a database dell'azienda</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma</param>
    ''' <param name="NewStato">Nuovo stato del flag</param>
    ''' <returns>Vero o falso se l'operazione è andata a buon fine o meno</returns>
    ''' <remarks></remarks>
    Public Function SettaFlagStampatoTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NewStato As Boolean) As Boolean
        ' The flag is written as the lowercase text "true" or "false", the same form used by the
        ' literal STAMPATO='false' in the header update. Exactly one row must change.
        Try
            'istanzio le classi necessarie
            Dim Where As New Specialized.StringCollection

            'aggiungo il legame
            Where.Add("CHIAVE=" & ChiaveFattura)

            'setto lo stato
            If (Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_head", NewStato.ToString.ToLower, "STAMPATO", Where) <> 1) Then Throw New Exception("er_SetFlag")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe, la testata e gli eventuali allegati della FattureProforma
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma da eliminare</param>
    ''' <returns>Vero o Falso se l'operazione è andata a buon fine o meno</returns>
    ''' <remarks></remarks>
    Public Function EliminaFatturaProforma(ByVal ChiaveFattura As Integer) As Boolean
        ' Company data and archive each get their own connection and transaction. Any failure
        ' before commit rolls both back, and Finally closes both connections in every case.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'apro le connessioni
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaFatturaProforma(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveFattura) Then Throw New Exception("er_EliminaFatturaProforma")

            'committo e chiudo
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBdata.Close()
            ' The archive transaction is committed only after the company transaction has been
            ' committed.
            DBArchivioTran.Commit()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            'rollback e chiudo
            If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
            If (Not DBArchivioTran Is Nothing) Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'verifico che sia stata chiusa la connessione 
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe, la testata e gli eventuali allegati della FattureProforma
    ''' </summary>
    ''' <param name="DBdata">connessione a database dell'azienda</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="DBArchivio">Connessione al database archivio</param>
    ''' <param name="DBArchivioTran">transazione del database archivio</param>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma da eliminare</param>
    ''' <returns>Vero o Falso se l'operazione è andata a buon fine o meno</returns>
    ''' <remarks></remarks>
    Public Function EliminaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        ' Order of deletion: rows, then header read, exemption usage restored, customs tariff,
        ' documents, notes, extra attachments, header, links. The header is read after the rows
        ' are deleted, so it must still exist at that point. Documents with Versione = -1 are
        ' deleted together with their archive file. Any other version is only detached from the
        ' invoice.
        Try
            'recupero l'elenco delle righe da eliminare
            Dim RigheFattureProforma As ArrayList = RecuperaRigheFatturaProforma(DBdata, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            'ciclo per eliminarle
            For Each rigaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In RigheFattureProforma
                'elimino le righe collegate
                If Not EliminaRigaFatturaProforma(DBdata, DBdataTran, rigaProforma.Chiave, False) Then Throw New Exception("er_EliminaRigaFatturaProforma")
            Next
            'dopo aver eliminato le righe elimino la testata e imposto la fattura collegata come non collegata
            'inizio recuperando la testata
            Dim testata As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            ' A missing header stops the deletion, and the row deletions already made are left for
            ' the caller to roll back.
            If (testata.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & CStr(ChiaveFattura))

            'se presente esenzione ritiro gli importi, vado a aggiornare il dato e lo rimetto al suo posto
            If testata.EsenzioneIVA > 0 Then
                ' Deleting the invoice gives its company-currency total back to the exemption. For
                ' example, used 5000 and invoice total 1200 give 3800.
                Dim FunzE As New FunzioniElementi(Login)
                'recupero il record corrispondente alla ns chiave
                Dim DichEsenzione As FunzioniElementi.DichiarazioneEsenzione = FunzE.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, testata.EsenzioneIVA)
                'se non viene trovato un risultato rilascio un eccezione
                If DichEsenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & CStr(testata.EsenzioneIVA))
                Dim FA As New FunzioniAnagrafiche(Login)
                'aggiorno l'utilizzato ricalcolando
                Dim Utilizzato As Decimal = (DichEsenzione.ValoreUtilizzato - testata.TotaleValAzienda)

                'modifico il dato
                If Not FunzE.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, DichEsenzione.Codice, DichEsenzione.NumeroEsenzione, DichEsenzione.Protocollo, DichEsenzione.RilasciatoDa, DichEsenzione.AssoggettamentoFiscale, DichEsenzione.DataInizio, DichEsenzione.DataFine, DichEsenzione.Nota, DichEsenzione.ValorePlafond, Utilizzato, DichEsenzione.DataRilascio) Then Throw New Exception("er_ModificaDichiarazioneEsenzione_" & CStr(DichEsenzione.Codice))
            End If


            'richiamo la funzione x eliminare la tariffa doganale
            If Not EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaTariffaDoganaleDaKFattura_" & CStr(ChiaveFattura))

            'elimino allegati
            Dim FunzD As New FunzioniDocumentale(Login)
            'recupero elenco allegati
            Dim ElencoAllegati As ArrayList = FunzD.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveFattura, "FATTURAPROFORMA")
            'ciclo x l'elenco per eliminarli, se ha versione=-1 devo eliminarlo sennò lo stacco solamente
            For Each Allegato As FunzioniDocumentale.DocumentProperty In ElencoAllegati
                'verifico i dati del documento e in base al tipo lo elimino del tutto o lo stacco x la pagina
                If (Allegato.Codice > 0 AndAlso Allegato.Versione = -1) Then
                    'documento non ancora versionato: lo elimino
                    If Not FunzD.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Codice) Then Throw New Exception("er_EliminaFile")
                Else
                    'altrimenti lo stacco solamente dalla fattura proforma
                    If Not FunzD.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, Allegato.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc")
                End If
            Next
            'recupero eventuali note collegate e le elimino

            Dim NoteTestata As ArrayList = RecuperaNoteTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A Nothing notes list is treated as having no notes to delete.
            If Not NoteTestata Is Nothing Then
                For Each nota As PWKernel.FunzioniCommenti.Nota In NoteTestata
                    'elimino la nota
                    If Not EliminaNotaTestataFatturaProforma(DBdata, DBdataTran, nota.Chiave, False) Then Throw New Exception("er_EliminaNotaTestataFatturaProforma_" & nota.Chiave)
                Next
            End If

            'Elimino gli allegati aggiuntivi
            Dim listaAllegati As ArrayList = RecuperaAllegatiProforma(DBdata, DBdataTran, ChiaveFattura, Nothing)
            For Each allegato As AllegatoFatturaProforma In listaAllegati
                ' Extra attachments are removed through both connections, so the archive
                ' transaction must be open.
                If Not EliminaAllegatoProforma(DBdata, DBdataTran, DBArchivio, DBArchivioTran, allegato.Chiave) Then Throw New Exception("er_EliminaAllegatoProforma")
            Next
            'istanzio le classi necessarie
            Dim Where As New Specialized.StringCollection

            'aggiungo il legame
            Where.Add("CHIAVE=" & ChiaveFattura)

            'elimino la testata della fattura proforma
            If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_head", Where, True) <> 1) Then Throw New Exception("er_EliminaFatturaProforma")

            'elimino gli eventuali legami della fattura proforma
            Dim FLeg As New FunzioniLegami(Login)
            ' Removes links where this pro-forma is the parent. Zero removed links is accepted,
            ' and only a negative result counts as failure.
            If FLeg.EliminaLegame(DBdata, DBdataTran, "dt_legami", CStr(ChiaveFattura), "FATTURAPROFORMA", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then Throw New Exception("er_EliminaLegame_" & CStr(ChiaveFattura))

            Return True
        Catch ex As Exception
            ' Returns False without rolling back. The wrapper or caller that owns the transactions
            ' must discard the partial deletion.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Permette di modificare una testata di fatturaProforma
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura proforma da modificare</param>
    ''' <param name="NumeroFattura">Numero della fattura</param>
    ''' <param name="DataFattura">Data della fattura</param>
    ''' <param name="Causale">Causale di vendita</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="Cambio">Cambio</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo alternativo del cliente</param>
    ''' <param name="ModalitaPagamento">Modalità di pagamento</param>
    ''' <param name="AspettoEsterioreDeiBeni1">Aspetto esteriore dei beni</param>
    ''' <param name="AspettoEsterioreDeiBeni2">Aspetto esteriore dei beni</param>
    ''' <param name="ModalitaConsegna">Modalità della consegna</param>
    ''' <param name="ModalitaSpedizione">Modalità della spedizione</param>
    ''' <param name="Vettore">Primo vettore</param>
    ''' <param name="Vettore2">Secondo vettore</param>
    ''' <param name="Colli">Colli</param>
    ''' <param name="Pallet">Pallet</param>
    ''' <param name="PesoNetto">Peso netto</param>
    ''' <param name="PesoLordo">Peso lordo</param>
    ''' <param name="PesoPallet">Peso dei pallet</param>
    ''' <param name="ContattoRifFatturazione">Contatto di riferimento per la fatturazione</param>
    ''' <param name="ContattoRiFSpedizione">Contatto di riferimento per la spedizione</param>
    ''' <param name="EsenzioneIva">Codice dichiarazione di esenzione</param>
    ''' <param name="BancaAppoggio">Banca d'appoggio</param>
    ''' <param name="OrigineMerce">Origine della merce</param>
    ''' <param name="ScontoPagamento">Sconto pagamento</param>
    ''' <param name="BancaCliente">Banca del cliente</param>
    ''' <param name="TempiConsegna">Tempi di consegna</param>
    ''' <param name="DataDecorrenzaPag">Data di decorrenza dei pagamenti</param>
    ''' <returns>Vero o falso se l'operazione è andata a buon fine o meno</returns>
    ''' <remarks></remarks>
    Public Function ModificaTestataFatturaProforma(ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Causale As String, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRiFSpedizione As Integer, ByVal EsenzioneIva As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal DataDecorrenzaPag As Integer) As Boolean
        ' Opens its own transaction on the company database and delegates every field to the
        ' overload that takes the connection. It commits only when the overload returns True, and
        ' Finally closes the connection in every case.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro le connessioni
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'eseguo le query
            If Not ModificaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, NumeroFattura, DataFattura, Causale, Valuta, Cambio, IndirizzoAlternativo, ModalitaPagamento, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, Colli, Pallet, PesoNetto, PesoLordo, PesoPallet, ContattoRifFatturazione, ContattoRiFSpedizione, EsenzioneIva, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, TempiConsegna, DataDecorrenzaPag) Then Throw New Exception("er_ModificaTestataFatturaProforma_" & ChiaveFattura)

            'committo e chiudo
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            'rollback e chiudo
            If (Not DBdataTran Is Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'verifico che sia stata chiusa la connessione 
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
