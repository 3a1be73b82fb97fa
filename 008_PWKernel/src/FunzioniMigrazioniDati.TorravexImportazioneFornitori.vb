' Imports suppliers from the AS400 supplier table ANFO200F into the local an_enti table under a
' code prefixed with "F". Two private helpers also rebuild a product's customer and supplier
' references from AS400 tables. The three Torravex_ImportazioneFornitoriASPW overloads are
' layered: the first opens its own connections and transaction, the second opens a transaction on
' connections the caller supplies, and the third does the work inside the caller's transaction.
' HashNazioni is loaded lazily through Torravex_RecuperaInfoSincronizzazione and handed back by
' reference so later calls can reuse it. When a ListaAnalizzati collection is passed, it stops the
' same supplier code from being processed twice across calls.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniGlobali
Imports System.Data.SqlClient
Imports PWKernel.FunzioniCrediti
Imports System.Transactions
Imports TelnoVan


Partial Public Class FunzioniMigrazioniDati

#Region "Importazione Prodotti - Torravex"

#Region "Reference prodotti cliente/fornitore"

    ''' <summary>
    ''' Deletes every existing customer-type reference for the product, then creates one reference
    ''' per ARTCL00F row whose ARART matches the trimmed product code and whose ARANN is empty. The
    ''' customer comes from ARCLI, the customer article code from ARARC, and ARBAD is passed
    ''' through. Any failed delete or insert throws, is logged, and returns False. This method does
    ''' not roll back: the caller owns DbdataTran, so the deletions and inserts are committed or
    ''' undone together.
    ''' </summary>
    Private Function Torravex_ImportProdottoASPW_ReferenzeProdottiCliente(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DbdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal ObjProdotto As FunzioniProdotti.Prodotto) As Boolean

        Try
            Dim ObjFunzProdotti As New FunzioniProdotti(Login)

            'Cancellazione referenze prodotto
            Dim ListaReferenzeVecchie As ArrayList = ObjFunzProdotti.RecuperaListaReferenzeProdottoTipo(DBData, DbdataTran, ObjProdotto.Codice, FunzioniProdotti.TipoReferenza.Cliente, 0)
            ' A Nothing or empty list means there is nothing to delete. Deleting first makes a
            ' re-import replace the references rather than add duplicates.
            If Not ListaReferenzeVecchie Is Nothing AndAlso Not ListaReferenzeVecchie Is DBNull.Value AndAlso ListaReferenzeVecchie.Count > 0 Then
                For Each ObjReferenza As FunzioniProdotti.ReferenzaProdotto In ListaReferenzeVecchie
                    If Not ObjFunzProdotti.EliminaReferenza(DBData, DbdataTran, ObjReferenza.Chiave) Then Throw New Exception("er_EliminaReferenza_" & ObjReferenza.Chiave)
                Next
            End If
            Dim CodArt As String = ""
            Dim CmdSQLAS400 = "SELECT * FROM COMVIP_DAT.ARTCL00F WHERE  ARART=? AND ARANN='' "
            Dim DbCommandAS400 As New OdbcCommand(CmdSQLAS400, DBAS400)
            ' ODBC binds "?" placeholders by position, so the "@ARART" name is only a label.
            DbCommandAS400.Parameters.AddWithValue("@ARART", (ObjProdotto.Codice & "").Trim)
            Dim DbAdapterAS400 As New OdbcDataAdapter(DbCommandAS400)
            Dim TabellaAS400 As New DataTable()
            ' The whole result is buffered in a DataTable and read back through CreateDataReader,
            ' so no live reader stays open on the AS400 connection while inserts run on DBData.
            DbAdapterAS400.Fill(TabellaAS400)
            Dim DbReader As IDataReader = TabellaAS400.CreateDataReader

            While DbReader.Read
                ' Each field is concatenated with "" before Trim, so a DBNull becomes an empty
                ' string instead of raising an error. For example, a product code " AB12 " is
                ' stored as "AB12". The unit of measure and its ratio come from ObjProdotto, not
                ' from the AS400 row.
                If Not ObjFunzProdotti.InserisciReferenza(DBData, DbdataTran, (ObjProdotto.Codice & "").Trim, (DbReader("ARCLI") & "").trim, (DbReader("ARARC") & "").Trim, ObjProdotto.UnitaMisura, ObjProdotto.RapportoUnitaMisura, (DbReader("ARBAD") & "").Trim, 0, False, "", "", 0, 20991231, FunzioniProdotti.TipoReferenza.Cliente, "") Then Throw New Exception("er_InserisciReferenza_" & DbReader("ARARC") & "_" & DbReader("ARCLI"))
            End While
            DbReader.Close()

            ' Reached only when every row was inserted; any failure jumps to the Catch.
            Torravex_ImportProdottoASPW_ReferenzeProdottiCliente = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Torravex_ImportProdottoASPW_ReferenzeProdottiCliente = False
        End Try

    End Function

    ''' <summary>
    ''' Supplier counterpart of the customer version: it clears supplier-type references, then reads
    ''' ANACO00F rows whose ACCPAR matches the product code and whose ACFLSO is empty. Each row
    ''' becomes a reference with an empty party code and with ACINDF as the reference code. Failures
    ''' are logged and return False, leaving the rollback to the caller's transaction.
    ''' </summary>
    Private Function Torravex_ImportProdottoASPW_ReferenzeProdottiFornitore(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DbdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal ObjProdotto As FunzioniProdotti.Prodotto) As Boolean

        Try
            Dim ObjFunzProdotti As New FunzioniProdotti(Login)

            'Cancellazione referenze prodotto
            Dim ListaReferenzeVecchie As ArrayList = ObjFunzProdotti.RecuperaListaReferenzeProdottoTipo(DBData, DbdataTran, ObjProdotto.Codice, FunzioniProdotti.TipoReferenza.Fornitore, 0)
            If Not ListaReferenzeVecchie Is Nothing AndAlso Not ListaReferenzeVecchie Is DBNull.Value AndAlso ListaReferenzeVecchie.Count > 0 Then
                For Each ObjReferenza As FunzioniProdotti.ReferenzaProdotto In ListaReferenzeVecchie
                    If Not ObjFunzProdotti.EliminaReferenza(DBData, DbdataTran, ObjReferenza.Chiave) Then Throw New Exception("er_EliminaReferenza_" & ObjReferenza.Chiave)
                Next
            End If
            Dim CodArt As String = ""
            Dim CmdSQLAS400 = "SELECT * FROM COMVIP_DAT.ANACO00F WHERE  ACCPAR=? AND ACFLSO='' "
            Dim DbCommandAS400 As New OdbcCommand(CmdSQLAS400, DBAS400)
            DbCommandAS400.Parameters.AddWithValue("@ACCPAR", (ObjProdotto.Codice & "").Trim)
            Dim DbAdapterAS400 As New OdbcDataAdapter(DbCommandAS400)
            Dim TabellaAS400 As New DataTable()
            DbAdapterAS400.Fill(TabellaAS400)
            Dim DbReader As IDataReader = TabellaAS400.CreateDataReader

            While DbReader.Read
                ' Unlike the customer version, both the party code and the extra code argument are
                ' left blank.
                If Not ObjFunzProdotti.InserisciReferenza(DBData, DbdataTran, (ObjProdotto.Codice & "").Trim, "", (DbReader("ACINDF") & "").trim, ObjProdotto.UnitaMisura, ObjProdotto.RapportoUnitaMisura, "", 0, False, "", "", 0, 20991231, FunzioniProdotti.TipoReferenza.Fornitore, "") Then Throw New Exception("er_InserisciReferenza_" & DbReader("ACINDF"))
            End While
            DbReader.Close()

            Torravex_ImportProdottoASPW_ReferenzeProdottiFornitore = True
        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            Torravex_ImportProdottoASPW_ReferenzeProdottiFornitore = False
        End Try

    End Function

