' Turns sales-order rows held in transit into a sales order, copies transit rows onto an existing
' order, and raises the revision of an order header. Each public overload without connection
' arguments opens a write connection with a transaction and a second plain connection for reads.
' It then calls the matching overload that takes those objects, commits on success, rolls back on
' failure and closes both connections in Finally. The overloads that take a connection and
' transaction only work inside the caller's transaction and never commit or roll back. Failures
' are raised as exceptions with er_ codes, logged with the current user, and returned as -1 or
' False. Order creation runs in this order: header, transit rows, pickup slots, sale causale
' lookup, and finally the number counter.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan
Partial Public Class FunzioniOrdiniVendita
    REM Inserire qui le funzioni specifiche di Pegasoweb

    Public Function RevisioneTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean

        ' ATTENZIONE: NON USARE IN PEGASO E POST - USARE I METODI DEDICATI - FUNZIONANO ANCHE IN LOCATION
        Try
            ' The header is read inside the caller's transaction; its current revision is the base
            ' for the new value, and a key of zero or less means no header was found.
            Dim rigaOrdine As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            If rigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")
            Dim Sql As String
            Sql = "UPDATE dt_ordven_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            Sql = Sql & " PWPROGRAMMA=?,"
            ' Writing the revision also clears the printed flag, so a revised order counts as not
            ' yet printed.
            Sql = Sql & " STAMPATO='false',"
            ' The new revision is the stored one plus the increment, for example a stored 3 with
            ' an increment of 1 writes 4. Revision and key are integers concatenated into the
            ' text, while user and program go through the two ? markers.
            Sql = Sql & " REVISIONE=" & rigaOrdine.Revisione + IncrementoRevisione
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine
            Dim CmdUPDATE As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name, so these two parameters must be added
            ' in the same order as PWUTENTE and PWPROGRAMMA appear in the SQL.
            CmdUPDATE.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            CmdUPDATE.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Exactly one row must change. Zero rows, for example when the key no longer exists,
            ' is treated as a failure.
            If CmdUPDATE.ExecuteNonQuery <> 1 Then Throw New Exception("er_RevisioneTestataOrdineVendita")

            Return True
        Catch ex As Exception
            ' The transaction belongs to the caller, so this only logs and reports False; rolling
            ' back is left to the caller.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained entry point that owns its transaction: it returns the new header key, or -1
    ''' after rolling back everything written.
    ''' </summary>
    Public Function CreaNuovaOrdineDaRigheInTransito(ByVal NumeroOrdine As String, _
                                                 ByVal DataOrdine As Integer, _
                                                 ByVal Intestatario As String, _
                                                 ByVal Valuta As String, _
                                                 ByVal IndirizzoAlternativo As String, _
                                                 ByVal CausaleVendita As String, _
                                                 ByVal Descrizione As String, _
                                                 ByVal ModalitaPagamento As String, _
                                                 ByVal Magazzino As String, _
                                                 ByVal Pagato As Boolean, _
                                                 ByVal Origine As FunzioniOrdiniVendita.Origine, _
                                                 ByVal ModalitaConsegna As String, _
                                                 ByVal ModalitaSpedizione As String, _
                                                 ByVal IDTransazionePayPal As String, _
                                                 ByVal DataConsegnaRichiesta As Integer, _
                                                 ByVal DataConsegnaConfermata As Integer, _
                                                 ByVal Vettore As String, _
                                                 ByVal Vettore2 As String, _
                                                 ByVal ContattoRifFatturazione As Integer, _
                                                 ByVal ContattoRifSpedizione As Integer, _
                                                 ByVal BancaAppoggio As String, _
                                                 ByVal OrigineMerce As String, _
                                                 ByVal ListaChiaviRigheOrdineInTransito As String, _
                                                 ByVal ListaChiaviRigheDistintaInTransito As String, _
                                                 ByVal ListaChiaviRighePromozioniInTransito As String, _
                                                 ByVal MemorizzaDistintaElos As Boolean, _
                                                 ByVal AbilitaApprovigionamento As Boolean, _
                                                 ByVal ScontoPagamento As Decimal, _
                                                 ByVal BancaCliente As String, _
                                                 ByVal DettagliRitiro As String, _
                                                 ByVal DataOraSpedizione As DateTime, _
                                                 ByVal AspettoBeni1 As String, _
                                                 ByVal AspettoBeni2 As String, _
                                                 ByVal ChiaveListino As Integer, _
                                                 ByVal RicalcolaProvv As Boolean, _
                                                 ByVal CalcolaDefaultBlocchi As Boolean, _
                                                 ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                                 ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer
        ' cn carries the write transaction and dbDataread is a separate connection used by the
        ' called methods for reads. Both are declared before Try so Finally can close them
        ' whatever step fails.
        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Dim dbDataread As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction()

            dbDataread.ConnectionString = Login.DBAziendaString()
            dbDataread.Open()

            ' Creo un ordine nr/data passati a mano; non valorizzo il commerciale nel caso di carrello inviato da web, ne cerco di calcolare l'ente
            ' poichè potrebbe divenire in seguito commerciale da dove e inviato il carrello un ente estero
            ' Quindi questo ente successivamente verra valorizzato in maniera diversa, in seguito
            Dim KeyOrdineVend As Integer = CreaNuovaOrdineDaRigheInTransito(cn, tr, dbDataread, NumeroOrdine, _
             DataOrdine, Intestatario, Valuta, IndirizzoAlternativo, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, _
             Pagato, Origine, ModalitaConsegna, ModalitaSpedizione, IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata, _
             Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ListaChiaviRigheOrdineInTransito, _
             ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, MemorizzaDistintaElos, AbilitaApprovigionamento, _
             ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, ChiaveListino, _
             RicalcolaProvv, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat)
            ' The inner overload reports failure as -1 instead of throwing, so a key of zero or
            ' less is turned into an exception here to reach the rollback.
            If KeyOrdineVend <= 0 Then Throw New Exception("er_CreaNuovaOrdineDaRigheInTransito")

            ' Commit happens only after header, rows, pickup slots and counter have all succeeded,
            ' so a partial order is never kept.
            tr.Commit()
            cn.Close()
            dbDataread.Close()

            Return KeyOrdineVend
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' tr stays Nothing when opening the connection or starting the transaction failed, and
            ' then there is nothing to roll back.
            If Not tr Is Nothing Then tr.Rollback()
            Return -1
        Finally
            ' State is compared as an integer with 0, the Closed value, so only connections still
            ' open are closed. On the success path both are already closed and nothing happens
            ' here.
            If CInt(cn.State) <> 0 Then cn.Close()
            If CInt(dbDataread.State) <> 0 Then dbDataread.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker. Every write goes through DBdata and DBdataTran, and lookups through
    ''' dbDataRead. It returns the header key, or -1 with nothing committed by this method.
    ''' </summary>
    Public Function CreaNuovaOrdineDaRigheInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, _
                                                     ByVal NumeroOrdine As String, _
                                                     ByVal DataOrdine As Integer, _
                                                     ByVal Intestatario As String, _
                                                     ByVal Valuta As String, _
                                                     ByVal IndirizzoAlternativo As String, _
                                                     ByVal CausaleVendita As String, _
                                                     ByVal Descrizione As String, _
                                                     ByVal ModalitaPagamento As String, _
                                                     ByVal Magazzino As String, _
                                                     ByVal Pagato As Boolean, _
                                                     ByVal Origine As FunzioniOrdiniVendita.Origine, _
                                                     ByVal ModalitaConsegna As String, _
                                                     ByVal ModalitaSpedizione As String, _
                                                           ByVal IDTransazionePayPal As String, _
                                                           ByVal DataConsegnaRichiesta As Integer, _
                                                           ByVal DataConsegnaConfermata As Integer, _
                                                           ByVal Vettore As String, _
                                                           ByVal Vettore2 As String, _
                                                           ByVal ContattoRifFatturazione As Integer, _
                                                           ByVal ContattoRifSpedizione As Integer, _
                                                           ByVal BancaAppoggio As String, _
                                                     ByVal OrigineMerce As String, _
                                                     ByVal ListaChiaviRigheOrdineInTransito As String, _
                                                     ByVal ListaChiaviRigheDistintaInTransito As String, _
                                                     ByVal ListaChiaviRighePromozioniInTransito As String, _
                                                           ByVal MemorizzaDistintaElos As Boolean, _
                                                           ByVal AbilitaApprovigionamento As Boolean, _
                                                           ByVal ScontoPagamento As Decimal, _
                                                     ByVal BancaCliente As String, _
                                                     ByVal DettagliRitiro As String, _
                                                     ByVal DataOraSpedizione As DateTime, _
                                                     ByVal AspettoBeni1 As String, _
                                                     ByVal AspettoBeni2 As String, _
                                                     ByVal ChiaveListino As Integer, _
                                                     ByVal RicalcolaProvv As Boolean, _
                                                     ByVal CalcolaDefaultBlocchi As Boolean, _
                                                     ByVal BlkOrdInDDT As TelnoVan.TelnoVan.TipoBloccoMov, _
                                                     ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer

        Try

            ' Only orders whose origin is Web start as not approved; every other origin is created
            ' already approved.
            Dim Approvato As FunzioniOrdiniVendita.Approvazione = Approvazione.NonApprovato
            If Origine <> FunzioniOrdiniVendita.Origine.Web Then Approvato = Approvazione.Approvato

            ' Arguments are forwarded by position to the header creator, so any change to either
            ' parameter list must keep the two in step.
            Dim IDTestataOrdine As Integer = CreaTestataOrdineVendita(DBdata, DBdataTran, dbDataRead, NumeroOrdine, _
             DataOrdine, Intestatario, IndirizzoAlternativo, Valuta, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, _
             Pagato, Origine, ModalitaConsegna, ModalitaSpedizione, IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata, _
             Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, _
                                                       ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, _
                                                       Approvato, ChiaveListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat, 0)
            ' The header must exist before any row can be attached to it; without a positive key
            ' the remaining steps are skipped.
            If IDTestataOrdine <= 0 Then Throw New Exception("er_CreaNuovaOrdineDaRigheInTransito")

            ' Transit rows, bill-of-material rows and promotion rows are moved onto the new
            ' header. The header-update and printed-flag options are always True here, whatever
            ' the caller wanted for the standalone overload.
            If Not DaRigheInTranstitoARigheOrdine(DBdata, DBdataTran, dbDataRead, IDTestataOrdine, ListaChiaviRigheOrdineInTransito, ListaChiaviRigheDistintaInTransito, ListaChiaviRighePromozioniInTransito, MemorizzaDistintaElos, True, AbilitaApprovigionamento, True, RicalcolaProvv) Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            ' aggancio fasce di ritiro
            Dim match = AggiungiFasciRitiroAOrdine(dbDataRead, DBdata, DBdataTran, IDTestataOrdine, 0)
            ' The failing order key is put into the error code so the log shows which order could
            ' not get its pickup slots.
            If Not match Then
                Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & CStr(IDTestataOrdine))
            End If

            Dim _FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim CausaleVenditaEsteso As FunzioniAnagrafiche.CausaleVendita
            ' The causale is reloaded in full because its type and code drive the numbering
            ' configuration below. A missing or blank code means the causale was not found.
            CausaleVenditaEsteso = _FunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, CausaleVendita)
            If (CausaleVenditaEsteso.Codice Is Nothing OrElse CausaleVenditaEsteso.Codice.Trim = "") Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)

            Dim _FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)
            ' Numbering settings are looked up for document type ORDVEN using the causale type and
            ' code, and only the first value of the returned collection is used. An empty list
            ' means no numbering is configured.
            Dim StrutturaNumerazione As ArrayList = _FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, _
                DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(CausaleVenditaEsteso.TipoCausale), CausaleVenditaEsteso.Codice).Values(0)
            ' Any exception from taking that first value, including an empty collection, ends up
            ' in the Catch below, like this explicit check.
            If StrutturaNumerazione.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDVEN")

            ' The counter year is the first four characters of DataOrdine as text, so a yyyymmdd
            ' value yields its year. A value with fewer than four digits makes Substring throw,
            ' which is caught and returns -1.
            If Not SettaContatoreNumeroOrdineVendita(DBdata, DBdataTran, NumeroOrdine, CInt(DataOrdine.ToString.Substring(0, 4)), StrutturaNumerazione) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            ' The counter is set last, so it moves only after every earlier step has succeeded
            ' inside the same transaction.
            Return IDTestataOrdine
        Catch ex As Exception
            ' No rollback here: the caller owns DBdataTran and must undo the partial writes
            ' itself, as the standalone overload does.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant for an existing order. It opens its own connections and transaction,
    ''' commits only if the whole copy succeeds, and returns False after rolling back otherwise.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByVal ChiaveOrdine As Integer, _
                                                          ByVal ListaChiaviRigheOrdineInTransito As String, _
                                                          ByVal ListaChiaviRigheDistintaInTransito As String, _
                                                          ByVal ListaChiaviRighePromozioniInTransito As String, _
                                                    ByVal MemorizzaDistintaElos As Boolean, _
                                                    ByVal AggiornaTestataOrdine As Boolean, _
                                                    ByVal AbilitaApprovigionamento As Boolean, _
                                                    ByVal aggFlagStampato As Boolean, _
                                                    ByVal RicalcolaProvv As Boolean) As Boolean
        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Dim dbDataread As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction()
            dbDataread.ConnectionString = Login.DBAziendaString()
            dbDataread.Open()

            ' The caller's flags are passed through unchanged, unlike order creation, which forces
            ' header update and printed flag to True.
            If Not DaRigheInTranstitoARigheOrdine(cn, tr, dbDataread, ChiaveOrdine, ListaChiaviRigheOrdineInTransito, ListaChiaviRigheDistintaInTransito, _
                                             ListaChiaviRighePromozioniInTransito, MemorizzaDistintaElos, _
                                                  AggiornaTestataOrdine, AbilitaApprovigionamento, aggFlagStampato, RicalcolaProvv) _
                                                  Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            tr.Commit()
            cn.Close()
            dbDataread.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Rollback undoes every row already copied before the failure, so the order is left as
            ' it was.
            If Not tr Is Nothing Then tr.Rollback()
            Return False
        Finally
            ' Same cleanup as in order creation: only connections not in the Closed state (0) are
            ' closed here.
            If CInt(cn.State) <> 0 Then cn.Close()
            If CInt(dbDataread.State) <> 0 Then dbDataread.Close()
        End Try

    End Function

    ''' <summary>
    ''' Key-based transactional variant: it turns the order key into a header record and hands it to
    ''' the overload that works on that record, without committing.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, _
                                                   ByVal ChiaveOrdine As Integer, _
                                                          ByVal ListaChiaviRigheOrdineInTransito As String, _
                                                          ByVal ListaChiaviRigheDistintaInTransito As String, _
                                                          ByVal ListaChiaviRighePromozioniInTransito As String, _
                                                    ByVal MemorizzaDistintaElos As Boolean, _
                                                    ByVal AggiornaTestataOrdine As Boolean, _
                                                    ByVal AbilitaApprovigionamento As Boolean, _
                                                    ByVal aggFlagStampato As Boolean, _
                                                    ByVal RicalcolaProvv As Boolean) As Boolean
        Try
            ' The header is read through the write transaction so that a header created earlier in
            ' the same transaction, as during order creation, can be found.
            Dim testataOrdine As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of zero or less in the returned record means the order does not exist, and
            ' nothing is copied.
            If testataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            If Not DaRigheInTranstitoARigheOrdine(DBdata, DBdataTran, dbDataRead, testataOrdine, ListaChiaviRigheOrdineInTransito, ListaChiaviRigheDistintaInTransito, _
                                               ListaChiaviRighePromozioniInTransito, MemorizzaDistintaElos, AggiornaTestataOrdine, AbilitaApprovigionamento, aggFlagStampato, RicalcolaProvv) _
                                                Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            ' Success here means only that the rows were written inside the open transaction; they
            ' become permanent only when the caller commits.
            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False, leaving the rollback decision to whoever
            ' owns DBdataTran.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function
End Class
