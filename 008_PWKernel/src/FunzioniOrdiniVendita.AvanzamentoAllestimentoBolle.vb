' Recalculates preparation (allestimento) and delivery-note (bollettazione) progress for sales
' order rows and headers from quantities recorded in the preparation and delivery-note tables. It
' writes status letters, dates, quantities and values back to dt_ordven_rows and dt_ordven_head.
' Each operation has an overload that takes an open ODBC connection and transaction; it does the
' work and, on any exception, logs it and returns False without rolling back. Some operations also
' have a wrapper that opens its own connection from Login.DBAziendaString, begins a transaction,
' delegates, and then commits or rolls back. Row methods update the row first and then, when their
' flag is set, recompute the header. The header step reads the just-updated row statuses back
' inside the same transaction, so the row update must come first.
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports TelnoVan
Imports System.Web.UI

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Recomputes the preparation progress of one sales order row from the open preparation rows
    ''' that reference it, and optionally refreshes the order header. It runs inside the caller's
    ''' transaction and never commits or rolls back itself, so a False result leaves the rollback
    ''' decision to the caller.
    ''' </summary>
    Public Function aggAvanzAllestRigaOrdVen(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal kRigaOrdVen As Integer, ByVal aggAvanzAllestOrdVen As Boolean) As Boolean
        Try
            ' The row is loaded before any update, so its QuantitaBollettazione and Saldato values
            ' are the ones stored before this call. A key of zero or less on the loaded object is
            ' treated as "row not found".
            Dim objRigaOrdVen As RigaOrdine = RecuperaRigaOrdineVendita(dbData, dbDataTran, kRigaOrdVen, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdVen.Chiave <= 0 Then
                Throw New Exception("er_oobjRigaOrdVen_Ori_" & kRigaOrdVen)
            End If

            'Aggiorno la riga dell'ordine
            Dim QTAParzialeTot As Decimal = 0
            Dim DataAllestimento As Integer = 0
            ' The aggregates are wrapped in COALESCE, so the query yields one row of zeros even
            ' when no preparation rows match. Only rows whose company is empty, null or the
            ' logged-in company are counted, and only those with an empty status whose
            ' delivery-note progress is not 'C'.
            Dim SqlQRY As String = "SELECT COALESCE(SUM(QUANTITA), 0) AS QTATOT,COALESCE(MAX(DATAALLESTIMENTO), 0) AS MAXDATA FROM vl_allven_rows where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            SqlQRY &= " AND CHIAVERIGAORDINE=" & objRigaOrdVen.Chiave
            SqlQRY &= " AND AVANZAMENTOBOLLETTAZIONE<>'C'"
            Dim dbCMDCercaVettore As New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)
            ' The company filter is bound as a parameter; a null Login.Azienda becomes an empty
            ' string, which matches only the rows with no company set.
            dbCMDCercaVettore.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim dbRDRCercaVettore As Odbc.OdbcDataReader = dbCMDCercaVettore.ExecuteReader
            Do While dbRDRCercaVettore.Read
                QTAParzialeTot = dbRDRCercaVettore("QTATOT")
                DataAllestimento = dbRDRCercaVettore("MAXDATA")
            Loop
            dbRDRCercaVettore.Close()

            SqlQRY = "UPDATE dt_ordven_rows"
            SqlQRY &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlQRY &= " PWUTENTE=?,"
            SqlQRY &= " PWPROGRAMMA=?,"

            ' A delivery-point row (RigaDDP) with no preparation date is reset to 'N' regardless
            ' of quantities. Otherwise, a settled row is 'C'.
            If DataAllestimento = 0 AndAlso objRigaOrdVen.TipoRiga = TipoRigaCicloAttivo.RigaDDP Then
                SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
            Else
                If objRigaOrdVen.Saldato Then
                    SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                Else
                    ' Completion is measured against what still has to be shipped, not the whole
                    ' row quantity. Example: Quantita 100 and QuantitaBollettazione 40 leave 60; a
                    ' prepared sum of 60 or more gives 'C', 20 gives 'P' (20+40>0), and zero on
                    ' both gives 'N'. A negative sum that fails every test adds no status clause,
                    ' so the column keeps its stored value.
                    If QTAParzialeTot >= (objRigaOrdVen.Quantita - objRigaOrdVen.QuantitaBollettazione) Then
                        SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                    Else
                        If (QTAParzialeTot + objRigaOrdVen.QuantitaBollettazione > 0) Then
                            SqlQRY &= " AVANZAMENTOALLESTIMENTO='P',"
                        Else
                            If (QTAParzialeTot + objRigaOrdVen.QuantitaBollettazione = 0) Then
                                SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
                            End If
                        End If
                    End If
                End If
            End If
            ' Rounds to four decimals and swaps a comma for a dot so the literal stays valid SQL
            ' under cultures that use a comma as decimal separator.
            SqlQRY &= " QUANTITAALLESTIMENTO=" & Math.Round(QTAParzialeTot, 4).ToString.Replace(",", ".") & ","
            ' DataAllestimento is the latest preparation date found, held as an integer; it is 0
            ' when no preparation rows matched.
            SqlQRY &= " DATAALLESTIMENTO=" & DataAllestimento
            SqlQRY &= " WHERE CHIAVE=" & objRigaOrdVen.Chiave
            dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)
            dbCMDCercaVettore.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            dbCMDCercaVettore.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim ReturnValue As Integer = dbCMDCercaVettore.ExecuteNonQuery()
            ' Exactly one row must be updated. Zero or several rows raise an exception, which the
            ' Catch turns into a False result.
            If ReturnValue <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoAllestimentoRigaOrdineVendita_" & SqlQRY)
            End If

            'aggiorno l'ordine testata
            If aggAvanzAllestOrdVen Then
                If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(dbData, dbDataTran, objRigaOrdVen.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita")
                End If
            End If

            Return True

        Catch excE As Exception
            Utility.LogRecord(excE, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Aggiorna avanzamento allestimento testata ordine vendita
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di vendita</param>
    ''' <returns>True/False</returns>
    ''' <remarks>Testato e funzionante</remarks>
    ''' <revisionHistory>
    ''' <revision date="02/02/2022">
    ''' <strong>15.1</strong>
    ''' <em>Modificata firma, fatto sottostante, tolti campi statistiche da statistiche vendita</em>
    ''' </revision>
    ''' </revisionHistory>
    Public Function AggiornaAvanzamentoAllestimentoTestataOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        ' Standalone entry point: owns its connection and transaction, delegates to the
        ' transactional overload, and commits only if that overload returns True.
        Dim Cn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Tran = Cn.BeginTransaction()

            If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(Cn, Tran, ChiaveOrdine) Then
                Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")
            End If

            Tran.Commit()
            Cn.Close()

            Return True
        Catch excE As Exception
            ' The rollback is guarded because the exception may arise before BeginTransaction has
            ' assigned Tran, for example when Open fails.
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(excE, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path where it is still open, including after a
            ' rollback.
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna avanzamento allestimento testata ordine vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione al db</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare</param>
    ''' <returns>True o false</returns>
    ''' <revisionHistory>
    ''' <revision date="02/02/2022">
    ''' <strong>15.1</strong>
    ''' <em>Tolti campi statistiche da update</em>
    ''' </revision>
    ''' </revisionHistory>
    Public Function AggiornaAvanzamentoAllestimentoTestataOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        ' Derives the header's preparation status, latest preparation date and prepared value from
        ' the order's rows, then writes them to dt_ordven_head.
        Try
            Dim MaxData As Integer = 0
            Dim NumParzialmenteAllestite As Integer = 0
            Dim NumAllestite As Integer = 0
            Dim NumNonIniziata As Integer = 0
            Dim ValAllestito As Decimal = 0

            ' All rows of the order are retrieved with no type filter; the loop below selects
            ' which rows count.
            Dim ListaRigheOrdineVendita As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)

            Dim RigaOrdine As New RigaOrdine
            For Each RigaOrdine In ListaRigheOrdineVendita
                ' The double negation reduces to: the row type is RigaMateriale or
                ' DescrizioneGenerica, or it is RigaDDP. Rows of any other type add nothing to the
                ' counts, the date or the value.
                If Not (RigaOrdine.TipoRiga <> TipoRigaCicloAttivo.RigaMateriale AndAlso RigaOrdine.TipoRiga <> TipoRigaCicloAttivo.DescrizioneGenerica) OrElse RigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaDDP Then
                    ' Dates are compared as integers, so MaxData ends as the largest preparation
                    ' date among the counted rows, or 0 if none.
                    If RigaOrdine.DataAllestimento > MaxData Then MaxData = RigaOrdine.DataAllestimento
                    ' A status outside the three listed values is not counted in any tally, but
                    ' its row still contributes to the date and the value.
                    Select Case RigaOrdine.AvanzamentoAllestimento
                        Case Avanzamento.Completata
                            NumAllestite += 1
                        Case Avanzamento.Parziale
                            NumParzialmenteAllestite += 1
                        Case Avanzamento.NonIniziata
                            NumNonIniziata += 1
                    End Select
                    Dim PrezzoRigaScont As Decimal = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)
                    ' Prepared value is the discounted unit price times the prepared quantity,
                    ' summed over the rows. Example: 2.5 × 10 plus 4 × 5 gives 45.
                    ValAllestito += (PrezzoRigaScont * RigaOrdine.QuantitaAllestimento)
                End If
            Next

            Dim AvanzamentoTestata As Avanzamento = Avanzamento.Completata
            ' Header rule: all counted rows complete gives Completata; only not-started rows, or
            ' no counted rows at all, gives NonIniziata; any other mix gives Parziale. Example: 2
            ' complete and 1 not started gives Parziale.
            If NumAllestite > 0 AndAlso NumParzialmenteAllestite = 0 AndAlso NumNonIniziata = 0 Then
                AvanzamentoTestata = Avanzamento.Completata
            ElseIf NumAllestite = 0 AndAlso NumParzialmenteAllestite = 0 AndAlso NumNonIniziata > 0 Then
                AvanzamentoTestata = Avanzamento.NonIniziata
            ElseIf NumAllestite = 0 AndAlso NumParzialmenteAllestite = 0 AndAlso NumNonIniziata = 0 Then
                AvanzamentoTestata = Avanzamento.NonIniziata
            Else
                AvanzamentoTestata = Avanzamento.Parziale
            End If

            Dim SqlQRY As String = "UPDATE dt_ordven_head"
            SqlQRY &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlQRY &= " PWUTENTE=?,"
            SqlQRY &= " PWPROGRAMMA=?,"
            ' The enum maps to the same 'C', 'P' and 'N' letters that the row update writes.
            Select Case AvanzamentoTestata
                Case Avanzamento.Completata : SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                Case Avanzamento.Parziale : SqlQRY &= " AVANZAMENTOALLESTIMENTO='P',"
                Case Avanzamento.NonIniziata : SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
            End Select
            SqlQRY &= " DATAALLESTIMENTO=" & MaxData & ","
            ' The value is written unrounded, with the decimal comma swapped for a dot for the SQL
            ' literal.
            SqlQRY &= " VALOREALLESTIMENTO=" & ValAllestito.ToString.Replace(",", ".")
            SqlQRY &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, DBdata, DBdataTran)
            dbCMDCercaVettore.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            dbCMDCercaVettore.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim ReturnValue As Integer = dbCMDCercaVettore.ExecuteNonQuery()
            ' Exactly one header row must match the key; any other count becomes a False result
            ' through the Catch.
            If ReturnValue <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita")
            End If

            Return True
        Catch excE As Exception
            Utility.LogRecord(excE, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna avanzamento bollettazione riga ordine in caso di vendita da fatturare
    ''' </summary>
    ''' <param name="kRigaOrdVen">Chiave della riga di ordine da aggiornare</param>
    ''' <returns>True o false</returns>
    Public Function aggAvanzBolleRigaOrdVen(ByVal kRigaOrdVen As Integer, ByVal aggAvanzBolleOrdVen As Boolean, ByVal AggAvanzProgramma As Boolean) As Boolean
        ' Standalone entry point for the delivery-note row update: opens its own transaction and
        ' passes 0 for the excluded row key, so no row is excluded.
        Dim Cn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Tran = Cn.BeginTransaction()

            ' A False result from the inner overload is turned into an exception so that the Catch
            ' rolls back the whole transaction.
            If Not aggAvanzBolleRigaOrdVen(Cn, Tran, kRigaOrdVen, aggAvanzBolleOrdVen, AggAvanzProgramma, 0) Then
                Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & kRigaOrdVen)
            End If

            Tran.Commit()
            Cn.Close()

            Return True
        Catch excE As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Utility.LogRecord(excE, Login.Utente)
            Return False
        Finally
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna avanzamento bollettazione riga ordine di vendita 
    ''' </summary>
    ''' <param name="dbData">DB Azienda</param>
    ''' <param name="dbDataTran">Transazione</param>
    ''' <param name="KRowOrd">Chiave della riga da aggiornare</param>
    ''' <param name="aggAvanzBolleOrdVen">Vero o false</param>
    ''' <param name="AggAvanzProgramma">True o false se si deve aggiornare il programma oppure no</param>
    ''' <param name="KRowOrdDaEscl">Eventuale chiave della riga da escludere (usato quando la richiesta di bollettazione appartiene ad una NV già posieta a DDT</param>
    ''' <returns>True o false</returns>
    ''' <revisionHistory>
    ''' <revision date="16/12/2020">
    ''' <strong>14.7</strong>
    ''' <em>Aggiornamento sulle rimesse per righe da spedire che sono già finite (ES: da Spedire con Qta Residua 0).</em>
    ''' </revision>
    ''' <revision date="01/02/2022">
    ''' <strong>15.1</strong>
    ''' <em>Modificato valore delle richieste di spedizione per includere quelle dei programmi</em>
    ''' </revision>
    ''' </revisionHistory>
    Public Function aggAvanzBolleRigaOrdVen(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal KRowOrd As Integer, _
                                            ByVal aggAvanzBolleOrdVen As Boolean, Optional ByVal AggAvanzProgramma As Boolean = False, Optional ByVal KRowOrdDaEscl As Integer = 0) As Boolean

        ' Recomputes a row's progress in one of two ways, updates linked packaging components, and
        ' optionally refreshes the header. With AggAvanzProgramma set, the row is treated as a
        ' program row and measured against the rows derived from it. Otherwise it is measured
        ' against delivery-note rows, and linked shipping requests are also updated.
        Try
            Dim objRigaOrdVen As RigaOrdine = RecuperaRigaOrdineVendita(dbData, dbDataTran, KRowOrd, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdVen.Chiave <= 0 Then
                Throw New Exception("er_oobjRigaOrdVen_Ori_" & KRowOrd)
            End If

            ' The sale reason is loaded up front. A missing code aborts the update, and its
            ' TipoCausale later decides whether the header's invoicing progress is refreshed too.
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = (New FunzioniAnagrafiche(Login)).RecuperaCausaleVendita(dbData, dbDataTran, objRigaOrdVen.CausaleVendita)
            If (CausaleVendita.Codice Is Nothing OrElse CausaleVendita.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleVendita_" & objRigaOrdVen.CausaleVendita)
            End If

            Dim SqlQRY As String = ""
            Dim dbCMDCercaVettore As Odbc.OdbcCommand = Nothing
            Dim Avanzamento As Decimal = 0
            If AggAvanzProgramma Then
                'Avanzamento rispetto al programma, se è un programma lo aggiorna solo per quantita da evadere considerando la quantita della quantita delle righe da sposta da programma
                Dim SommaQtaProgramma As Decimal = 0
                ' Sums the quantities of all order rows whose CHIAVERIGAPRGORI points to this
                ' program row.
                SqlQRY = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_ordven_rows WHERE CHIAVERIGAPRGORI=" & objRigaOrdVen.Chiave
                ' When KRowOrdDaEscl is set, that derived row's quantity is left out of the sum.
                If KRowOrdDaEscl > 0 Then SqlQRY &= " AND CHIAVE <> " & KRowOrdDaEscl
                dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)

                Dim oResult As Object = dbCMDCercaVettore.ExecuteScalar
                ' ExecuteScalar may return Nothing or DBNull; in both cases the sum stays 0.
                If oResult IsNot DBNull.Value AndAlso oResult IsNot Nothing Then SommaQtaProgramma = Decimal.Parse(oResult)

                SqlQRY = "UPDATE dt_ordven_rows"
                SqlQRY &= " SET PWDATA=CURRENT_TIMESTAMP,"
                SqlQRY &= " PWUTENTE=?,"
                SqlQRY &= " PWPROGRAMMA=?,"
                ' In the program branch, preparation, delivery-note and invoicing progress all
                ' receive the same letter, decided by the same cascade as below.
                If SommaQtaProgramma = 0 AndAlso objRigaOrdVen.TipoRiga = TipoRigaCicloAttivo.RigaDDP Then
                    'se è arrivato qui è perchè il programma è stato aggiornato da una bolla di vendita riga da trasportatore
                    SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
                    SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='N',"
                    SqlQRY &= " AVANZAMENTOFATTURAZIONE='N',"
                Else
                    If objRigaOrdVen.Saldato Then
                        SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                        SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='C',"
                        SqlQRY &= " AVANZAMENTOFATTURAZIONE='C',"
                    Else
                        ' Compared against the full row quantity. Example: Quantita 1000 and
                        ' derived rows totalling 400 give 'P'; totalling 1000 or more gives 'C';
                        ' nothing derived gives 'N'.
                        If SommaQtaProgramma >= objRigaOrdVen.Quantita Then
                            SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                            SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='C',"
                            SqlQRY &= " AVANZAMENTOFATTURAZIONE='C',"
                        Else
                            If SommaQtaProgramma > 0 Then
                                SqlQRY &= " AVANZAMENTOALLESTIMENTO='P',"
                                SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='P',"
                                SqlQRY &= " AVANZAMENTOFATTURAZIONE='P',"
                            Else
                                If SommaQtaProgramma = 0 Then
                                    SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
                                    SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='N',"
                                    SqlQRY &= " AVANZAMENTOFATTURAZIONE='N',"
                                End If
                            End If
                        End If
                    End If
                End If
                ' The derived quantity is stored rounded to six decimals, with a dot as separator.
                SqlQRY &= " AVANQTACONFPRG=" & Math.Round(SommaQtaProgramma, 6).ToString.Replace(",", ".")
                SqlQRY &= " WHERE CHIAVE=" & objRigaOrdVen.Chiave
                dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)
                dbCMDCercaVettore.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                dbCMDCercaVettore.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                If dbCMDCercaVettore.ExecuteNonQuery() <> 1 Then
                    Throw New Exception("er_AggiornaQtaProgVendita_" & objRigaOrdVen.Chiave)
                End If

                ' In this branch, the amount passed on to packaging is the whole derived quantity,
                ' not a change since the last update.
                Avanzamento = SommaQtaProgramma

            Else
                'Avanzamento rispetto al documento evaso tipo bolla di spedizione
                Dim SommaQtaBolla As Decimal = 0        'Quantita' bollettata
                Dim DataBollettazione As Integer = 0
                Dim NumBolle As Integer = 0

                ' One aggregate row: the total quantity shipped on delivery notes for this order
                ' row, the latest delivery-note date (0 if none), and the number of delivery-note
                ' rows.
                SqlQRY = "SELECT COALESCE(SUM(QUANTITA),0) AS QTATOT,COALESCE(MAX(DATADDT),0) AS MAXDATA,COUNT(*) AS NUMCONSEGNE FROM dt_ddtven_rows where CHIAVERIGAORDINE=" & objRigaOrdVen.Chiave
                dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)
                Dim dbRDRCercaVettore As Odbc.OdbcDataReader = dbCMDCercaVettore.ExecuteReader
                Do While dbRDRCercaVettore.Read
                    SommaQtaBolla = dbRDRCercaVettore("QTATOT")
                    DataBollettazione = dbRDRCercaVettore("MAXDATA")
                    NumBolle = dbRDRCercaVettore("NUMCONSEGNE")
                Loop
                dbRDRCercaVettore.Close()

                SqlQRY = "UPDATE dt_ordven_rows"
                SqlQRY &= " SET PWDATA=CURRENT_TIMESTAMP,"
                SqlQRY &= " PWUTENTE=?,"
                SqlQRY &= " PWPROGRAMMA=?,"
                ' A delivery-point row with no delivery-note date is reset to 'N'. Otherwise, a
                ' settled row is 'C' for both preparation and delivery-note progress.
                If DataBollettazione = 0 AndAlso objRigaOrdVen.TipoRiga = TipoRigaCicloAttivo.RigaDDP Then
                    'se è arrivato qui è perchè il programma è stato aggiornato da una bolla di vendita riga da trasportatore
                    SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
                    SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='N',"
                Else
                    If objRigaOrdVen.Saldato Then
                        SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                        SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='C',"
                    Else
                        ' Example: Quantita 100 with 100 or more shipped gives 'C', 30 shipped
                        ' gives 'P', and none shipped gives 'N'. Unlike the preparation update,
                        ' the comparison is against the whole quantity.
                        If SommaQtaBolla >= objRigaOrdVen.Quantita Then
                            SqlQRY &= " AVANZAMENTOALLESTIMENTO='C',"
                            SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='C',"
                        Else
                            If SommaQtaBolla > 0 Then
                                SqlQRY &= " AVANZAMENTOALLESTIMENTO='P',"
                                SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='P',"
                            Else
                                If SommaQtaBolla = 0 Then
                                    SqlQRY &= " AVANZAMENTOALLESTIMENTO='N',"
                                    SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='N',"
                                End If
                            End If
                        End If
                    End If
                End If
                SqlQRY &= " DATABOLLETTAZIONE=" & DataBollettazione & ","
                ' NUMCONSEGNE receives the delivery-note row count from the aggregate.
                SqlQRY &= " NUMCONSEGNE=" & NumBolle & ","
                SqlQRY &= " QUANTITABOLLETTAZIONE=" & Math.Round(SommaQtaBolla, 4).ToString.Replace(",", ".")
                SqlQRY &= " WHERE CHIAVE=" & objRigaOrdVen.Chiave
                dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, dbData, dbDataTran)
                dbCMDCercaVettore.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                dbCMDCercaVettore.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                If dbCMDCercaVettore.ExecuteNonQuery() <> 1 Then
                    Throw New Exception("er_AggiornaAvanzamentoBollettazioneRigaOrdineVendita    " & SqlQRY)
                End If
                ' Because objRigaOrdVen was loaded before the update, QuantitaBollettazione still
                ' holds the previous total, so this is the change since the last update. Example:
                ' previously 40, now 70, gives 30; removing delivery notes gives a negative value.
                Avanzamento = (SommaQtaBolla - objRigaOrdVen.QuantitaBollettazione)

                'Se previsto anche l'aggiornamento sulla richiesta di spedizione
                Dim FunzioniRichieste As New FunzioniRichieste(Login)
                ' Every shipping request tied to this order row receives the same quantity change
                ' and the latest delivery-note date; any failure aborts the whole update.
                Dim ListaRichieste As ArrayList = FunzioniRichieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(dbData, dbDataTran, TipoOrdine.OrdineCliente, objRigaOrdVen.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                'SERVE per prendere l'effettiva quantità bollettata che nella bolletta viene sottratto lo scarto
                Dim Richiesta As FunzioniRichieste.Richiesta
                For Each Richiesta In ListaRichieste
                    If Not FunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(dbData, dbDataTran, Richiesta.Chiave, Avanzamento, DataBollettazione, TipoOrdine.OrdineCliente, False, -1, False, False, False) Then
                        Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                    End If
                Next
            End If

            'AGGIORNO LA QUANTITA' SUGLI EVENTUALI IMBELLI
            Dim ListImballoRigaOrdine As ArrayList = RecuperaImballiRigaOrdine(dbData, dbDataTran, objRigaOrdVen.Chiave)
            Dim ImballoRigaOrdine As New ImballoRigaOrdine
            For Each ImballoRigaOrdine In ListImballoRigaOrdine
                If ImballoRigaOrdine.CodiceComponente IsNot Nothing AndAlso ImballoRigaOrdine.CodiceComponente.Trim <> "" Then
                    ' Converts the item quantity into packaging units by dividing by the package
                    ' capacity.
                    Dim QTADaConf As Decimal = Avanzamento / ImballoRigaOrdine.CapacitaImballo
                    'Se la ritorno positivo, lo devo arrotondare per eccesso, altrimenti mi costringerebbe sempre a mettere una bolla, anche se basterebbe scaricare un po' d supporto che non si possono creare i vuoti
                    'se ho 1.1 servirebbe un bancale intero anche se basterebbe scaricare 1 cartone dall'ultimo
                    If Avanzamento > 0 Then
                        If ImballoRigaOrdine.MultiploArrotondamento > 0 Then
                            If QTADaConf Mod ImballoRigaOrdine.MultiploArrotondamento > 0 Then
                                QTADaConf = (Math.Truncate(QTADaConf / ImballoRigaOrdine.MultiploArrotondamento) * ImballoRigaOrdine.MultiploArrotondamento) + ImballoRigaOrdine.MultiploArrotondamento
                            Else
                                QTADaConf = Math.Truncate(QTADaConf / ImballoRigaOrdine.MultiploArrotondamento) * ImballoRigaOrdine.MultiploArrotondamento
                            End If
                        End If
                    Else
                        ' A negative amount is rounded away from zero in the same way. Example:
                        ' -3.3 Mod 1 is -0.3, Truncate gives -3, and the result is -4. A multiple
                        ' of zero or less leaves the quotient unrounded in both cases.
                        If ImballoRigaOrdine.MultiploArrotondamento > 0 Then
                            If QTADaConf Mod ImballoRigaOrdine.MultiploArrotondamento < 0 Then
                                QTADaConf = (Math.Truncate(QTADaConf / ImballoRigaOrdine.MultiploArrotondamento) * ImballoRigaOrdine.MultiploArrotondamento) - ImballoRigaOrdine.MultiploArrotondamento
                            Else
                                QTADaConf = Math.Truncate(QTADaConf / ImballoRigaOrdine.MultiploArrotondamento) * ImballoRigaOrdine.MultiploArrotondamento
                            End If
                        End If
                    End If
                    ' Only packaging entries with a non-blank component code are updated.
                    If Not AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(dbData, dbDataTran, ImballoRigaOrdine, QTADaConf) Then
                        Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine")
                    End If
                End If
            Next

            'aggiorno l'ordine testata
            If aggAvanzBolleOrdVen Then
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(dbData, dbDataTran, objRigaOrdVen.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita_" & objRigaOrdVen.ChiaveOrdine)
                End If
                If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                    If Not AggiornaAvanzamentoFatturazioneTestataOrdineVendita(dbData, dbDataTran, objRigaOrdVen.ChiaveOrdine) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita_" & objRigaOrdVen.ChiaveOrdine)
                    End If
                End If
                If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(dbData, dbDataTran, objRigaOrdVen.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita_" & objRigaOrdVen.ChiaveOrdPrgOri)
                End If
            End If
            Return True

        Catch excE As Exception
            Utility.LogRecord(excE, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Aggiorna avanzamento bollettazione testata ordine vendita
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare</param>
    ''' <returns>True o false</returns>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        ' Standalone entry point for the header delivery-note update, with its own connection and
        ' transaction; the exception is logged before rolling back.
        Dim Cn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Tran = Cn.BeginTransaction()

            If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(Cn, Tran, ChiaveOrdine) Then
                Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")
            End If

            Tran.Commit()
            Cn.Close()

            Return True
        Catch excE As Exception
            Utility.LogRecord(excE, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna avanzamento bollettazione testata ordine vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione al db</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine da aggiornare</param>
    ''' <returns>True o false</returns>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' Derives the header's delivery-note status, latest delivery-note date and shipped
            ' value from the order rows.
            Dim MaxData As Integer = 0
            Dim NumParzialmenteBollettate As Integer = 0
            Dim NumBollettate As Integer = 0
            Dim NumNonIniziate As Integer = 0
            Dim ValEvaso As Decimal = 0
            ' Builds a comma-separated list of the RigaMateriale and DescrizioneGenerica type
            ' codes and passes it to RecuperaRigheOrdineVendita. The loop applies no further type
            ' check, so every returned row is counted.
            Dim sFilterTipoRiga As String = CStr(TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaMateriale) & "," & CStr(TipoRigaCicloAttivo.DescrizioneGenerica)
            Dim ListaRigheOrdineVendita As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, sFilterTipoRiga, "", "", "", 0, 0)

            Dim RigaOrdine As New RigaOrdine
            For Each RigaOrdine In ListaRigheOrdineVendita
                ' The latest integer delivery-note date among the rows becomes the header date; it
                ' stays 0 when no row has one.
                If RigaOrdine.DataBollettazione > MaxData Then MaxData = RigaOrdine.DataBollettazione
                Select Case RigaOrdine.AvanzamentoBollettazione
                    Case Avanzamento.Completata
                        NumBollettate += 1
                    Case Avanzamento.Parziale
                        NumParzialmenteBollettate += 1
                    Case Avanzamento.NonIniziata
                        NumNonIniziate += 1
                End Select
                Dim PrezzoRigaScont As Decimal = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)
                ' Shipped value is the discounted unit price times the delivery-note quantity.
                ' Example: 3 × 20 gives 60.
                ValEvaso += (PrezzoRigaScont * RigaOrdine.QuantitaBollettazione)
            Next

            Dim AvanzamentoTestata As Avanzamento = Avanzamento.Completata
            ' Same header rule as for preparation: all complete gives Completata, only not-started
            ' or no rows gives NonIniziata, and any mix gives Parziale.
            If NumBollettate > 0 AndAlso NumParzialmenteBollettate = 0 AndAlso NumNonIniziate = 0 Then
                AvanzamentoTestata = Avanzamento.Completata
            ElseIf NumBollettate = 0 AndAlso NumParzialmenteBollettate = 0 AndAlso NumNonIniziate > 0 Then
                AvanzamentoTestata = Avanzamento.NonIniziata
            ElseIf NumBollettate = 0 AndAlso NumParzialmenteBollettate = 0 AndAlso NumNonIniziate = 0 Then
                AvanzamentoTestata = Avanzamento.NonIniziata
            Else
                AvanzamentoTestata = Avanzamento.Parziale
            End If

            Dim SqlQRY As String = "UPDATE dt_ordven_head"
            SqlQRY &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlQRY &= " PWUTENTE=?,"
            SqlQRY &= " PWPROGRAMMA=?,"
            Select Case AvanzamentoTestata
                Case Avanzamento.Completata : SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='C',"
                Case Avanzamento.Parziale : SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='P',"
                Case Avanzamento.NonIniziata : SqlQRY &= " AVANZAMENTOBOLLETTAZIONE='N',"
            End Select
            'qui quando bollettto tutto riattivo la riga nonostante tirasporto non me la carichi in schedulazione di vendita
            SqlQRY &= " DATABOLLETTAZIONE=" & MaxData & " , "
            ' The shipped value is written unrounded, with the decimal comma turned into a dot.
            SqlQRY &= " VALOREBOLLETTAZIONE=" & ValEvaso.ToString.Replace(",", ".")
            SqlQRY &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim dbCMDCercaVettore = New Odbc.OdbcCommand(SqlQRY, DBdata, DBdataTran)
            dbCMDCercaVettore.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            dbCMDCercaVettore.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim ReturnValue As Integer = dbCMDCercaVettore.ExecuteNonQuery()
            ' Exactly one header row must be updated; otherwise the exception becomes a False
            ' result.
            If ReturnValue <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")
            End If

            Return True
        Catch excE As Exception
            Utility.LogRecord(excE, Login.Utente)
            Return False
        End Try
    End Function


End Class
