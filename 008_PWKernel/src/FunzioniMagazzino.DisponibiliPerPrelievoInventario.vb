' Reads and writes the warehouse tables over ODBC for the company in Login.Azienda. It covers
' three areas: movements linked to an accounting movement reference, the rows of quantity still
' available for picking, and inventory headers. Most operations form an overload chain in which
' one version opens its own connection (and, for writes, a transaction), one takes an open
' connection, and one takes a connection and a transaction and does the work. Rows are loaded into
' a DataTable or an enumerator, and the private Riempi helpers turn each current row into a
' structure. Errors are logged with Login.Utente and reported as Nothing, False, -1 or a structure
' keyed -1 rather than rethrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.IO
Imports ConvalidateSerialKey

Partial Public Class FunzioniMagazzino

#Region " Movimento di Magazzino che genera un Movimento di Contabilità "
    ''' <summary>
    ''' Recupera la lista dei movimenti di magazzino associati al numero del movimento contabile
    ''' </summary>
    ''' <param name="DBData">Database Aperto</param>
    ''' <param name="DBDataTran">Transazione Aperta</param>
    ''' <param name="RiferimentoNumeroMovimentoContabile">Riferimento Contabile del movimento</param>
    ''' <returns>Lista dei movimenti di magazzino</returns>
    Public Function RecuperaMovimentiMagazzinoDaMovimentoContabile(ByRef DBData As OdbcConnection, _
                                                   ByRef DBDataTran As OdbcTransaction, _
                                                   ByVal RiferimentoNumeroMovimentoContabile As String) As ArrayList
        ' The caller owns the connection and the transaction. This method neither opens nor closes
        ' anything and never commits.
        Try
            Dim ListaMovimenti As New ArrayList()
            Dim SQLString As String = "SELECT * FROM dt_maga_mov WHERE DITTA=? AND " & _
                                      "RIFNUMMOVCONTABILE=?"
            Dim SelectCommand As OdbcCommand = Nothing
            ' A transaction is attached only when one is supplied, because an ODBC command issued
            ' on a connection with a pending local transaction must carry that transaction.
            If DBDataTran Is Nothing Then
                SelectCommand = New OdbcCommand(SQLString, DBData)
            Else
                SelectCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' The parameter names are ignored by ODBC and each value binds to the "?" placeholders
            ' by position, so these two calls must stay in the same order as DITTA and
            ' RIFNUMMOVCONTABILE in the query. Appending "" turns a Nothing value into an empty
            ' string.
            SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SelectCommand.Parameters.AddWithValue("RIFNUMMOVCONTABILE", RiferimentoNumeroMovimentoContabile & "")
            Dim Rd As New OdbcDataAdapter(SelectCommand)
            Dim DatiProgressivi As New DataTable
            Rd.Fill(DatiProgressivi)
            ' Each row of the result adds one entry to the list, in the order the database returns
            ' it, since the query has no ORDER BY.
            Dim MovimentoBollaEnum As IEnumerator = DatiProgressivi.Rows.GetEnumerator
            Do While MovimentoBollaEnum.MoveNext
                ListaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(MovimentoBollaEnum))
            Loop
            Return ListaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals a failure, while an empty ArrayList means no movement carries that
            ' reference.
            Return Nothing
        End Try
    End Function
#End Region

#Region " Gestione Movimenti Disponibili per Prelievo "
    ''' <summary>
    ''' Popola la struttura gestita dalla classe che viene preparato dalle funzioni per la gestione della struttura
    ''' </summary>
    ''' <param name="RigheDati">Enumeratore contente la lista delle righe estratte</param>
    ''' <returns>Struttura dati Riempita</returns>
    Private Function RiempiStrutturaMovimentoDisponibilePerPrelievo(ByVal RigheDati As IEnumerator(Of DataRow)) As MovimentoDisponibilePerPrelievo
        ' The caller must already have positioned the enumerator with MoveNext, because every
        ' field is read from Current by column name.
        Try
            Dim StrutturaMovimento As New MovimentoDisponibilePerPrelievo()
            ' The assignments rely on implicit conversion. A DBNull in any of these columns makes
            ' the conversion throw, and the method then returns Nothing instead of a partly filled
            ' structure.
            StrutturaMovimento.ChiaveMovimento = RigheDati.Current("CHIAVEMOVIMENTO")
            StrutturaMovimento.Prodotto = RigheDati.Current("PRODOTTO")
            StrutturaMovimento.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            StrutturaMovimento.QuantitaDisponibile = RigheDati.Current("QUANTITADISPONIBILE")
            StrutturaMovimento.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
            Return StrutturaMovimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera dal database la struttura di movimento relativa alla chiave passata in ingresso
    ''' </summary>
    Public Function RecuperaMovimentoDispoinibilePerPrelievo(ByVal ChiaveMovimento As Integer) As MovimentoDisponibilePerPrelievo
        ' Used when there is no open connection. The success path closes the connection
        ' explicitly, and the Finally closes it only if an exception left it open.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Movimento As MovimentoDisponibilePerPrelievo
            ' Delegates to the three-argument overload without a transaction.
            Movimento = RecuperaMovimentoDispoinibilePerPrelievo(DBData, Nothing, ChiaveMovimento)
            DBData.Close()
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera dal database la struttura di movimento relativa alla chiave passata in ingresso
    ''' </summary>
    ''' <param name="DBdata">Database Aperto</param>
    Public Function RecuperaMovimentoDispoinibilePerPrelievo(ByRef DBdata As OdbcConnection, _
                                                       ByVal ChiaveMovimento As Integer) As MovimentoDisponibilePerPrelievo
        Try
            ' The inner overload already catches its own errors and returns a structure keyed -1,
            ' so this Try mostly guards the call itself.
            Return RecuperaMovimentoDispoinibilePerPrelievo(DBdata, Nothing, ChiaveMovimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera dal database la struttura di movimento relativa alla chiave passata in ingresso
    ''' </summary>
    Public Function RecuperaMovimentoDispoinibilePerPrelievo(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal ChiaveMovimento As Integer) As MovimentoDisponibilePerPrelievo
        Try
            ' The values are concatenated into the text rather than bound. The company passes
            ' through Utility.ValidateString and the key is an integer. Only rows whose STATO is
            ' exactly '' and whose DITTA equals the current company are matched.
            Dim SQLString As String = "SELECT * FROM dt_maga_movxprel WHERE DITTA='" & Utility.ValidateString(Login.Azienda & "") & "' AND " & _
                                    "STATO='' AND CHIAVEMOVIMENTO=" & ChiaveMovimento
            Dim StrutturaEnum As IEnumerator(Of DataRow)
            StrutturaEnum = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString)
            ' A Nothing enumerator becomes an exception carrying the SQL text so that it gets
            ' logged; the caller receives a result whose key is -1.
            If StrutturaEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLString)
            End If
            ' If several rows share the key, the last one read wins. If none match, Nothing is
            ' returned, and AggiornaMovimentoDisponibilePerPrelievo reads that result as key 0,
            ' meaning a new row.
            Dim Movimento As MovimentoDisponibilePerPrelievo = Nothing
            Do While StrutturaEnum.MoveNext
                Movimento = RiempiStrutturaMovimentoDisponibilePerPrelievo(StrutturaEnum)
            Loop
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The key -1 separates a failed read from "not found", and
            ' AggiornaMovimentoDisponibilePerPrelievo stops on it.
            Dim MovimentoErrore As New MovimentoDisponibilePerPrelievo()
            MovimentoErrore.ChiaveMovimento = -1
            Return MovimentoErrore
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'insieme dei movimenti disponibili per il prelievo per il prodotto selezionato
    ''' </summary>
    Public Function RecuperaMovimentiDisponibiliPerPrelievo(ByVal Prodotto As String, _
                                                           ByVal CodiceCommessa As String, _
                                                           ByVal OrdineCrescente As Boolean) As List(Of MovimentoDisponibilePerPrelievo)
        ' Opens a private connection for a single read, with the same close-on-success and
        ' close-in-Finally pattern as the other self-contained overloads.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Movimento As List(Of MovimentoDisponibilePerPrelievo)
            Movimento = RecuperaMovimentiDisponibiliPerPrelievo(DBData, Nothing, Prodotto, CodiceCommessa, OrdineCrescente)
            DBData.Close()
            Return Movimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera l'insieme dei movimenti disponibili per il prelievo per il prodotto selezionato
    ''' </summary>
    Public Function RecuperaMovimentiDisponibiliPerPrelievo(ByRef DBdata As OdbcConnection, _
                                                            ByVal Prodotto As String, _
                                                            ByVal CodiceCommessa As String, _
                                                            ByVal OrdineCrescente As Boolean) As List(Of MovimentoDisponibilePerPrelievo)
        Try
            Return RecuperaMovimentiDisponibiliPerPrelievo(DBdata, Nothing, Prodotto, CodiceCommessa, OrdineCrescente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera l'insieme dei movimenti disponibili per il prelievo per il prodotto selezionato
    ''' </summary>
    Public Function RecuperaMovimentiDisponibiliPerPrelievo(ByRef DBdata As OdbcConnection, _
                                                             ByRef DBdataTran As OdbcTransaction, _
                                                             ByVal Prodotto As String, _
                                                             ByVal CodiceCommessa As String, _
                                                             ByVal OrdineCrescente As Boolean) As List(Of MovimentoDisponibilePerPrelievo)
        Try
            Dim SQLString As String
            ' This filter is wider than the lookup by key. It also accepts rows whose DITTA is
            ' NULL or empty and whose STATO is NULL, whereas the single-row read requires DITTA
            ' equal to the company and STATO=''.
            SQLString = "SELECT * FROM dt_maga_movxprel WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda & "") & "') AND (STATO IS NULL OR STATO='')"
            SQLString &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "") & "'"
            ' The job-code filter is added only when the value is non-blank after Trim. For
            ' example, "   " or Nothing returns the rows of every job code for the product.
            If (CodiceCommessa & "").Trim <> "" Then
                SQLString &= " AND CODICECOMMESSA='" & Utility.ValidateString(CodiceCommessa & "") & "'"
            End If
            ' True gives "ORDER BY DATA ASC", so the oldest DATA comes first, while False puts the
            ' newest first.
            SQLString &= " ORDER BY DATA " & If(OrdineCrescente, "ASC", "DESC")
            Dim StrutturaEnum As IEnumerator(Of DataRow)
            StrutturaEnum = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString)
            If StrutturaEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLString)
            End If
            ' An empty list means nothing is available, while Nothing (from the Catch) means the
            ' read failed.
            Dim ListaMovimenti As New List(Of MovimentoDisponibilePerPrelievo)
            Do While StrutturaEnum.MoveNext
                ListaMovimenti.Add(RiempiStrutturaMovimentoDisponibilePerPrelievo(StrutturaEnum))
            Loop
            Return ListaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scrive o aggiorna un movimento
    ''' </summary>
    Public Function AggiornaMovimentoDisponibilePerPrelievo(ByVal ChiaveMovimento As Int32, _
                                             ByVal Prodotto As String, _
                                             ByVal CodiceCommessa As String, _
                                             ByVal QuantitaDisponibile As Double, _
                                             ByVal Data As Integer, _
                                             ByVal ChiaveLotto As Int32) As Boolean
        ' Wraps the transactional overload in its own connection and transaction. The transaction
        ' is committed only when the inner call returns True, and any other outcome rolls back
        ' every write made inside it.
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not AggiornaMovimentoDisponibilePerPrelievo(DBData, DBDataTran, _
                                                           ChiaveMovimento, _
                                                           Prodotto, CodiceCommessa, _
                                                           QuantitaDisponibile, Data, ChiaveLotto) Then
                ' A False from the inner call is turned into an exception so that the Catch
                ' performs the rollback.
                Throw New Exception("er_AggiornaMovimentoDisponibilePerPrelivo")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Scrive o aggiorna un movimento
    ''' </summary>
    Public Function AggiornaMovimentoDisponibilePerPrelievo(ByRef DBdata As OdbcConnection, _
                                                             ByRef DBdataTran As OdbcTransaction, _
                                                             ByVal ChiaveMovimento As Int32, _
                                                             ByVal Prodotto As String, _
                                                             ByVal CodiceCommessa As String, _
                                                             ByVal QuantitaDisponibile As Double, _
                                                             ByVal Data As Integer, _
                                                             ByVal ChiaveLotto As Int32) As Boolean
        ' When a row already exists, QuantitaDisponibile acts as a delta added to the stored
        ' amount. When no row exists, it is the initial amount. For example, with 10 stored,
        ' passing -4 leaves 6, and passing -10 deletes the row.
        Dim StrutturaMovimento As MovimentoDisponibilePerPrelievo
        Try
            StrutturaMovimento = RecuperaMovimentoDispoinibilePerPrelievo(DBdata, DBdataTran, ChiaveMovimento)
            ' -1 comes only from the error path of the lookup, so a read failure aborts without
            ' writing.
            If StrutturaMovimento.ChiaveMovimento = -1 Then ' Movimento non trovato
                Throw New Exception("er_RecuperaMovimentoDispoinibilePerPrelievo_" & ChiaveMovimento)
            End If
            ' Key 0 is what the lookup yields when no row matched. The new row is then written
            ' under the caller's ChiaveMovimento, with the passed quantity as its starting amount.
            If StrutturaMovimento.ChiaveMovimento = 0 Then ' Inserimento
                If Not InserisciRigaMovimentoDisponibilePerPrelievo(DBdata, DBdataTran, _
                                                                    ChiaveMovimento, _
                                                                    Prodotto, CodiceCommessa, _
                                                                    QuantitaDisponibile, Data, ChiaveLotto) Then
                    Throw New Exception("er_InserisciRigaMovimentoDisponibilePerPrelivo_" & ChiaveMovimento)
                End If
            ElseIf StrutturaMovimento.ChiaveMovimento > 0 Then
                ' Rounding to 4 decimals absorbs floating-point residue. For example, a stored
                ' 0.30000000000000004 plus -0.3 gives about 5.6E-17, which rounds to 0, so the row
                ' is deleted rather than kept with a tiny quantity. A negative sum is not zero and
                ' goes to the update.
                Dim SommaQuantita As Double = StrutturaMovimento.QuantitaDisponibile + QuantitaDisponibile
                If Math.Round(SommaQuantita, 4) = 0 Then ' quantità esaurita: si elimina il record
                    If Not EliminaRigaMovimentoDisponibilePerPrelivo(DBdata, DBdataTran, _
                                                                     ChiaveMovimento) Then
                        Throw New Exception("er_EliminaRigaMovimentoDisponibilePerPrelivo_" & ChiaveMovimento)
                    End If
                Else
                    ' The update writes the summed total and replaces DATA with the value passed
                    ' in. ChiaveLotto is not changed on an existing row.
                    If Not ModificaRigaMovimentoDisponibilePerPrelivo(DBdata, DBdataTran, _
                                                                      ChiaveMovimento, _
                                                                      SommaQuantita, _
                                                                      Data) Then
                        Throw New Exception("er_ModificaRigaMovimentoDisponibilePerPrelivo_" & ChiaveMovimento)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un movimento disponibile per il prelievo
    ''' </summary>
    Private Function InserisciRigaMovimentoDisponibilePerPrelievo(ByRef DBdata As OdbcConnection, _
                                                                  ByRef DBdataTran As OdbcTransaction, _
                                                                  ByVal ChiaveMovimento As Int32, _
                                                                  ByVal Prodotto As String, _
                                                                  ByVal CodiceCommessa As String, _
                                                                  ByVal QuantitaDisponibile As Double, _
                                                                  ByVal Data As Integer, _
                                                                  ByVal ChiaveLotto As Int32) As Boolean
        Try
            Dim SQLString As String
            ' The in-use columns start as 0 and empty strings. PWDATA takes the server timestamp,
            ' and PWUTENTE and PWPROGRAMMA are the two "?" placeholders bound in order below.
            ' STATO is written as '' so the new row matches the filters of both reads.
            SQLString = "INSERT INTO dt_maga_movxprel (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEMOVIMENTO,PRODOTTO,CODICECOMMESSA,QUANTITADISPONIBILE,DATA,CHIAVELOTTO)"
            SQLString &= " VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SQLString) & "','',"
            SQLString &= ChiaveMovimento & ","
            SQLString &= "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            ' The quantity is rounded to 6 decimals, and any comma is replaced with a dot because
            ' ToString follows the current culture. For example, 2.5 under an Italian culture
            ' prints as "2,5" and is sent as 2.5.
            SQLString &= Math.Round(QuantitaDisponibile, 6).ToString.Replace(",", ".") & ","
            SQLString &= Data & ","
            SQLString &= ChiaveLotto & ")"
            Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            SQLCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            SQLCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one affected row counts as success, and any other count is reported as
            ' False.
            If SQLCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaMovimentoDisponibilePerPrelivo")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the quantity and date of the row with this key and refreshes the audit columns.
    ''' The quantity passed here is already the final total computed by the caller. The WHERE clause
    ''' filters on CHIAVEMOVIMENTO alone, not on DITTA.
    ''' </summary>
    Private Function ModificaRigaMovimentoDisponibilePerPrelivo(ByRef DBdata As OdbcConnection, _
                                                                  ByRef DBdataTran As OdbcTransaction, _
                                                                  ByVal ChiaveMovimento As Int32, _
                                                                  ByVal QuantitaDisponibile As Double, _
                                                                  ByVal Data As Integer) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE dt_maga_movxprel "
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " QUANTITADISPONIBILE=" & Math.Round(QuantitaDisponibile, 6).ToString.Replace(",", ".") & ","
            SQLString &= " DATA=" & Data
            SQLString &= " WHERE CHIAVEMOVIMENTO=" & ChiaveMovimento
            Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            SQLCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            SQLCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Success requires exactly one updated row. A missing key gives 0 and fails, and so
            ' does a key present in more than one row.
            If SQLCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaMovimentoDisponibilePerPrelivo")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un movimento disponibile per il prelievo
    ''' </summary>
    Private Function EliminaRigaMovimentoDisponibilePerPrelivo(ByRef DBdata As OdbcConnection, _
                                                                  ByRef DBdataTran As OdbcTransaction, _
                                                                  ByVal ChiaveMovimento As Int32) As Boolean
        Try
            ' The row to delete is identified by a single condition string in the collection
            ' handed to Utility.DeleteRecord.
            Dim Token As New Collections.Specialized.StringCollection()
            Token.Add("CHIAVEMOVIMENTO=" & ChiaveMovimento)
            ' Any return value other than 1 is treated as a failed delete and reported to the
            ' caller as False.
            If Utility.DeleteRecord(DBdata, DBdataTran, _
                                     "dt_maga_movxprel", _
                                     Token, True) <> 1 Then
                Throw New Exception("er_EliminaRigaMovimentoDisponibilePerPrelivo")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Gestione Inventari "
    ''' <summary>
    ''' Popola la struttura dell'inventario
    ''' </summary>
    ''' <param name="RigheDati">Enumeratore contente la lista delle righe estratte</param>
    Private Function RiempiStrutturaInventario(ByVal RigheDati As IEnumerator) As Inventario
        Try
            Dim MyEntry As New Inventario
            MyEntry = Nothing
            MyEntry.Chiave = RigheDati.Current("CHIAVE")
            MyEntry.Descrizione = RigheDati.Current("DESCRIZIONE")
            MyEntry.DataInventario = RigheDati.Current("DATAINVENTARIO")
            Select Case RigheDati.Current("STATOINVENTARIO") & ""
                Case "C"
                    MyEntry.StatoInventario = StatoInventario.Chiuso
                Case "A"
                    MyEntry.StatoInventario = StatoInventario.InCorso
                Case "I"
                    MyEntry.StatoInventario = StatoInventario.CalcoloInCorso
            End Select
            ' As with the other columns, a DBNull here makes the implicit conversion throw, and
            ' the method then returns Nothing.
            MyEntry.Magazzini = RigheDati.Current("MAGAZZINI")
            Return MyEntry
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge l'inventario
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'inventario</param>
    Public Function RecuperaInventario(ByVal Chiave As String) As Inventario
        ' Opens a private connection and delegates to the overload that takes an open connection.
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim MyEntry As Inventario
            MyEntry = RecuperaInventario(DBData, Chiave)
            DBData.Close()
            Return MyEntry
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Legge l'inventario
    ''' </summary>
    ''' <param name="DBdata">Dati di accesso al database</param>
    ''' <param name="Chiave">Chiave dell'inventario</param>
    Public Function RecuperaInventario(ByRef DBdata As OdbcConnection, _
                                                   ByVal Chiave As String) As Inventario
        Try
            ' Delegates to the three-argument overload, passing Nothing so the query runs without
            ' a transaction.
            Return RecuperaInventario(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Legge l'inventario
    ''' </summary>
    ''' <param name="DBdata">Dati di accesso al database</param>
    ''' <param name="DBdataTran">Transaction di Modifica</param>
    ''' <param name="Chiave">Chiave dell'inventario</param>
    Public Function RecuperaInventario(ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal Chiave As String) As Inventario
        Try
            Dim MyEntry As New Inventario
            MyEntry = Nothing
            Dim SQLString As String
            ' CHIAVE is bound as a positional "?" parameter, and Chiave & "" turns a Nothing key
            ' into an empty string.
            SQLString = "SELECT * FROM dt_invent WHERE CHIAVE=?"
            Dim SelectCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            SelectCommand.Parameters.AddWithValue("CHIAVE", Chiave & "")
            Dim Rd As New OdbcDataAdapter(SelectCommand)
            Dim DatiProgressivi As New DataTable
            Rd.Fill(DatiProgressivi)
            ' If several rows share the key, the last one read is returned. If none match, the
            ' result is the value set by MyEntry = Nothing just above.
            Dim DittaEnum As IEnumerator = DatiProgressivi.Rows.GetEnumerator
            Do While DittaEnum.MoveNext
                MyEntry = RiempiStrutturaInventario(DittaEnum)
            Loop
            Return MyEntry
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge gli inventari non chiusi
    ''' </summary>
    ''' <returns>Ritorna Nothing in caso di errore o la lista degli inventari</returns>
    Public Function RecuperaInventariAperti() As List(Of Inventario)
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim MyEntry As List(Of Inventario)
            MyEntry = RecuperaInventariAperti(DBData)
            DBData.Close()
            Return MyEntry
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Legge gli inventari non chiusi
    ''' </summary>
    ''' <param name="DBdata">Dati di accesso al database</param>
    ''' <returns>Ritorna Nothing in caso di errore o la lista degli inventari</returns>
    Public Function RecuperaInventariAperti(ByRef DBdata As OdbcConnection) As List(Of Inventario)
        Try
            Return RecuperaInventariAperti(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaInventariAperti(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction) As List(Of Inventario)
        Try
            Dim ListaInventari As New List(Of Inventario)
            Dim SQLString As String
            ' Selects every inventory whose status is not 'C', with no company filter. Rows whose
            ' STATOINVENTARIO is NULL are also left out, because in SQL a comparison with NULL is
            ' never true.
            SQLString = "SELECT * FROM dt_invent WHERE STATOINVENTARIO <> 'C'"
            Dim SelectCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim Rd As New OdbcDataAdapter(SelectCommand)
            Dim DatiProgressivi As New DataTable
            Rd.Fill(DatiProgressivi)
            Dim InventarioEnum As IEnumerator = DatiProgressivi.Rows.GetEnumerator
            Do While InventarioEnum.MoveNext
                ' A row that the helper fails to convert is still added, as the helper's Nothing
                ' result, so the list length always equals the row count.
                ListaInventari.Add(RiempiStrutturaInventario(InventarioEnum))
            Loop
            Return ListaInventari
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates an inventory inside its own transaction and returns the new key produced by the
    ''' transactional overload. A key of 0 or less counts as failure.
    ''' </summary>
    Public Function InserisciInventario(ByVal DataInventario As Integer, _
                                        ByVal Descrizione As String, _
                                        ByVal Magazzini As String) As Integer
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim ChiaveInventario As Integer = InserisciInventario(DBData, DBDataTran, DataInventario, Descrizione, Magazzini)
            ' Raising an exception here sends the flow to the Catch, which rolls back any partial
            ' insert and returns -1.
            If ChiaveInventario <= 0 Then
                Throw New Exception("er_InserisciInventario")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveInventario
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection if an exception left it open. On the success path it was
            ' already closed before the return.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region

End Class
