' Edits a sales order header and carries the changes through to its rows, its delivery dates and
' its document-archive entry, and also changes only the carriers or the external ID of an order.
' Most operations come as a pair: a wrapper opens its own connection from Login.DBAziendaString,
' begins a transaction, calls the overload that takes a connection and transaction, then commits
' on success or rolls back on exception. The overloads read the stored header first and compare
' old and new values to choose which follow-up steps to run, all inside the caller's transaction.
' Failures are thrown as coded exceptions, logged through Utility.LogRecord and returned as False,
' so the caller must roll back.
Imports System.Data.Odbc
Imports System.Math
Imports Siberix.ReportWriter
Imports System.Web
Imports System.IO

Partial Public Class FunzioniOrdiniVendita

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '----------------------------Modifica Testata Ordine Vendita--------------------------
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Function ModificaTestataOrdineVendita(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal ChiaveOrdine As Integer, _
                                          ByVal NumeroOrdine As String, _
                                          ByVal DataOrdine As Integer, _
                                          ByVal Intestatario As String, _
                                          ByVal Descrizione As String, _
                                          ByVal Causale As String, _
                                          ByVal Valuta As String, _
                                          ByVal IndirizzoAlternativo As String, _
                                          ByVal ModalitaPagamento As String, _
                                          ByVal Pagato As Boolean, _
                                          ByVal ModalitaConsegna As String, _
                                          ByVal ModalitaSpedizione As String, _
                                          ByVal Magazzino As String, _
                                          ByVal DataConsegnaRichiesta As Integer, _
                                          ByVal DataConsegnaConfermata As Integer, _
                                          ByVal Vettore As String, _
                                          ByVal Vettore2 As String, _
                                          ByVal ForzaTotaleOrdine As Boolean, _
                                          ByVal TotaleForzato As Decimal, _
                                          ByVal ContattoRifFatturazione As Integer, _
                                          ByVal ContattoRifSpedizione As Integer, _
                                          ByVal BancaAppoggio As String, _
                                          ByVal OrigineMerce As String, _
                                          ByVal ScontoPagamento As Decimal, _
                                          ByVal BancaCliente As String, _
                                          ByVal DettagliRitiro As String, _
                                          ByVal DataOraSpedizione As DateTime, _
                                          ByVal AspettoBeni1 As String, _
                                          ByVal AspettoBeni2 As String, _
                                          ByVal ChiaveListino As Integer, _
                                          ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                          ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Boolean
        'DBdata e DBdataTran passati dall'esterno
        Dim DBAzienda As New OdbcConnection(Login.DBString)
        ' Separate connection on Login.DBString, outside the caller's transaction; it is opened
        ' only to read one parameter and is closed again in Finally.
        Dim objOrdVenHead As TestataOrdineVendita
        Dim RigheOrdVen As ArrayList
        Dim RigaOrdVen As RigaOrdine
        Try
            'Recupero il vecchio ordine
            objOrdVenHead = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of zero or less from RecuperaTestataOrdineVendita is taken as "order not
            ' found", and the edit stops before anything is written.
            If objOrdVenHead.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            End If
            'Se l'indirizzo alternativo coincide con l'indirizzo di default dell'intestatario lo azzero
            Dim objElementi As New FunzioniElementi(Login)
            ' Loads the default addresses of the intestatario being saved, which may be a new one.
            ' Only the first entry of the list is compared.
            Dim objElencoIndirizzi As ArrayList = objElementi.PrelevaAnagraficaIndirizzi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
            If Not objElencoIndirizzi Is Nothing Then
                If objElencoIndirizzi.Count > 0 Then
                    ' Appending "" turns Nothing into an empty string before Trim. If the
                    ' alternative address equals the default code after trimming, for example "
                    ' SEDE " against "SEDE", it is cleared, so the header stores an empty value
                    ' instead of a copy of the default.
                    If (IndirizzoAlternativo & "").Trim = (objElencoIndirizzi(0).Codice & "").trim Then
                        IndirizzoAlternativo = ""
                    End If
                End If
            End If

            'se è variato il magazzino o la valuta ricalcolo gli importi delle righe
            If Magazzino <> objOrdVenHead.Magazzino OrElse Valuta <> objOrdVenHead.Valuta Then
                ' Runs only when the warehouse or currency differs from the stored header. Each
                ' row is re-saved with its own stored values except Magazzino and Valuta, which
                ' come from the new header, so ModificaRigaOrdineVendita recomputes the amounts
                ' under the new settings.
                RigheOrdVen = RecuperaRigheOrdineVendita(DBdata, DBdataTran, objOrdVenHead.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)
                For Each RigaOrdVen In RigheOrdVen
                    If ModificaRigaOrdineVendita(DBdata, DBdataTran, RigaOrdVen.Chiave, _
                                                 RigaOrdVen.Prodotto, _
                                                 RigaOrdVen.DataConsegnaRichiesta, _
                                                 RigaOrdVen.DataConsegnaConfermata, _
                                                 RigaOrdVen.UnitaMisura, _
                                                 RigaOrdVen.Quantita, _
                                                 RigaOrdVen.Prezzo, _
                                                 RigaOrdVen.Sconto1, _
                                                 RigaOrdVen.Sconto2, _
                                                 RigaOrdVen.Sconto3, _
                                                 RigaOrdVen.Sconto4, _
                                                 RigaOrdVen.Sconto5, _
                                                 RigaOrdVen.Sconto6, _
                                                 RigaOrdVen.Sconto7, _
                                                 RigaOrdVen.Sconto8, _
                                                 RigaOrdVen.Sconto9, _
                                                 RigaOrdVen.ScontoNC, _
                                                 RigaOrdVen.CodiceIva, _
                                                 RigaOrdVen.Riferimenti, _
                                                 RigaOrdVen.DataRiferimenti, _
                                                 RigaOrdVen.Capozona, _
                                                 RigaOrdVen.ProvvigioneCapozona, _
                                                 RigaOrdVen.Agente, _
                                                 RigaOrdVen.ProvvigioneAgente, _
                                                 RigaOrdVen.Negozio, _
                                                 RigaOrdVen.ProvvigioneNegozio, _
                                                 Magazzino, _
                                                 RigaOrdVen.Sollecito, _
                                                 RigaOrdVen.Omaggio, _
                                                 False, _
                                                 False, _
                                                 False, _
                                                 RigaOrdVen.DataAcquisizione, _
                                                 RigaOrdVen.DescrizioneProdotto, _
                                                 RigaOrdVen.Promozione, _
                                                 RigaOrdVen.RicalcoloPrzNetto, _
                                                 RigaOrdVen.DataConsegnaStampa, _
                                                 RigaOrdVen.UMVendita, _
                                                 RigaOrdVen.QuantitaVendita, _
                                                 RigaOrdVen.PrezzoVendita, _
                                                 RigaOrdVen.Commessa, _
                                                 Valuta, _
                                                 RigaOrdVen.PrezzoNettoListino, _
                                                 0) = False Then
                        ' The first failing row aborts the whole edit. Rows updated before it stay
                        ' changed in the transaction until the caller rolls back.
                        Throw New Exception("er_ModificaRigaOrdineVendita")
                    End If
                Next
            End If

            'verifico se è variata la causale allora devo aggiungere in testa eventuali testi introduttivi
            If Causale <> objOrdVenHead.Causale Then
                ' The whole block runs only when the causale changes, so the causale's note is
                ' added when a new causale is chosen and not on edits that keep the same one.
                Dim objFunzAnagrafiche As New FunzioniAnagrafiche(Login)

                'Recupero la causale
                Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = objFunzAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
                ' An empty Codice is how RecuperaCausaleVendita reports a causale that does not
                ' exist.
                If CausaleVendita.Codice = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                End If

                'Se la causale ha un testo introduttivo allora lo aggiungo in testa
                Dim TipoDoc As String
                Dim objFunzDoc As New FunzioniDocumentale(Login)
                ' The causale must map to a document type for "ORDVEN". If no type is found, the
                ' edit fails here before the note is inserted or the header is written.
                TipoDoc = objFunzDoc.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice)
                If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                    Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ORDVEN_" & Causale)
                End If
                ' The note is inserted only if RiportaNotaSuTipiDoc contains this token. The
                ' tokens are #-separated, as the comment below shows.
                Dim Riporta As String = "ORDINEVENDITA"
                If (CausaleVendita.Codice & "").Trim <> "" Then
                    If (CausaleVendita.Nota & "").Trim <> "" Then
                        'devo controllare a chi riportare la nota
                        ' RiportaNotaSuTipiDoc = ORDINEVENDITA#PACKINGLIST#...#FATTURAVENDITA
                        If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                            ' IndexOf is a case-sensitive substring search, so a token matches
                            ' anywhere in the string. For "ORDINEVENDITA#DDTVENDITA" the note is
                            ' inserted with RiportaSuDDT True and the other four flags False.
                            If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf(Riporta) <> -1 Then
                                ' Each flag below repeats the same check for one downstream
                                ' document type. They tell the inserted note which later documents
                                ' it should be carried to.
                                Dim RiportaSuAllestimento As Boolean = False
                                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                                    If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf("ALLESTIMENTOVENDITA") <> -1 Then
                                        RiportaSuAllestimento = True
                                    End If
                                End If

                                Dim RiportaSuDDT As Boolean = False
                                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                                    If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf("DDTVENDITA") <> -1 Then
                                        RiportaSuDDT = True
                                    End If
                                End If

                                Dim RiportaSuPacking As Boolean = False
                                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                                    If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") <> -1 Then
                                        RiportaSuPacking = True
                                    End If
                                End If

                                Dim RiportaSuFatture As Boolean = False
                                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                                    If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") <> -1 Then
                                        RiportaSuFatture = True
                                    End If
                                End If

                                Dim RiportaSuDoc As Boolean = False
                                If (CausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" Then
                                    If CausaleVendita.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") <> -1 Then
                                        RiportaSuDoc = True
                                    End If
                                End If

                                ' Inserts the causale's note on this order as a note of type
                                ' RiportataDaCausale, with the five carry-over flags computed
                                ' above. A failure aborts the edit.
                                If InserisciNotaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, CausaleVendita.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, RiportaSuAllestimento, RiportaSuDDT, RiportaSuPacking, RiportaSuFatture, RiportaSuDoc, False) = False Then
                                    Throw New Exception("er_InserisciNotaTestataOrdineVendita")
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The counter code is derived again from the causale being saved. An empty result is
            ' treated as an error, so a causale without a counter blocks the edit.
            Dim newCodContatore As String = recuperaCodiceContatore(DBdata, DBdataTran, Causale)
            If newCodContatore = "" Then
                Throw New Exception("er_recuperaCodiceContatore")
            End If
            'Aggiorno la testata dell'ordine
            Dim SQLStr As String = ""
            ' Builds the header UPDATE by concatenation. Text values are escaped either by
            ' doubling single quotes or through Utility.ValidateString, numbers are written bare,
            ' and each clause ends with a comma.
            SQLStr = "UPDATE dt_ordven_head"
            SQLStr = SQLStr & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLStr = SQLStr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
            SQLStr = SQLStr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            SQLStr = SQLStr & " NUMEROORDINE='" & Replace(NumeroOrdine, "'", "''") & "',"
            SQLStr = SQLStr & " DATAORDINE=" & DataOrdine & ","
            ' ANNO is the first four characters of DataOrdine, so DataOrdine must begin with a
            ' four-digit year. A value with fewer than four digits makes Substring throw, and the
            ' method returns False.
            SQLStr = SQLStr & " ANNO= " & DataOrdine.ToString.Substring(0, 4) & ","
            SQLStr = SQLStr & " CODCONTATORE='" & Utility.ValidateString(newCodContatore, TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " INDIRIZZOALTERNATIVO='" & Replace(IndirizzoAlternativo, "'", "''") & "',"
            ' Booleans are stored as the text 'true' or 'false'. The same format is used for
            ' TOTALEORDINEFORZATO and STAMPATO below.
            SQLStr = SQLStr & " PAGATO='" & Pagato.ToString.ToLower & "',"
            SQLStr = SQLStr & " MAGAZZINO='" & Replace(Magazzino.ToString, "'", "''") & "',"
            SQLStr = SQLStr & " MODALITAPAGAMENTO='" & Replace(ModalitaPagamento, "'", "''") & "',"
            SQLStr = SQLStr & " MODALITACONSEGNA='" & Replace(ModalitaConsegna, "'", "''") & "',"
            SQLStr = SQLStr & " MODALITASPEDIZIONE='" & Replace(ModalitaSpedizione, "'", "''") & "',"
            ' Unlike DATAORDINE, the two header delivery dates are written as quoted literals.
            SQLStr = SQLStr & " DATACONSEGNARICHIESTA='" & DataConsegnaRichiesta & "',"
            SQLStr = SQLStr & " DATACONSEGNACONFERMATA='" & DataConsegnaConfermata & "',"
            SQLStr = SQLStr & " CAUSALE='" & Replace(Causale, "'", "''") & "',"
            ' A forced total overwrites both TOTALEORDINE and TOTALEORDINEVA with the supplied
            ' value. Otherwise TOTALEORDINE is written back from the header read at the start and
            ' TOTALEORDINEVA is left as stored.
            If ForzaTotaleOrdine Then
                SQLStr = SQLStr & " TOTALEORDINEFORZATO='true',"
                ' Rounded to six decimals, and any comma is turned into a dot so that cultures
                ' with a comma decimal separator still produce a valid SQL number. For example,
                ' 12,5 becomes 12.5.
                SQLStr = SQLStr & " TOTALEORDINE=" & Round(TotaleForzato, 6).ToString.Replace(",", ".") & ","
                SQLStr = SQLStr & " TOTALEORDINEVA=" & Round(TotaleForzato, 6).ToString.Replace(",", ".") & ","
            Else
                SQLStr = SQLStr & " TOTALEORDINEFORZATO='false',"
                SQLStr = SQLStr & " TOTALEORDINE=" & Round(objOrdVenHead.TotaleOrdine, 6).ToString.Replace(",", ".") & ","
            End If
            SQLStr = SQLStr & " VETTORE='" & Replace(Vettore, "'", "''") & "',"
            SQLStr = SQLStr & " VETTORE2='" & Replace(Vettore2, "'", "''") & "',"

            SQLStr = SQLStr & " CONTATTORIFFATTURAZIONE=" & ContattoRifFatturazione & ","
            SQLStr = SQLStr & " CONTATTORIFSPEDIZIONE=" & ContattoRifSpedizione & ","
            SQLStr = SQLStr & " BANCAAPPOGGIO='" & Utility.ValidateString(BancaAppoggio & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " ORIGINEMERCE='" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " VALUTA='" & Replace(Valuta, "'", "''") & "',"
            ' Every header edit clears the printed flag.
            SQLStr = SQLStr & " STAMPATO='false',"
            SQLStr = SQLStr & " SCONTOPAGAMENTO=" & Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & " BANCACLIENTE='" & Utility.ValidateString(BancaCliente & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " DETTAGLIRITIRO='" & Utility.ValidateString(DettagliRitiro & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            ' DateTime.MinValue means "no shipping date" and is stored as NULL. Other values are
            ' written in invariant yyyy-MM-dd HH:mm:ss form, so the result does not depend on the
            ' server culture.
            If DataOraSpedizione = DateTime.MinValue Then
                SQLStr = SQLStr & "DATAORASPEDIZIONE=NULL,"
            Else
                SQLStr = SQLStr & "DATAORASPEDIZIONE='" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            SQLStr = SQLStr & " ASPETTOESTERIOREDEIBENI1='" & Utility.ValidateString(AspettoBeni1 & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLStr = SQLStr & " ASPETTOESTERIOREDEIBENI2='" & Utility.ValidateString(AspettoBeni2 & "", TelnoVan.TelnoVan.MatchType.Common) & "',"

            'se ho variato l'intestatario lo aggiorno
            If objOrdVenHead.IntestatarioOriginale <> Intestatario Then
                SQLStr = SQLStr & " INTESTATARIO='" & Utility.ValidateString(Intestatario & "", TelnoVan.TelnoVan.MatchType.Common) & "',"
            End If
            SQLStr = SQLStr & " CHIAVELISTINO=" & ChiaveListino & ","
            ' The two block settings are enum values, and VB concatenation writes them as their
            ' numeric values.
            SQLStr = SQLStr & " BLKORDINDDT=" & BlkOrdInDDT & ","
            SQLStr = SQLStr & " BLKDDTINFAT=" & BlkDDTInFat

            ' Removes a trailing comma so the SET list stays valid before WHERE is appended.
            If (SQLStr & "").Trim.EndsWith(",") Then
                SQLStr = SQLStr.TrimEnd(",")
            End If

            SQLStr = SQLStr & " WHERE CHIAVE=" & ChiaveOrdine

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            ' Exactly one header row must be updated. Zero matches, meaning the key is gone, is
            ' treated as a failure.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTestataOrdineVendita")
            End If

            'Ricalcolo la testata
            If AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) = False Then
                Throw New Exception("er_AggiornaTestataOrdineVendita_k_" & ChiaveOrdine)
            End If

            ' The rows and the archive entry keep their own copies of number, date, causale and
            ' intestatario, so they are rewritten only when one of those four changed.
            If objOrdVenHead.NumeroOrdine <> NumeroOrdine OrElse objOrdVenHead.DataOrdine <> DataOrdine OrElse objOrdVenHead.Causale <> Causale OrElse objOrdVenHead.IntestatarioOriginale <> Intestatario Then
                'Su dt_ordven_rows
                SQLStr = "UPDATE dt_ordven_rows"
                SQLStr = SQLStr & " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLStr = SQLStr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
                SQLStr = SQLStr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
                SQLStr = SQLStr & " CAUSALE='" & Replace(Causale, "'", "''") & "',"
                SQLStr = SQLStr & " NUMEROORDINE='" & Replace(NumeroOrdine, "'", "''") & "',"
                ' DATAORDINE on the rows is updated only when DataOrdine passes Utility.IsDate.
                ' Otherwise the rows keep their current date while number, causale and
                ' intestatario still change.
                If Utility.IsDate(DataOrdine) Then
                    SQLStr = SQLStr & " DATAORDINE=" & DataOrdine & ","
                End If
                SQLStr = SQLStr & " ELEMENTO='" & Replace(Intestatario, "'", "''") & "'"
                SQLStr = SQLStr & " WHERE CHIAVEORDINE=" & ChiaveOrdine

                DBCommand = New OdbcCommand(SQLStr, DBdata, DBdataTran)
                ' The affected count is not checked, because an order with no rows legitimately
                ' updates zero of them.
                Dim nRigheDT As Integer = DBCommand.ExecuteNonQuery

                'su archiviodocumentale
                SQLStr = "UPDATE dt_arch"
                SQLStr = SQLStr & " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLStr = SQLStr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
                SQLStr = SQLStr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
                SQLStr = SQLStr & " NUMERO='" & Replace(NumeroOrdine, "'", "''") & "',"
                If Utility.IsDate(DataOrdine) Then
                    SQLStr = SQLStr & " DATA=" & DataOrdine & ","
                End If
                SQLStr = SQLStr & " ELEINTESTATARIO='" & Replace(Intestatario, "'", "''") & "'"
                ' The archive record is matched by ALIAS equal to the order key and reference type
                ' ORDINEVENDITA.
                SQLStr = SQLStr & " WHERE ALIAS=" & ChiaveOrdine
                SQLStr = SQLStr & " AND TIPORIFERIMENTO='ORDINEVENDITA'"

                DBCommand = New OdbcCommand(SQLStr, DBdata, DBdataTran)
                Dim nRigheAD As Integer = DBCommand.ExecuteNonQuery
                ' Only a negative count fails here. Zero matches is accepted, so an order with no
                ' archive entry still saves.
                If nRigheAD < 0 Then
                    Throw New Exception("er_dt_archiviodocumentale_ko_" & ChiaveOrdine)
                End If


            End If
            'legge il parametro GIORNIANTICIPODEFAULT dalla dt_parametriwinwork
            'serve se (DataRicevutaCliente + GIORNIANTICIPODEFAULT)
            'minore o uguale di (DataConsegnaRichiesta o DataPrimaConsegnaConfermata)
            'allora deve diventare DataXAppr=DataConsegnaRichiesta o DataConsegnaConfermata
            'in caso negativo la DataXAppr deve essere (DataRicevutaCliente + GIORNIANTICIPODEFAULT)
            'calcola data spedizione considerando anche il giorno di spedizione dell'intestatario in mod consegna
            'calcola data DataXAppr e DataSped (considerando anche il giorno rottura carichi dell'intestatario in mod consegna)
            Dim strGIORNIANTICIPODEFAULT As String
            Dim intGIORNIANTICIPODEFAULT As Integer
            ' The parameter is read through the separate connection, so the value comes from
            ' outside the caller's transaction.
            DBAzienda.Open()
            strGIORNIANTICIPODEFAULT = Utility.GetParameter(DBAzienda, "GIORNIANTICIPODEFAULT", "GESTIONE", "GestionePegasoweb", True)
            DBAzienda.Close()
            ' A missing or non-numeric parameter becomes -1. That value is passed as it is to
            ' CalcolaDataSpedDataXAppr for every row.
            If Int32.TryParse(strGIORNIANTICIPODEFAULT, intGIORNIANTICIPODEFAULT) = False Then
                intGIORNIANTICIPODEFAULT = -1
            End If

            'modifico le date consegna
            RigheOrdVen = RecuperaRigheOrdineVendita(DBdata, DBdataTran, objOrdVenHead.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)
            For Each RigaOrdVen In RigheOrdVen
                Dim intDataXAppr As Integer = 0
                Dim intDataSped As Integer = 0
                Dim intDataRichiesta As Integer = RigaOrdVen.DataConsegnaRichiesta
                Dim intDataConfermata As Integer = RigaOrdVen.DataConsegnaConfermata
                ' A row takes the new header date when it had none (0) or still matched the old
                ' header date. If the header's requested date moves from A to B, rows on A or 0
                ' become B, while a row on its own date C keeps C. Or evaluates both sides, which
                ' has no effect on these plain comparisons.
                If intDataRichiesta = 0 Or intDataRichiesta = objOrdVenHead.DataConsegnaRichiesta Then
                    intDataRichiesta = DataConsegnaRichiesta
                End If
                If intDataConfermata = 0 Or intDataConfermata = objOrdVenHead.DataConsegnaConfermata Then
                    intDataConfermata = DataConsegnaConfermata
                End If
                ' Uses the new Intestatario, which the rows now carry.
                CalcolaDataSpedDataXAppr(DBdata, DBdataTran, intDataSped, intDataXAppr, intDataConfermata, intDataRichiesta, Intestatario, intGIORNIANTICIPODEFAULT)

                SQLStr = "UPDATE dt_ordven_rows"
                SQLStr = SQLStr & " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLStr = SQLStr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
                SQLStr = SQLStr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
                SQLStr = SQLStr & " DATACONSEGNARICHIESTA=" & intDataRichiesta & ","
                SQLStr = SQLStr & " DATACONSEGNACONFERMATA=" & intDataConfermata & ","
                ' The first confirmed date is set only while the row has no valid one, so once
                ' recorded it stays as the original confirmation and later changes do not
                ' overwrite it.
                If Not Utility.IsDate(RigaOrdVen.PrimaDataConsegnaConfermata) Then
                    SQLStr = SQLStr & " PRIMADATACONSEGNACONFERMATA=" & intDataConfermata & ","
                End If
                SQLStr = SQLStr & " DATAXAPPR=" & intDataXAppr & ","
                SQLStr = SQLStr & " DATASPEDIZIONE=" & intDataSped
                SQLStr = SQLStr & " WHERE CHIAVE=" & RigaOrdVen.Chiave

                DBCommand = New OdbcCommand(SQLStr, DBdata, DBdataTran)
                ' Each row update must touch exactly one row. The key comes from the list just
                ' read in the same transaction.
                If DBCommand.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_Update_dt_ordven_rows_DATE")
                End If

                ' Keeps the packaging requirement of the row in step with its new DataXAppr.
                If Not ModificaDataFabbisognoImballoRigaOrdine(DBdata, DBdataTran, RigaOrdVen.Chiave, intDataXAppr) Then
                    Throw New Exception("er_ModificaDataFabbisognoImballoRigaOrdine_" & RigaOrdVen.Chiave)
                End If
            Next


            'se ho cambiato la % sconto su pagamento o il cambio vanno ricalcolati gli importi delle righe
            If ScontoPagamento > 0 AndAlso objOrdVenHead.ScontoPagamento <> ScontoPagamento OrElse Valuta <> objOrdVenHead.Valuta Then


                'Ricalcolo la testata
                If AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) = False Then
                    Throw New Exception("er_AggiornaTestataOrdineVendita_" & ChiaveOrdine)
                End If
            End If

            ' True only after every step, including the per-row date updates, has succeeded.
            Return True
        Catch ex As Exception
            ' Logs the error and returns False without rolling back. The transaction belongs to
            ' the caller, which must undo the partial writes.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the parameter connection if an exception struck between Open and Close.
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point that owns its own connection and transaction. It commits only if
    ''' the overload returns True.
    ''' </summary>
    Function ModificaVettoriOrdine(ByVal ChiaveOrdine As Integer, _
                                  ByVal Vettore As String, _
                                  ByVal Vettore2 As String, _
                                  ByVal AggiornaFlagStampato As Boolean) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            ' Uses Login.DBAziendaString, the same connection string as the other wrappers, and
            ' not the Login.DBString used for the parameter read above.
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            ' The overload logs and returns False instead of throwing, so this throw is what turns
            ' that result into a rollback.
            If ModificaVettoriOrdine(DBAzienda, DBAziendaTran, ChiaveOrdine, Vettore, Vettore2, AggiornaFlagStampato) = False Then
                Throw New Exception("er_ModificaVettoriOrdine_" & ChiaveOrdine)
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBAziendaTran Is Nothing = False Then
                DBAziendaTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Changes only the two carriers of the order, inside the caller's transaction.
    ''' </summary>
    Function ModificaVettoriOrdine(ByRef DBData As OdbcConnection, _
                                   ByRef DBDataTran As OdbcTransaction, _
                                   ByVal ChiaveOrdine As Integer, _
                                   ByVal Vettore As String, _
                                   ByVal Vettore2 As String, _
                                   ByVal AggiornaFlagStampato As Boolean) As Boolean
        Try
            'Controllo se prima della modifica era già stato stampato
            Dim objOrdVenHead As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveOrdine)
            If objOrdVenHead.Chiave <= 0 Then
                Throw New Exception("er_objOrdVenOri_" & ChiaveOrdine)
            End If
            Dim SQLstr As String = "UPDATE dt_ordven_head"
            SQLstr = SQLstr & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLstr = SQLstr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
            SQLstr = SQLstr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            ' The printed flag is cleared only when the caller asks for it.
            If AggiornaFlagStampato = True Then
                SQLstr = SQLstr & " STAMPATO='false',"
            End If
            ' Carriers are trimmed and passed through ValidateString. Nothing is written as an
            ' empty string.
            SQLstr = SQLstr & " VETTORE='" & Utility.ValidateString((Vettore & "").Trim, TelnoVan.TelnoVan.MatchType.Common) & "',"
            SQLstr = SQLstr & " VETTORE2='" & Utility.ValidateString((Vettore2 & "").Trim, TelnoVan.TelnoVan.MatchType.Common) & "'"
            SQLstr = SQLstr & " WHERE CHIAVE=" & ChiaveOrdine

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLstr, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaVettoriOrdine_" & ChiaveOrdine)
            Else
                ' Only if the flag was reset and the order had already been printed are all
                ' archived versions of the order marked obsolete. A failure there makes the whole
                ' edit fail.
                If AggiornaFlagStampato = True AndAlso objOrdVenHead.Stampato = True Then
                    'se prima della modifica era già stato stampato allora setto obsoleto il file csv se esiste
                    Dim fun As New FunzioniDocumentale(Login)
                    If fun.SettaObsoletoTutteVersioni(DBData, DBDataTran, "ORDINEVENDITA", ChiaveOrdine) = False Then
                        Throw New Exception("er_SettaObsoletoTutteVersioni_ORDVEN_" & ChiaveOrdine)
                    End If
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained wrapper for the external ID, built the same way as the carrier wrapper: its
    ''' own connection, a commit on True and a rollback on any exception.
    ''' </summary>
    Function ModificaIDEsternoOrdine(ByVal ChiaveOrdine As Integer, _
                                  ByVal IDEsterno As String, _
                                  ByVal AggiornaFlagStampato As Boolean) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If ModificaIDEsternoOrdine(DBAzienda, DBAziendaTran, ChiaveOrdine, IDEsterno, AggiornaFlagStampato) = False Then
                Throw New Exception("er_ModificaIDEsternoOrdine_" & ChiaveOrdine)
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran Is Nothing = False Then
                DBAziendaTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the carrier overload: read the header, update the column, and, if the order had
    ''' been printed and the flag was reset, mark its archived versions obsolete.
    ''' </summary>
    Function ModificaIDEsternoOrdine(ByRef DBData As OdbcConnection, _
                                   ByRef DBDataTran As OdbcTransaction, _
                                   ByVal ChiaveOrdine As Integer, _
                                   ByVal IDEsterno As String, _
                                   ByVal AggiornaFlagStampato As Boolean) As Boolean
        Try
            'Controllo se prima della modifica era già stato stampato
            Dim objOrdVenHead As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveOrdine)
            If objOrdVenHead.Chiave <= 0 Then
                Throw New Exception("er_objOrdVenOri_" & ChiaveOrdine)
            End If
            Dim SQLstr As String = "UPDATE dt_ordven_head"
            SQLstr = SQLstr & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLstr = SQLstr & " PWUTENTE='" & Replace(Login.Utente, "'", "''") & "',"
            SQLstr = SQLstr & " PWPROGRAMMA='" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            If AggiornaFlagStampato = True Then
                SQLstr = SQLstr & " STAMPATO='false',"
            End If
            ' The external ID is trimmed and validated. A Nothing value is stored as an empty
            ' string.
            SQLstr = SQLstr & " IDESTERNO='" & Utility.ValidateString((IDEsterno & "").Trim, TelnoVan.TelnoVan.MatchType.Common) & "'"
            SQLstr = SQLstr & " WHERE CHIAVE=" & ChiaveOrdine

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLstr, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaIDEsternoOrdine_" & ChiaveOrdine)
            Else
                ' Archived versions are marked obsolete only when both conditions hold. Otherwise
                ' the existing archive entries are left as they are.
                If AggiornaFlagStampato = True AndAlso objOrdVenHead.Stampato = True Then
                    'se prima della modifica era già stato stampato allora setto obsoleto il file csv se esiste
                    Dim fun As New FunzioniDocumentale(Login)
                    If fun.SettaObsoletoTutteVersioni(DBData, DBDataTran, "ORDINEVENDITA", ChiaveOrdine) = False Then
                        Throw New Exception("er_SettaObsoletoTutteVersioni_ORDVEN_" & ChiaveOrdine)
                    End If
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that runs the revision overload in its own transaction and passes
    ''' IncrementoRevisione through unchanged. It commits only on True and otherwise rolls back.
    ''' </summary>
    Function RevisioneTestataOrdineVendita(ByVal ChiaveOrdine As Integer,
                                           ByVal IncrementoRevisione As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            ' The overload's False result is turned into an exception so that the Catch block
            ' rolls back.
            If RevisioneTestataOrdineVendita(DBAzienda, DBAziendaTran, ChiaveOrdine, IncrementoRevisione) = False Then
                Throw New Exception("er_RevisioneTestataOrdineVendita")
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran Is Nothing = False Then
                DBAziendaTran.Rollback()
            End If
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

End Class
