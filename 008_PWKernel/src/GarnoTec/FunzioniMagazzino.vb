' Reads warehouse movements from dt_maga_mov for the logged-in company (Login.Azienda) by several
' keys, and inserts new movements linked either to an accounting entry or to a causale chosen by
' its behaviour. Most operations come as a chain of overloads. The outermost opens its own
' connection from Login.DBAziendaString, plus a transaction when it writes. A middle one takes the
' caller's connection and passes Nothing as the transaction. The innermost builds the SQL or calls
' the next insert routine. Every level catches its own errors and logs them with Utility.LogRecord
' and Login.Utente: lookups then return Nothing and inserts return -1, so callers must check for
' these values rather than catch exceptions.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Math
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports GarnoTec.CommonFunctions

Namespace Global.PWKernel
    Partial Public Class FunzioniMagazzino


        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino data la causale e il codice della commessa
        ''' </summary>
        ''' <param name="DBData">Connessione al database</param>
        ''' <param name="DBDataTran">Transazione</param>
        ''' <param name="CodiceCommessa">Codice commessa</param>
        ''' <param name="Causale">Causale</param>
        Public Function RecuperaMovimentiMagazzinoDaCommessaCausale(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                                    ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                                    ByVal CodiceCommessa As String, _
                                                                    ByVal Causale As String) As System.Collections.ArrayList
            ' The caller owns DBData and DBDataTran: this method never opens, commits, rolls back
            ' or closes them, so the read runs inside whatever transaction the caller is using, or
            ' outside any transaction when DBDataTran is Nothing.
            Try
                ' Only rows of the current company whose STATO is empty qualify; both search
                ' values below are appended as further AND conditions.
                Dim strSQL As String = "SELECT * FROM dt_maga_mov WHERE " & _
                                        "DITTA='" & Login.Azienda & "' AND " & _
                                        "STATO='' "
                ' If(CodiceCommessa, "") turns a Nothing code into an empty string before Trim, so
                ' a missing code does not raise NullReferenceException. Surrounding spaces are
                ' dropped, so " C01 " is searched as 'C01'. The trimmed value then goes through
                ' Utility.ValidateString with MatchType.Generico before being quoted.
                strSQL &= " AND CODICECOMMESSA='" & Utility.ValidateString(If(CodiceCommessa, "").Trim, MatchType.Generico) & "'"
                ' Causale gets the same Nothing-to-empty, trim and validation treatment, and
                ' because the conditions are joined with AND a row must match both commessa and
                ' causale.
                strSQL &= " AND CAUSALE='" & Utility.ValidateString(If(Causale, "").Trim, MatchType.Generico) & "'"

                ' Utility.GetIEnumerator runs the query on the given connection and transaction
                ' and yields one DataRow per result row. A Nothing enumerator is turned into an
                ' exception that carries the SQL text, so the log shows the exact query that
                ' failed.
                Dim Ie As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL)
                If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
                Dim Movimenti As New System.Collections.ArrayList
                While Ie.MoveNext
                    ' RiempiStrutturaMovimentoMagazzino receives the enumerator itself, already
                    ' positioned on the current row by MoveNext, and returns the mapped movement
                    ' that is added to the list.
                    Movimenti.Add(RiempiStrutturaMovimentoMagazzino(Ie))
                End While
                ' An empty ArrayList means the query ran and nothing matched. Nothing, from the
                ' Catch, means it failed, so callers must test for Nothing before reading Count.
                Return Movimenti
            Catch ex As Exception
                ' Every error, including the enumerator failure above, is logged with the current
                ' user and swallowed; no exception reaches the caller.
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino dalla chiave collegamento movimenti e dal prodotto
        ''' </summary>
        ''' <param name="ChiaveCollegamentoMovimenti">Chiave collegamento movimenti</param>
        ''' <param name="CodiceProdotto">Prodotto</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(ByVal ChiaveCollegamentoMovimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String) As System.Collections.ArrayList
            ' This convenience overload owns its connection: it opens it from the company
            ' connection string, runs the read with no transaction and releases it before
            ' returning.
            Dim DBData As New System.Data.Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                Dim result As System.Collections.ArrayList
                ' A Nothing transaction is handed on to the full overload, which passes it
                ' straight to Utility.GetIEnumerator for a non-transactional read.
                Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
                result = RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(DBData, DBDataTran, _
                                                                                          ChiaveCollegamentoMovimenti, CodiceProdotto)
                ' The connection is closed on the success path before returning; the Finally below
                ' repeats the check so the connection is also released when Open or the delegated
                ' call throws.
                DBData.Close()

                Return result
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                ' Finally runs after both Return paths, so the connection is closed whichever
                ' branch was taken, including when Open itself failed.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' Overload for callers that already hold an open connection but have no transaction; it
        ''' forwards Nothing as the transaction and leaves the connection open.
        ''' </summary>
        Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(ByRef DBdata As Odbc.OdbcConnection, _
                                                                                         ByVal ChiaveCollegamentoMovimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String) As ArrayList
            Try
                ' The full overload catches and logs its own errors and returns Nothing, so this
                ' Catch only sees errors raised outside that call.
                Return RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(DBdata, Nothing, _
                                                                                        ChiaveCollegamentoMovimenti, CodiceProdotto)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino dalla chiave collegamento movimenti e dal prodotto
        ''' </summary>
        ''' <param name="DBdata">Connessione al database</param>
        ''' <param name="DBdataTran">Transazione</param>
        ''' <param name="ChiaveCollegamentoMovimenti">Chiave collegamento movimenti</param>
        ''' <param name="CodiceProdotto">Prodotto</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                                         ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                                         ByVal ChiaveCollegamentoMovimenti As Integer, _
                                                                                         ByVal CodiceProdotto As String) As System.Collections.ArrayList
            ' Like the commessa lookup, this uses the caller's connection and transaction as given
            ' and closes nothing.
            Try
                Dim strSQL As String = "SELECT * FROM dt_maga_mov WHERE " & _
                                        "DITTA='" & Login.Azienda & "' AND " & _
                                        "STATO=''"
                ' The integer key is appended as its decimal text: ChiaveCollegamentoMovimenti 57
                ' gives "CHIAVECOLLEGAMENTOMOVIMENTI=57", so no quoting is needed.
                strSQL &= " AND CHIAVECOLLEGAMENTOMOVIMENTI=" & ChiaveCollegamentoMovimenti
                ' Single quotes in the product code are doubled so the value stays inside its SQL
                ' literal: AB'12 becomes 'AB''12'. Unlike the commessa lookup, the code is neither
                ' trimmed nor null-coalesced, so trailing spaces take part in the match.
                strSQL &= " AND PRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'"
                ' Because of the descending sort, index 0 of the returned list holds the row with
                ' the highest CHIAVE for this link key and product.
                strSQL &= " ORDER BY CHIAVE DESC" 'Prima il movimento più recente

                Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, _
                                                                           DBdataTran, _
                                                                           strSQL)
                If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
                Dim movimenti As New ArrayList
                While Ie.MoveNext
                    ' Rows are added in query order, so the list keeps the descending-key order
                    ' set by the ORDER BY.
                    movimenti.Add(RiempiStrutturaMovimentoMagazzino(Ie))
                End While
                ' Same result rule as the other lookups: an empty list means no match, and Nothing
                ' means failure.
                Return movimenti
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino data la chiave riga fattura
        ''' </summary>
        ''' <param name="TipoFattura">Tipo della fattura di riferimento</param>
        ''' <param name="ChiaveRigaFattura">Chiave della riga fattura</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveRigaFattura(ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                                      ByVal ChiaveRigaFattura As Integer) As System.Collections.ArrayList
            ' Self-contained overload: it opens a connection, delegates with a Nothing transaction
            ' and closes the connection on every path.
            Dim DBData As New System.Data.Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                Dim result As System.Collections.ArrayList
                Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
                result = RecuperaMovimentiMagazzinoDaChiaveRigaFattura(DBData, DBDataTran, TipoFattura, ChiaveRigaFattura)
                DBData.Close()

                Return result
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        Public Function RecuperaMovimentiMagazzinoDaChiaveRigaFattura(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                                      ByVal ChiaveRigaFattura As Integer) As ArrayList
            Try
                ' Passing Nothing as the transaction makes the lookup run on the caller's
                ' connection outside any transaction.
                Return RecuperaMovimentiMagazzinoDaChiaveRigaFattura(DBdata, Nothing, TipoFattura, ChiaveRigaFattura)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino data la chiave riga fattura
        ''' </summary>
        ''' <param name="DBdata">Connessione al database</param>
        ''' <param name="DBDataTran">Transazione</param>
        ''' <param name="TipoFattura">Tipo della fattura di riferimento</param>
        ''' <param name="ChiaveRigaFattura">Chiave della riga fattura</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveRigaFattura(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                      ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, _
                                                                      ByVal ChiaveRigaFattura As Integer) As System.Collections.ArrayList
            Try
                ' Uses the caller's connection and transaction as given and builds the query from
                ' the company, an empty STATO, the invoice type and the invoice row key.
                Dim strSQL As String = "SELECT * FROM dt_maga_mov WHERE " & _
                                        "DITTA='" & Login.Azienda & "' AND " & _
                                        "STATO=''"
                ' The invoice type is mapped to the one-letter code stored in TIPOFATTURA:
                ' Acquisto to 'F', Vendita to 'V', FatturaInterna to 'N'. Any other TipoFattura
                ' value adds no condition, so the row key is then matched across every invoice
                ' type.
                Select Case TipoFattura
                    Case TelnoVan.TelnoVan.TipoFattura.Acquisto
                        strSQL &= " AND TIPOFATTURA='F'"
                    Case TelnoVan.TelnoVan.TipoFattura.Vendita
                        strSQL &= " AND TIPOFATTURA='V'"
                    Case TelnoVan.TelnoVan.TipoFattura.FatturaInterna
                        strSQL &= " AND TIPOFATTURA='N'"
                End Select
                ' Example: TipoFattura.Vendita with ChiaveRigaFattura 120 ends the query with
                ' "STATO='' AND TIPOFATTURA='V' AND CHIAVERIGAFATTURA=120".
                strSQL &= " AND CHIAVERIGAFATTURA=" & ChiaveRigaFattura
                Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
                Dim Movimenti As New System.Collections.ArrayList
                While Ie.MoveNext
                    Movimenti.Add(RiempiStrutturaMovimentoMagazzino(Ie))
                End While
                ' An empty list means no movement references this invoice row; Nothing comes only
                ' from the Catch.
                Return Movimenti
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino dalla chiave controllo qualità
        ''' </summary>
        ''' <param name="ChiaveControlloQ">Chiave del controllo qualità</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveControlloQ(ByVal ChiaveControlloQ As Integer) As System.Collections.ArrayList
            ' Opens and owns its own connection, and reads with no transaction.
            Dim DBData As New System.Data.Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                Dim result As System.Collections.ArrayList
                Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
                ' Delegates to the full overload, which logs and returns Nothing on failure, so
                ' result may be Nothing here without an exception.
                result = RecuperaMovimentiMagazzinoDaChiaveControlloQ(DBData, DBdataTran, ChiaveControlloQ)
                DBData.Close()

                Return result
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                ' Guarantees the connection is released whether the read succeeded, returned
                ' Nothing or threw.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function

        ''' <summary>
        ''' Overload for an already open connection; it forwards Nothing as the transaction.
        ''' </summary>
        Public Function RecuperaMovimentiMagazzinoDaChiaveControlloQ(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByVal ChiaveControlloQ As Integer) As ArrayList
            Try
                Return RecuperaMovimentiMagazzinoDaChiaveControlloQ(DBdata, Nothing, ChiaveControlloQ)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Riempie una collezione di movimenti di magazzino dalla chiave controllo qualità
        ''' </summary>
        ''' <param name="DBdata">Connessione al database</param>
        ''' <param name="DBdataTran">Transazione</param>
        ''' <param name="ChiaveControlloQ">Chiave del controllo qualità</param>
        Public Function RecuperaMovimentiMagazzinoDaChiaveControlloQ(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                      ByVal ChiaveControlloQ As Integer) As System.Collections.ArrayList
            Try
                ' Like the other lookups in this class, this query returns only active rows of
                ' the current DITTA that carry this CHIAVECONTROLLOQ.
                Dim strSQL As String = "SELECT * FROM dt_maga_mov WHERE " & _
                                        "DITTA='" & Login.Azienda & "' AND " & _
                                        "STATO='' AND " & _
                                        "CHIAVECONTROLLOQ=" & ChiaveControlloQ
                ' The key is appended as plain integer text, so the query needs no escaping for
                ' it.
                Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
                Dim Movimenti As New System.Collections.ArrayList
                While Ie.MoveNext
                    Movimenti.Add(RiempiStrutturaMovimentoMagazzino(Ie))
                End While
                ' Returned list holds one mapped movement per matching row in database order,
                ' since no ORDER BY is given.
                Return Movimenti
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns a single movement rather than a list: the one matching a DDT row of the given
        ''' magazzino and causale, with TIPODDT 'F', the same product and the same lot header.
        ''' Nothing means either no match or an error, and callers cannot tell the two apart.
        ''' </summary>
        Public Function RecuperaMovimentoControlloQualita(ByRef DBdata As OdbcConnection, _
                                                          ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal ObjRigaDDT As FunzioniDDTFornitore.RigaDDT, _
                                                          ByVal CodiceMagazzino As String, _
                                                          ByVal CodiceCausale As String) As MovimentoMagazzino
            Try
                ' Unlike the other lookups, the company filter also accepts rows whose DITTA is
                ' NULL or empty, and no STATO condition is applied, so movements with any STATO
                ' value can be returned.
                Dim strSQL As String = "SELECT * FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
                ' The magazzino and causale codes are only quote-escaped, not trimmed, so they
                ' must match the stored values exactly.
                strSQL &= " AND MAGAZZINO = '" & Replace(CodiceMagazzino, "'", "''") & "'"
                strSQL &= " AND CAUSALE='" & Replace(CodiceCausale, "'", "''") & "'"
                strSQL &= " AND TIPODDT='F' "
                ' ObjRigaDDT must not be Nothing: reading Chiave, Prodotto or ChiaveTestataLotto
                ' on it throws, and the Catch turns that into a Nothing result.
                strSQL &= " AND CHIAVERIGADDT = " & ObjRigaDDT.Chiave
                strSQL &= " AND PRODOTTO = '" & Replace(ObjRigaDDT.Prodotto, "'", "''") & "'"
                ' The lot header key narrows the match, so the same DDT row and product under a
                ' different ChiaveTestataLotto is not returned.
                strSQL &= " AND CHIAVETESTATALOTTO=" & ObjRigaDDT.ChiaveTestataLotto

                Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)
                ' Only the first row is mapped. The query has no ORDER BY, so when several rows
                ' match, which one is returned depends on the database.
                If Ie.MoveNext Then
                    Return RiempiStrutturaMovimentoMagazzino(Ie)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Errors are logged and reported as Nothing, the same value as a missing row.
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function


#Region "Movimenti creati da movimenti contabili (Prima nota)"

        ''' <summary>
        ''' Inserisce movimento di magazzino associato ad un movimento contabile
        ''' </summary>
        ''' <param name="Magazzino">Codice magazzino</param>
        ''' <param name="Prodotto">Codice prodotto</param>
        ''' <param name="Causale">Codice della causale movimento</param>
        ''' <param name="UnitaMisura">Unità di misura</param>
        ''' <param name="Quantita">Quantità</param>
        ''' <param name="Prezzo">Prezzo</param>
        ''' <param name="Data">Data</param>
        ''' <param name="RiferimentoNumeroMovimentoContabile">Numero del movimento contabile collegato a questo movimento di magazzino</param>
        ''' <param name="RiferimentoRigaMovimentoContabile">Riga del movimento contabile collegato a questo movimento di magazzino</param>
        Public Function InserisciMovimentoMagazzinoConRifPerMovimentiContabili(ByVal Magazzino As String, _
                                                                               ByVal Prodotto As String, _
                                                                               ByVal Causale As String, _
                                                                               ByVal UnitaMisura As String, _
                                                                               ByVal Quantita As Double, _
                                                                               ByVal Prezzo As Double, _
                                                                               ByVal Data As Integer, _
                                                                               ByVal RiferimentoNumeroMovimentoContabile As Integer, _
                                                                               ByVal RiferimentoRigaMovimentoContabile As Integer) As Integer

            ' This overload owns the whole unit of work: it opens a connection, starts a
            ' transaction, and commits only when the inner insert returns a positive key.
            Dim DBdata As New System.Data.Odbc.OdbcConnection
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBDataTran = DBdata.BeginTransaction

                ' Causale is a String here, so overload resolution picks the version taking
                ' CodiceCausale, which looks up the causale record through this same connection
                ' and transaction.
                Dim chiave As Integer = InserisciMovimentoMagazzinoConRifPerMovimentiContabili(DBdata, _
                                                                                               DBDataTran, _
                                                                                               Magazzino, _
                                                                                               Prodotto, _
                                                                                               Causale, _
                                                                                               UnitaMisura, _
                                                                                               Quantita, _
                                                                                               Prezzo, _
                                                                                               Data, _
                                                                                               RiferimentoNumeroMovimentoContabile, _
                                                                                               RiferimentoRigaMovimentoContabile)
                ' The inner overloads report failure as -1 instead of throwing, so a non-positive
                ' key is turned into an exception here to reach the rollback below.
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConRifPerMovimentiContabili")

                ' The commit happens before the connection is closed, so the insert is made
                ' permanent before the connection is released.
                DBDataTran.Commit()
                DBdata.Close()

                Return chiave
            Catch ex As Exception
                ' DBDataTran is still Nothing if Open or BeginTransaction failed, so Rollback is
                ' only attempted once a transaction exists.
                If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                ' -1 is the failure value; callers should treat only a positive key as a
                ' successful insert.
                Return -1
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Resolves the causale code to its CausaliMovimentoMagazzino record through the caller's
        ''' connection and transaction, then delegates to the overload taking the record. It neither
        ''' commits nor rolls back, so the caller decides the outcome of the transaction.
        ''' </summary>
        Public Function InserisciMovimentoMagazzinoConRifPerMovimentiContabili(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal CodiceCausale As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal RiferimentoNumeroMovimentoContabile As Integer, ByVal RiferimentoRigaMovimentoContabile As Integer) As Integer
            Try
                ' The causale is read inside the caller's transaction, so a causale written
                ' earlier in the same transaction is visible to this lookup.
                Dim objCausaleMovimento As CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, CodiceCausale)
                Dim chiave As Integer = InserisciMovimentoMagazzinoConRifPerMovimentiContabili(DBdata, _
                                                                                               DBdataTran, _
                                                                                               Magazzino, _
                                                                                               Prodotto, _
                                                                                               objCausaleMovimento, _
                                                                                               UnitaMisura, _
                                                                                               Quantita, _
                                                                                               Prezzo, _
                                                                                               Data, _
                                                                                               RiferimentoNumeroMovimentoContabile, _
                                                                                               RiferimentoRigaMovimentoContabile)
                ' Each level logs and returns -1, so one failed insert is logged here and again by
                ' every wrapping overload that rethrows on a non-positive key.
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
                Return chiave
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Inserisce movimento di magazzino associato ad un movimento contabile
        ''' </summary>
        ''' <param name="DBdata">Connessione al database</param>
        ''' <param name="DBdataTran">Transazione</param>
        ''' <param name="Magazzino">Codice magazzino</param>
        ''' <param name="Prodotto">Codice prodotto</param>
        ''' <param name="Causale">Causale movimento magazzino</param>
        ''' <param name="UnitaMisura">Unità di misura</param>
        ''' <param name="Quantita">Quantità</param>
        ''' <param name="Prezzo">Prezzo</param>
        ''' <param name="Data">Data</param>
        ''' <param name="RiferimentoNumeroMovimentoContabile">Numero del movimento contabile</param>
        ''' <param name="RiferimentoRigaMovimentoContabile">Riga del movimento contabile</param>
        Public Function InserisciMovimentoMagazzinoConRifPerMovimentiContabili(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                               ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                               ByVal Magazzino As String, _
                                                                               ByVal Prodotto As String, _
                                                                               ByVal Causale As CausaliMovimentoMagazzino, _
                                                                               ByVal UnitaMisura As String, _
                                                                               ByVal Quantita As Double, _
                                                                               ByVal Prezzo As Double, _
                                                                               ByVal Data As Integer, _
                                                                               ByVal RiferimentoNumeroMovimentoContabile As Integer, _
                                                                               ByVal RiferimentoRigaMovimentoContabile As Integer) As Integer

            Try
                ' Forwards to InserisciMovimentoMagazzino. The two empty argument slots after Data
                ' leave those optional parameters at their declared defaults, and the accounting
                ' entry number and row go into the positions that follow.
                Dim chiave As Integer = InserisciMovimentoMagazzino(DBdata, _
                                                                    DBdataTran, _
                                                                    Magazzino, _
                                                                    Prodotto, _
                                                                    Causale, _
                                                                    UnitaMisura, _
                                                                    Quantita, _
                                                                    Prezzo, _
                                                                    Data, , , _
                                                                    RiferimentoNumeroMovimentoContabile, _
                                                                    RiferimentoRigaMovimentoContabile)
                ' A key of zero or less from InserisciMovimentoMagazzino is treated as failure,
                ' just like a thrown exception.
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                Return chiave
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Entry point that takes every movement attribute as a plain value, selects the causale by
        ''' its behaviour rather than by code, and runs the insert in its own committed transaction.
        ''' </summary>
        Public Function InserisciMovimentoMagazzinoConComportamentoCausale(ByVal Magazzino As String, _
                                                                           ByVal Prodotto As String, _
                                                                           ByVal ComportamentoCausale As ComportamentoCausale, _
                                                                           ByVal UnitaMisura As String, _
                                                                           ByVal Quantita As Double, _
                                                                           ByVal Prezzo As Double, _
                                                                           ByVal Data As Integer, _
                                                                           ByVal TipoElemento As String, _
                                                                           ByVal CodiceElemento As String, _
                                                                           ByVal ChiaveDDT As Integer, _
                                                                           ByVal ChiaveRigaDDT As Integer, _
                                                                           ByVal NumeroDDT As String, _
                                                                           ByVal DataDDT As Integer, _
                                                                           ByVal TipoDDT As TipoDDT, _
                                                                           ByVal ChiaveOrdine As Integer, _
                                                                           ByVal ChiaveRigaOrdine As Integer, _
                                                                           ByVal NumeroOrdine As String, _
                                                                           ByVal DataOrdine As Integer, _
                                                                           ByVal TipoOrdine As TipoOrdine, _
                                                                           ByVal ChiaveFattura As Integer, _
                                                                           ByVal ChiaveRigaFattura As Integer, _
                                                                           ByVal TipoFattura As TipoFattura, _
                                                                           ByVal NumeroFattura As String, _
                                                                           ByVal DataFattura As Integer, _
                                                                           ByVal CodiceCommessa As String, _
                                                                           ByVal ChiaveDettaglioRigaCommessa As Integer, _
                                                                           ByVal ChiaveMovimentoOrigine As Integer, _
                                                                           ByVal VoceDiCosto As String, _
                                                                           ByVal ChiaveCollegamentoMovimenti As Integer, _
                                                                           ByVal ChiaveLotto As Integer, _
                                                                           ByVal ChiaveTestataLotto As Integer, _
                                                                           ByVal ChiavePrelievo As Integer, _
                                                                           ByVal Nota As String, _
                                                                           ByVal MagazzinoOrdine As String, _
                                                                           ByVal Ubicazione As String, _
                                                                           ByVal RiferimentoDettaglioCommessa As Integer) As Integer
            ' DBData carries the transaction that writes the movement. dbDataRead is a second
            ' connection opened without a transaction and used only for the causale lookup.
            Dim DBData As New System.Data.Odbc.OdbcConnection
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dim dbDataRead As New System.Data.Odbc.OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ' The transaction is started before the read connection opens; if opening
                ' dbDataRead fails, the Catch rolls back the empty transaction.
                DBDataTran = DBData.BeginTransaction

                dbDataRead.ConnectionString = Login.DBAziendaString
                dbDataRead.Open()

                ' Magazzino is a String, so this call binds to the overload taking the warehouse
                ' code, not the one taking a Magazzino object. RiferimentoDettaglioCommessa is
                ' passed explicitly although it is optional there.
                Dim chiave As Integer = InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, _
                                                                                           DBData, _
                                                                                           DBDataTran, _
                                                                                           Magazzino, _
                                                                                           Prodotto, _
                                                                                           ComportamentoCausale, _
                                                                                           UnitaMisura, _
                                                                                           Quantita, _
                                                                                           Prezzo, _
                                                                                           Data, _
                                                                                           TipoElemento, _
                                                                                           CodiceElemento, _
                                                                                           ChiaveDDT, _
                                                                                           ChiaveRigaDDT, _
                                                                                           NumeroDDT, _
                                                                                           DataDDT, _
                                                                                           TipoDDT, _
                                                                                           ChiaveOrdine, _
                                                                                           ChiaveRigaOrdine, _
                                                                                           NumeroOrdine, _
                                                                                           DataOrdine, _
                                                                                           TipoOrdine, _
                                                                                           ChiaveFattura, _
                                                                                           ChiaveRigaFattura, _
                                                                                           TipoFattura, _
                                                                                           NumeroFattura, _
                                                                                           DataFattura, _
                                                                                           CodiceCommessa, _
                                                                                           ChiaveDettaglioRigaCommessa, _
                                                                                           ChiaveMovimentoOrigine, _
                                                                                           VoceDiCosto, _
                                                                                           ChiaveCollegamentoMovimenti, _
                                                                                           ChiaveLotto, _
                                                                                           ChiaveTestataLotto, _
                                                                                           ChiavePrelievo, _
                                                                                           Nota, _
                                                                                           MagazzinoOrdine, _
                                                                                           Ubicazione, _
                                                                                           RiferimentoDettaglioCommessa)
                ' A non-positive key from the inner call becomes an exception so that the
                ' transaction is rolled back below.
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                ' The commit comes first, then both connections are released; on a failure, the
                ' Finally closes whichever connection is still open.
                DBDataTran.Commit()
                DBData.Close()
                dbDataRead.Close()

                Return chiave
            Catch ex As Exception
                ' Only the write transaction needs rolling back; dbDataRead performed reads only
                ' and is simply closed in Finally.
                If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                ' As with the accounting variant, -1 is the failure value and the error has
                ' already been logged.
                Return -1
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
            End Try
        End Function

        ''' <summary>
        ''' Variant taking a Magazzino object instead of a code. Its steps match the String overload
        ''' below: look up the causale by behaviour, reject a blank code, then insert with the same
        ''' fixed zero arguments.
        ''' </summary>
        Public Function InserisciMovimentoMagazzinoConComportamentoCausale(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal objMagazzino As Magazzino, ByVal Prodotto As String, ByVal ComportamentoCausale As ComportamentoCausale, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TipoDDT, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal TipoFattura As TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiavePrelievo As Integer, ByVal Nota As String, ByVal MagazzinoOrdine As String, ByVal Ubicazione As String, Optional ByVal RiferimentoDettaglioCommessa As Integer = 0) As Integer
            Try
                ' The causale is read through dbDataRead, not through DBdataTran, so this lookup
                ' runs outside the write transaction.
                Dim objCausale As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(dbDataRead, ComportamentoCausale)
                ' A causale whose Codice is Nothing or blank means no causale is set for this
                ' behaviour, and the behaviour value is appended to the message so the log shows
                ' which one. If the lookup returned Nothing, reading Codice throws and the Catch
                ' also returns -1.
                If (If(objCausale.Codice, "").Trim = "") Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale)

                ' Positional call. The literal 0 after CodiceElemento and the final 0 fill two
                ' parameters of InserisciMovimentoMagazzino that this method always sets to zero.
                ' RiferimentoDettaglioCommessa goes right after the first zero, followed by the
                ' DDT, order, invoice, commessa, lot and location values in their declared order.
                Dim chiave As Integer = InserisciMovimentoMagazzino(DBdata, DBdataTran, _
                                                                    objMagazzino, Prodotto, objCausale, _
                                                                    UnitaMisura, Quantita, Prezzo, Data, _
                                                                    TipoElemento, CodiceElemento, _
                                                                    0, RiferimentoDettaglioCommessa, _
                                                                    ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, _
                                                                    ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, _
                                                                    ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, _
                                                                    CodiceCommessa, ChiaveDettaglioRigaCommessa, _
                                                                    ChiaveMovimentoOrigine, _
                                                                    VoceDiCosto, ChiaveCollegamentoMovimenti, _
                                                                    ChiaveLotto, ChiaveTestataLotto, ChiavePrelievo, _
                                                                    Nota, MagazzinoOrdine, Ubicazione, _
                                                                    0)
                ' Failure from InserisciMovimentoMagazzino, reported as a non-positive key, is
                ' turned into an exception so it is logged here with its own message.
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                Return chiave
            Catch ex As Exception
                ' The exception is logged and -1 returned; the caller, not this method, owns the
                ' transaction and decides whether to roll back.
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Same steps as the Magazzino-object overload above, but passes the warehouse code as a
        ''' string to InserisciMovimentoMagazzino; the parameterless-connection entry point binds
        ''' here.
        ''' </summary>
        Public Function InserisciMovimentoMagazzinoConComportamentoCausale(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal ComportamentoCausale As ComportamentoCausale, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TipoDDT, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal TipoFattura As TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiavePrelievo As Integer, ByVal Nota As String, ByVal MagazzinoOrdine As String, ByVal Ubicazione As String, Optional ByVal RiferimentoDettaglioCommessa As Integer = 0) As Integer
            Try
                ' As above, the causale comes from the read connection and not from the write
                ' transaction.
                Dim objCausale As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(dbDataRead, ComportamentoCausale)
                ' A blank or missing causale code stops the insert before anything is written, so
                ' no movement is created without a causale.
                If (If(objCausale.Codice, "").Trim = "") Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale)

                ' The argument layout, including the two fixed zeros, matches the object overload
                ' so that both produce movements with the same defaults.
                Dim chiave As Integer = InserisciMovimentoMagazzino(DBdata, DBdataTran, _
                                                                    Magazzino, Prodotto, objCausale, _
                                                                    UnitaMisura, Quantita, Prezzo, Data, _
                                                                    TipoElemento, CodiceElemento, _
                                                                    0, RiferimentoDettaglioCommessa, _
                                                                    ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, _
                                                                    ChiaveOrdine, ChiaveRigaOrdine, NumeroOrdine, DataOrdine, TipoOrdine, _
                                                                    ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, _
                                                                    CodiceCommessa, ChiaveDettaglioRigaCommessa, _
                                                                    ChiaveMovimentoOrigine, _
                                                                    VoceDiCosto, ChiaveCollegamentoMovimenti, _
                                                                    ChiaveLotto, ChiaveTestataLotto, ChiavePrelievo, _
                                                                    Nota, MagazzinoOrdine, Ubicazione, _
                                                                    0)
                If chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

                Return chiave
            Catch ex As Exception
                ' The error is logged with the current user and reported as -1; the outer entry
                ' point then rolls back its transaction.
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function

    End Class
End Namespace