#End Region

#End Region

#Region "Importazione Fornitori - Torravex"

    ''' <summary>
    ''' Opens two connections on DBAziendaString (one for transactional writes, one for reads
    ''' outside the transaction) and one on DBAzienda2String for AS400. It then begins a
    ''' transaction, delegates to the core overload, and commits. On failure it logs, rolls back if
    ''' needed, and returns False. The Finally block closes any connection still open, whichever
    ''' path was taken.
    ''' </summary>
    Public Function Torravex_ImportazioneFornitoriASPW(ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal TipoElab As PWKernel.FunzioniMigrazioniDati.TipoElabTriggerAS, ByVal CodFornitoreAS As String, ByVal AnnullaForn As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean

        Dim ConnAS400 As New Odbc.OdbcConnection
        Dim ConnData As New Odbc.OdbcConnection
        Dim ConnDataRead As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            ConnData.ConnectionString = Login.DBAziendaString
            ConnDataRead.ConnectionString = Login.DBAziendaString
            ConnAS400.ConnectionString = Login.DBAzienda2String
            ConnData.Open()
            ConnDataRead.Open()
            ConnAS400.Open()


            ' Only ConnData takes part in the transaction; ConnDataRead reads run outside it.
            DBDataTran = ConnData.BeginTransaction()

            ' HashNazioni is ByRef, so a table loaded here goes back to the caller, which can pass
            ' it in again to avoid reloading it.
            If HashNazioni Is Nothing Then

                HashNazioni = Torravex_RecuperaInfoSincronizzazione(ConnDataRead, Login.Azienda, ChiaveTask, CodiceTask)

            End If

            If Not Torravex_ImportazioneFornitoriASPW(ConnAS400, ConnData, DBDataTran, ConnDataRead, ChiaveTask, CodiceTask, Libreria, TipoElab, CodFornitoreAS, AnnullaForn, HashNazioni, ListaAnalizzati) Then Throw New Exception("er_Torravex_ImportazioneFornitoriASPW_" & CodFornitoreAS)

            DBDataTran.Commit()

            ConnData.Close()
            ConnAS400.Close()
            ConnDataRead.Close()

            Torravex_ImportazioneFornitoriASPW = True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            ' Once a transaction is committed or rolled back, its Connection is Nothing. The check
            ' therefore skips the rollback when the core overload has already rolled back.
            If Not DBDataTran Is Nothing AndAlso Not DBDataTran.Connection Is Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            ' A ChiaveTask of 0 waits for a key press so the error message stays visible on the
            ' console.
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Torravex_ImportazioneFornitoriASPW = False
        Finally
            If ConnData.State <> ConnectionState.Closed Then
                ConnData.Close()
            End If
            If ConnDataRead.State <> ConnectionState.Closed Then
                ConnDataRead.Close()
            End If
            If ConnAS400.State <> ConnectionState.Closed Then
                ConnAS400.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller supplies already-open connections. This overload only begins a transaction on
    ''' DBData and commits it on success, and it never closes the connections.
    ''' </summary>
    Public Function Torravex_ImportazioneFornitoriASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef dbDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal TipoElab As PWKernel.FunzioniMigrazioniDati.TipoElabTriggerAS, ByVal CodFornitoreAS As String, ByVal AnnullaForn As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction()

            If HashNazioni Is Nothing Then
                HashNazioni = Torravex_RecuperaInfoSincronizzazione(dbDataRead, Login.Azienda, ChiaveTask, CodiceTask)
            End If

            If Not Torravex_ImportazioneFornitoriASPW(DBAS400, DBData, DBDataTran, dbDataRead, ChiaveTask, CodiceTask, Libreria, TipoElab, CodFornitoreAS, AnnullaForn, HashNazioni, ListaAnalizzati) Then Throw New Exception("er_Torravex_ImportazioneFornitoriASPW_" & CodFornitoreAS)

            DBDataTran.Commit()
            Torravex_ImportazioneFornitoriASPW = True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            If Not DBDataTran Is Nothing AndAlso Not DBDataTran.Connection Is Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Torravex_ImportazioneFornitoriASPW = False
        End Try
    End Function

    ''' <summary>
    ''' Core import, run entirely inside the caller's transaction. The local code is "F" plus the
    ''' trimmed AS400 code. With AnnullaForn set, an existing supplier is cancelled; otherwise
    ''' TipoElab picks insert or update from the AS400 data. Failures roll back DBDataTran, log, and
    ''' return False.
    ''' </summary>
    Public Function Torravex_ImportazioneFornitoriASPW(ByRef DBAS400 As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Libreria As String, ByVal TipoElab As PWKernel.FunzioniMigrazioniDati.TipoElabTriggerAS, ByVal CodFornitoreAS As String, ByVal AnnullaForn As Boolean, Optional ByRef HashNazioni As Hashtable = Nothing, Optional ByRef ListaAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean

        Dim Sql As String
        Dim DbCommand As Odbc.OdbcCommand
        Try
            Console.WriteLine("Importazione_Fornitori " & Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))

            Sql = ""
            DbCommand = Nothing

            If HashNazioni Is Nothing Then
                HashNazioni = Torravex_RecuperaInfoSincronizzazione(dbDataRead, Login.Azienda, ChiaveTask, CodiceTask)
            End If

            'dichiarazioni
            Dim ObjFunzElementi As New FunzioniElementi(Login)

            ' For example, an AS400 code " 123 " gives the local code "F123".
            Dim CodForn As String = "F" & (CodFornitoreAS & "").Trim


            ' An empty or Nothing code skips all work and still returns True.
            If (CodFornitoreAS & "").Trim <> "" Then

                ' Caso AnnullaForn abilitato: il fornitore esistente viene annullato

                If AnnullaForn Then

                    'controllo che il fornitore esista
                    Sql = "SELECT CODICE FROM an_enti WHERE CODICE=? AND TIPO='FORNITORE'"
                    DbCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                    DbCommand.Parameters.AddWithValue("@CODICE", CodForn)
                    Dim obj = DbCommand.ExecuteScalar
                    ' A supplier that does not exist is not an error; there is simply nothing to
                    ' cancel.
                    If Not obj Is Nothing AndAlso Not obj Is DBNull.Value Then

                        'annullo il fornitore
                        If Not ObjFunzElementi.AnnullaElemento(DBData, DBDataTran, CodForn, "FORNITORE") Then Throw New Exception("er_AnnullaElemento_" & CodForn)

                    End If

                Else

                    ' The code is added to the list before it is processed, so it stays marked
                    ' even if processing then fails. When the list is Nothing, the supplier is
                    ' always processed.
                    If ListaAnalizzati Is Nothing OrElse Not ListaAnalizzati.Contains(CodForn) Then

                        If Not ListaAnalizzati Is Nothing Then ListaAnalizzati.Add(CodForn)

                        ' Only Insert and Update are handled; any other TipoElab does nothing and
                        ' returns True.
                        Select Case TipoElab

                            Case TipoElabTriggerAS.Insert

                                'controllo che il fornitore NON esista
                                Sql = "SELECT CODICE FROM an_enti WHERE CODICE=? AND TIPO='FORNITORE'"
                                Dim dbCmd As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                                dbCmd.Parameters.AddWithValue("@CODICE", CodForn)
                                Dim obj = dbCmd.ExecuteScalar
                                ' Insert only creates suppliers that are missing; an existing
                                ' supplier is left untouched, not updated.
                                If obj Is Nothing OrElse obj Is DBNull.Value Then


                                    ' Libreria is concatenated into the table name. CDFOR is
                                    ' compared with CodFornitoreAS as passed, without the trim
                                    ' applied to CodForn.
                                    Sql = "SELECT *  FROM " & Libreria & ".ANFO200F  WHERE CDFOR=?"
                                    Dim DbCommandAS400 As New Odbc.OdbcCommand(Sql, DBAS400)
                                    DbCommandAS400.Parameters.AddWithValue("@CDFOR", CodFornitoreAS)
                                    Dim DbAdapterAS400 As New Odbc.OdbcDataAdapter(DbCommandAS400)
                                    Dim TabellaAS400 As New DataTable()
                                    DbAdapterAS400.Fill(TabellaAS400)
                                    Dim DbReader As IDataReader = TabellaAS400.CreateDataReader

                                    ' Each fetched row is handed, together with the reader, to the
                                    ' insert routine. Any False return aborts the whole import.
                                    While DbReader.Read
                                        If Not Torravex_ImportazioneFornitoriASPW_Inserisci(DBAS400, DBData, DBDataTran, dbDataRead, DbReader, CodFornitoreAS, CodForn, HashNazioni, ChiaveTask, CodiceTask) Then Throw New Exception("er_Torravex_ImportazioneFornitoriASPW_Inserisci")
                                    End While
                                    DbReader.Close()

                                End If

                            Case TipoElabTriggerAS.Update

                                'controllo che Fornitore NON esista
                                Sql = "SELECT CODICE FROM an_enti WHERE CODICE=? AND TIPO='FORNITORE'"
                                Dim dbCmd As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                                dbCmd.Parameters.AddWithValue("@CODICE", CodForn)
                                Dim obj = dbCmd.ExecuteScalar
                                ' When no "F" supplier exists, a second lookup searches an_enti by
                                ' the raw AS400 code, without the prefix and without the TIPO
                                ' filter. The supplier is inserted only if that lookup also finds
                                ' nothing; a match under the raw code leaves everything as it is.
                                If obj Is Nothing OrElse obj Is DBNull.Value Then

                                    Sql = "SELECT CODICE FROM an_enti WHERE CODICE=? "
                                    dbCmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                                    dbCmd.Parameters.AddWithValue("@CODICE", CodFornitoreAS)
                                    obj = dbCmd.ExecuteScalar
                                    If obj Is Nothing OrElse obj Is DBNull.Value Then
                                        Sql = "SELECT *  FROM " & Libreria & ".ANFO200F  WHERE CDFOR=?"
                                        Dim DbCommandAS400 As New Odbc.OdbcCommand(Sql, DBAS400)
                                        DbCommandAS400.Parameters.AddWithValue("@CDFOR", CodFornitoreAS)
                                        Dim DbAdapterAS400 As New Odbc.OdbcDataAdapter(DbCommandAS400)
                                        Dim TabellaAS400 As New DataTable()
                                        DbAdapterAS400.Fill(TabellaAS400)
                                        Dim DbReader As IDataReader = TabellaAS400.CreateDataReader

                                        While DbReader.Read
                                            If Not Torravex_ImportazioneFornitoriASPW_Inserisci(DBAS400, DBData, DBDataTran, dbDataRead, DbReader, CodFornitoreAS, CodForn, HashNazioni, ChiaveTask, CodiceTask) Then Throw New Exception("er_Torravex_ImportazioneFornitoriASPW_Modifica")
                                        End While
                                        DbReader.Close()
                                    End If
                                Else

                                    ' The supplier already exists, so the AS400 rows go to the
                                    ' modify routine instead.
                                    Sql = "SELECT *  FROM " & Libreria & ".ANFO200F  WHERE CDFOR=? "

                                    Dim DbCommandAS400 As New Odbc.OdbcCommand(Sql, DBAS400)
                                    DbCommandAS400.Parameters.AddWithValue("@CDFOR", CodFornitoreAS)
                                    Dim DbAdapterAS400 As New Odbc.OdbcDataAdapter(DbCommandAS400)
                                    Dim TabellaAS400 As New DataTable()
                                    DbAdapterAS400.Fill(TabellaAS400)
                                    Dim DbReader As IDataReader = TabellaAS400.CreateDataReader

                                    While DbReader.Read
                                        If Not Torravex_ImportazioneFornitoriASPW_Modifica(DBAS400, DBData, DBDataTran, dbDataRead, DbReader, CodFornitoreAS, CodForn, HashNazioni, ChiaveTask, CodiceTask) Then Throw New Exception("er_Torravex_ImportazioneFornitoriASPW_Modifica")
                                    End While
                                    DbReader.Close()

                                End If

                        End Select

                    End If

                End If

            End If

            ' True is also returned when no branch wrote anything, such as a duplicate code or an
            ' existing supplier on Insert.
            Torravex_ImportazioneFornitoriASPW = True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)
            ' Rolling back here completes the caller's transaction, so the outer overloads'
            ' guarded rollback finds its Connection set to Nothing and skips its own rollback.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If
            Torravex_ImportazioneFornitoriASPW = False
        End Try
    End Function

#End Region

End Class
