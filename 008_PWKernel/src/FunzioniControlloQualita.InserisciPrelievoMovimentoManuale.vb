' Records a manual stock withdrawal from a lot and deletes withdrawals, keeping all the database
' writes of one operation inside a single ODBC transaction. Each outer overload opens its own
' connection and transaction. It hands them to an overload that takes them, then commits only on
' success; otherwise it rolls back, logs the exception and returns a failure value. The inner
' insert overload may first find or create a placeholder lot header and its stock row in the
' warehouse. It then inserts a row in dt_lotti_prel, reads that row's key back, and inserts the
' linked warehouse movement carrying that key.
Imports System.Data
Imports System.Data.Odbc
Imports System.Drawing.Printing

Partial Public Class FunzioniControlloQualita

#Region "PRELIEVI"

    ''' <summary>
    ''' Self-contained entry point: it owns the connection and transaction and returns the new
    ''' withdrawal key, or -1 after rolling back and logging.
    ''' </summary>
    Public Function InserisciPrelievoPerMovimentoManuale(ByVal UsaLottoFittizio As Boolean, ByVal ChiaveLottoPrelievo As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Magazzino As String, ByVal CodiceProdotto As String, ByVal Causale As FunzioniMagazzino.CausaliMovimentoMagazzino, _
                                                           ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Data As Integer, _
                                                           ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String, _
                                                           ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                           ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                           ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                                           ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveRiferimentoDestinazione As Integer, ByVal Nota As String, _
                                                           ByVal MagazzinoOrdine As String, ByVal Ubicazione As String) As Integer
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before the failure.
        Dim DBTran As OdbcTransaction = Nothing

        Try

            'APRO LE CONNESSIONI AL DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            'INIZIALIZZO LA TRANSAZIONE
            DBTran = DBData.BeginTransaction

            ' Any non-positive result is turned into an exception, so a failed inner step always
            ' leads to the rollback in the Catch block.
            Dim RitornoPrelievo As Integer = Me.InserisciPrelievoPerMovimentoManuale(DBData, DBTran, UsaLottoFittizio, ChiaveLottoPrelievo, ChiaveTestataLotto, Magazzino, CodiceProdotto, Causale, UnitaMisura, Quantita, Prezzo, Data, TipoElemento, CodiceElemento, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, CodiceCommessa, ChiaveDettaglioRigaCommessa, ChiaveMovimentoOrigine, VoceDiCosto, ChiaveCollegamentoMovimenti, ChiaveRiferimentoDestinazione, Nota, MagazzinoOrdine, Ubicazione)
            If RitornoPrelievo <= 0 Then Throw New Exception("er_InserisciPrelievo")

            'COMMITTO LA TRANSAZIONE
            DBTran.Commit()
            ' The connection is closed on the success path too. Finally only closes it when it is
            ' still open, for example when an exception was thrown after Open.
            DBData.Close()
            Return RitornoPrelievo

        Catch ex As Exception
            ' If Open itself failed, DBTran is still Nothing and there is nothing to roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Callers treat any value of zero or below as failure, matching the check applied to
            ' the inner overload.
            Return -1
        Finally

            'RILASCIO LE RISORSE
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's connection and transaction and never commits or rolls back. On any
    ''' exception it logs and returns -1, so the caller must roll back to undo rows already written
    ''' here.
    ''' </summary>
    Public Function InserisciPrelievoPerMovimentoManuale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                         ByVal UsaLottoFittizio As Boolean, ByVal ChiaveLottoPrelievo As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Magazzino As String, ByVal CodiceProdotto As String, ByVal Causale As FunzioniMagazzino.CausaliMovimentoMagazzino, _
                                                         ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Data As Integer, _
                                                         ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String, _
                                                         ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
                                                         ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                         ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                                         ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveRiferimentoDestinazione As Integer, ByVal Nota As String, _
                                                         ByVal MagazzinoOrdine As String, ByVal Ubicazione As String) As Integer
        Try
            ' With the placeholder lot, the incoming ChiaveLottoPrelievo and ChiaveTestataLotto
            ' are overwritten by the keys found or created below.
            If UsaLottoFittizio Then
                'SE USO IL LOTTO FITTIZIO ALLORA RECUPERO/CREO LA TESTATA LOTTO FITTIZIA
                Dim RTestataLR As FunzioniControlloQualita.TestataLotto = Me.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")
                ' A key of 0 means no placeholder header exists for this product. One is created
                ' with empty lot codes and today's date as an eight-digit yyyyMMdd integer.
                If RTestataLR.Chiave = 0 Then
                    Dim ChiaveTestataLotto_NUOVA As Integer = Me.InserisciTestataLotto(DBdata, DBdataTran, _
                                                                                       FunzioniControlloQualita.TipoLotto.Fittizio, "", "", CodiceProdotto, "", CInt(Date.Now.ToString("yyyyMMdd")), 0, 0, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                    If ChiaveTestataLotto_NUOVA <= 0 Then Throw New Exception("er_InserisciTestataLotto")
                    ' The new header is read back because its LottoInterno and LottoEsterno are
                    ' needed to create the stock row below.
                    RTestataLR = Me.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto_NUOVA)
                End If
                ' Covers both the lookup and the re-read after insertion.
                If RTestataLR.Chiave = 0 Then Throw New Exception("er_TestataLottoFittizio")

                'ORA RECUPERO LA SUA GIACENZA LOTTO NEL MAGAZZINO
                Dim RGiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = Me.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, RTestataLR.Chiave, Magazzino)
                ' Stock rows are per header and warehouse, so the same header can need a new row
                ' when the warehouse changes.
                If RGiacenzaLotto.Chiave = 0 Then
                    Dim ChiaveGiacenzaLotto_NUOVA As Integer = Me.InserisciGiacenzaLotto(DBdata, DBdataTran, RTestataLR.Chiave, _
                                                                                         FunzioniControlloQualita.TipoLotto.Fittizio, RTestataLR.LottoInterno, RTestataLR.LottoEsterno, CodiceProdotto, Magazzino)
                    If ChiaveGiacenzaLotto_NUOVA <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")
                    RGiacenzaLotto = Me.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiaveGiacenzaLotto_NUOVA)
                End If
                If RGiacenzaLotto.Chiave <= 0 Then Throw New Exception("er_GiacenzaLottoFittizio")
                'SETTO LA CHIAVE DEL LOTTO DA PRELEVARE (CHE ORA è LA GIACENZA LOTTO FITTIZIA) QUINDI AVANTI!
                ChiaveLottoPrelievo = RGiacenzaLotto.Chiave
                ChiaveTestataLotto = RTestataLR.Chiave
            End If

            ' Rejects a non-positive lot key, whether it was passed in or resolved above.
            If ChiaveLottoPrelievo <= 0 Then Throw New Exception("er_ChiaveLottoPrelievo")

            'CREO LA RIGA SU DT_LOTTI_PREL
            Dim Sql As String = ("INSERT INTO dt_lotti_prel(" & _
                                 "INUSE," & _
                                 "USERINUSE," & _
                                 "PRGINUSE," & _
                                 "PWUTENTE," & _
                                 "PWPROGRAMMA," & _
                                 "DITTA," & _
                                 "STATO," & _
                                 "CHIAVE," & _
                                 "TIPODESTINAZIONE," & _
                                 "CHIAVEDESTINAZIONE," & _
                                 "CHIAVELOTTOPRELIEVO," & _
                                 "CHIAVETESTATALOTTO," & _
                                 "CODICEPRODOTTO," & _
                                 "QUANTITA," & _
                                 "DATAPRELIEVO," & _
                                 "MAGAZZINO," & _
                                 "CHIAVEPRELIEVOORIGINE," & _
                                 "CHIAVERIFERIMENTODESTINAZIONE" & _
                                 ")")
            ' The four ? markers are, in order, USERINUSE, PWUTENTE, DITTA and MAGAZZINO. ODBC
            ' binds parameters by position, so the AddWithValue calls must keep this order.
            Sql += " VALUES("
            Sql += "0"
            Sql += ",?"
            Sql += ",''"
            Sql += ",?"
            Sql += ",''"
            Sql += ",?"
            Sql += ",''"
            ' The key is computed inside the insert as the current maximum plus one. For example,
            ' a maximum of 41 gives 42, and an empty table gives NULL, which COALESCE turns into
            ' 1.
            Sql += ",(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_prel AS NEWK)"
            ' The destination type is fixed to 'M' with destination key 0 for every row written by
            ' this method.
            Sql += ",'M'"
            Sql += ",0"
            Sql += "," & ChiaveLottoPrelievo
            Sql += "," & ChiaveTestataLotto
            Sql += ",'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.AllowWildcardMatching) & "'"
            ' Decimal.ToString follows the current culture. The comma is replaced so the SQL
            ' literal uses a dot: 12,5 is written as 12.5.
            Sql += "," & Quantita.ToString().Replace(",", ".")
            Sql += "," & Data
            Sql += ",?"
            ' CHIAVEPRELIEVOORIGINE is always 0 here.
            Sql += ",0"
            Sql += "," & ChiaveRiferimentoDestinazione  'IPOTIZZO CHE SE SIAMO IN MOVIMENTO MANUALE, PREVEDIAMO SEMPRE E COMUNQUE L'ESISTENZA DI UN PRELIEVO
            Sql += ")"

            Dim oCmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Nothing values are bound as empty strings. USERINUSE also drives the key lookup
            ' after the insert, so it must be the same value both times.
            oCmd.Parameters.AddWithValue("@USERINUSE", If(Me.Login.SessionID, ""))
            oCmd.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            oCmd.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))
            oCmd.Parameters.AddWithValue("@MAGAZZINO", If(Magazzino, ""))
            ' Exactly one inserted row is expected; anything else aborts before the movement is
            ' created.
            If oCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_dt_lotti_prelievi")

            'RECUPERO LA CHIAVE DEL PRELIEVO
            Dim RitornoPrelievo As Integer = 0
            ' The new key is read back as the highest key among rows tagged with this session.
            ' That works because the insert just ran on the same transaction.
            Sql = "SELECT MAX(CHIAVE) FROM dt_lotti_prel WHERE USERINUSE=?"
            oCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            oCmd.Parameters.AddWithValue("@USERINUSE", If(Me.Login.SessionID, ""))
            ' Concatenating with "" turns the scalar into a string. When it comes back empty,
            ' RitornoPrelievo stays 0.
            Dim RitornoSc As String = oCmd.ExecuteScalar & ""
            If RitornoSc <> "" Then RitornoPrelievo = Integer.Parse(RitornoSc)

            'AVVIO IL MOVIMENTO DI MAGAZZINO MANUALE
            Dim FunzMagazzino As New FunzioniMagazzino(Me.Login)
            Dim FunzProdotti As New FunzioniProdotti(Me.Login)

            ' The product is read inside the same transaction. The movement below uses the product
            ' record's code and unit of measure.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A missing or blank product code aborts the whole operation.
            If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            'INSERISCO IL MOVIMENTO DI MAGAZZINO
            Dim ChiaveMovimentoMagazzino As Integer = FunzMagazzino.InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, Prodotto.Codice, Causale, Prodotto.UnitaMisura, Quantita, Prezzo, Data, TipoElemento, CodiceElemento, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile, _
                                                                                                    ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, _
                                                                                                    ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, _
                                                                                                    ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, _
                                                                                                    CodiceCommessa, ChiaveDettaglioRigaCommessa, ChiaveMovimentoOrigine, VoceDiCosto, ChiaveCollegamentoMovimenti, _
                                                                                                    ChiaveLottoPrelievo, ChiaveTestataLotto, RitornoPrelievo, Nota, MagazzinoOrdine, Ubicazione, 0)
            ' The movement carries the lot stock key, the header key and the new withdrawal key,
            ' linking it to the dt_lotti_prel row. A non-positive result makes the method return
            ' -1.
            If ChiaveMovimentoMagazzino <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

            ' Can be 0 if the read-back found nothing. The outer overload treats 0 as failure and
            ' rolls back.
            Return RitornoPrelievo

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one withdrawal in its own transaction and returns True only after the commit.
    ''' </summary>
    Public Function EliminaPrelievo(ByVal ChiavePrelievo As Integer, ByVal EliminaRilevazioniBarcode As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        ' A second connection is opened without a transaction and passed to the inner
        ' EliminaPrelievo alongside the transactional one.
        Dim DBDataRec As New OdbcConnection

        Try

            'APRO LE CONNESSIONI AL DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            'INIZIALIZZO LA TRANSAZIONE
            DBTran = DBData.BeginTransaction

            'APRO LA CONNESSIONE PER RECUPERARE LE CHIAVI DELLE RILEVAZIONI
            DBDataRec.ConnectionString = Me.Login.DBAziendaString
            ' Uses the same connection string as DBData, so both connections reach the same
            ' company database.
            DBDataRec.Open()

            'Elimino il prelievo
            If Not EliminaPrelievo(DBDataRec, DBData, DBTran, ChiavePrelievo, EliminaRilevazioniBarcode) Then Throw New Exception("er_EliminaPrelievo_" & ChiavePrelievo)

            ' The commit happens only when the inner call returned True; a False result is turned
            ' into an exception carrying the withdrawal key.
            DBTran.Commit()
            DBData.Close()
            DBDataRec.Close()
            Return True
        Catch ex As Exception
            ' Undoes every delete made on DBData; the second connection has no transaction to roll
            ' back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally

            'RILASCIO LE RISORSE
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Both connections are closed here when an exception left them open.
            If DBDataRec.State <> ConnectionState.Closed Then DBDataRec.Close()

        End Try
    End Function

#End Region


End Class
