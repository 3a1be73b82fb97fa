' Creates a sales delivery note (DDT) from a sales order, and edits or deletes packaging records
' attached to rows of in-transit delivery notes. The public overloads open their own connections
' and transactions, call the overload that takes a caller-owned connection, commit on success and
' roll back on failure. The worker overloads never commit or roll back. They report failure only
' through their result (False or 0) after logging, so each caller must check the result and throw
' to abort the whole transaction. Creating a DDT builds an allestimento from the order, then
' copies header, notes, rows and packaging into the DDT, tracks stock that goes negative, and
' updates progress, numbering and notifications.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits. It returns True on success. On any
    ''' exception it logs and falls through the Catch, so VB returns the default False. The caller
    ''' must then roll back, because the update may already have been applied.
    ''' </summary>
    Public Function ModificaImballoRigaDDTInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer, _
                                                   ByVal QuantitaImballi As Decimal, _
                                                   ByVal QuantitaAssegnata As Decimal, _
                                                   ByVal AggiornaRigaInTransito As Boolean) As Boolean

        Try
            Dim ImballoDaModificare As ImballoRigaDDTInTransito
            Dim strSQL As String
            Dim sqlCommand As OdbcCommand

            ' The record is read before the update so its parent DDT row key is available for the
            ' optional refresh below. A Chiave of zero or less means the packaging key was not
            ' found.
            ImballoDaModificare = RecuperaImballoRigaDDTInTransito(DBdata, DBdataTran, ChiaveImballo)

            If ImballoDaModificare.Chiave <= 0 Then Throw New Exception("er_RecuperaImballoRigaDDTInTransito")

            strSQL = "UPDATE dt_ddtven_tran_imb"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' Values are rounded to four decimals and embedded as literals, with any comma swapped
            ' for a dot so the SQL text does not depend on the culture's decimal separator. For
            ' example, 12.34567 rounds to 12.3457, which an Italian culture prints as "12,3457";
            ' the Replace turns it into "12.3457".
            strSQL = strSQL & " QUANTITAIMBALLI=" & System.Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " QUANTITAASSEGNATA=" & System.Math.Round(QuantitaAssegnata, 4).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveImballo
            sqlCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these two AddWithValue calls must stay in the
            ' same order as the two ? marks above. The If operator substitutes an empty string
            ' when the login value is Nothing.
            sqlCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            sqlCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. Zero means the record disappeared between the read and
            ' the update, which is treated as a failure.
            If sqlCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaImballoRigaDDT")

            If AggiornaRigaInTransito Then
                ' Recomputes the parcel count of the owning DDT row from its packaging. The caller
                ' passes False when it plans to do this once after several edits.
                If Not AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, ImballoDaModificare.ChiaveRigaDDT) Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point. It owns its connection and transaction, commits only if the worker
    ''' overload succeeds, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function EliminaImballoRigaDDTInTransito(ByVal ChiaveImballo As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The worker reports failure as False rather than throwing, so this throw is what
            ' routes control to the rollback.
            If Not EliminaImballoRigaDDTInTransito(DBdata, DBdataTran, ChiaveImballo, AggiornaRigaInTransito) Then Throw New Exception("er_EliminaImballoRigaDDTInTransito")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' On success the connection is already closed above. This check closes it only on the
            ' failure path.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Worker overload for deletion, inside the caller's transaction. It returns True on success,
    ''' or logs and returns the default False.
    ''' </summary>
    Public Function EliminaImballoRigaDDTInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean

        Dim ImballoDaEliminare As ImballoRigaDDTInTransito

        Try
            ' The record is loaded before deletion because its DDT row key is needed for the
            ' parcel refresh, and it cannot be read back once the row is gone.
            ImballoDaEliminare = RecuperaImballoRigaDDTInTransito(DBdata, DBdataTran, ChiaveImballo)
            If ImballoDaEliminare.Chiave <= 0 Then Throw New Exception("er_RecuperaImballoRigaDDTInTransito")

            Dim Campi As System.Collections.Specialized.StringCollection
            Campi = New System.Collections.Specialized.StringCollection
            Campi.Add("CHIAVE=" & ChiaveImballo)

            ' The delete condition is passed as "CHIAVE=<key>" strings. Exactly one deleted row
            ' counts as success.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_tran_imb", Campi, True) <> 1 Then Throw New Exception("er_EliminaImballoRigaDDTInTransito")

            If AggiornaRigaInTransito Then
                If Not AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, ImballoDaEliminare.ChiaveRigaDDT) Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point. It returns the key of the new DDT header, or 0 when anything fails,
    ''' in which case both transactions are rolled back.
    ''' </summary>
    Public Function CreaDDTDaOrdineVendita(ByVal ChiaveOrdineVendita As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, _
                                           ByVal Intestatario As String, _
                                           ByVal ClienteFatturazione As String, _
                                           ByVal IndirizzoAlternativo As String, _
                                           ByVal CausaleVendita As String, _
                                           ByVal ModalitaPagamento As String, _
                                           ByVal Valuta As String, _
                                           ByVal AspettoEsterioreDeiBeni1 As String, _
                                           ByVal AspettoEsterioreDeiBeni2 As String, _
                                           ByVal TotaleColli As Integer, _
                                           ByVal Pallet As Integer, _
                                           ByVal DataOraSpedizione As Date, _
                                           ByVal Vettore As String, _
                                           ByVal Vettore2 As String, _
                                           ByVal ContattoRifFatturazione As Integer, _
                                           ByVal ContattoRifSpedizione As Integer, _
                                           ByVal BancaAppoggio As String, _
                                           ByVal OrigineMerce As String, _
                                           ByVal DettagliRitiro As String, _
                                           ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean, _
                                           ByVal ComportamentoKitMellalia As Boolean, _
                                           ByVal MemorizzaDistintaMellalia As Boolean, _
                                           ByVal ScontoPagamento As Decimal, _
                                           ByVal BancaCliente As String, _
                                           ByVal ModalitaConsegna As String, _
                                           ByVal ModalitaSpedizione As String, _
                                           ByVal TipoSped As String, _
                                           ByVal PrelieviAutomaticiLotti As Boolean, _
                                           ByVal ColliSfusi As Integer, _
                                           ByVal DataConsegnaReale As Date, _
                                           ByVal CalcolaDefaultBlocchi As Boolean, _
                                           ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        Dim CHIAVEDDTVENDITA As Integer
        Dim DBdataDDT As New System.Data.Odbc.OdbcConnection
        Dim DBdataDDTTran As OdbcTransaction = Nothing

        ' The archive database gets its own connection and transaction, committed or rolled back
        ' together with the company database one.
        Dim DBArchivio As New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        ' This connection has no transaction and is used by the worker for lookups made outside
        ' the write transaction.
        Dim DBdataRead As New System.Data.Odbc.OdbcConnection

        Try

            DBdataDDT.ConnectionString = Login.DBAziendaString
            DBdataDDT.Open()
            DBdataDDTTran = DBdataDDT.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            CHIAVEDDTVENDITA = CreaDDTDaOrdineVendita(DBdataDDT, DBdataDDTTran, DBdataRead, DBArchivio, DBArchivioTran, ChiaveOrdineVendita, NumeroDDT, DataDDT, Intestatario, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, TotaleColli, Pallet, DataOraSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, DettagliRitiro, AggiornaAvanzamentoTestataOrdineVendita, ComportamentoKitMellalia, MemorizzaDistintaMellalia, ScontoPagamento, BancaCliente, ModalitaConsegna, ModalitaSpedizione, TipoSped, PrelieviAutomaticiLotti, ColliSfusi, DataConsegnaReale, CalcolaDefaultBlocchi, BlkDDTInFat)

            ' The worker returns 0 on failure instead of throwing, so this throw triggers the
            ' rollback of both transactions.
            If CHIAVEDDTVENDITA <= 0 Then Throw New Exception("er_CreaDDToDaOrdineVendita")

            DBArchivioTran.Commit()
            ' Clearing the reference stops the Catch block from trying to roll back a transaction
            ' that is already committed.
            DBArchivioTran = Nothing
            DBArchivio.Close()

            DBdataDDTTran.Commit()
            DBdataDDT.Close()
            DBdataRead.Close()

            Return CHIAVEDDTVENDITA
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Each rollback runs only if its transaction was started, so a failure while opening
            ' the first connection skips both.
            If DBdataDDTTran IsNot Nothing Then DBdataDDTTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBdataDDT.State <> ConnectionState.Closed Then DBdataDDT.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try

    End Function


    ''' <summary>
    ''' Worker overload. The caller owns both transactions, and no commit or rollback happens here.
    ''' It returns the new DDT header key, or logs and returns 0 so the caller can roll back.
    ''' </summary>
    Public Function CreaDDTDaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdineVendita As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, _
                                           ByVal Intestatario As String, _
                                           ByVal ClienteFatturazione As String, _
                                           ByVal IndirizzoAlternativo As String, _
                                           ByVal CausaleVendita As String, _
                                           ByVal ModalitaPagamento As String, _
                                           ByVal Valuta As String, _
                                           ByVal AspettoEsterioreDeiBeni1 As String, _
                                           ByVal AspettoEsterioreDeiBeni2 As String, _
                                           ByVal TotaleColli As Integer, _
                                           ByVal Pallet As Integer, _
                                           ByVal DataOraSpedizione As Date, _
                                           ByVal Vettore As String, _
                                           ByVal Vettore2 As String, _
                                           ByVal ContattoRifFatturazione As Integer, _
                                           ByVal ContattoRifSpedizione As Integer, _
                                           ByVal BancaAppoggio As String, _
                                           ByVal OrigineMerce As String, _
                                           ByVal DettagliRitiro As String, _
                                           ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean, _
                                           ByVal ComportamentoKitMellalia As Boolean, _
                                           ByVal MemorizzaDistintaMellalia As Boolean, _
                                           ByVal ScontoPagamento As Decimal, _
                                           ByVal BancaCliente As String, _
                                           ByVal ModalitaConsegna As String, _
                                           ByVal ModalitaSpedizione As String, _
                                           ByVal TipoSped As String, _
                                           ByVal PrelieviAutomaticiLotti As Boolean, _
                                           ByVal ColliSfusi As Integer, _
                                           ByVal DataConsegnaReale As Date, _
                                           ByVal CalcolaDefaultBlocchi As Boolean, _
                                           ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        Try

            Dim DocDaMagazzino As New FunzioniMagazzino(Login)
            Dim GestioneRigheAllest As New FunzioniMagazzino(Login)
            Dim OV As New FunzioniOrdiniVendita(Login)
            Dim Elementi As New FunzioniElementi(Login)

            Dim testataOV As FunzioniOrdiniVendita.TestataOrdineVendita
            Dim InformazioniAllestimento As FunzioniAllestimentiVendita
            Dim CHIAVETESTATAAllestimentoVendita As Integer
            Dim informazioniTestataAllest As FunzioniAllestimentiVendita.TestataAllestimentoVendita
            Dim CHIAVETESTATADDTVendita As Integer
            Dim ListaNoteFromOrder As ArrayList
            Dim datiAnagraficiDID As FunzioniElementi.AnagraficaElementi
            Dim DatiAnagraficiCF As FunzioniElementi.AnagraficaElementi
            Dim MegaConsorzio As String

            ' The order header must exist, and its warehouse becomes the warehouse of the DDT
            ' header.
            testataOV = OV.RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdineVendita)
            If testataOV.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            InformazioniAllestimento = New FunzioniAllestimentiVendita(Login)

            ' The allestimento is built inside the same transaction, so a later failure rolls it
            ' back together with the DDT.
            CHIAVETESTATAAllestimentoVendita = InformazioniAllestimento.CreaAllestimentoDaOrdineVendita(DBdata, DBdataTran, ChiaveOrdineVendita, False, "", TipoSped, True)
            If CHIAVETESTATAAllestimentoVendita <= 0 Then Throw New Exception("er_CreaAllestimenetoDaOrdineVendita")

            ' The allestimento header is read back to take its route (Rotta), which is copied onto
            ' the DDT header.
            informazioniTestataAllest = InformazioniAllestimento.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CHIAVETESTATAAllestimentoVendita)

            If informazioniTestataAllest.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & CHIAVETESTATAAllestimentoVendita)
            End If

            CHIAVETESTATADDTVendita = CreaTestataDDTVendita(DBdata, DBdataTran, NumeroDDT, DataDDT, Intestatario, ClienteFatturazione, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, testataOV.Magazzino, ModalitaConsegna, ModalitaSpedizione, TotaleColli, Pallet, DataOraSpedizione, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, DettagliRitiro, ScontoPagamento, BancaCliente, False, TipoSped, 0, 0, 0, 0, ColliSfusi, DataConsegnaReale, informazioniTestataAllest.Rotta, 0, CalcolaDefaultBlocchi, BlkDDTInFat)

            If CHIAVETESTATADDTVendita <= 0 Then Throw New Exception("er_CreaTestataDDTVendita")

            ' Header notes defined on the recipient's master record are attached before the notes
            ' copied from the order.
            If Not InserisciNoteTestataDaElemento(DBdata, DBdataTran, CHIAVETESTATADDTVendita, Intestatario, ChiaveOrdineVendita, "") Then Throw New Exception("er_InserisciNoteTestataDaElemento_" & Intestatario)

            ListaNoteFromOrder = OV.RecuperaNoteTestataOrdineVendita(dbDataRead, ChiaveOrdineVendita, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

            ' A Nothing list signals a read failure. An empty list is valid and simply copies no
            ' notes.
            If ListaNoteFromOrder Is Nothing Then Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & ChiaveOrdineVendita)

            For Each Nota As FunzioniCommenti.Nota In ListaNoteFromOrder
                ' Only order notes whose RIPORTADDTVEN flag evaluates to True are carried onto the
                ' DDT. Their position, topic, expiry, type and the other carry-over flags are
                ' copied along with them.
                If Nota.CampiCodice.Item("RIPORTADDTVEN") Then

                    If Not InserisciNotaTestataDDTVendita(DBdata, DBdataTran, CHIAVETESTATADDTVendita, Nota.pa, Nota.CampiCodice.Item("POSIZIONE"), Nota.CampiCodice.Item("RIPORTADDTVEN"), Nota.CampiCodice.Item("ARGOMENTONOTA"), _
                                                                            Nota.CampiCodice.Item("DATASCADENZA"), _
                                                                            Nota.CampiCodice.Item("TIPONOTA"), _
                                                                            Nota.Chiave, _
                                                                            Nota.CampiCodice.Item("RIPORTAPKLIST"), _
                                                                            Nota.CampiCodice.Item("RIPORTAFATVEN"), _
                                                                            Nota.CampiCodice.Item("RIPORTADOCTRA")) Then
                        Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & CHIAVETESTATAAllestimentoVendita)
                    End If
                End If

            Next

            ' A blank Codice means the recipient was not found.
            datiAnagraficiDID = Elementi.PrelevaAnagraficaElementi(dbDataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, True, False, False)

            If Trim(datiAnagraficiDID.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' When the recipient bills to itself, the same record is reused. Otherwise the billing
            ' customer is loaded separately, and its consortium and association values go on every
            ' DDT row.
            DatiAnagraficiCF = datiAnagraficiDID
            If datiAnagraficiDID.Codice <> datiAnagraficiDID.ClienteFatturazione Then
                DatiAnagraficiCF = Elementi.PrelevaAnagraficaElementi(dbDataRead, datiAnagraficiDID.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If Trim(DatiAnagraficiCF.Codice) = "" Then
                    Throw New Exception("er_Clientefatt_" & datiAnagraficiDID.ClienteFatturazione)
                End If
            End If

            MegaConsorzio = Elementi.RecuperaMegaConsorzio(dbDataRead, DatiAnagraficiCF)

            ' Only Nothing is treated as a failure, so an empty string passes through to the rows.
            If MegaConsorzio Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & DatiAnagraficiCF.Codice)
            End If

            Dim GiacenzeMagazzinoProdotto As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacenzeMagazzinoProdottoAppoggio As New FunzioniMagazzino.GiacenzaProdottoAMagazzino

            Dim CampiDocumenti As Collections.Generic.Dictionary(Of String, String)
            ' These document settings drive two optional behaviors below: TIPONOTIFICANEGATIVI and
            ' INVIANOTIFICAEVASIONIPARZIALI.
            CampiDocumenti = Utility.GetParameters("GestioneDDTVendita", "", True)

            ' The first two tables are keyed "warehouse-product". The first holds running stock
            ' reduced row by row, and the second holds the stock first read. The last two tables
            ' are keyed by product alone and hold the quantity summed across rows and the pending
            ' notification text.
            Dim tableHashGiacenzeWithProdotto As New Hashtable
            Dim tableHashGiacenzeWithProdottoApp As New Hashtable
            Dim tableSommaQuantitaProdotto As New Hashtable
            Dim tableProdottiDaNotificare As New Hashtable

            ' Rows are read through the write transaction, because the allestimento that owns them
            ' was created in it and is not yet committed.
            Dim righeAllestimento As ArrayList = InformazioniAllestimento.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, CHIAVETESTATAAllestimentoVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, "", False)

            For Each rigaallest As FunzioniAllestimentiVendita.RigaAllestimento In righeAllestimento

                Dim chiaveRigaDDTVen As Integer

                chiaveRigaDDTVen = InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, CHIAVETESTATADDTVendita, NumeroDDT, DataDDT, rigaallest.ChiaveRigaOrdine, _
                                                                        rigaallest.ChiaveOrdine, CausaleVendita, rigaallest.Magazzino, Intestatario, rigaallest.ClienteFatturazione, Valuta, rigaallest.DataConsegnaRichiesta, rigaallest.TipoProdotto, _
                                                                        rigaallest.TipoRiga, rigaallest.Prodotto, rigaallest.UnitaMisura, _
                                                                        rigaallest.Quantita, rigaallest.Prezzo, rigaallest.Sconto1, _
                                                                        rigaallest.Sconto2, rigaallest.Sconto3, rigaallest.Sconto4, _
                                                                        rigaallest.Sconto5, rigaallest.Sconto6, rigaallest.Sconto7, _
                                                                        rigaallest.Sconto8, rigaallest.Sconto9, rigaallest.ScontoNC, rigaallest.Riferimenti, rigaallest.DataRiferimenti, rigaallest.CodiceIva, _
                                                                        rigaallest.Peso, rigaallest.Colli, rigaallest.Capozona, rigaallest.ProvvigioneCapozona, rigaallest.Agente, rigaallest.ProvvigioneAgente, rigaallest.Negozio, rigaallest.ProvvigioneNegozio, "", True, rigaallest.Promozione, rigaallest.DistintaBase, rigaallest.Coupon, rigaallest.Omaggio, False, False, _
                                                                        ComportamentoKitMellalia, MemorizzaDistintaMellalia, False, Nothing, False, rigaallest.DescrizioneProdotto, DatiAnagraficiCF.Consorzio, DatiAnagraficiCF.Associazione, datiAnagraficiDID.AreaManager, False, PrelieviAutomaticiLotti, rigaallest.KKit, _
                                                                        MegaConsorzio, rigaallest.Commessa, rigaallest.UMVendita, rigaallest.QuantitaVendita, rigaallest.PrezzoVendita, True)

                ' A key of zero or less means the row insert failed, and the whole DDT is
                ' abandoned.
                If chiaveRigaDDTVen <= 0 Then
                    Throw New Exception("er_InserisciRigaDDTVendita")
                End If


                ' Negative-stock tracking applies only to product rows, and only when
                ' TIPONOTIFICANEGATIVI is present, not blank, and numerically equal to 3. A
                ' non-numeric setting makes CDbl throw, which fails the DDT creation.
                If rigaallest.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso CampiDocumenti.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso Trim(CampiDocumenti("TIPONOTIFICANEGATIVI")) <> "" AndAlso CDbl(CampiDocumenti("TIPONOTIFICANEGATIVI")) = 3 Then

                    GiacenzeMagazzinoProdotto = New FunzioniMagazzino.GiacenzaProdottoAMagazzino
                    GiacenzeMagazzinoProdottoAppoggio = New FunzioniMagazzino.GiacenzaProdottoAMagazzino

                    ' Stock is read once per warehouse-product pair and then reused from the
                    ' cache. A product appearing on several rows therefore has its cached stock
                    ' reduced by each row's quantity.
                    If tableHashGiacenzeWithProdotto.ContainsKey(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim) Then
                        ' Reusing the cached entry is what lets a product on several rows consume
                        ' the same stock figure cumulatively.
                        GiacenzeMagazzinoProdotto = tableHashGiacenzeWithProdotto.Item(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim)
                    Else
                        GiacenzeMagazzinoProdotto = GestioneRigheAllest.RecuperaGiacenzaProdotto(dbDataRead, rigaallest.Magazzino, rigaallest.Prodotto.Trim, Nothing, Nothing, Nothing, False)
                        tableHashGiacenzeWithProdotto.Add(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim, GiacenzeMagazzinoProdotto)
                        ' The snapshot table is written only here, on first lookup, and is never
                        ' updated afterwards. Its entry supplies the stock figure reported in the
                        ' notification.
                        tableHashGiacenzeWithProdottoApp.Add(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim, GiacenzeMagazzinoProdotto)
                    End If

                    GiacenzeMagazzinoProdottoAppoggio = tableHashGiacenzeWithProdottoApp.Item(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim)

                    ' Worked example: stock 10, with rows of 6 and 7 for the same warehouse and
                    ' product. The running value drops to 4 after the first row and to -3 after
                    ' the second, and only at that point is the product flagged.
                    GiacenzeMagazzinoProdotto.Quantita = GiacenzeMagazzinoProdotto.Quantita - rigaallest.Quantita
                    tableHashGiacenzeWithProdotto.Item(rigaallest.Magazzino & "-" & rigaallest.Prodotto.Trim) = GiacenzeMagazzinoProdotto

                    ' The sum is keyed by product only, so quantities of the same product from
                    ' different warehouses add up. In the example above the sum becomes 6, then
                    ' 13.
                    If tableSommaQuantitaProdotto.ContainsKey(rigaallest.Prodotto.Trim) Then
                        tableSommaQuantitaProdotto.Item(rigaallest.Prodotto.Trim) = tableSommaQuantitaProdotto.Item(rigaallest.Prodotto.Trim) + rigaallest.Quantita
                    Else
                        tableSommaQuantitaProdotto.Add(rigaallest.Prodotto.Trim, rigaallest.Quantita)
                    End If

                    ' A notification is recorded only once the running stock falls below zero.
                    If GiacenzeMagazzinoProdotto.Quantita < 0 Then

                        Dim QuantitaOrdinata As Decimal = 0

                        If tableSommaQuantitaProdotto.ContainsKey(rigaallest.Prodotto.Trim) Then
                            QuantitaOrdinata = tableSommaQuantitaProdotto.Item(rigaallest.Prodotto.Trim)
                        End If

                        ' There is one entry per product, and later rows overwrite it. The
                        ' notification therefore carries the last row's warehouse and the
                        ' cumulative quantity: product;warehouse;;snapshot stock;summed
                        ' quantity;giacenzamagazzino.
                        If tableProdottiDaNotificare.ContainsKey(rigaallest.Prodotto.Trim) Then
                            tableProdottiDaNotificare.Item(rigaallest.Prodotto.Trim) = rigaallest.Prodotto & ";" & rigaallest.Magazzino & ";;" & GiacenzeMagazzinoProdottoAppoggio.Quantita & ";" & QuantitaOrdinata & ";" & "giacenzamagazzino"
                        Else
                            tableProdottiDaNotificare.Add(rigaallest.Prodotto.Trim, rigaallest.Prodotto & ";" & rigaallest.Magazzino & ";;" & GiacenzeMagazzinoProdottoAppoggio.Quantita & ";" & QuantitaOrdinata & ";" & "giacenzamagazzino")
                        End If
                    End If

                End If

                ' Resetting to 0 for each row forces a fresh index lookup for the first packaging
                ' of every row.
                Dim ChiaveImballoRigheAllestimentoPrecedente As Integer
                ChiaveImballoRigheAllestimentoPrecedente = 0

                ' Stays 1 when the packaging table is empty.
                Dim IndiceImballo As Integer = 1

                For Each ImballoRigaAllestimento As FunzioniAllestimentiVendita.ImballoRigaAllestimento In InformazioniAllestimento.RecuperaImballiRigaAllestimento(DBdata, DBdataTran, rigaallest.Chiave)

                    Dim CHIAVEIMBALLORIGA As Integer

                    ' A new packaging index is read only when the packaging key changes from the
                    ' previous item. Consecutive items with the same key therefore share one
                    ' index.
                    If ChiaveImballoRigheAllestimentoPrecedente <> ImballoRigaAllestimento.ChiaveImballo Then
                        Dim strSQL As String
                        Dim sqlCommand As OdbcCommand
                        Dim Risultato As String

                        strSQL = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_rows_imb"
                        sqlCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                        ' Concatenating with "" turns a null MAX, as on an empty table, into an
                        ' empty string, leaving the index unchanged. A maximum of 41 gives an
                        ' index of 42.
                        Risultato = sqlCommand.ExecuteScalar & ""

                        If Risultato.Trim <> "" Then
                            IndiceImballo = Integer.Parse(Risultato) + 1
                        End If
                    End If


                    CHIAVEIMBALLORIGA = InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, chiaveRigaDDTVen, CHIAVETESTATADDTVendita, IndiceImballo, ImballoRigaAllestimento.CodiceGruppoImballi, _
                                                                        ImballoRigaAllestimento.CodiceComponente, _
                                                                        ImballoRigaAllestimento.QuantitaImballi, _
                                                                        ImballoRigaAllestimento.CapacitaImballo, _
                                                                        ImballoRigaAllestimento.QuantitaAssegnata, _
                                                                        ImballoRigaAllestimento.ScaricoComponente, _
                                                                        ImballoRigaAllestimento.MultiploArrotondamento, _
                                                                        ImballoRigaAllestimento.TipoComponente, _
                                                                        NumeroDDT, DataDDT, Intestatario)

                    ' A key of zero or less means the packaging insert failed, and the whole DDT
                    ' is abandoned.
                    If CHIAVEIMBALLORIGA <= 0 Then Throw New Exception("er_InserisciImballoRigaDDT")

                    ' Remembered so the next item can tell whether it belongs to the same
                    ' packaging index.
                    ChiaveImballoRigheAllestimentoPrecedente = ImballoRigaAllestimento.ChiaveImballo
                Next

            Next

            If CHIAVETESTATAAllestimentoVendita > 0 Then
                ' Links the allestimento header to the new DDT key and date as its delivery-note
                ' progress.
                If Not InformazioniAllestimento.AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, CHIAVETESTATAAllestimentoVendita, CHIAVETESTATADDTVendita, DataDDT, False) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita_KALL_" & CHIAVETESTATAAllestimentoVendita & "_KDDT_" & CHIAVETESTATADDTVendita)

                ' Each order row covered by the allestimento gets its preparation progress
                ' recomputed after the DDT rows exist.
                For Each rigaallest As FunzioniAllestimentiVendita.RigaAllestimento In righeAllestimento
                    If Not OV.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, rigaallest.ChiaveRigaOrdine, False) Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & rigaallest.ChiaveRigaOrdine)
                Next

            End If

            If Not AggiungiFasciRitiroADDT(dbDataRead, DBdata, DBdataTran, CHIAVETESTATADDTVendita) Then Throw New Exception("er_AggiungiFasciRitiroADDT_" & CHIAVETESTATADDTVendita)

            ' Runs only after every row and packaging record has been inserted, so the header
            ' update works on the complete document.
            If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, CHIAVETESTATADDTVendita, True, False) Then Throw New Exception("er_AggiornaTestataDDTVendita")

            If AggiornaAvanzamentoTestataOrdineVendita Then
                ' Optional. The caller decides whether the order header's delivery-note progress
                ' is recalculated.
                If Not OV.AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdineVendita) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")
            End If

            Dim funzAnag As New FunzioniAnagrafiche(Login)
            Dim infoCausale As FunzioniAnagrafiche.CausaleVendita

            infoCausale = funzAnag.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            ' The causale's type is needed to pick the document numbering configuration below. A
            ' blank code means it was not found.
            If Trim(infoCausale.Codice) = "" Then Throw New Exception("er_RecuperaCausaleVendita_" + CausaleVendita)

            Dim qui2220120117 As New FunzioniPegasoWeb(Login)

            Dim ConfNumDocDaModificareDDT As ArrayList = qui2220120117.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, infoCausale.TipoCausale, infoCausale.Codice).Values(0)

            ' An empty configuration list means no DDT numbering applies to this causale, which is
            ' treated as an error.
            If ConfNumDocDaModificareDDT.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")

            ' The first four characters of DataDDT's text are passed as the counter period. A
            ' value with fewer than four digits makes Substring throw, which fails the creation.
            If Not SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumeroDDT, DataDDT.ToString.Substring(0, 4), ConfNumDocDaModificareDDT) Then Throw New Exception("er_SettaContatoreNumeroDDTVendita")

            If tableProdottiDaNotificare.Count > 0 Then
                ' The header is re-read so the notification gets the header as stored, including
                ' values filled in by the updates above.
                Dim InfoDDT As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, CHIAVETESTATADDTVendita)
                If InfoDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & CHIAVETESTATADDTVendita)
                If Not InserisciNotificaNegativi(dbDataRead, DBdata, DBdataTran, tableProdottiDaNotificare, InfoDDT, CampiDocumenti) Then Throw New Exception("er_InserisciNotificaNegativi")
            End If

            ' Boolean.Parse accepts only "True" or "False" text. Any other value throws, and the
            ' DDT creation fails.
            If CampiDocumenti.ContainsKey("INVIANOTIFICAEVASIONIPARZIALI") AndAlso _
                Boolean.Parse(CampiDocumenti.Item("INVIANOTIFICAEVASIONIPARZIALI")) Then
                Dim InfoDDT As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, CHIAVETESTATADDTVendita)
                If InfoDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & CHIAVETESTATADDTVendita)
                ' The partial-fulfillment notification receives a list containing just this one
                ' order.
                If Not InserisciNotificaEvasioniParziali(dbDataRead, DBdata, DBdataTran, New ArrayList From {ChiaveOrdineVendita}, InfoDDT, CampiDocumenti) Then Throw New Exception("er_InserisciNotificaEvasioniParziali")
            End If

            Return CHIAVETESTATADDTVendita

        Catch ex As Exception
            ' No rollback happens here. Returning 0 tells the caller to roll back both
            ' transactions.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function


End Class
