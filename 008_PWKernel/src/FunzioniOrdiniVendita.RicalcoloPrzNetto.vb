' Updates sales order headers with a PayPal transaction id, realigns the product descriptions
' stored on sales order rows, and reads, inserts and updates rows of the net price recalculation
' table dt_ordven_rows_rp. Most operations come as layered overloads: the outermost opens its own
' ODBC connection from Login.DBAziendaString and, for writes that need it, a transaction; a middle
' one passes a Nothing transaction; the innermost builds and runs the SQL on whatever connection
' and transaction it is given. Errors are logged through Utility.LogRecord with Login.Utente and
' turned into a failure value (False, Nothing or -1) instead of being rethrown, so every caller
' that owns a transaction checks that value and throws itself to reach its rollback. Rows read
' from the recalculation table all pass through one private mapper into RicalcoloPrzNetto objects.
' Company scoping uses Login.Azienda as the DITTA value, and the reads and the PayPal update also
' accept rows whose DITTA is null or empty.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniVendita


    ''' <summary>
    ''' Modifica l'IDTRANSAZIONEPAYPAL in TAB DT_ORDVEN_HEAD
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="IDPAYPAL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaIDTransazionePayPal(ByVal ChiaveOrdine As Integer, ByVal IdPayPal As String) As Boolean
        ' The connection is created outside the Try so the Finally block can still inspect and
        ' close it when Open or the update throws.
        Dim DBDataLocal As New OdbcConnection
        Try
            DBDataLocal.ConnectionString = Me.Login.DBAziendaString
            DBDataLocal.Open()
            ' Delegates to the overload without a transaction, so the single UPDATE runs in the
            ' connection's autocommit mode and no rollback is possible here.
            Dim Ris As Boolean = ModificaIDTransazionePayPal(DBDataLocal, ChiaveOrdine, IdPayPal)
            DBDataLocal.Close()
            Return Ris
        Catch ex As Exception
            'ERRORE GENERICO
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Any failure, including a bad connection string or a failed Open, ends here as False
            ' after logging; a zero-row update also arrives here as False through the inner
            ' overload.
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close above; on the normal path
            ' it is already closed and nothing happens.
            If DBDataLocal.State <> ConnectionState.Closed Then DBDataLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction, which makes the innermost overload build its command on the
    ''' bare connection.
    ''' </summary>
    Public Function ModificaIDTransazionePayPal(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal IdPayPal As String) As Boolean
        Try
            Return ModificaIDTransazionePayPal(DBData, Nothing, ChiaveOrdine, IdPayPal)
        Catch ex As Exception
            'Errore in: ModificaIDTransazionePayPal
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Innermost version: builds the UPDATE, binds it to the caller's transaction when one is
    ''' given, and reports whether at least one header row was changed.
    ''' </summary>
    Public Function ModificaIDTransazionePayPal(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal IdPayPal As String) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_ordven_head SET"
            SQLString &= " IDTRANSAZIONEPAYPAL = ?,"
            SQLString &= " PAGATO = 'true'"
            ' The header is changed only when its STATO is null or empty and its DITTA is the
            ' current company or blank; ChiaveOrdine is an Integer, so it is concatenated into the
            ' text as a plain number. PAGATO is written as the string 'true'.
            SQLString &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & ChiaveOrdine
            Dim DBCmd As OdbcCommand
            ' When the caller has an open transaction the command must be enlisted in it,
            ' otherwise the ODBC provider rejects a command on a connection with a pending
            ' transaction.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBData)
            Else
                DBCmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC parameters bind by position to the ? markers, not by name, so this value must
            ' be added before the DITTA one; a Nothing id or company is sent as an empty string.
            DBCmd.Parameters.AddWithValue("@IDTRANSAZIONEPAYPAL", If(IdPayPal, ""))
            DBCmd.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))
            ' No matching row (unknown key, another company, or a header that already has a STATO)
            ' counts as a failure: the exception is caught below, logged, and the method returns
            ' False.
            If DBCmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ModificaIDTransazionePayPal")
            Return True
        Catch Err As Exception
            'Errore in: ModificaIDTransazionePayPal
            Me.Utility.LogRecord(Err, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che effettua il riallineamento delle descrizioni estese dell'ordine prodotti delle righe o quella generica se non presente
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <returns>Ritorna vero o falso se l'operazione è andata bene</returns>
    ''' <remarks></remarks>
    Public Function RiallineaDescrizioniOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        ' Connection and transaction are declared before the Try so the Catch can roll back and
        ' the Finally can close even after a partial failure.
        Dim DBDataLocal As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBDataLocal.ConnectionString = Login.DBAziendaString
            DBDataLocal.Open()
            ' All row updates of the order run in this one transaction, so the realignment is all
            ' or nothing.
            DBdataTran = DBDataLocal.BeginTransaction()
            Dim OK As Boolean = RiallineaDescrizioniOrdineVendita(DBDataLocal, DBdataTran, ChiaveOrdine)
            ' The inner overload reports failure by returning False rather than throwing; this
            ' throw turns that into a jump to the Catch so the rollback runs.
            If Not OK Then Throw New Exception("er_RiallineaDescrizioniOrdineVendita_" & ChiaveOrdine)
            DBdataTran.Commit()
            DBDataLocal.Close()
            Return OK
        Catch Err As Exception
            ' The transaction is Nothing when the failure happened during Open or
            ' BeginTransaction, so rollback is attempted only once it exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' Closes the connection after a failure; an uncommitted transaction is discarded with
            ' it.
            If DBDataLocal.State <> ConnectionState.Closed Then DBDataLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che effettua il riallineamento delle descrizioni estese dell'ordine prodotti delle righe o quella generica se non presente
    ''' </summary>
    ''' <param name="DBData">Connessione al db</param>
    ''' <param name="DBDataTran">Transazione al db</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    ''' <returns>Ritorna vero o falso se l'operazione è andata bene</returns>
    ''' <remarks></remarks>
    Public Function RiallineaDescrizioniOrdineVendita(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiaveOrdine As Integer) As Boolean
        ' Walks every row of the order, works out the product description the active cycle should
        ' show for that product and customer, and rewrites only the rows whose stored description
        ' differs. Example: with three rows where only row 2 differs, one UPDATE is issued; if row
        ' 3's product then cannot be read, the method returns False and the caller's rollback also
        ' undoes row 2's change.
        Try
            ' One product helper serves all rows; it receives the same connection and transaction
            ' on each call, so its reads see the updates already made in this transaction.
            Dim Fprod As New FunzioniProdotti(Me.Login)
            ' Starts as an empty record; its Codice is checked inside the loop so the customer
            ' registry is read on the first row and then reused for the following rows.
            Dim Elem As New FunzioniElementi.AnagraficaElementi
            'Recupero le righe della testata
            Dim Righe As ArrayList = RecuperaRigheOrdineVendita(DBData, DBDataTran, ChiaveOrdine, "",
                                                                False,
                                                                FunzioniCommenti.ModalitaRestituzioneNota.TextBox,
                                                                1, "", "", "", 0, 0)
            'Per ogni riga effettuo un IF
            For Each Riga As RigaOrdine In Righe
                'Prelevo i dati del prodotto
                Dim ProdLoc As FunzioniProdotti.Prodotto = Fprod.PrelevaProdotto(DBData, DBDataTran, Riga.Prodotto, True, True)
                ' An empty product Codice is the sign that the product could not be read; the
                ' whole realignment is then aborted.
                If ProdLoc.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & Riga.Prodotto)
                ' A new helper is created on each pass, but it is only used on the pass where the
                ' customer registry still has to be read.
                Dim FElem As New FunzioniElementi(Me.Login)
                'Se è vuoto il codice elemento effettuo il recupero dell'elemento
                If Elem.Codice Is Nothing OrElse Elem.Codice = "" Then
                    ' Reads the customer registry from the CodiceCliente of the current row, the
                    ' first row on the normal path, with address retrieval turned off.
                    Elem = FElem.PrelevaAnagraficaElementi(DBData, DBDataTran, Riga.CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    ' As with products, an empty Codice means the customer could not be read, and
                    ' the realignment stops with False.
                    If Elem.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElementi_" & Riga.CodiceCliente)
                End If
                'Recupero la descrizione corretta
                Dim Descrizione As String = Fprod.RecuperaDescrizioneProdotto(DBData, DBDataTran, ProdLoc, Elem, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' The description helper returns the literal text er_description when it cannot
                ' produce a description; that sentinel is treated as a failure so it is never
                ' written onto a row.
                If Descrizione = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & Riga.Prodotto & "_Elemento_" & Riga.CodiceCliente & "_Attivo_Generica")
                'Se è diversa effettuo l'UPDATE
                If Descrizione <> Riga.DescrizioneProdotto Then
                    'Creo la stringa SQL per l'aggiornamento della descrizione del prodotto sulla riga
                    Dim SQLString As String = "UPDATE dt_ordven_rows"
                    ' Besides the description, the update stamps the audit columns: database time,
                    ' current user and current program.
                    SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
                    SQLString &= " PWUTENTE=?,"
                    SQLString &= " PWPROGRAMMA=?,"
                    ' The description is inlined into the SQL text after passing through
                    ' Utility.ValidateString with MatchType.Righe, while the user and program
                    ' values go through parameters.
                    SQLString &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(Descrizione, MatchType.Righe) & "'"
                    ' Riga.Chiave identifies a single order row, so exactly one row should be
                    ' affected.
                    SQLString &= " WHERE CHIAVE=" & Riga.Chiave
                    'Definisco il comando e lo associo alla connessione
                    Dim DBCmd As New OdbcCommand(SQLString, DBData, DBdataTran)
                    ' Added in the same order as the two ? markers above, user first and program
                    ' second, because ODBC binds by position; Nothing values become empty strings.
                    DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                    DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    Dim NumRec As Integer = DBCmd.ExecuteNonQuery()
                    ' Any count other than one aborts the loop; the False result lets the caller
                    ' roll back the rows already updated.
                    If NumRec <> 1 Then
                        'se non modificato OK metto RollBack e esco
                        Throw New Exception("er_RiallineaDescrizioniOrdineVendita_" & Riga.Chiave)
                    End If
                End If
            Next
            ' Also returned when the order has no rows or when every description already matches,
            ' since no UPDATE is issued in those cases.
            Return True
        Catch Err As Exception
            ' No rollback here: the transaction belongs to the caller, which must react to the
            ' False result.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#Region "RICALCO PREZZO NETTO"

    ''' <summary>
    ''' Maps the DataRow the enumerator currently points at into a RicalcoloPrzNetto; the caller
    ''' must already have called MoveNext. Columns are read by name through late binding on Current.
    ''' </summary>
    Private Function RiempiStrutturaRicalcoloPrzNetto(ByVal RigheDati As System.Collections.IEnumerator) As RicalcoloPrzNetto
        '----------------------------------------------------------
        'effettuo le associazioni necessarie ad elaborare l'oggetto.
        'N.B. CONTROLLARE SE TABELLA SQL È ACCESS. Nel caso lo sia
        '     verificare gli eventuali alias attribuiti di default
        'dal DB ai campi.
        '----------------------------------------------------------
        Try
            Dim AnagraficaRP As New RicalcoloPrzNetto
            ' Only PWDATA is checked for DBNull; the other columns are assigned as they come, and
            ' any conversion error on them ends in the Catch, so the result is Nothing.
            If RigheDati.Current("PWDATA") IsNot DBNull.Value Then AnagraficaRP.PWData = RigheDati.Current("PWDATA")
            AnagraficaRP.PWUtente = RigheDati.Current("PWUTENTE")
            AnagraficaRP.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            AnagraficaRP.Chiave = RigheDati.Current("CHIAVE")
            AnagraficaRP.ChiaveRiga = RigheDati.Current("CHIAVERIGA")
            AnagraficaRP.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            AnagraficaRP.Promozione = RigheDati.Current("PROMOZIONE")
            AnagraficaRP.UnitaMisura = RigheDati.Current("UM")
            AnagraficaRP.Quantita = RigheDati.Current("QUANTITA")
            AnagraficaRP.Prezzo = RigheDati.Current("PREZZO")
            AnagraficaRP.Sconto1 = RigheDati.Current("SCONTO1")
            AnagraficaRP.Sconto2 = RigheDati.Current("SCONTO2")
            AnagraficaRP.Sconto3 = RigheDati.Current("SCONTO3")
            AnagraficaRP.Sconto4 = RigheDati.Current("SCONTO4")
            AnagraficaRP.Sconto5 = RigheDati.Current("SCONTO5")
            AnagraficaRP.Sconto6 = RigheDati.Current("SCONTO6")
            AnagraficaRP.Sconto7 = RigheDati.Current("SCONTO7")
            AnagraficaRP.Sconto8 = RigheDati.Current("SCONTO8")
            AnagraficaRP.Sconto9 = RigheDati.Current("SCONTO9")
            AnagraficaRP.ScontoNC = RigheDati.Current("SCONTONC")
            AnagraficaRP.UMVendita = RigheDati.Current("UMVEN")
            AnagraficaRP.QuantitaVendita = RigheDati.Current("QTAVEN")
            AnagraficaRP.PrezzoVendita = RigheDati.Current("PRZVEN")
            Return AnagraficaRP
        Catch Err As Exception
            'Errore in: RiempiStrutturaRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup of one recalculation row by its CHIAVE on a private connection, with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByVal Chiave As Integer) As RicalcoloPrzNetto
        Dim DBdataLocal As New OdbcConnection
        Try
            DBdataLocal.ConnectionString = Login.DBAziendaString
            DBdataLocal.Open()
            ' The Nothing cast to OdbcTransaction selects the three-argument overload and makes it
            ' run its SELECT without a transaction.
            Dim Stm As RicalcoloPrzNetto = RecuperaRigaRicalcoloPrzNetto(DBdataLocal, CType(Nothing, OdbcTransaction), Chiave)
            DBdataLocal.Close()
            Return Stm
        Catch Err As Exception
            'Errore in: RecuperaRigaRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Nothing signals an error, which is different from the empty object the inner
            ' overload returns when no row matches.
            Return Nothing
        Finally
            If DBdataLocal.State <> ConnectionState.Closed Then DBdataLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByRef DBdata As OdbcConnection,
                                                  ByVal Chiave As Integer) As RicalcoloPrzNetto
        Try
            Return RecuperaRigaRicalcoloPrzNetto(DBdata, CType(Nothing, OdbcTransaction), Chiave)
        Catch Err As Exception
            'Errore in: RecuperaRigaRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Innermost lookup: runs the SELECT on the given connection and transaction and maps the
    ''' result through the shared mapper.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal Chiave As Integer) As RicalcoloPrzNetto
        Try
            'Compilazione della struttura per effettuare il RETURN
            Dim Stm As New RicalcoloPrzNetto
            'Estraggo le righe di ricalcolo
            Dim SQL_Righe As String = "SELECT * FROM dt_ordven_rows_rp WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND CHIAVE=" & Chiave
            Dim DBCmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQL_Righe, DBdata)
            Else
                DBCmd = New OdbcCommand(SQL_Righe, DBdata, DBdataTran)
            End If
            ' Fills the single ? marker; a Nothing company is sent as an empty string, which then
            ' matches only the blank-DITTA rows and the rows whose DITTA is empty.
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DBDAreader_Righe As OdbcDataAdapter = New OdbcDataAdapter(DBCmd)
            Dim Dt_Righe As New DataTable
            ' Fill runs the command on the connection as given; the outer overloads open it first.
            DBDAreader_Righe.Fill(Dt_Righe)
            Dim Ris_Righe As IEnumerator = Dt_Righe.Rows.GetEnumerator
            ' Each matching row replaces the previous result, so if several rows shared the key
            ' the last one read is returned; the mapper's Nothing on error also replaces it.
            While Ris_Righe.MoveNext
                Stm = RiempiStrutturaRicalcoloPrzNetto((Ris_Righe))
            End While
            Return Stm
        Catch Err As Exception
            'Errore in: RecuperaRigaRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns every recalculation row linked to one order row (CHIAVERIGA), on a private
    ''' connection without a transaction.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdataLocal As New OdbcConnection
        Try
            DBdataLocal.ConnectionString = Login.DBAziendaString
            DBdataLocal.Open()
            Dim Col As ArrayList = RecuperaStoricoRicalcoloPrzNetto(DBdataLocal, CType(Nothing, OdbcTransaction), ChiaveRiga)
            DBdataLocal.Close()
            Return Col
        Catch Err As Exception
            'Errore in: RecuperaStoricoRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Nothing means an error; an order row with no recalculation history gives an empty
            ' list instead.
            Return Nothing
        Finally
            If DBdataLocal.State <> ConnectionState.Closed Then DBdataLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByRef DBdata As OdbcConnection,
                                                     ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return RecuperaStoricoRicalcoloPrzNetto(DBdata, CType(Nothing, OdbcTransaction), ChiaveRiga)
        Catch Err As Exception
            'Errore in: RecuperaStoricoRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Innermost history read: the same SELECT as the single-row lookup, but filtered on CHIAVERIGA
    ''' and kept as a list.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim Riga As New RicalcoloPrzNetto
            'Estraggo le righe di ricalcolo
            Dim SQL_Righe As String = "SELECT * FROM dt_ordven_rows_rp WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND CHIAVERIGA=" & ChiaveRiga & " ORDER BY CHIAVE"
            Dim DBCmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQL_Righe, DBdata)
            Else
                DBCmd = New OdbcCommand(SQL_Righe, DBdata, DBdataTran)
            End If
            ' Binds the only ? marker, the company; the ChiaveRiga value is already in the SQL
            ' text.
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim DBDAreader_Righe As OdbcDataAdapter = New OdbcDataAdapter(DBCmd)
            Dim Dt_Righe As New DataTable
            DBDAreader_Righe.Fill(Dt_Righe)
            Dim Ris_Righe As IEnumerator = Dt_Righe.Rows.GetEnumerator
            Dim Tabella As New ArrayList
            While Ris_Righe.MoveNext
                ' Every row becomes one list element; a row the mapper fails on is added as
                ' Nothing, so consumers should expect that.
                Tabella.Add(RiempiStrutturaRicalcoloPrzNetto((Ris_Righe)))
            End While
            Return Tabella
        Catch Err As Exception
            'Errore in: RecuperaStoricoRicalcoloPrzNetto
            Utility.LogRecord(Err, Me.Login.Utente)
            ' Nothing after a failed query or fill; a list that was partly built is discarded.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce Riga Ricalcolo Netto.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="Promozione"></param>
    ''' <param name="UM"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Prezzo"></param>
    ''' <param name="Sconto1"></param>
    ''' <param name="Sconto2"></param>
    ''' <param name="Sconto3"></param>
    ''' <param name="Sconto4"></param>
    ''' <param name="Sconto5"></param>
    ''' <param name="Sconto6"></param>
    ''' <param name="Sconto7"></param>
    ''' <param name="Sconto8"></param>
    ''' <param name="Sconto9"></param>
    ''' <param name="ScontoNC"></param>
    ''' <param name="UMvendita"></param>
    ''' <param name="QuantitaVendita"></param>
    ''' <param name="PrezzoVendita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRicalcoloPrzNetto(ByVal ChiaveOrdine As Integer,
                                               ByVal ChiaveRiga As Integer,
                                               ByVal Promozione As Integer,
                                               ByVal UM As String,
                                               ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal,
                                               ByVal Sconto2 As Decimal,
                                               ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal,
                                               ByVal Sconto6 As Decimal,
                                               ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal,
                                               ByVal ScontoNC As Decimal,
                                               ByVal UMvendita As String,
                                               ByVal QuantitaVendita As Decimal,
                                               ByVal PrezzoVendita As Decimal) As Integer

        ' Transaction wrapper for the insert: it commits only when the inner overload returns a
        ' positive key.
        Dim DBdataLocal As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataLocal.ConnectionString = Login.DBAziendaString
            DBdataLocal.Open()
            DBdataTran = DBdataLocal.BeginTransaction
            Dim Ris As Integer = InserisciRicalcoloPrzNetto(DBdataLocal, DBdataTran,
                                                            ChiaveOrdine,
                                                            ChiaveRiga,
                                                            Promozione,
                                                            UM,
                                                            Quantita,
                                                            Prezzo,
                                                            Sconto1,
                                                            Sconto2,
                                                            Sconto3,
                                                            Sconto4,
                                                            Sconto5,
                                                            Sconto6,
                                                            Sconto7,
                                                            Sconto8,
                                                            Sconto9,
                                                            ScontoNC,
                                                            UMvendita,
                                                            QuantitaVendita,
                                                            PrezzoVendita)
            ' The inner overload returns -1 on failure; turning that into an exception routes it
            ' to the rollback below.
            If Ris <= 0 Then Throw New Exception("Er_InserisciRicalcoloPrzNetto")
            DBdataTran.Commit()
            DBdataLocal.Close()
            ' The returned value is the CHIAVE given to the new recalculation row.
            Return Ris
        Catch ex As Exception
            'Errore in: InserisciRicalcoloPrzNetto
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            ' -1 is the failure value, which no key generated by the insert can take.
            Return -1
        Finally
            ' Closes the connection when an exception skipped the normal Close, discarding any
            ' uncommitted work.
            If DBdataLocal.State <> ConnectionState.Closed Then DBdataLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce Riga Ricalcolo Netto.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="Promozione"></param>
    ''' <param name="UM"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Prezzo"></param>
    ''' <param name="Sconto1"></param>
    ''' <param name="Sconto2"></param>
    ''' <param name="Sconto3"></param>
    ''' <param name="Sconto4"></param>
    ''' <param name="Sconto5"></param>
    ''' <param name="Sconto6"></param>
    ''' <param name="Sconto7"></param>
    ''' <param name="Sconto8"></param>
    ''' <param name="Sconto9"></param>
    ''' <param name="ScontoNC"></param>
    ''' <param name="UMvendita"></param>
    ''' <param name="QuantitaVendita"></param>
    ''' <param name="PrezzoVendita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRicalcoloPrzNetto(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveOrdine As Integer,
                                               ByVal ChiaveRiga As Integer,
                                               ByVal Promozione As Integer,
                                               ByVal UM As String,
                                               ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal,
                                               ByVal Sconto2 As Decimal,
                                               ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal,
                                               ByVal Sconto6 As Decimal,
                                               ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal,
                                               ByVal ScontoNC As Decimal,
                                               ByVal UMvendita As String,
                                               ByVal QuantitaVendita As Decimal,
                                               ByVal PrezzoVendita As Decimal
                                               ) As Integer


        ' Inserts one recalculation row with a key generated inside the statement and returns that
        ' key. Run under a transaction, the insert and the read-back of the key share the same
        ' transaction.
        Try
            ' INUSE, PRGINUSE, USERINUSE and STATO are always written as 0 or empty, and PWDATA
            ' takes the database's CURRENT_TIMESTAMP.
            Dim SQLString As String = "INSERT INTO dt_ordven_rows_rp (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CHIAVERIGA,PROMOZIONE,UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,UMVEN,QTAVEN,PRZVEN)"
            ' The three ? markers are, in order, PWUTENTE, PWPROGRAMMA and DITTA; the parameters
            ' below are added in exactly that order.
            SQLString = SQLString & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new CHIAVE is the current table maximum plus one, or 1 on an empty table because
            ' MAX returns NULL there. Example: a maximum of 57 gives 58. The key is global, not
            ' per order or per company.
            SQLString = SQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_rows_rp AS NEWK),"
            SQLString = SQLString & ChiaveOrdine & ","
            SQLString = SQLString & ChiaveRiga & ","
            SQLString = SQLString & Promozione & ","
            ' Text values are inlined after Utility.ValidateString with MatchType.Righe; the
            ' numbers are inlined as SQL literals.
            SQLString = SQLString & "'" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.Righe) & "',"
            ' Decimal.ToString follows the current culture, so with a comma decimal separator the
            ' value is rewritten with a dot for SQL. Example: 12.3456789 is rounded to six places
            ' (Math.Round rounds halves to even), giving 12,345679 under a comma culture, which
            ' becomes 12.345679. The default format adds no thousands separators, so only the
            ' decimal separator is replaced.
            SQLString = SQLString & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & "'" & Utility.ValidateString(UMvendita, TelnoVan.TelnoVan.MatchType.Righe) & "',"
            SQLString = SQLString & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQLString = SQLString & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ")"
            '----------------------------------------------------------
            'Definizione del comando ed associazione alla connessione
            '-----------------------------------------------------------
            Dim DBCmd As New OdbcCommand
            ' Same rule as the other writes: enlist in the caller's transaction when one is given.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Parameters added in the same order as the markers in the VALUES list: user, program,
            ' then company.
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim Ris As Integer = DBCmd.ExecuteNonQuery()
            ' Anything other than one inserted row is a failure and makes the method return -1.
            If Ris <> 1 Then Throw New Exception()

            ' Reads the key back as the table maximum; in the same transaction this read sees the
            ' row just inserted.
            DBCmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ordven_rows_rp", DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer.
            Dim Prgr As Integer = DBCmd.ExecuteScalar()
            Return Prgr
        Catch ex As Exception
            'Errore in: InserisciRicalcoloPrzNetto
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper that changes the promotion, unit, quantity, price and discount values of
    ''' one recalculation row, identified here by a String key; it commits only when the inner
    ''' update reports success.
    ''' </summary>
    Public Function ModificaRigaRicalcoloPrzNetto(ByVal Chiave As String,
                                                  ByVal Promozione As Integer,
                                                  ByVal UM As String,
                                                  ByVal Quantita As Decimal,
                                                  ByVal Prezzo As Decimal,
                                                  ByVal Sconto1 As Decimal,
                                                  ByVal Sconto2 As Decimal,
                                                  ByVal Sconto3 As Decimal,
                                                  ByVal Sconto4 As Decimal,
                                                  ByVal Sconto5 As Decimal,
                                                  ByVal Sconto6 As Decimal,
                                                  ByVal Sconto7 As Decimal,
                                                  ByVal Sconto8 As Decimal,
                                                  ByVal Sconto9 As Decimal,
                                                  ByVal ScontoNC As Decimal
                                                  ) As Boolean

        Dim DBdataLocal As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataLocal.ConnectionString = Login.DBAziendaString
            DBdataLocal.Open()
            DBdataTran = DBdataLocal.BeginTransaction
            Dim Ris As Boolean = ModificaRigaRicalcoloPrzNetto(DBdataLocal, DBdataTran,
                                                             Chiave,
                                                             Promozione,
                                                             UM,
                                                             Quantita,
                                                             Prezzo,
                                                             Sconto1,
                                                             Sconto2,
                                                             Sconto3,
                                                             Sconto4,
                                                             Sconto5,
                                                             Sconto6,
                                                             Sconto7,
                                                             Sconto8,
                                                             Sconto9,
                                                             ScontoNC)
            ' A False result from the inner update becomes an exception so the Catch rolls back
            ' before returning False.
            If Not Ris Then Throw New Exception("er_ModificaRigaRicalcoloPrzNetto_" & Chiave)
            DBdataTran.Commit()
            DBdataLocal.Close()
            Return True
        Catch Err As Exception
            'Errore in: ModificaRigaRicalcoloPrzNetto
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Me.Login.Utente)
            ' The only failure value; True is returned only after a successful commit.
            Return False
        Finally
            If DBdataLocal.State <> ConnectionState.Closed Then DBdataLocal.Close()
        End Try
    End Function


#End Region

End Class
