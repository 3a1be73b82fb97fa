' Copies an existing sales order into a new one, and links or unlinks sales order rows to the rows
' of a programme order. CopiaOrdine loads the customer and billing customer and creates the new
' header. It then copies the original's pickup ranges and re-inserts every row, keeping or
' recalculating prices from the price list. Last it updates the header totals and the document
' counter. The Programmi-Storno methods come in pairs: one overload opens its own connection and
' transaction and commits or rolls back, and the other runs inside a transaction the caller owns.
' Every method logs any exception and returns -1 or False instead of throwing.
Imports System.Linq
Imports System.Web
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniVendita

#Region "copiaOrdine"
    ''' <summary>
    ''' Returns the key of the new order, or -1 on any failure. Writes go through DBdata/DBdataTran,
    ''' while customer data is read through dbDataRead. The catch block does no rollback, so on -1
    ''' the caller must roll back its own transaction to discard the partly built copy. The original
    ''' order is identified only by ChiaveOrdineOriginale; everything else about the new header
    ''' comes from the parameters, not from the original header.
    ''' </summary>
    Public Function CopiaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveOrdineOriginale As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceIntestatario As String, ByVal IndirizzoAlternativo As String, ByVal Valuta As String, _
                                ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String,
                                ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As FunzioniOrdiniVendita.Origine,
                                ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal IDTransazionePayPal As String, ByVal DataConsegnaRichiesta As Integer,
                                ByVal DataConsegnaConfermata As Integer, ByVal Vettore As String,
                                ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal MemorizzaDistintaElos As Boolean, ByVal AbilitaApprovigionamento As Boolean, ByVal ScontoPagamento As Decimal,
                                ByVal BancaCliente As String, ByVal RicalcolaPrezzi As Boolean, ByVal DettagliRitiro As String, ByVal DataOraSpedizione As Date,
                                ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino, ByVal ChiaveListino As Integer,
                                ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim AnagraficaElementi, ClienteFatturazione As FunzioniElementi.AnagraficaElementi
            AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' A blank Codice means the customer was not found, which aborts the copy before
            ' anything is written.
            If If(AnagraficaElementi.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" + CodiceIntestatario)
            ClienteFatturazione = AnagraficaElementi
            ' When the customer bills to another party, that party is loaded separately. Its
            ' consorzio and associazione, and the mega-consorzio derived from it, go onto every
            ' copied row; otherwise the customer itself plays that role.
            If AnagraficaElementi.Codice <> AnagraficaElementi.ClienteFatturazione Then
                ClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, AnagraficaElementi.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If If(ClienteFatturazione.Codice, "").Trim = "" Then Throw New Exception("er_Clientefatt_" + AnagraficaElementi.ClienteFatturazione)
            End If

            Dim MegaConsorzio As String = FunzioniElementi.RecuperaMegaConsorzio(dbDataRead, ClienteFatturazione)
            ' Only Nothing counts as failure here; an empty string is accepted and passed on to
            ' each row.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" + ClienteFatturazione.Codice)
            Dim ListinoFinanziario As String = ""
            ' The financial price list is used only when the customer has financial attributes
            ' (Codice > 0) and a non-blank sale list. Otherwise an empty string goes to the
            ' price-bracket lookup.
            If AnagraficaElementi.AttributiFinanziari.Codice > 0 Then
                If If(AnagraficaElementi.AttributiFinanziari.ListinoVendita, "").Trim <> "" Then ListinoFinanziario = AnagraficaElementi.AttributiFinanziari.ListinoVendita
            End If
            ' The header is always created as approved (Approvazione.Approvato), whatever the
            ' original's state. RicalcolaPrezzi has no effect on the header, only on the rows
            ' below.
            Dim ChiaveOrdine As Integer _
                = CreaTestataOrdineVendita(DBdata, DBdataTran, dbDataRead, NumeroOrdine, DataOrdine, CodiceIntestatario, IndirizzoAlternativo, Valuta,
                                                    CausaleVendita, Descrizione, ModalitaPagamento, Magazzino,
                                                  Pagato, Origine,
                                                  ModalitaConsegna, ModalitaSpedizione, IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione,
                                                  AspettoBeni1, AspettoBeni2, Approvazione.Approvato, ChiaveListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat, "")
            ' A key of zero or less from header creation is treated as failure.
            If ChiaveOrdine <= 0 Then Throw New Exception("er_CreaNuovaOrdineDaRigheInTransito")

            ' Pickup ranges are copied from the original order before any row is inserted, so they
            ' are attached to the new header key.
            If Not AggiungiFasciRitiroAOrdine(dbDataRead, DBdata, DBdataTran, ChiaveOrdine, ChiaveOrdineOriginale) Then Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & ChiaveOrdine)

            ' Rows of the original are read through the writing connection and transaction, not
            ' dbDataRead, so the read sees the same transactional state as the inserts that
            ' follow.
            Dim ListaRigheOrdProg As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdineOriginale, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)
            Dim FunzListini As New FunzioniListini(Login)
            For Each RigaOrdVen As RigaOrdine In ListaRigheOrdProg
                ' Each copied row starts from the original's sale price, discounts and
                ' commissions; the price-list block below may replace them.
                Dim Prezzo As Decimal = RigaOrdVen.Prezzo
                Dim PrezzoVen As Decimal = RigaOrdVen.PrezzoVendita

                Dim PrevSconto1 As Decimal = RigaOrdVen.Sconto1
                Dim PrevSconto2 As Decimal = RigaOrdVen.Sconto2
                Dim PrevSconto3 As Decimal = RigaOrdVen.Sconto3
                Dim PrevSconto4 As Decimal = RigaOrdVen.Sconto4
                Dim PrevSconto5 As Decimal = RigaOrdVen.Sconto5
                Dim PrevSconto6 As Decimal = RigaOrdVen.Sconto6
                Dim PrevSconto7 As Decimal = RigaOrdVen.Sconto7
                Dim PrevSconto8 As Decimal = RigaOrdVen.Sconto8
                Dim PrevSconto9 As Decimal = RigaOrdVen.Sconto9
                Dim PrevScontoNC As Decimal = RigaOrdVen.ScontoNC

                Dim PrevProvvigioneCapozona As Decimal = RigaOrdVen.ProvvigioneCapozona
                Dim PrevProvvigioneAgente As Decimal = RigaOrdVen.ProvvigioneAgente
                Dim PrevProvvigioneNegozio As Decimal = RigaOrdVen.ProvvigioneNegozio

                ' Stays Nothing for non-product rows and for product rows with no active price
                ' bracket; in those cases the original row's values are inserted unchanged.
                Dim ListinoDett As FunzioniListini.ListinoDettagliato = Nothing

                If RigaOrdVen.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti Then
                    ' The price-list validity date is computed per row from the chosen validity
                    ' mode, the new order date and the row's own requested delivery date, so rows
                    ' with different delivery dates can hit different brackets.
                    Dim dataValiditaListino As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, DataOrdine, RigaOrdVen.DataConsegnaRichiesta)
                    ' Looks up the active bracket using product, validity date, sale quantity,
                    ' currency, the customer's hierarchy, financial list, warehouse, sale unit and
                    ' the forced list key.
                    Dim ScaglioneAttivo As FunzioniListini.Scaglione = FunzListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, RigaOrdVen.Prodotto, dataValiditaListino, RigaOrdVen.QuantitaVendita, Valuta, AnagraficaElementi.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, AnagraficaElementi.Codice, AnagraficaElementi.ClienteFatturazione, AnagraficaElementi.CategoriaAppartenenza, AnagraficaElementi.Consorzio, AnagraficaElementi.Associazione, "", False, ListinoFinanziario, Magazzino, RigaOrdVen.UMVendita, ChiaveListino)
                    If ScaglioneAttivo.Chiave > 0 Then
                        ListinoDett = FunzListini.CalcolaListinoDettagliato(ScaglioneAttivo)
                        ' Only with RicalcolaPrezzi set are the sale price, the nine discounts,
                        ' the NC discount and the commissions taken from the list. Without it, the
                        ' bracket is still resolved so that its final real value is stored on the
                        ' row.
                        If RicalcolaPrezzi Then
                            PrezzoVen = ListinoDett.Prezzo
                            PrevSconto1 = ListinoDett.Sconto1
                            PrevSconto2 = ListinoDett.Sconto2
                            PrevSconto3 = ListinoDett.Sconto3
                            PrevSconto4 = ListinoDett.Sconto4
                            PrevSconto5 = ListinoDett.Sconto5
                            PrevSconto6 = ListinoDett.Sconto6
                            PrevSconto7 = ListinoDett.Sconto7
                            PrevSconto8 = ListinoDett.Sconto8
                            PrevSconto9 = ListinoDett.Sconto9
                            PrevScontoNC = ListinoDett.ScontoNC
                            ' The three commission variables are handed to CalcolaProvvigioni
                            ' together with the bracket and the customer's capozona, agent and
                            ' shop. A False result aborts the whole copy.
                            If Not FunzListini.CalcolaProvvigioni(DBdata, DBdataTran, ScaglioneAttivo, AnagraficaElementi, AnagraficaElementi.AttributiFinanziari, AnagraficaElementi.Capozona, PrevProvvigioneCapozona, AnagraficaElementi.Agente, PrevProvvigioneAgente, AnagraficaElementi.Negozio, PrevProvvigioneNegozio) Then Throw New Exception("er_CalcolaProvvigioni")
                        End If
                    End If

                End If
                ' The base price is rebuilt from the sale-unit price, so the original row's stored
                ' Prezzo is not carried over.
                Prezzo = PrezzoVen

                ' The unit conversion applies only when the UTILIZZAUMVENDITA company parameter
                ' exists, is non-blank and parses as True, and only on product rows. Text that
                ' Boolean.Parse cannot read throws, and the copy returns -1.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaOrdVen.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti Then
                    Dim UMProdotto As FunzioniProdotti.UMProdotto
                    UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(RigaOrdVen.Prodotto, RigaOrdVen.UMVendita, True, 0)
                    If If(UMProdotto.UM, "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaOrdVen.Prodotto & "_" & RigaOrdVen.UMVendita)
                    ' Converts the sale-unit price to the base unit by multiplying by the unit's
                    ' factor. For example, PrezzoVen 2.50 with Valore 12 gives Prezzo 30.
                    Prezzo = Prezzo * UMProdotto.Valore
                End If

                ' The row is stored with both the base quantity and price (Quantita, Prezzo) and
                ' the sale-unit quantity and price (QuantitaVendita, PrezzoVen). Billing party,
                ' agents and area manager come from the current customer record, not from the
                ' original row.
                Dim KrigaOrdine As Integer = InserisciRigaOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine, CodiceIntestatario, AnagraficaElementi.ClienteFatturazione,
                                               RigaOrdVen.DataConsegnaRichiesta, RigaOrdVen.DataConsegnaConfermata, RigaOrdVen.ChiaveRigaOfferta, RigaOrdVen.ChiaveOfferta, CausaleVendita, Magazzino,
                                               Valuta, RigaOrdVen.TipoProdotto, RigaOrdVen.TipoRiga, RigaOrdVen.Prodotto, RigaOrdVen.UnitaMisura, RigaOrdVen.Quantita,
                                               Prezzo, PrevSconto1, PrevSconto2, PrevSconto3, PrevSconto4, PrevSconto5, PrevSconto6, PrevSconto7, PrevSconto8, PrevSconto9, PrevScontoNC,
                                               RigaOrdVen.Riferimenti, RigaOrdVen.DataRiferimenti, "", False, RigaOrdVen.CodiceIva, RigaOrdVen.UtenteProprietario,
                                               AnagraficaElementi.Capozona, PrevProvvigioneCapozona, AnagraficaElementi.Agente, PrevProvvigioneAgente, AnagraficaElementi.Negozio,
                                               PrevProvvigioneNegozio, 0, RigaOrdVen.DistintaBase, RigaOrdVen.Coupon, RigaOrdVen.Commessa, RigaOrdVen.Omaggio, MemorizzaDistintaElos, False, AbilitaApprovigionamento, "", False, True,
                                               0, 0, RigaOrdVen.DescrizioneProdotto, ClienteFatturazione.Consorzio, ClienteFatturazione.Associazione,
                                               AnagraficaElementi.AreaManager, 0, MegaConsorzio, RigaOrdVen.UMVendita, RigaOrdVen.QuantitaVendita, PrezzoVen, False, 0, True, ListinoDett.ValoreFinaleReale, 0)
                ' Zero or less means the row insert failed, which aborts the copy.
                If KrigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita")

                ' Only notes of type Utente or Referenza are copied, and both are inserted as
                ' Utente notes. Their ORDINE code is converted with CBool, so a value CBool cannot
                ' read throws.
                For Each NotaRiga As FunzioniCommenti.Nota In RigaOrdVen.ListaNote
                    If NotaRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse NotaRiga.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then
                        If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, KrigaOrdine, ChiaveOrdine, NotaRiga.pa, FunzioniCommenti.TipoNota.Utente, CBool(NotaRiga.CampiCodice("ORDINE")), False, False, False, False, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                Next
                ' For product rows, the original row's reference (looked up by the original row
                ' key) is attached to the new row key. Then the warehouse commitments for that
                ' product and warehouse are recalculated, once per row even when several rows
                ' share them.
                If RigaOrdVen.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti Then
                    Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                    Dim ReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DBdata, DBdataTran, RigaOrdVen.Chiave)
                    If ReferenzaRiga.Chiave > 0 Then
                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, KrigaOrdine, ReferenzaRiga.CodiceReferenza, ReferenzaRiga.DescrizioneReferenza, ReferenzaRiga.Etichette, ReferenzaRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & KrigaOrdine)
                    End If

                    If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, RigaOrdVen.Prodotto, Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaOrdVen.Prodotto & "_" & Magazzino)
                End If
            Next
            ' Header totals are refreshed only after every row has been inserted.
            If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_" & ChiaveOrdine)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The sale reason is reloaded to obtain its type, which selects the numbering
            ' configuration for ORDVEN documents.
            Dim CausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            If (If(CausaleVen.Codice, "").Trim = "") Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            Dim PegasoWeb As New FunzioniPegasoWeb(Login)
            ' Takes the first entry of the returned collection's values as the numbering
            ' configuration list. An empty result throws there and the copy returns -1.
            Dim CLista As ArrayList = PegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVen.TipoCausale, CausaleVen.Codice).Values(0)
            If (CLista.Count <= 0) Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDVEN")
            ' The first four characters of the order date's decimal text are passed as the counter
            ' period. A DataOrdine with fewer than four digits makes Substring throw.
            If Not SettaContatoreNumeroOrdineVendita(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), CLista) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            Return ChiaveOrdine
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return -1
        End Try

    End Function
#End Region

#Region "Programmi-Storno"
    ''' <summary>
    ''' Standalone wrapper that opens a connection on DBAziendaString and runs the update in one
    ''' transaction of its own. It commits on success and rolls back on failure. It works on KRowOrd
    ''' with no row excluded.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ByVal ChiaveRiga As Integer, ByVal KRowOrd As Integer) As Boolean
        Dim DbConn As New System.Data.Odbc.OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing
        Try
            DbConn.ConnectionString = Login.DBAziendaString
            DbConn.Open()
            DbTrans = DbConn.BeginTransaction

            If Not AggiornaQuantitaProgrammaDaOrdine(DbConn, DbTrans, KRowOrd, 0) Then Throw New Exception("Er_Edit")

            DbTrans.Commit()
            DbConn.Close()
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            Return False
        Finally
            ' Closes the connection on every path, including after a rollback, since the success
            ' path closes it only before returning.
            If DbConn.State <> ConnectionState.Closed Then DbConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the delivery progress of row KRowOrd inside the caller's transaction.
    ''' KRowOrdDaEscl is passed through unchanged and defaults to 0.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRowOrd As Integer, Optional ByVal KRowOrdDaEscl As Integer = 0) As Boolean
        Try
            If Not aggAvanzBolleRigaOrdVen(DBdata, DBdataTran, KRowOrd, True, True, KRowOrdDaEscl) Then Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & KRowOrd)
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper: opens its own connection and transaction, and commits only if exactly
    ''' one row was updated.
    ''' </summary>
    Public Function AggiornaRigaOrdineVenditaChiaviProgramma(ByVal ChiaveRiga As Integer, ByVal ChiaveProgrammaVendita As Integer, ByVal ChiaveRigaProgrammaVendita As Integer) As Boolean

        Dim DbConn As New System.Data.Odbc.OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing
        Try
            DbConn.ConnectionString = Login.DBAziendaString
            DbConn.Open()
            DbTrans = DbConn.BeginTransaction
            If Not AggiornaRigaOrdineVenditaChiaviProgramma(DbConn, DbTrans, ChiaveRiga, ChiaveProgrammaVendita, ChiaveRigaProgrammaVendita) Then Throw New Exception("Er_AggiornaRigaOrdineVenditaChiaviProgramma_" & ChiaveRiga)
            DbTrans.Commit()
            DbConn.Close()
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            Return False
        Finally
            If DbConn.State <> ConnectionState.Closed Then DbConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes the programme order key and programme row key onto one sales order row. Passing 0 and
    ''' 0 clears the link, which is how ScollegaProgramma uses it.
    ''' </summary>
    Public Function AggiornaRigaOrdineVenditaChiaviProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveProgrammaVendita As Integer, ByVal ChiaveRigaProgrammaVendita As Integer) As Boolean
        Try
            Dim ssql As String = "UPDATE dt_ordven_rows SET"
            ssql &= " CHIAVEORDPRGORI=" & ChiaveProgrammaVendita & ","
            ssql &= " CHIAVERIGAPRGORI=" & ChiaveRigaProgrammaVendita
            ssql &= " WHERE CHIAVE=" & ChiaveRiga

            Dim Dbcommand As OdbcCommand = Nothing
            ' Works both with and without a surrounding transaction; a command on a connection
            ' that has an open transaction must be enlisted in it.
            If DBdataTran Is Nothing Then
                Dbcommand = New OdbcCommand(ssql, DBdata)
            Else
                Dbcommand = New OdbcCommand(ssql, DBdata, DBdataTran)
            End If
            ' Exactly one affected row is required. A key that matches no row returns False, just
            ' like a database error.
            If Dbcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaRigaOrdineVenditaChiaviProgramma_" & ChiaveRiga)
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone wrapper around the transactional unlink overload, with commit on success and
    ''' rollback on failure.
    ''' </summary>
    Public Function ScollegaProgramma(ByVal kRigaProgram As Integer, ByVal kRigaOrd As Integer) As Boolean
        Dim DbConn As New System.Data.Odbc.OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing
        Try
            DbConn.ConnectionString = Login.DBAziendaString
            DbConn.Open()
            DbTrans = DbConn.BeginTransaction

            If Not ScollegaProgramma(DbConn, DbTrans, kRigaProgram, kRigaOrd) Then Throw New Exception("er_ScollegaProgramma_" & kRigaProgram & "_" & kRigaOrd)
            DbTrans.Commit()
            DbConn.Close()
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            Return False
        Finally
            If DbConn.State <> ConnectionState.Closed Then DbConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Links sales order row KrigaOrdine to programme row kRigaProgramma. The order row takes the
    ''' programme's price, discounts, warehouse, reminder, free-goods flag, description and
    ''' promotion, but keeps its own quantities, dates, agents and commissions. Then the link keys
    ''' are written and progress and stock commitments are recomputed. AggiornaTestata is forwarded
    ''' so the caller can decide whether the order header is refreshed.
    ''' </summary>
    Public Function CollegaAProgramma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KrigaOrdine As Integer, ByVal kRigaProgramma As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' The programme row is read with notes as text box content and the order row with
            ' notes as HTML; both must exist or nothing is changed.
            Dim RigaProgr As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, kRigaProgramma, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If (RigaProgr.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & kRigaProgramma)
            Dim RigaOrdProg As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, KrigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If (RigaOrdProg.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & KrigaOrdine)

            ' The order header supplies the billing customer used to resolve VAT treatment.
            Dim testOrd As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, RigaOrdProg.ChiaveOrdine)
            If (testOrd.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaOrdProg.ChiaveOrdine)
            Dim AssoggettamentoIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim FunzioniListini As New FunzioniListini(Login)
            ' VAT treatment depends on the order row's type. Product rows pass the product code
            ' (or "" when blank) in the product position. Fisso rows pass the code in the
            ' following position. Any other type passes neither. The free-goods flag always comes
            ' from the programme row.
            Select Case RigaOrdProg.TipoRiga
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti
                    If If(RigaOrdProg.Prodotto, "").Trim <> "" Then
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, DBDataTran, testOrd.ClienteFatturazione, If(RigaOrdProg.Prodotto, ""), "", 0, RigaProgr.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    Else
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, DBDataTran, testOrd.ClienteFatturazione, "", "", 0, RigaProgr.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    End If
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Fisso
                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, DBDataTran, testOrd.ClienteFatturazione, "", RigaOrdProg.Prodotto, 0, RigaProgr.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                Case Else
                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, DBDataTran, testOrd.ClienteFatturazione, "", "", 0, RigaProgr.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
            End Select

            Dim PrezzoUnitario As Decimal = RigaProgr.Prezzo

            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaOrdProg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti Then
                Dim funzProdotti As New FunzioniProdotti(Login)
                Dim UMProdotto As FunzioniProdotti.UMProdotto
                UMProdotto = funzProdotti.RecuperaUMProdottoDaProdUM(RigaOrdProg.Prodotto, RigaOrdProg.UMVendita, True, 0)
                If If(UMProdotto.UM, "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaOrdProg.Prodotto & "_" & RigaOrdProg.UMVendita)
                ' Reverse of the conversion in CopiaOrdine: the base-unit price is divided by the
                ' unit factor. For example, Prezzo 30 with Valore 12 gives 2.50 per sale unit.
                ' This runs only under the same UTILIZZAUMVENDITA condition and only for product
                ' rows.
                PrezzoUnitario = PrezzoUnitario / UMProdotto.Valore
            End If
            If Not ModificaRigaOrdineVendita(DBData, DBDataTran, RigaOrdProg.Chiave, RigaOrdProg.Prodotto, RigaOrdProg.DataConsegnaRichiesta, RigaOrdProg.DataConsegnaConfermata,
                                             RigaOrdProg.UnitaMisura, RigaOrdProg.Quantita, RigaProgr.Prezzo,
                                             RigaProgr.Sconto1, RigaProgr.Sconto2, RigaProgr.Sconto3, RigaProgr.Sconto4, RigaProgr.Sconto5, RigaProgr.Sconto6, RigaProgr.Sconto7, RigaProgr.Sconto8, RigaProgr.Sconto9, RigaProgr.ScontoNC,
                                             AssoggettamentoIva.Codice, RigaOrdProg.Riferimenti, RigaOrdProg.DataRiferimenti,
                                             RigaOrdProg.Capozona, RigaOrdProg.ProvvigioneCapozona, RigaOrdProg.Agente, RigaOrdProg.ProvvigioneAgente, RigaOrdProg.Negozio, RigaOrdProg.ProvvigioneNegozio, RigaProgr.Magazzino, RigaProgr.Sollecito, RigaProgr.Omaggio,
                                             True, True, AggiornaTestata, RigaOrdProg.DataAcquisizione, RigaProgr.DescrizioneProdotto,
                                             RigaProgr.Promozione, Convert.ToBoolean(RigaProgr.RicalcoloPrzNetto), RigaOrdProg.DataConsegnaStampa, RigaOrdProg.UMVendita, RigaOrdProg.QuantitaVendita,
                                             PrezzoUnitario, RigaOrdProg.Commessa, RigaOrdProg.Valuta, RigaProgr.PrezzoNettoListino, 0) Then Throw New Exception("er_modificaRigaOrdine_" & RigaOrdProg.Chiave)
            ' The order row stores the programme row's order key and row key, which is what ties
            ' the two rows together.
            If Not AggiornaRigaOrdineVenditaChiaviProgramma(DBData, DBDataTran, RigaOrdProg.Chiave, RigaProgr.ChiaveOrdine, RigaProgr.Chiave) Then Throw New Exception("er_AggiornaRigaOrdineVenditaChiaviProgramma_" & KrigaOrdine)

            ' Progress is recomputed on the programme row, not on the order row, after the link
            ' keys are written.
            If Not aggAvanzBolleRigaOrdVen(DBData, DBDataTran, RigaProgr.Chiave, True, True, 0) Then Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & RigaProgr.Chiave)
            ' Called with False for the link direction; its result is not checked, so it cannot
            ' abort the link.
            SpostaRichiesteProgrammiOrdini(DBData, DBDataTran, RigaProgr, RigaOrdProg, False)
            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
            ' Commitments are recalculated for the programme row's product and warehouse.
            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBData, DBDataTran, RigaProgr.Prodotto, RigaProgr.Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaProgr.Prodotto & "_" & RigaProgr.Magazzino)
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks order row kRigaOrd from programme row kRigaProgram inside the caller's transaction.
    ''' Both rows must exist.
    ''' </summary>
    Public Function ScollegaProgramma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal kRigaProgram As Integer, ByVal kRigaOrd As Integer) As Boolean
        Try
            Dim RigaProgr As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, kRigaProgram, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If (RigaProgr.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & kRigaProgram)

            Dim RigaOrd As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, kRigaOrd, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If (RigaOrd.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & kRigaOrd)

            ' The link keys are cleared before progress is recomputed, so the recomputation on the
            ' programme row runs against the unlinked state.
            If Not AggiornaRigaOrdineVenditaChiaviProgramma(DBData, DBDataTran, kRigaOrd, 0, 0) Then Throw New Exception("er_AggiornaRigaOrdineVenditaChiaviProgramma_" & kRigaOrd)

            If Not aggAvanzBolleRigaOrdVen(DBData, DBDataTran, RigaProgr.Chiave, True, True, 0) Then Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & RigaProgr.Chiave)


            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
            ' Unlike CollegaAProgramma, stock commitments are recalculated before
            ' SpostaRichiesteProgrammiOrdini is called, here with True for the unlink direction.
            ' Its result is again not checked.
            If Not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBData, DBDataTran, RigaProgr.Prodotto, RigaProgr.Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & RigaProgr.Prodotto & "_" & RigaProgr.Magazzino)
            SpostaRichiesteProgrammiOrdini(DBData, DBDataTran, RigaProgr, RigaOrd, True)
            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
