' Changes a sales preparation header and carries the change over to its rows, its number counter,
' its causale note and the linked sales order headers. It also builds preparation rows from free
' warehouse stock for a customer's open order rows, and sets the billing progress of a preparation
' header. Each operation comes as an outer overload that opens a connection and transaction, and
' an inner overload that works on a connection and transaction passed in. Inner overloads log the
' error and return False instead of throwing. Callers then turn False into an exception so that
' one rollback undoes every write made in the chain.
Imports System.Data.Odbc
Imports PwGestioneNotifiche
Imports System.Web
Imports System.Math

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Loads the stored header first so the old causale, number, intestatario and delivery date can
    ''' be compared with the new ones; each difference triggers its own follow-up step below. It
    ''' does not commit or roll back: the caller owns DBdataTran and must roll back when this
    ''' returns False.
    ''' </summary>
    Public Function ModificaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KAllestimento As Integer, ByVal NumeroAllestimento As String, ByVal Intestatario As String, ByVal Causale As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaPagamento As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal DataConsegna As Integer, ByVal Vettore As String, ByVal TipoSped As String, ByVal ScontoPagamento As Decimal, ByVal DataOraSpedizione As Date, ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal Rotta As String, ByVal ColliSfusi As Decimal, ByVal Pallet As Decimal, ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal VolumeEffettivo As Decimal, ByVal PalletTeorici As Integer) As Boolean
        Try
            Dim AllestimentoVendita As New TestataAllestimentoVendita
            ' The instance created on the line above is replaced by the loaded header; a Chiave of
            ' zero or less means no header was found.
            AllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimento)

            If AllestimentoVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & KAllestimento)

            Dim objFunzElem As New FunzioniElementi(Login)
            Dim ObjIndirizziCliente As ArrayList
            ' Loads the customer's addresses with RecuperaDefault; only element 0 is compared, so
            ' an alternative address equal to that default (e.g. " 001" vs "001", after trimming)
            ' is stored as empty.
            ObjIndirizziCliente = objFunzElem.PrelevaAnagraficaIndirizzi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
            ' A Nothing or empty address list leaves IndirizzoAlternativo exactly as passed.
            If Not ObjIndirizziCliente Is Nothing AndAlso Not ObjIndirizziCliente Is DBNull.Value AndAlso ObjIndirizziCliente.Count > 0 Then
                If (IndirizzoAlternativo & "").Trim = (ObjIndirizziCliente(0).Codice & "").trim Then 'CANCELLO IL CODICE INDIRIZZO SE è = A QUELLO DI DEFAULT DELL'ANAGRAFICA CLIENTI
                    IndirizzoAlternativo = ""
                End If
            End If

            ' ODBC binds '?' placeholders by position, so each AddWithValue must stay directly
            ' after the SET clause it belongs to; moving a clause without its parameter shifts
            ' every later value into the wrong column.
            Dim CMD As New OdbcCommand("", DBdata, DBdataTran)
            Dim Sql As String = "UPDATE dt_allven_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            CMD.Parameters.AddWithValue("?", Login.Utente & "")
            Sql = Sql & " PWPROGRAMMA=?,"
            CMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            Sql = Sql & " NUMEROALLESTIMENTO=?,"
            CMD.Parameters.AddWithValue("?", NumeroAllestimento & "")
            Sql = Sql & " INDIRIZZOALTERNATIVO=?,"
            CMD.Parameters.AddWithValue("?", IndirizzoAlternativo & "")
            Sql = Sql & " MODALITAPAGAMENTO=?,"
            CMD.Parameters.AddWithValue("?", ModalitaPagamento & "")
            Sql = Sql & " MODALITACONSEGNA=?,"
            CMD.Parameters.AddWithValue("?", ModalitaConsegna & "")
            Sql = Sql & " MODALITASPEDIZIONE=?,"
            CMD.Parameters.AddWithValue("?", ModalitaSpedizione & "")
            ' DataConsegna is an Integer written into the SQL text, so it adds no parameter and
            ' does not disturb the placeholder order.
            Sql = Sql & " DATACONSEGNA=" & DataConsegna & ","
            Sql = Sql & " CAUSALE=?,"
            CMD.Parameters.AddWithValue("?", Causale & "")
            Sql = Sql & " VETTORE=?,"
            CMD.Parameters.AddWithValue("?", Vettore & "")
            Sql = Sql & " VALUTA=?,"
            CMD.Parameters.AddWithValue("?", Valuta & "")
            Sql = Sql & " TIPOSPED=?,"
            CMD.Parameters.AddWithValue("?", TipoSped & "")
            ' Decimal.ToString uses the current culture, so a comma separator is swapped for a
            ' dot: 12,5 becomes 12.5 in the SQL.
            Sql = Sql & " SCONTOPAGAMENTO=" & ScontoPagamento.ToString.Replace(",", ".") & ","
            ' A Date left at its default value (midnight of the minimum date) is taken as "no
            ' shipment time" and stored as NULL.
            If DataOraSpedizione = #12:00:00 AM# Then
                Sql = Sql & " DATAORASPEDIZIONE= NULL,"
            Else
                ' The invariant culture and a fixed pattern keep the text independent of the
                ' server's regional settings.
                Sql = Sql & " DATAORASPEDIZIONE='" & DataOraSpedizione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            ' Free-text fields are quoted inline rather than bound, after passing through
            ' Utility.ValidateString with argument 4.
            Sql = Sql & " DETTAGLIRITIRO='" & Utility.ValidateString(DettagliRitiro & "", 4) & "',"
            Sql = Sql & " ASPETTOESTERIOREDEIBENI1='" & Utility.ValidateString(AspettoBeni1 & "", 4) & "',"
            Sql = Sql & " ASPETTOESTERIOREDEIBENI2='" & Utility.ValidateString(AspettoBeni2 & "", 4) & "',"
            ' Quantities are rounded to six decimals before formatting, e.g. 1.2345678 becomes
            ' 1.234568.
            Sql = Sql & " COLLISFUSI=" & Math.Round(ColliSfusi, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " COLLI=" & Math.Round(TotaleColli, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " PALLET=" & Math.Round(Pallet, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " TOTALEVOLUME=" & Math.Round(VolumeEffettivo, 6).ToString.Replace(",", ".") & ","
            Sql = Sql & " ROTTA='" & Utility.ValidateString(Rotta & "", 4) & "',"
            ' This is the last clause and has no trailing comma; the optional INTESTATARIO clause
            ' supplies its own leading comma, so any clause added after this one must follow the
            ' same pattern.
            Sql = Sql & " PALLETTEORICI=" & PalletTeorici & ""
            ' The header's intestatario is rewritten only when the new value differs from the
            ' stored one, compared without trimming.
            If AllestimentoVendita.Intestatario <> Intestatario Then Sql = Sql & ", INTESTATARIO='" & Utility.ValidateString((Intestatario & "").Trim, 4) & "'"

            Sql = Sql & " WHERE CHIAVE=" & AllestimentoVendita.Chiave
            CMD.CommandText = Sql
            ' Exactly one header row must be updated; zero or several rows abort the whole edit.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataAllestimentoVendita_K_" & AllestimentoVendita.Chiave)

            ' Compared after trimming both sides, so a change in surrounding blanks alone does not
            ' trigger the carrier recalculation. It runs after the UPDATE in the same transaction,
            ' so any read it makes of the header sees the new values.
            If (AllestimentoVendita.Causale & "").Trim <> (Causale & "").Trim OrElse (AllestimentoVendita.Intestatario & "").Trim <> (Intestatario & "").Trim Then
                ' LO UTILIZZO UNICAMENTE PER GESTIRE IL CONTATORE DEL VETTORE IN OUT SULLA CAUSALE CHE è STATA CAMBIATA NELL'ALLESTIMENTO
                If Not AggiornaCalcoloVettore(DBdata, DBdataTran, AllestimentoVendita.Chiave, 0) Then Throw New Exception("er_AggiornaCalcoloVettore_MODIFICATESTATA_" & AllestimentoVendita.Chiave)
            End If

            ' Rows copy the number, causale, intestatario (as ELEMENTO) and delivery date, so they
            ' are rewritten only when one of those four fields changed.
            If AllestimentoVendita.Causale <> Causale OrElse AllestimentoVendita.NumeroAllestimento <> NumeroAllestimento OrElse AllestimentoVendita.Intestatario <> Intestatario OrElse AllestimentoVendita.DataConsegna <> DataConsegna Then
                CMD = New OdbcCommand("", DBdata, DBdataTran)
                Sql = "UPDATE dt_allven_rows"
                Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " PWUTENTE=?,"
                CMD.Parameters.AddWithValue("?", Login.Utente & "")
                Sql = Sql & " PWPROGRAMMA=?,"
                CMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
                Sql = Sql & " NUMEROALLESTIMENTO=?,"
                CMD.Parameters.AddWithValue("?", NumeroAllestimento & "")
                ' The header's DataConsegna goes into each row's DATACONSEGNARICHIESTA column.
                Sql = Sql & " DATACONSEGNARICHIESTA=" & DataConsegna & ","
                Sql = Sql & " CAUSALE=?,"
                CMD.Parameters.AddWithValue("?", Causale & "")
                Sql = Sql & " ELEMENTO='" & Utility.ValidateString((Intestatario & "").Trim, 4) & "'"
                Sql = Sql & " WHERE CHIAVEALLESTIMENTO=" & AllestimentoVendita.Chiave
                CMD.CommandText = Sql
                ' Only a negative result is an error; a header with no rows updates 0 rows and the
                ' edit continues.
                If CMD.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaTestataRigheAllestiemnto")
            End If

            ' Called after both UPDATEs, so it works on the header and rows as they are now
            ' stored.
            If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, AllestimentoVendita.Chiave, True, False, False) Then Throw New Exception("er_AggiornaTestataAllestimentoVendita_k_" & AllestimentoVendita.Chiave)

            'NOTA SU ALLESTIMENTO NEL CASO IN CUI è STATA CAMBIATA LA CAUSALE 
            If AllestimentoVendita.Causale <> Causale Then
                'INSERISCO NOTA IN TESTATA DEL DOCC CON CODICE CAUSALE 
                Dim ObjFunzAnag As New FunzioniAnagrafiche(Login)
                Dim objFunzDocumentale As FunzioniDocumentale
                ' The new causale must exist; an empty Codice means the lookup failed and the edit
                ' aborts.
                Dim objCausale As FunzioniAnagrafiche.CausaleVendita = ObjFunzAnag.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
                If objCausale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                objFunzDocumentale = New FunzioniDocumentale(Login)
                ' A document type must be found for context "ALLVEN" with the new causale; if none
                ' is found the edit aborts, even when no note would be copied.
                Dim TipoDocumento As String = objFunzDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice)
                If TipoDocumento Is Nothing OrElse TipoDocumento = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ALLVEN_" & Causale)
                Dim DesTipoDOc As String = "ALLESTIMENTOVENDITA"

                ' SE NON INSERISCE NOTE CAUSALE SU ALTRI DOC NON FACCIO NEMMENO QUESTO CICLO
                If (objCausale.Codice & "").Trim <> "" AndAlso (objCausale.Nota & "").Trim <> "" Then
                    ' The causale note is copied only when RiportaNotaSuTipiDoc contains
                    ' "ALLESTIMENTOVENDITA". The tests are case-sensitive substring matches, so
                    ' "DDTVENDITA;ALLESTIMENTOVENDITA" inserts the note with only the DDT flag
                    ' set.
                    If (objCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf(DesTipoDOc) <> -1 Then
                        Dim NotavaleDDTVEN As Boolean = False
                        If (objCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("DDTVENDITA") <> -1 Then
                            NotavaleDDTVEN = True
                        End If
                        Dim NotaValidaPackingList As Boolean = False
                        If (objCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("PACKINGLIST") <> -1 Then
                            NotaValidaPackingList = True
                        End If
                        Dim NotavaleFatturaVENDITA As Boolean = False
                        If (objCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("FATTURAVENDITA") <> -1 Then
                            NotavaleFatturaVENDITA = True
                        End If
                        Dim NotavaleDocTrasportatore As Boolean = False
                        If (objCausale.RiportaNotaSuTipiDoc & "").Trim <> "" AndAlso objCausale.RiportaNotaSuTipiDoc.IndexOf("DOCTRASPORTATORE") <> -1 Then
                            NotavaleDocTrasportatore = True
                        End If

                        ' The note goes at position "FONDO", typed RiportataDaCausale. The four
                        ' flags computed above tell which downstream documents also carry the
                        ' note.
                        If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, AllestimentoVendita.Chiave, objCausale.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, 0, NotavaleDDTVEN, NotaValidaPackingList, NotavaleFatturaVENDITA, NotavaleDocTrasportatore) Then Throw New Exception("er_InserisciNotaTestataAllestimentoVendita")
                    End If
                End If
            End If
            ' A changed number moves the counter to the new value. The year argument is the first
            ' four characters of DataAllestimento's string form, and a shorter string throws and
            ' aborts the edit.
            If AllestimentoVendita.NumeroAllestimento <> NumeroAllestimento Then
                'MODIFICA CONTATORE NUMERO CONSEGNA
                Dim ObjFunzAnag As New FunzioniAnagrafiche(Login)
                Dim objCausale As FunzioniAnagrafiche.CausaleVendita = ObjFunzAnag.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
                If (objCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Causale)
                Dim ObjFunzPegasoWeb As New FunzioniPegasoWeb(Login)
                ' Only the first value of the returned collection is used as the numbering
                ' configuration; an empty list aborts the edit.
                Dim ObjCDF As ArrayList = ObjFunzPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice).Values(0)
                If ObjCDF.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ALLVEN")
                If Not SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimento, AllestimentoVendita.DataAllestimento.ToString.Substring(0, 4), ObjCDF) Then Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
            Else
                ' When the number is unchanged, SbloccaContatore runs instead, so one of the two
                ' counter calls always runs on this path.
                If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID") Then Throw New Exception("er_SbloccaContatore")
            End If
            ' A new intestatario is pushed to every sales order header referenced by the
            ' preparation's rows.
            If AllestimentoVendita.Intestatario <> Intestatario Then
                'AGGIORNO IL CLIENTE 
                Dim ObjFunzOrd As New FunzioniOrdiniVendita(Login)
                ' Rows are read after the row UPDATE above, within the same transaction.
                Dim ObjRigheAllestimento As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, KAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
                ' Keyed by order key so each order is loaded and modified once: rows pointing to
                ' orders 7, 7 and 9 give two header edits.
                Dim ObjTestateOrdini As New Hashtable

                If Not ObjRigheAllestimento Is Nothing AndAlso Not ObjRigheAllestimento Is DBNull.Value AndAlso ObjRigheAllestimento.Count > 0 Then
                    For Each objRigaAll As RigaAllestimento In ObjRigheAllestimento
                        ' Rows with no order key (zero or less) are skipped.
                        If objRigaAll.ChiaveOrdine > 0 Then
                            If Not ObjTestateOrdini.ContainsKey(objRigaAll.ChiaveOrdine) Then
                                Dim ObjTestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = ObjFunzOrd.RecuperaTestataOrdineVendita(DBdata, DBdataTran, objRigaAll.ChiaveOrdine)
                                ' A referenced order that cannot be loaded aborts the whole edit,
                                ' rather than leaving some orders changed and others not.
                                If ObjTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & objRigaAll.ChiaveOrdine)
                                ObjTestateOrdini.Add(ObjTestataOrdine.Chiave, ObjTestataOrdine)
                            End If
                        End If
                    Next
                    For Each DE As DictionaryEntry In ObjTestateOrdini
                        Dim ObjTestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = DE.Value
                        ' Every field is passed back as currently stored except Intestatario, so
                        ' only the customer changes on the order.
                        If Not ObjFunzOrd.ModificaTestataOrdineVendita(DBdata, DBdataTran, ObjTestataOrdine.Chiave, ObjTestataOrdine.NumeroOrdine, ObjTestataOrdine.DataOrdine, Intestatario, ObjTestataOrdine.Descrizione, _
                            ObjTestataOrdine.Causale, ObjTestataOrdine.Valuta, ObjTestataOrdine.IndirizzoAlternativo, ObjTestataOrdine.ModalitaPagamento, ObjTestataOrdine.Pagato, _
                            ObjTestataOrdine.ModalitaConsegna, ObjTestataOrdine.ModalitaSpedizione, ObjTestataOrdine.Magazzino, ObjTestataOrdine.DataConsegnaRichiesta, ObjTestataOrdine.DataConsegnaConfermata, _
                            ObjTestataOrdine.Vettore, ObjTestataOrdine.Vettore2, ObjTestataOrdine.TotaleOrdineForzato, ObjTestataOrdine.TotaleOrdine, _
                            ObjTestataOrdine.ContattoRifFatturazione, ObjTestataOrdine.ContattoRiFSpedizione, ObjTestataOrdine.BancaAppoggio, ObjTestataOrdine.OrigineMerce, ObjTestataOrdine.ScontoPagamento, _
                            ObjTestataOrdine.BancaCliente, ObjTestataOrdine.DettagliRitiro, ObjTestataOrdine.DataOraSpedizione, ObjTestataOrdine.AspettoBeni1, ObjTestataOrdine.AspettoBeni2, ObjTestataOrdine.ChiaveListino, 0, ObjTestataOrdine.BlkDDTInFat) Then
                            Throw New Exception("er_ModificaTestataORdine_" & ObjTestataOrdine.Chiave)
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            ' Earlier writes are still pending in the caller's transaction; returning False relies
            ' on the caller rolling them back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction: it commits only when the inner overload returns True,
    ''' and otherwise rolls back.
    ''' </summary>
    Public Function AllestisciGiacenzaDisponibile(ByVal Intestatario As String, ByVal FiltraOrdine As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so control reaches the rollback in Catch.
            If Not AllestisciGiacenzaDisponibile(DBdata, DBdataTran, Intestatario, FiltraOrdine) Then Throw New Exception("er_AllestisciGiacenzaDisponibile")


            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on both paths, so the connection is closed even after a rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For each order row of the intestatario (filtered by FiltraOrdine), it prepares as much of
    ''' the outstanding quantity as the product's free stock allows. It adds one in-transit
    ''' preparation row per row with something to prepare.
    ''' </summary>
    Public Function AllestisciGiacenzaDisponibile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Intestatario As String, ByVal FiltraOrdine As String) As Boolean
        Try
            Dim ObjFunzMag As New FunzioniMagazzino(Login)
            Dim ObjFunzProd As New FunzioniProdotti(Login)
            Dim ObjFunzOrd As New FunzioniOrdiniVendita(Login)
            Dim ArticoliNonTemporanei As ArrayList = RecuperaRigheOrdinePerAllestimentoNiU(DBdata, DBdataTran, Intestatario, "", FiltraOrdine, "", "", "", 0, False)
            Dim QuantitadaAllestire As Decimal = 0
            Dim GiacenzaProdotto As FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacenzaDisponibileProd As Decimal = 0
            Dim QuantitaDaImpegnare As Decimal = 0
            Dim DataRichiesta As Integer = 0

            For Each objRigaOrd As FunzioniOrdiniVendita.RigaOrdine In ArticoliNonTemporanei
                ' Outstanding quantity = ordered − already billed − already in preparation, e.g.
                ' 10 − 3 − 2 = 5; rows at zero or below are skipped.
                QuantitadaAllestire = objRigaOrd.Quantita - objRigaOrd.QuantitaBollettazione - objRigaOrd.QuantitaAllestimento
                If QuantitadaAllestire > 0 Then
                    GiacenzaProdotto = ObjFunzMag.RecuperaGiacenzaProdotto(DBdata, DBdataTran, objRigaOrd.Magazzino, objRigaOrd.Prodotto, Nothing, Nothing, Nothing, False)

                    ' Free stock = on-hand quantity minus quantity already in preparation, e.g. 8
                    ' − 6 = 2.
                    GiacenzaDisponibileProd = GiacenzaProdotto.Quantita - GiacenzaProdotto.QuantitaInAllestimento
                    QuantitaDaImpegnare = 0
                    ' Takes the smaller of free stock and outstanding quantity: with 2 free and 5
                    ' outstanding, 2 is prepared. Equal values fall to Else with the same result.
                    If GiacenzaDisponibileProd > QuantitadaAllestire Then
                        QuantitaDaImpegnare = QuantitadaAllestire
                    Else
                        QuantitaDaImpegnare = GiacenzaDisponibileProd
                    End If
                    Dim QtaDaAllestire As Decimal = QuantitaDaImpegnare
                    ' When company parameter UTILIZZAUMVENDITA is set, Boolean.Parse must succeed.
                    ' Text other than True or False throws, and the method returns False.
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                        Dim objUMProdotto As FunzioniProdotti.UMProdotto
                        objUMProdotto = ObjFunzProd.RecuperaUMProdottoDaProdUM(objRigaOrd.Prodotto, objRigaOrd.UMVendita, True, 0)
                        If (objUMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & objRigaOrd.Prodotto & "_" & objRigaOrd.UMVendita)
                        ' Converts the prepared quantity with the product/sales-unit factor: 2
                        ' units with Valore 12 give 24. The result is passed along with the base
                        ' quantity.
                        QtaDaAllestire = QtaDaAllestire * objUMProdotto.Valore
                    End If
                    ' Free stock that is zero or negative yields no row for this order line.
                    If QuantitaDaImpegnare > 0 Then
                        'INSERISCO NELL'ALLESTIMENTO DI VENDITA GENERALE
                        DataRichiesta = 0
                        ' The confirmed delivery date wins, then the requested one, and 0 when
                        ' neither passes Utility.IsDate.
                        If Utility.IsDate(objRigaOrd.DataConsegnaConfermata) Then
                            DataRichiesta = objRigaOrd.DataConsegnaConfermata
                        ElseIf Utility.IsDate(objRigaOrd.DataConsegnaRichiesta) Then
                            DataRichiesta = objRigaOrd.DataConsegnaRichiesta
                        End If
                        ' A returned key of zero or less is treated as a failed insert and ends
                        ' the loop with False.
                        If InserisciRigaAllestimentoInTransito(DBdata, DBdataTran, objRigaOrd.CodiceCliente, objRigaOrd.ClienteFatturazione, DataRichiesta, objRigaOrd.CausaleVendita, objRigaOrd.Magazzino, objRigaOrd.Valuta, objRigaOrd.TipoProdotto, objRigaOrd.TipoRiga, objRigaOrd.Prodotto, objRigaOrd.UnitaMisura, QuantitaDaImpegnare, objRigaOrd.Prezzo, objRigaOrd.Sconto1, objRigaOrd.Sconto2, objRigaOrd.Sconto3, objRigaOrd.Sconto4, objRigaOrd.Sconto5, objRigaOrd.Sconto6, objRigaOrd.Sconto7, objRigaOrd.Sconto8, objRigaOrd.Sconto9, objRigaOrd.ScontoNC, objRigaOrd.Riferimenti, objRigaOrd.DataRiferimenti, 0, objRigaOrd.CodiceIva, objRigaOrd.ChiaveOrdine, objRigaOrd.Chiave, objRigaOrd.Promozione, objRigaOrd.DistintaBase, objRigaOrd.Coupon, objRigaOrd.Omaggio, True, objRigaOrd.DescrizioneProdotto, TipoConfezione.Singolo, False, objRigaOrd.Commessa, objRigaOrd.UMVendita, QtaDaAllestire, objRigaOrd.PrezzoVendita) <= 0 Then Throw New Exception("er_InserisciRigaAllestimentoInTransito")
                    End If
                End If
            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern with a second connection: DBDataTransRead only gets the connection
    ''' string here, is passed on as the read connection, and is closed on both paths.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(ByVal ChiaveAllestimento As Integer, ByVal ChiaveDDT As Integer, ByVal dataDDT As Integer, ByVal IfRiapriAllestimento As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBDataTransRead As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBDataTransRead.ConnectionString = Login.DBAziendaString
            ' A False result becomes an exception so the write transaction is rolled back.
            If Not AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(DBDataTransRead, DBdata, DBdataTran, ChiaveAllestimento, ChiaveDDT, dataDDT, IfRiapriAllestimento) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita")

            DBdataTran.Commit()
            DBdata.Close()
            DBDataTransRead.Close()


            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBDataTransRead.State <> ConnectionState.Closed Then DBDataTransRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header by key and hands it to the overload that takes the header object; an
    ''' unknown key aborts with False.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal ChiaveDDT As Integer, ByVal dataDDT As Integer, ByVal IfRiapriAllestimento As Boolean) As Boolean
        Try
            Dim objAllVen As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
            If objAllVen.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)

            If Not AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, objAllVen, ChiaveDDT, dataDDT, IfRiapriAllestimento) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita_KALL_" & ChiaveAllestimento & "_KDD_" & ChiaveDDT)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps ChiaveDDT and IfRiapriAllestimento to a progress state. A positive key gives Completata
    ''' with DataDDT. Key 0 without reopen gives Completata and then deletes the preparation. Key 0
    ''' with reopen gives NonIniziata with date 0. A negative key matches no branch and keeps
    ''' NonIniziata with the given date.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objAllVen As FunzioniAllestimentiVendita.TestataAllestimentoVendita, ByVal ChiaveDDT As Integer, ByVal DataDDT As Integer, ByVal IfRiapriAllestimento As Boolean) As Boolean
        Try
            Dim wAvazamentoBoll As FunzioniAllestimentiVendita.Avanzamento = FunzioniAllestimentiVendita.Avanzamento.NonIniziata
            If ChiaveDDT > 0 Then
                wAvazamentoBoll = FunzioniAllestimentiVendita.Avanzamento.Completata
            ElseIf ChiaveDDT = 0 AndAlso Not IfRiapriAllestimento Then
                wAvazamentoBoll = FunzioniAllestimentiVendita.Avanzamento.Completata
                DataDDT = -1 'MI ARRIVA ZERO PER CHIAVEDDT QUINDI PASSO UNA DATA NULLA PER IL LAST UPDATE
            ElseIf ChiaveDDT = 0 AndAlso IfRiapriAllestimento Then
                wAvazamentoBoll = FunzioniAllestimentiVendita.Avanzamento.NonIniziata
                DataDDT = 0
            End If
            Dim Cmd As New OdbcCommand("", DBdata, DBdataTran)
            Dim Sql As String = "UPDATE dt_allven_head"
            Sql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            Cmd.Parameters.AddWithValue("?", Login.Utente & "")
            Sql = Sql & " PWPROGRAMMA=?,"
            Cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            ' No branch here chooses Parziale, so this method never writes 'P'.
            Select Case wAvazamentoBoll
                Case FunzioniAllestimentiVendita.Avanzamento.Completata
                    Sql = Sql & " AVANZAMENTOBOLLETTAZIONE='C',"
                Case FunzioniAllestimentiVendita.Avanzamento.Parziale
                    Sql = Sql & " AVANZAMENTOBOLLETTAZIONE='P',"
                Case FunzioniAllestimentiVendita.Avanzamento.NonIniziata
                    Sql = Sql & " AVANZAMENTOBOLLETTAZIONE='N',"
            End Select
            ' A negative date leaves DATABOLLETTAZIONE out of the UPDATE, keeping the stored
            ' value; 0 writes 0.
            If DataDDT >= 0 Then
                Sql = Sql & " DATABOLLETTAZIONE=" & DataDDT & ","
            End If
            ' CHIAVEDDT is always written, so key 0 clears any stored document link.
            Sql = Sql & " CHIAVEDDT=" & ChiaveDDT
            Sql = Sql & " WHERE CHIAVE=" & objAllVen.Chiave
            Cmd.CommandText = Sql
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita")

            If ChiaveDDT = 0 AndAlso Not IfRiapriAllestimento Then
                ' The header update runs before the deletion, in the same transaction, so a failed
                ' deletion rolls back both in the caller.
                If Not EliminaAllestimentoVendita(dbDataRead, DBdata, DBdataTran, objAllVen.Chiave) Then Throw New Exception("er_EliminaAllestimentoVendita_" & objAllVen.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
