' Builds a sales delivery note (DDT) from in-transit rows, and recounts the packages on one
' in-transit row. The public methods that take no connection open their own ODBC connections and
' transactions, call the overload that takes the connection and transaction, commit only if that
' call succeeds, and roll back otherwise. The overloads that receive a transaction never commit
' it. They throw on any failed step and turn the error into a logged -1 or False, so the caller
' decides between commit and rollback. Creating a DDT runs these steps in order: header, rows,
' optional number counter, then pickup-bundle references.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Writes the package total into the COLLI column of the in-transit row whose CHIAVE matches.
    ''' It runs inside the caller's transaction and does not commit. It returns False, after
    ''' logging, when the read or the write fails.
    ''' </summary>
    Public Function AggiornaColliRigaDDTVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaInTransito As Integer) As Boolean
        Try
            'Recupero colli imballi (ed arrotondo valore a 0 posizioni decimali)
            Dim TotaleColli As Integer = 0
            Dim listaImballi As ArrayList = RecuperaImballiRigaDDTInTransito(DBdata, DBdataTran, ChiaveRigaInTransito)
            ' If the packaging list is empty, a total of 0 is still written to the row.
            For Each RigaImballo As ImballoRigaDDTInTransito In listaImballi
                ' Only packaging rows with a blank component code are counted. Each quantity is
                ' rounded with CInt before it is added, so rounding happens per row and not on the
                ' sum. For example, 2.4 and 1.6 become 2 + 2 = 4, and CInt's banker's rounding
                ' turns 2.5 into 2.
                If RigaImballo.CodiceComponente.Trim = "" Then
                    TotaleColli += CInt(RigaImballo.QuantitaImballi)
                End If
            Next

            'Setto totale colli sulla riga in transito
            Dim listaCampi As New Specialized.StringCollection
            ' The filter for SetFlag is the single condition CHIAVE equal to the integer row key.
            listaCampi.Add("CHIAVE=" & ChiaveRigaInTransito & "")

            ' Any return value other than 1 is treated as failure and sent to the catch, which
            ' logs the error and returns False.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_tran", TotaleColli, "COLLI", listaCampi) <> 1 Then Throw New Exception("er_COLLI")

            Return True
        Catch ex As Exception

            'Loggo eccezzione
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens three connections: the company database with a transaction, a second company
    ''' connection without a transaction, and the archive database with its own transaction. It
    ''' delegates all the work and returns the new header key, or -1 after rolling back both
    ''' transactions.
    ''' </summary>
    Public Function CreaNuovoDDTVenditaDaRigheInTransito(ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TotaleColli As Integer, ByVal Pallet As Integer, ByVal DataOraSpedizione As DateTime, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal DettagliRitiro As String, ByVal RigheDDTVenditaInTransito As ArrayList, ByVal ComportamentoKitMellalia As Boolean, ByVal MemorizzaDistintaMellalia As Boolean, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TipoSped As String, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal PrelieviAutomaticiLotti As Boolean, ByVal SettaContatore As Boolean, ByVal TotaleVolume As Decimal, ByVal ColliSfusi As Integer, ByVal DataConsegnaReale As Date, ByVal Rotta As String, ByVal VolumeTeorico As Decimal, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBdataRead As New OdbcConnection

        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            'Apro connessioni
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            ' The transactional connections are passed down so every write made by the inner steps
            ' belongs to the two transactions opened here.
            Dim ChiaveTestata As Integer = CreaNuovoDDTVenditaDaRigheInTransito(DBdata, DBdataTran, DBdataRead, DBArchivio, DBArchivioTran,
                                                                                NumeroDDT, DataDDT, Intestatario, ClienteFatturazione, Valuta, IndirizzoAlternativo, CausaleVendita, Descrizione,
                                                                                ModalitaPagamento, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Magazzino, ModalitaConsegna, ModalitaSpedizione,
                                                                                TotaleColli, Pallet, DataOraSpedizione, Vettore, Vettore2, ContattoRifFatturazione,
                                                                                ContattoRifSpedizione, BancaAppoggio, OrigineMerce, DettagliRitiro,
                                                                                RigheDDTVenditaInTransito, ComportamentoKitMellalia, MemorizzaDistintaMellalia, ScontoPagamento, BancaCliente, TipoSped,
                                                                                RicalcolaAutoPesiColli, PesoNetto, PesoLordo, PesoPallet, PrelieviAutomaticiLotti, SettaContatore, TotaleVolume, ColliSfusi, DataConsegnaReale, Rotta, VolumeTeorico, CalcolaDefaultBlocchi, BlkDDTInFat)

            ' The inner overload reports failure by returning -1 rather than throwing. This check
            ' turns that result into an exception so that both transactions are rolled back.
            If ChiaveTestata <= 0 Then Throw New Exception("er_CreaNuovoDDTVenditaDaRigheInTransito")

            ' The archive transaction is committed first. If a later step throws, the catch can
            ' only roll back the company transaction, because the archive reference has already
            ' been cleared.
            DBArchivioTran.Commit()
            ' A committed transaction can no longer be rolled back.
            DBArchivioTran = Nothing
            DBArchivio.Close()

            DBdataRead.Close()

            ' The company data is committed last, after the non-transactional read connection has
            ' been closed.
            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveTestata

        Catch ex As Exception
            ' The archive rollback runs only while its transaction is still uncommitted, which the
            ' reset to Nothing after the commit guarantees.
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            'Loggo eccezzione
            Utility.LogRecord(ex, Me.Login.Utente)

            Return -1
        Finally
            ' Whatever the path, connections still open at this point are closed, for example when
            ' an exception happened before the explicit Close calls.
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Does the creation steps in the caller's transaction and returns the header key, or -1 after
    ''' logging. Any step that fails throws, and the remaining steps are skipped.
    ''' </summary>
    Public Function CreaNuovoDDTVenditaDaRigheInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TotaleColli As Integer, ByVal Pallet As Integer, ByVal DataOraSpedizione As DateTime, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal DettagliRitiro As String, ByVal RigheDDTVenditaInTransito As ArrayList, ByVal ComportamentoKitMellalia As Boolean, ByVal MemorizzaDistintaMellalia As Boolean, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal TipoSped As String, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal PrelieviAutomaticiLotti As Boolean, ByVal SettaContatore As Boolean, ByVal TotaleVolume As Decimal, ByVal ColliSfusi As Integer, ByVal DataConsegnaReale As Date, ByVal Rotta As String, ByVal VolumeTeorico As Decimal, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer
        Try
            ' The helper is created up front but is used only to look up the document numbering
            ' configuration when SettaContatore is True.
            Dim Pw As New FunzioniPegasoWeb(Login)

            '* Creo la testata documento
            Dim ChiaveTestata As Integer = CreaTestataDDTVendita(DBdata, DBdataTran,
                                                                 NumeroDDT, DataDDT, Intestatario, ClienteFatturazione,
                                                                 IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Valuta,
                                                                 AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Magazzino,
                                                                 ModalitaConsegna, ModalitaSpedizione, TotaleColli, Pallet, DataOraSpedizione,
                                                                 Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione,
                                                                 BancaAppoggio, OrigineMerce, DettagliRitiro, ScontoPagamento, BancaCliente, False, TipoSped, PesoNetto, PesoLordo, PesoPallet, TotaleVolume, ColliSfusi, DataConsegnaReale, Rotta, VolumeTeorico, CalcolaDefaultBlocchi, BlkDDTInFat)

            ' A non-positive header key stops the method before any rows are attached.
            If ChiaveTestata <= 0 Then Throw New Exception("er_CreaTestataDDTVendita")

            ' Rows are always converted with AggiornaTestataDDT and InserisciNoteElemento set to
            ' True, whatever the caller asked for. The second company connection is passed along
            ' for reads.
            If Not DaRigheInTranstitoARigheDDT(DBdata, DBdataTran, dbDataRead, ChiaveTestata, RigheDDTVenditaInTransito, True, ComportamentoKitMellalia, MemorizzaDistintaMellalia, True, RicalcolaAutoPesiColli, PrelieviAutomaticiLotti) Then Throw New Exception("er_DaRigheInTranstitoARigheDDT")

            'Leggo causale vendita
            If SettaContatore Then
                ' The sales reason is read inside the transaction. A blank code in the result
                ' counts as not found, and the error text includes the requested code.
                Dim anagraficheFnz As New FunzioniAnagrafiche(Login)
                Dim result As FunzioniAnagrafiche.CausaleVendita = anagraficheFnz.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
                If (result.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
                ' Only the first value of the returned collection is used as the numbering
                ' configuration, and an empty list is rejected. The counter year is then taken
                ' from the first four digits of the integer DataDDT before
                ' SettaContatoreNumeroDDTVendita is called.
                Dim ConfNumDocHT As ArrayList = Pw.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, result.TipoCausale, result.Codice).Values(0)
                'Recupero configurazione numerazione documenti
                If ConfNumDocHT.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")

                'Setto il nuovo numero DDT sul contatore
                If Not SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumeroDDT, CType(DataDDT.ToString.Substring(0, 4), Integer), ConfNumDocHT) Then Throw New Exception("er_SettaContatoreNumeroDDTVendita")
            End If

            'Setto riferimenti ai Fasci di Ritiro
            If Not AggiungiFasciRitiroADDT(dbDataRead, DBdata, DBdataTran, ChiaveTestata) Then Throw New Exception("er_AggiungiFasciRitiroADDT_" & ChiaveTestata)

            ' The header key is returned only after the pickup-bundle references have been
            ' attached to the new DDT.
            Return ChiaveTestata
        Catch ex As Exception
            'Loggo eccezzione
            Utility.LogRecord(ex, Me.Login.Utente)

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Standalone form of the row conversion. It opens its own company transaction plus a second
    ''' connection without a transaction, and commits only if the conversion succeeds.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheDDT(ByVal ChiaveDDT As Integer, ByVal RigheDDTVenditaInTransito As ArrayList, ByVal AggiornaTestataDDT As Boolean, ByVal ComportamentoKitMellalia As Boolean, ByVal MemorizzaDistintaMellalia As Boolean, ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim dbDataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Me.Login.DBAziendaString
            dbDataRead.Open()

            ' A False result is turned into an exception so the catch rolls back everything the
            ' conversion wrote.
            If Not DaRigheInTranstitoARigheDDT(DBdata, DBdataTran, dbDataRead, ChiaveDDT, RigheDDTVenditaInTransito, AggiornaTestataDDT, ComportamentoKitMellalia, MemorizzaDistintaMellalia, InserisciNoteElemento, RicalcolaAutoPesiColli, PrelieviAutomaticiLotti) Then Throw New Exception("er_DaRigheInTranstitoARigheDDT")

            ' The second connection is closed before the commit, in the same order as the DDT
            ' creation wrapper.
            dbDataRead.Close()

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' If the connection failed to open before the transaction began, the transaction is
            ' still Nothing and the rollback is skipped.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            'Loggo eccezzione
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        Finally
            ' Closes any connection left open after an exception or an early exit.
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the DDT header inside the caller's transaction and passes the loaded object on to the
    ''' overload that converts the rows. A header key of 0 or less means the DDT was not found, so
    ''' the method logs the error and returns False without converting anything.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveDDT As Integer, ByVal RigheDDTVenditaInTransito As ArrayList, ByVal AggiornaTestataDDT As Boolean, ByVal ComportamentoKitMellalia As Boolean, ByVal MemorizzaDistintaMellalia As Boolean, ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        Try
            'Leggo Ddt da modificare
            Dim DDT As TestataDDTVendita = Me.RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)

            If Me.DaRigheInTranstitoARigheDDT(DBdata, DBdataTran, dbDataRead, DDT, RigheDDTVenditaInTransito, AggiornaTestataDDT, ComportamentoKitMellalia, MemorizzaDistintaMellalia, InserisciNoteElemento, RicalcolaAutoPesiColli, PrelieviAutomaticiLotti) = False Then Throw New Exception("er_DaRigheInTranstitoARigheDDT")

            Return True
        Catch ex As Exception
            'Loggo eccezzione
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function
End Class
