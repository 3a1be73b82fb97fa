' Edits the header of a proforma invoice and manages its header notes, running ODBC commands on a
' connection and, where given, a transaction supplied by the caller. The main edit method first
' reads the stored header and then writes the new values. It then compares old against new to
' choose its follow-on steps: re-pricing rows, updating row and archive references, moving the
' header total between exemption declarations, adding a note taken from the sale reason, and
' recomputing totals last. The note readers and the note insert come in overloads: the shortest
' opens its own connection, and for inserts its own transaction; the middle reader passes Nothing
' as the transaction; the longest does the work. Errors are logged and reported as False or
' Nothing instead of being rethrown, so a caller holding a transaction must test the result and
' roll back itself.
Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' 
    ''' FUNZIONI FAT_PRO_HEAD
    ''' 
    ''' </summary>
    Public Function ModificaTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                   ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Causale As String,
                                                   ByVal Valuta As String, ByVal Cambio As Decimal, ByVal IndirizzoAlternativo As String,
                                                   ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String,
                                                   ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                                   ByVal Vettore As String, ByVal Vettore2 As String, ByVal Colli As Integer, ByVal Pallet As Integer,
                                                   ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer,
                                                   ByVal ContattoRiFSpedizione As Integer, ByVal EsenzioneIva As Integer,
                                                   ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal,
                                                   ByVal BancaCliente As String, ByVal TempiConsegna As String, ByVal DataDecorrenzaPag As Integer) As Boolean
        ' Each failure below is thrown with an error-code message, then caught at the end, logged
        ' and returned as False; the caller's transaction is not touched, so writes already made
        ' stay pending until the caller commits or rolls back.
        Try
            ' Set when the currency, exchange rate or payment discount changes, when the exemption
            ' changes, or when the discount changes; read only at the end to decide whether
            ' AggiornaTestataFatturaProforma runs.
            Dim RicalcolaTotaliFatturaProforma As Boolean = False
            ' Set only by the currency/discount/exchange branch and forced back to False when the
            ' payment discount changed, so it stays True only when currency or exchange rate
            ' changed with the discount unchanged.
            Dim RevisionaFatturaProforma As Boolean = False

            ' The stored header is read before the update so its currency, discount, exchange
            ' rate, number, date, exemption, reason and company-currency total can be compared
            ' with the new values; a key of zero or less means no header was found.
            Dim OldFatturaProforma As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            If OldFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_OldTestataFattura")
            End If

            ' The same instance serves the address lookup here and the exemption-declaration reads
            ' and writes further down.
            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' Addresses of the header's original holder are loaded in default mode, and the first
            ' entry is compared with the alternative address just below.
            Dim AnagraficaIndirizzi As ArrayList = FunzioniElementi.PrelevaAnagraficaIndirizzi(DBdata, DBdataTran,
                                                                                               OldFatturaProforma.IntestatarioOriginale,
                                                                                               FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
            ' When the incoming alternative address has the same code as the first returned
            ' address, it is blanked so the header stores an empty alternative instead of
            ' repeating that address; both sides are null-guarded with & "" and trimmed, so " A01"
            ' matches "A01".
            If AnagraficaIndirizzi.Count > 0 Then
                If (IndirizzoAlternativo & "").Trim = (AnagraficaIndirizzi(0).Codice & "").trim Then
                    IndirizzoAlternativo = ""
                End If
            End If

            ' recupera codice contatore
            Dim CodiceContatore As String = recuperaCodiceContatore(DBdata, DBdataTran, Causale)
            ' The counter code is looked up from the reason; an empty result aborts with the
            ' reason in the message before anything is written.
            If CodiceContatore = "" Then
                Throw New Exception("er_recuperaCodiceContatore_" & Causale)
            End If

            ' The statement mixes ? placeholders with inlined values. ODBC parameters bind by
            ' position, so the AddWithValue calls below must follow the order of the ? marks:
            ' PWUTENTE, PWPROGRAMMA, NUMEROFATTURA, INDIRIZZOALTERNATIVO, MODALITAPAGAMENTO,
            ' MODALITACONSEGNA, MODALITASPEDIZIONE, CAUSALE, CODCONTATORE. Adding or moving a ?
            ' means moving its parameter to match.
            Dim StringaSQL As String = "UPDATE dt_fatpro_head "
            StringaSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL += " PWUTENTE=?,"
            StringaSQL += " PWPROGRAMMA=?,"
            StringaSQL += " NUMEROFATTURA=?,"
            ' DataFattura is inlined as a number; ANNO further down takes its first four digits,
            ' so it is expected in year-first yyyyMMdd form.
            StringaSQL += " DATAFATTURA=" & DataFattura & ","
            StringaSQL += " INDIRIZZOALTERNATIVO=?,"
            StringaSQL += " MODALITAPAGAMENTO=?,"
            StringaSQL += " MODALITACONSEGNA=?,"
            StringaSQL += " MODALITASPEDIZIONE=?,"
            StringaSQL += " CAUSALE=?,"
            ' Text fields go through Utility.ValidateString with the alphanumeric match type and
            ' are placed between single quotes in the statement text.
            StringaSQL += " ASPETTOESTERIOREDEIBENI1='" & Utility.ValidateString(AspettoEsterioreDeiBeni1 & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " ASPETTOESTERIOREDEIBENI2='" & Utility.ValidateString(AspettoEsterioreDeiBeni2 & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " VETTORE='" & Utility.ValidateString(Vettore & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " VETTORE2='" & Utility.ValidateString(Vettore2 & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " COLLI=" & Colli & ","
            StringaSQL += " PALLET=" & Pallet & ","
            ' Decimals are rounded to six places and any comma is replaced with a dot, so under a
            ' comma-decimal culture 12,3456789 is written as 12.345679 and the SQL stays valid.
            StringaSQL += " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            StringaSQL += " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            StringaSQL += " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            StringaSQL += " CONTATTORIFFATTURAZIONE=" & ContattoRifFatturazione & ","
            StringaSQL += " CONTATTORIFSPEDIZIONE=" & ContattoRiFSpedizione & ","
            StringaSQL += " ESENZIONEIVA=" & EsenzioneIva & ","
            StringaSQL += " BANCAAPPOGGIO='" & Utility.ValidateString(BancaAppoggio & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " ORIGINEMERCE='" & Utility.ValidateString(OrigineMerce & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " SCONTOPAGAMENTO=" & Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            ' Every header edit marks the document as not printed, so it must be printed again.
            StringaSQL += " STAMPATO='false',"
            StringaSQL += " BANCACLIENTE='" & Utility.ValidateString(BancaCliente & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " TEMPICONSEGNA='" & Utility.ValidateString(TempiConsegna & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            StringaSQL += " VALUTA='" & Utility.ValidateString(Valuta & "", TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',"
            StringaSQL += " DATADECORRENZAPAG=" & DataDecorrenzaPag & ","
            ' Takes the year from the leading digits of DataFattura; a value shorter than four
            ' digits makes Substring throw, which ends in the catch and a False result.
            StringaSQL += " ANNO=" & DataFattura.ToString.Substring(0, 4) & ","
            StringaSQL += " CODCONTATORE=?"
            ' The key is inlined; ExecuteNonQuery below must report exactly one affected row.
            StringaSQL += " WHERE CHIAVE=" & ChiaveFattura

            ' The command runs inside the caller's transaction, so every later write in this
            ' method shares its commit or rollback.
            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("NUMEROFATTURA", NumeroFattura & "")
            CMD.Parameters.AddWithValue("INDIRIZZOALTERNATIVO", IndirizzoAlternativo & "")
            CMD.Parameters.AddWithValue("MODALITAPAGAMENTO", ModalitaPagamento & "")
            CMD.Parameters.AddWithValue("MODALITACONSEGNA", ModalitaConsegna & "")
            CMD.Parameters.AddWithValue("MODALITASPEDIZIONE", ModalitaSpedizione & "")
            CMD.Parameters.AddWithValue("CAUSALE", Causale & "")
            CMD.Parameters.AddWithValue("CODCONTATORE", CodiceContatore & "")

            ' Zero rows (header gone since it was read) or more than one both count as failure.
            If CMD.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaTestataFatturaProforma")
            End If

            ' ricalcolo prezzi e sconti per cambio valuta intestazione
            If Valuta <> OldFatturaProforma.Valuta OrElse ScontoPagamento <> OldFatturaProforma.ScontoPagamento OrElse Cambio <> OldFatturaProforma.Cambio Then
                ' Reloads every row of the invoice by the stored header key so each row can be
                ' rewritten with the new header currency.
                Dim ArrayRigheFatturaProforma As ArrayList = RecuperaRigheFatturaProforma(DBdata, DBdataTran, OldFatturaProforma.Chiave, "", True,
                                                                                          FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

                ' Each row is saved again with its own stored product, quantity, prices,
                ' discounts, VAT code and references, but with the new Valuta, ScontoPagamento and
                ' Cambio, so its amounts are recomputed against the new header values; one failing
                ' row aborts the whole edit.
                For Each RigaFattura As RigaFatturaProforma In ArrayRigheFatturaProforma
                    ' aggiornamento valuta di riga
                    If Not ModificaRigaFatturaProforma(DBdata, DBdataTran, RigaFattura.Chiave, RigaFattura.Prodotto, RigaFattura.Quantita, RigaFattura.Prezzo, RigaFattura.Sconto1,
                                                       RigaFattura.Sconto2, RigaFattura.Sconto3,
                          RigaFattura.Sconto4, RigaFattura.Sconto5, RigaFattura.Sconto6, RigaFattura.Sconto7,
                          RigaFattura.Sconto8, RigaFattura.Sconto9, RigaFattura.ScontoNC, RigaFattura.CodiceIva,
                          RigaFattura.Riferimenti, RigaFattura.DataRiferimenti, RigaFattura.Omaggio, False,
                          RigaFattura.DescrizioneProdotto, RigaFattura.UMVendita, RigaFattura.QuantitaVendita, RigaFattura.PrezzoVendita, Valuta, ScontoPagamento, Cambio) Then
                        Throw New Exception("er_ModificaValutaRigaFatturaProforma")
                    End If

                    ' Only when the payment discount itself changed is it recomputed per row, from
                    ' the row's type, product, VaTot and VaTotVa as loaded before the row update,
                    ' and its free-gift flag.
                    If ScontoPagamento <> OldFatturaProforma.ScontoPagamento Then
                        If Not RicalcolaScontoPagamentoRigaFatturaProforma(DBdata, DBdataTran, RigaFattura.Chiave, RigaFattura.TipoRiga, RigaFattura.Prodotto, RigaFattura.VaTot,
                                                                           RigaFattura.VaTotVa, ScontoPagamento, RigaFattura.Omaggio) Then
                            Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaProforma_" & RigaFattura.Chiave)
                        End If
                    End If
                Next

                ' Row changes require new header totals; whether a revision is also recorded is
                ' decided again further down.
                RicalcolaTotaliFatturaProforma = True
                RevisionaFatturaProforma = True
            End If

            ' aggiornamento dei riferimenti per la gestione dell'archivio documentale
            If OldFatturaProforma.NumeroFattura <> NumeroFattura OrElse OldFatturaProforma.DataFattura <> DataFattura Then
                If Not AggiornaRiferimentiTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, NumeroFattura, DataFattura) Then
                    Throw New Exception("er_AggiornaRiferimentiTestataFatturaProforma")
                End If
            End If

            ' ricalo dello stato esenzione iva
            If OldFatturaProforma.EsenzioneIVA <> EsenzioneIva Then
                If Not RicalcolaEsenzioneIVAFatturaProforma(DBdata, DBdataTran, ChiaveFattura, EsenzioneIva) Then
                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaProforma_" & ChiaveFattura)
                End If

                ' aggiornamento valore utilizzato/disponibile della dichiarezione d'esenzione se presente
                If OldFatturaProforma.EsenzioneIVA > 0 Then
                    Dim OldDichiarazione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata,
                                                                                                                                      DBdataTran,
                                                                                                                                      OldFatturaProforma.EsenzioneIVA)
                    ' A declaration code of zero or less means the declaration was not found.
                    If OldDichiarazione.Codice <= 0 Then
                        Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & OldFatturaProforma.EsenzioneIVA)
                    End If
                    ' Releases the total read before this edit: with a used value of 1000 and a
                    ' header total of 200, the old declaration drops to 800.
                    Dim NewValoreVadDichiarazione As Decimal = Decimal.Subtract(OldDichiarazione.ValoreUtilizzato,
                                                                                OldFatturaProforma.TotaleValAzienda)
                    ' Every declaration field is written back unchanged except the used value.
                    If Not FunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, OldDichiarazione.Codice,
                                                                           OldDichiarazione.NumeroEsenzione, OldDichiarazione.Protocollo,
                                                                           OldDichiarazione.RilasciatoDa, OldDichiarazione.AssoggettamentoFiscale,
                                                                           OldDichiarazione.DataInizio, OldDichiarazione.DataFine, OldDichiarazione.Nota,
                                                                           OldDichiarazione.ValorePlafond, NewValoreVadDichiarazione,
                                                                           OldDichiarazione.DataRilascio) Then
                        Throw New Exception("er_ModificaDichiarazioneEsenzione_" & OldDichiarazione.Codice)
                    End If
                End If

                ' aggiornamento valore utilizzato/disponibile della dichiarezione d'esenzione se presente
                If EsenzioneIva > 0 Then
                    Dim NewDichiarazione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata,
                                                                                                                                      DBdataTran,
                                                                                                                                      EsenzioneIva)
                    If NewDichiarazione.Codice <= 0 Then
                        Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & EsenzioneIva)
                    End If
                    ' Charges the same pre-edit total to the new declaration: a used value of 500
                    ' plus 200 gives 700.
                    Dim NewValoreVadDichiarazione As Decimal = Decimal.Add(NewDichiarazione.ValoreUtilizzato,
                                                                           OldFatturaProforma.TotaleValAzienda)
                    If Not FunzioniElementi.ModificaDichiarazioneEsenzione(DBdata, DBdataTran, NewDichiarazione.Codice,
                                                                           NewDichiarazione.NumeroEsenzione, NewDichiarazione.Protocollo,
                                                                           NewDichiarazione.RilasciatoDa, NewDichiarazione.AssoggettamentoFiscale,
                                                                           NewDichiarazione.DataInizio, NewDichiarazione.DataFine, NewDichiarazione.Nota,
                                                                           NewDichiarazione.ValorePlafond, NewValoreVadDichiarazione,
                                                                           NewDichiarazione.DataRilascio) Then
                        Throw New Exception("er_ModificaDichiarazioneEsenzione_" & NewDichiarazione.Codice)
                    End If
                End If

                ' A changed exemption forces a totals recompute but leaves the revision flag as it
                ' was.
                RicalcolaTotaliFatturaProforma = True
            End If

            ' gestione inserimento note automatico se presenti le condizioni
            If OldFatturaProforma.Causale <> Causale Then
                Dim ModuloFatturaProforma As String = "FATTURAPROFORMA"
                Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim AnagraficaCausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata,
                                                                                                                                          DBdataTran,
                                                                                                                                          Causale)
                ' An empty code from RecuperaCausaleVendita means the reason was not found, which
                ' aborts the edit.
                If AnagraficaCausaleVendita.Codice = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                Else
                    If (AnagraficaCausaleVendita.Codice & "").Trim <> "" AndAlso (AnagraficaCausaleVendita.Nota & "").Trim <> "" Then
                        ' RiportaNotaSuTipiDoc is searched with IndexOf, so any value containing
                        ' FATTURAPROFORMA qualifies. The note is then added at position FONDO,
                        ' marked for printing on the invoice and typed RiportataDaCausale; because
                        ' it is printed, the insert also resets the printed flag.
                        If (AnagraficaCausaleVendita.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso AnagraficaCausaleVendita.RiportaNotaSuTipiDoc.IndexOf(ModuloFatturaProforma) <> -1 Then
                            ' inserimento nota normale in testata se richiesta
                            If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, OldFatturaProforma.Chiave, AnagraficaCausaleVendita.Nota,
                                                                       "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0) Then
                                Throw New Exception("er_InserisciNotaTestataFatturaProforma")
                            End If
                        End If
                    End If
                End If
            End If

            ' A discount change always recomputes totals and clears the revision flag, even when
            ' currency or exchange rate changed in the same edit.
            If OldFatturaProforma.ScontoPagamento <> ScontoPagamento Then
                RicalcolaTotaliFatturaProforma = True
                RevisionaFatturaProforma = False
            End If

            ' ricalcolo del totale degli sconti pagamento / totale iva / del pagato
            If RicalcolaTotaliFatturaProforma Then
                ' Runs once, after all row, exemption and note changes, so the header totals are
                ' computed from the final row values.
                If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, RevisionaFatturaProforma, False) Then
                    Throw New Exception("er_AggiornaTestataFatturaProforma_" & ChiaveFattura)
                End If
            End If

            Return True
        Catch ex As Exception
            ' The exception is logged with the current user; only False reaches the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 
    ''' aggiorna i riferimenti per la gestione dell'archivio documentale dopo che
    ''' vengono cambiati numero o data della fattura
    ''' 
    ''' </summary>
    Public Function AggiornaRiferimentiTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer) As Boolean
        ' Copies a new number and date into the invoice's rows and into its document-archive
        ' entry, using the caller's connection and transaction.
        Try
            ' Every row whose CHIAVEFATTURA matches gets the new number, and the new date when one
            ' is given.
            Dim StringaSQL As String = "UPDATE dt_fatpro_rows"
            StringaSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL += " PWUTENTE=?,"
            StringaSQL += " PWPROGRAMMA=?,"
            StringaSQL += " NUMEROFATTURA=?,"
            ' A date of zero leaves the rows' dates unchanged and updates only the number.
            If DataFattura <> 0 Then
                StringaSQL += " DATAFATTURA=" & DataFattura & ","
            End If
            ' NUMEROFATTURA=?, always leaves a trailing comma, so this trim always runs and
            ' removes the last comma whether or not DATAFATTURA was added.
            If StringaSQL.EndsWith(",") Then
                StringaSQL = StringaSQL.Remove(StringaSQL.Length - 1, 1)
            End If
            StringaSQL += " WHERE CHIAVEFATTURA=" & ChiaveFattura

            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("NUMEROFATTURA", NumeroFattura & "")
            ' The affected-row count is not tested, so an invoice with no rows still goes on to
            ' the archive update.
            Dim Controllo As Integer = CMD.ExecuteNonQuery()

            ' Archive entries are matched by ALIAS equal to the invoice key and by the
            ' FATTURAPROFORMA reference type.
            StringaSQL = "UPDATE dt_arch"
            StringaSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL += " PWUTENTE=?,"
            StringaSQL += " PWPROGRAMMA=?,"
            StringaSQL += " NUMERO=?,"
            ' The archive date is written only when Utility.IsDate accepts the value, a different
            ' test from the nonzero check used for the rows, so the two updates can differ on
            ' which dates they write.
            If Utility.IsDate(DataFattura) Then
                StringaSQL += " DATA=" & DataFattura & ","
            End If
            If StringaSQL.EndsWith(",") Then
                StringaSQL = StringaSQL.Remove(StringaSQL.Length - 1, 1)
            End If
            StringaSQL += " WHERE ALIAS=" & ChiaveFattura
            StringaSQL += " AND TIPORIFERIMENTO='FATTURAPROFORMA'"

            CMD = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("NUMERO", NumeroFattura & "")

            ' An update returns zero or more affected rows, so a missing archive entry is
            ' accepted; only a negative count is an error.
            If CMD.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_dt_archiviodocumentale")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' revisione della fattura 
    ''' </summary>
    Public Function RevisioneTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean
        ' Raises the header's revision number by IncrementoRevisione and marks it as not printed;
        ' ChiaveOrdine is the header key.
        Try
            'incremento di n la revisione dell'ordine
            Dim ProformaTestata As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveOrdine)
            If ProformaTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            Dim StringaSQL As String = "UPDATE dt_fatpro_head"
            StringaSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL += " PWUTENTE=?,"
            StringaSQL += " PWPROGRAMMA=?,"
            StringaSQL += " STAMPATO='false',"
            ' The new value is the stored revision plus the increment: 3 with an increment of 1
            ' becomes 4, and a negative increment lowers it.
            StringaSQL += " REVISIONE=" & ProformaTestata.Revisione + IncrementoRevisione
            StringaSQL += " WHERE CHIAVE=" & ChiaveOrdine

            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one header row must be updated, otherwise the call returns False.
            If CMD.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_RevisioneTestataFatturaProforma")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Note di testata
    Public Function RecuperaNoteTestataFatturaProforma(ByVal ChiaveFattura As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        ' This overload owns its connection: it opens it from Login.DBAziendaString and closes it
        ' on every path.
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Reads need no transaction, so Nothing is passed to the full overload.
            Dim DBDatatran As Odbc.OdbcTransaction = Nothing
            Dim RecNote As ArrayList = RecuperaNoteTestataFatturaProforma(DBdata, DBDatatran, ChiaveFattura, ModalitaRestituzione, NoteDaRecuperare)

            DBdata.Close()

            Return RecNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller gets Nothing, not an empty list, so the result must be
            ' null-checked.
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the normal Close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaNoteTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Try
            ' recuper note
            Return RecuperaNoteTestataFatturaProforma(DBdata, Nothing, ChiaveFattura, ModalitaRestituzione, NoteDaRecuperare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the filters for FunzioniCommenti.PrelevaNote and returns the notes of one invoice in
    ''' the requested format.
    ''' </summary>
    Public Function RecuperaNoteTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Try
            ' gestione commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)
            Dim StringaWhereCommenti As New Specialized.StringCollection
            ' Notes are linked to the header through CHIAVEFATTURA.
            StringaWhereCommenti.Add("CHIAVEFATTURA=" & ChiaveFattura)
            ' Normali keeps every note type except commercial, Commerciali keeps only commercial,
            ' and any other choice, such as Tutte, adds no type filter.
            Select Case NoteDaRecuperare
                Case NoteDaRecuperare.Normali
                    StringaWhereCommenti.Add("TIPONOTA<>" & FunzioniCommenti.TipoNota.Commerciale)
                Case NoteDaRecuperare.Commerciali
                    StringaWhereCommenti.Add("TIPONOTA=" & FunzioniCommenti.TipoNota.Commerciale)
            End Select

            ' Column names handed to PrelevaNote to leave out of each note's field table; the same
            ' list is used by the single-note reader below.
            Dim StringaEscludiCampiHashTable As New Specialized.StringCollection
            StringaEscludiCampiHashTable.Add("CHIAVEFATTURA")
            StringaEscludiCampiHashTable.Add("POSIZIONE")
            StringaEscludiCampiHashTable.Add("FATTURA")
            StringaEscludiCampiHashTable.Add("TIPONOTA")
            StringaEscludiCampiHashTable.Add("ARGOMENTONOTA")
            StringaEscludiCampiHashTable.Add("DATACREAZIONE")
            StringaEscludiCampiHashTable.Add("UTENTECREAZIONE")
            StringaEscludiCampiHashTable.Add("DATASCADENZA")

            ' Reads from dt_fatpro_head_note, the same table that
            ' InserisciNotaTestataFatturaProforma writes to.
            Dim RecNote As ArrayList = FunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_fatpro_head_note", ModalitaRestituzione,
                                                                    StringaWhereCommenti, StringaEscludiCampiHashTable, True, "", "")
            Return RecNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ricerca dei dati della nota di testata
    ''' </summary>
    Public Function RecuperaNotaTestataFatturaProforma(ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Opens and closes its own connection around the full overload, like the note-list reader.
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBDatatran As Odbc.OdbcTransaction = Nothing
            Dim RecNote As FunzioniCommenti.Nota = RecuperaNotaTestataFatturaProforma(DBdata, DBDatatran, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()

            Return RecNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaNotaTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' recuper note
            Return RecuperaNotaTestataFatturaProforma(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a single note by its own key CHIAVE, not by invoice key, with the same excluded-column
    ''' list as the list reader.
    ''' </summary>
    Public Function RecuperaNotaTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' gestione commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)
            Dim StringaWhereCommenti As New Specialized.StringCollection
            StringaWhereCommenti.Add("CHIAVE=" & ChiaveNota)

            Dim StringaEscludiCampiHashTable As New Specialized.StringCollection
            StringaEscludiCampiHashTable.Add("CHIAVEFATTURA")
            StringaEscludiCampiHashTable.Add("POSIZIONE")
            StringaEscludiCampiHashTable.Add("FATTURA")
            StringaEscludiCampiHashTable.Add("TIPONOTA")
            StringaEscludiCampiHashTable.Add("ARGOMENTONOTA")
            StringaEscludiCampiHashTable.Add("DATACREAZIONE")
            StringaEscludiCampiHashTable.Add("UTENTECREAZIONE")
            StringaEscludiCampiHashTable.Add("DATASCADENZA")

            Dim RecNote As FunzioniCommenti.Nota = FunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_fatpro_head_note", ModalitaRestituzione,
                                                                                StringaWhereCommenti, StringaEscludiCampiHashTable, True, Nothing)
            Return RecNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone insert that opens its own connection and transaction, so the note and the
    ''' printed-flag reset are committed together or not at all.
    ''' </summary>
    Public Function InserisciNotaTestataFatturaProforma(ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean,
                                                           ByVal ArgomentoNota As String, ByVal DataScadenza As Integer,
                                                           ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal UtenteScrittura As String) As Boolean
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()
            ' A False from the full overload is turned into an exception so the catch rolls back.
            If Not InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, ChiaveTestata, Nota, Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza,
                                                     TipoNota, UtenteScrittura) Then
                Throw New Exception("er_InserisciNotaTestataFatturaProforma")
            End If
            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' The transaction exists only if the connection opened and BeginTransaction succeeded;
            ' otherwise there is nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one note into dt_fatpro_head_note within the caller's transaction and, when the note
    ''' is printed on the invoice, clears the printed flag.
    ''' </summary>
    Public Function InserisciNotaTestataFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuFattura As Boolean,
                                                           ByVal ArgomentoNota As String, ByVal DataScadenza As Integer,
                                                           ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal UtenteScrittura As String) As Boolean
        Try
            ' Gestione commenti
            Dim FunzioniCommenti As New FunzioniCommenti(Login)
            Dim DatiNota As Hashtable = New Hashtable
            DatiNota.Add("CHIAVEFATTURA", ChiaveTestata)
            ' The print-on-invoice choice is stored as the text "true" or "false".
            DatiNota.Add("FATTURA", RiportaNotaSuFattura.ToString.ToLower)
            DatiNota.Add("POSIZIONE", Posizione)
            ' The note type enum is stored as an integer.
            DatiNota.Add("TIPONOTA", Integer.Parse(TipoNota))
            DatiNota.Add("ARGOMENTONOTA", ArgomentoNota)
            DatiNota.Add("UTENTECREAZIONE", Login.Utente)
            DatiNota.Add("DATASCADENZA", DataScadenza)
            ' The creation time is written as text in invariant culture, yyyy-MM-dd HH:mm:ss, so
            ' it does not depend on the server's regional settings.
            DatiNota.Add("DATACREAZIONE", Date.Now().ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            ' A result of zero or less from InserisciNuovoCommento is treated as failure.
            If FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatpro_head_note", DatiNota, Nota, True, "", False,
                                                    UtenteScrittura, False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' se riportata la nota su fattura e ho già stampato la fattura
            ' settiamo il flag a false per forzare nuova stampa
            If RiportaNotaSuFattura Then
                ' A note not printed on the invoice leaves the printed flag untouched.
                If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, ChiaveTestata, False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma_" & ChiaveTestata)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
