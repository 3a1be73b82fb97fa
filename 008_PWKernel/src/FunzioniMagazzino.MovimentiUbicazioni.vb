' Sets a location's cancelled or restored state by writing its STATO flag, and reads rows of
' dt_maga_ubi_mov into MovimentoUbicazioni objects by movement key, lot header, origin document or
' warehouse movement key. Each reader comes in three overloads. One opens its own connection from
' Login.DBAziendaString, one takes an open connection, and one takes a connection plus an optional
' transaction; only the last runs the query. Every reader fills a DataTable and passes each row's
' enumerator to RiempiStrutturaMovimentoUbicazioni. Errors are logged with Login.Utente and turned
' into False, Nothing or -1 rather than rethrown.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports PWKernel.FunzioniVendite


Partial Public Class FunzioniMagazzino

#Region "Funzioni relative SOLO alle ANAGRAFICHE MAGAZZINO UBICAZIONI"

#Region "Funzioni Annulla/Ripristina Ubicazione"

    ''' <summary>
    ''' Procedura annulla_ubicazione
    ''' </summary>  
    Public Function AnnullaUbicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean

        ' Runs inside the caller's connection and transaction and never commits or rolls back, so
        ' on False the caller that owns DBDataTran must undo any earlier work itself.
        Try

            Dim Condizione As New Specialized.StringCollection

            ' Codice is trimmed before validation and quoting, so " A01 " and "A01" build the same
            ' condition.
            Condizione.Add("CODICE ='" & Utility.ValidateString(Codice.Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "'")
            ' STATO becomes "A" on an_maga_ubi; any SetFlag result other than exactly 1 is raised
            ' as an exception so the method reports False.
            If Utility.SetFlag(DBData, DBDataTran, "an_maga_ubi", "A", "STATO", Condizione) <> 1 Then Throw New Exception("er_AnnullaUbicazione_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Procedura RipristinaUbicazione
    ''' </summary>
    Public Function RipristinaUbicazione(Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            ' This overload owns the whole unit of work: it opens the connection and starts the
            ' transaction that the three-argument overload writes through.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()

            ' A False result from the inner overload is turned into an exception so the rollback
            ' path below is taken instead of the commit.
            If RipristinaUbicazione(DBData, DBTrans, Codice) = False Then Throw New Exception("er_RipristinaUbicazione_" & Codice)

            ' The commit happens only after the flag was written, so a failed restore leaves no
            ' change behind.
            DBTrans.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBTrans is still Nothing if Open or BeginTransaction failed, so rollback runs only
            ' when a transaction actually exists.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After success the connection is already closed; this only closes it when an
            ' exception interrupted the Try.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Procedura ripristina_ubicazione
    ''' </summary>  
    Public Function RipristinaUbicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean
        ' Like AnnullaUbicazione, it works inside the caller's transaction and leaves commit or
        ' rollback to the caller.
        Try
            Dim Condizione As New Specialized.StringCollection

            Condizione.Add("CODICE ='" & Utility.ValidateString(Codice.Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "'")
            ' STATO is set back to an empty string, the value that
            ' RecuperaMovimentiUbicazioniDaChiaveTestataLotto's filter (STATO IS NULL OR STATO='')
            ' treats as active.
            If Utility.SetFlag(DBData, DBDataTran, "an_maga_ubi", "", "STATO", Condizione) <> 1 Then Throw New Exception("er_RipristinaUbicazione_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Funzioni relative ai MOVIMENTI UBICAZIONI"
    ''' <summary>
    ''' Funzione Riempi
    ''' </summary>  
    Private Function RiempiStrutturaMovimentoUbicazioni(ByRef RigheDati As IEnumerator) As MovimentoUbicazioni
        ' Expects the enumerator to be already positioned on a DataRow by a MoveNext; Current is
        ' late-bound, so each column is read by name through the row's indexer and converted on
        ' assignment.
        Try
            Dim RecMovimento As New MovimentoUbicazioni

            ' Every listed column must be present in the result set, which the callers ensure by
            ' selecting every column of dt_maga_ubi_mov.
            RecMovimento.Chiave = RigheDati.Current("CHIAVE")
            RecMovimento.Magazzino = RigheDati.Current("MAGAZZINO")
            RecMovimento.Ubicazione = RigheDati.Current("UBICAZIONE")
            RecMovimento.Prodotto = RigheDati.Current("PRODOTTO")
            RecMovimento.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
            RecMovimento.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")
            RecMovimento.Quantita = RigheDati.Current("QUANTITA")
            RecMovimento.Segno = RigheDati.Current("SEGNO")
            RecMovimento.Causale = RigheDati.Current("CAUSALE")
            RecMovimento.Data = RigheDati.Current("DATA")
            RecMovimento.ChiaveOrigine = RigheDati.Current("CHIAVEORIGINE")
            RecMovimento.ChiaveRigaOrigine = RigheDati.Current("CHIAVERIGAORIGINE")
            RecMovimento.ChiaveMovMaga = RigheDati.Current("CHIAVEMOVMAGA")
            RecMovimento.ChiaveMovimentoCollegato = RigheDati.Current("CHIAVEMOVIMENTOCOLLEGATO")
            RecMovimento.UtenteCreazione = RigheDati.Current("UTENTECREAZIONE")

            Return RecMovimento


        Catch ex As Exception
            ' A missing column or a value that cannot be assigned to its field lands here, so the
            ' caller receives Nothing for that row instead of an exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioni(Chiave As Integer) As MovimentoUbicazioni
        ' Opens a connection only for this read; no transaction is started because nothing is
        ' written.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Nothing is passed as the transaction, so the command runs directly on the
            ' connection.
            Dim RitVal As MovimentoUbicazioni = RecuperaMovimentoUbicazioni(DBData, Nothing, Chiave)
            DBData.Close()

            Return RitVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioni(ByRef DBdata As OdbcConnection, Chiave As Integer) As MovimentoUbicazioni
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try
            Return RecuperaMovimentoUbicazioni(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As MovimentoUbicazioni
        Try
            ' Starts as an empty object, so when no row has this key the result is an empty
            ' MovimentoUbicazioni rather than Nothing; Nothing only signals an error.
            Dim RecMovimento As New MovimentoUbicazioni

            Dim strSQL As String = "SELECT * FROM dt_maga_ubi_mov WHERE CHIAVE=" & Chiave

            Dim cmd As OdbcCommand = Nothing

            ' ADO.NET requires a command on a connection with a pending local transaction to be
            ' attached to that transaction, so it is passed whenever the caller supplied one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(cmd)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            Dim DBRow As DataRowCollection = DBTable.Rows
            Dim RigheDati As IEnumerator = DBRow.GetEnumerator
            ' Each row overwrites the previous result, so if more than one row matched, the last
            ' one read is returned.
            While RigheDati.MoveNext
                RecMovimento = RiempiStrutturaMovimentoUbicazioni(RigheDati)
            End While

            Return RecMovimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla ChiaveTestataLotto
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaChiaveTestataLotto(ChiaveTestataLotto As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The returned list may be empty when nothing matches; Nothing here means the inner
            ' read failed.
            Dim RitVal As ArrayList = RecuperaMovimentiUbicazioniDaChiaveTestataLotto(DBData, Nothing, ChiaveTestataLotto)
            DBData.Close()

            Return RitVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla ChiaveTestataLotto
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ChiaveTestataLotto As Integer) As ArrayList
        Try
            ' Reads on the caller's connection without a transaction; the connection stays open.
            Return RecuperaMovimentiUbicazioniDaChiaveTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla ChiaveTestataLotto
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaChiaveTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTestataLotto As Integer) As ArrayList
        Try
            ' Returned as is when no row matches, so callers get an empty list rather than
            ' Nothing.
            Dim ArrayMovimenti As New ArrayList

            ' Unlike the other readers, this query keeps only rows whose company is blank or the
            ' logged-in one and whose STATO is null or blank, so movements flagged with any status
            ' are left out.
            Dim strSQL As String = "SELECT * FROM dt_maga_ubi_mov WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto

            Dim cmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so this single parameter fills the DITTA=?
            ' slot; when Login.Azienda is Nothing an empty string is bound and only rows with null
            ' or blank DITTA match.
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            Dim DBAdapter As New OdbcDataAdapter(cmd)
            Dim DBTable As New DataTable
            Dim DBRow As DataRowCollection
            Dim RigheDati As IEnumerator

            DBAdapter.Fill(DBTable)
            DBRow = DBTable.Rows
            RigheDati = DBRow.GetEnumerator

            While RigheDati.MoveNext
                ' A row that fails to fill is added as Nothing, so the list can hold Nothing
                ' entries next to filled ones.
                ArrayMovimenti.Add(RiempiStrutturaMovimentoUbicazioni(RigheDati))
            End While

            Return ArrayMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla chiave di Origine
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaOrigine(ChiaveOrigine As Integer, ChiaveRigaOrigine As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Opens its own connection for the read and passes no transaction.
            Dim RitVal As ArrayList = RecuperaMovimentiUbicazioniDaOrigine(DBData, Nothing, ChiaveOrigine, ChiaveRigaOrigine)
            DBData.Close()

            Return RitVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla chiave di Origine
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaOrigine(ByRef DBdata As OdbcConnection, ChiaveOrigine As Integer, ChiaveRigaOrigine As Integer) As ArrayList
        Try
            ' Reads on the caller's connection without a transaction; the connection stays open.
            Return RecuperaMovimentiUbicazioniDaOrigine(DBdata, Nothing, ChiaveOrigine, ChiaveRigaOrigine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce una Collection di MovimentoUbicazioni a partire dalla chiave di Origine
    ''' </summary>  
    Public Function RecuperaMovimentiUbicazioniDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrigine As Integer, ChiaveRigaOrigine As Integer) As ArrayList
        Try
            ' Empty when no movement refers to this origin.
            Dim ArrayMovimenti As New ArrayList

            ' No company or STATO filter is applied here, so movements in any status are returned.
            Dim strSQL As String = "SELECT * FROM dt_maga_ubi_mov WHERE CHIAVEORIGINE=" & ChiaveOrigine
            ' A row key of zero or less means the whole origin: ChiaveOrigine 15 with
            ' ChiaveRigaOrigine 0 returns every row with CHIAVEORIGINE=15, while ChiaveRigaOrigine
            ' 3 narrows it to that single origin row.
            If ChiaveRigaOrigine > 0 Then strSQL &= " And CHIAVERIGAORIGINE=" & ChiaveRigaOrigine

            Dim cmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                ' The caller's transaction is attached so rows written earlier in the same
                ' transaction are read through it.
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(cmd)
            Dim DBTable As New DataTable
            Dim DBRow As DataRowCollection
            Dim RigheDati As IEnumerator

            DBAdapter.Fill(DBTable)
            DBRow = DBTable.Rows
            RigheDati = DBRow.GetEnumerator

            While RigheDati.MoveNext
                ArrayMovimenti.Add(RiempiStrutturaMovimentoUbicazioni(RigheDati))
            End While

            Return ArrayMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave MovMaga
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioniDaMovMaga(kMovMaga As Integer) As MovimentoUbicazioni
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Opens its own connection for the read and passes no transaction.
            Dim RitVal As MovimentoUbicazioni = RecuperaMovimentoUbicazioniDaMovMaga(DBData, Nothing, kMovMaga)
            DBData.Close()

            Return RitVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave MovMaga
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioniDaMovMaga(ByRef DBdata As OdbcConnection, kMovMaga As Integer) As MovimentoUbicazioni
        Try
            ' Reads on the caller's connection without a transaction; the connection stays open.
            Return RecuperaMovimentoUbicazioniDaMovMaga(DBdata, Nothing, kMovMaga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che restiruisce un MovimentoUbicazioni a partire dalla chiave MovMaga
    ''' </summary>  
    Public Function RecuperaMovimentoUbicazioniDaMovMaga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kMovMaga As Integer) As MovimentoUbicazioni
        Try
            ' Stays an empty object when no row has this warehouse movement key; Nothing is
            ' returned only on error.
            Dim RecMovimento As New MovimentoUbicazioni

            Dim strSQL As String = "SELECT * FROM dt_maga_ubi_mov WHERE CHIAVEMOVMAGA=" & kMovMaga

            Dim cmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(cmd)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            Dim DBRow As DataRowCollection = DBTable.Rows
            Dim RigheDati As IEnumerator = DBRow.GetEnumerator
            ' If several rows share the same CHIAVEMOVMAGA, the last one read overwrites the
            ' others and is returned.
            While RigheDati.MoveNext
                RecMovimento = RiempiStrutturaMovimentoUbicazioni(RigheDati)
            End While

            Return RecMovimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Funzione che Inserisce un MovimentoUbicazioni
    ''' </summary>  
    Public Function InserisciMovimentoUbicazioni(Magazzino As String, Ubicazione As String, Prodotto As String, ChiaveLotto As Integer, ChiaveTestataLotto As Integer, Quantita As Decimal, Segno As String, Causale As String, Data As Integer, ChiaveOrigine As Integer, ChiaveRigaOrigine As Integer, ChiaveMovMaga As Integer, ChiaveMovimentoCollegato As Integer, ObjGiacenzaOrigine As GiacenzaUbicazione) As Integer
        ' Wraps the insert in its own connection and transaction so the work is committed or
        ' rolled back as a single unit.
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()

            ' All values, including ObjGiacenzaOrigine, are handed unchanged to the overload that
            ' takes the connection and transaction.
            Dim ChiaveNuovoMovUbi As Integer = InserisciMovimentoUbicazioni(DBData, DBTrans, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, Segno, Causale, Data, ChiaveOrigine, ChiaveRigaOrigine, ChiaveMovMaga, ChiaveMovimentoCollegato, ObjGiacenzaOrigine)

            ' A key of zero or less is treated as failure and raised, so the transaction is rolled
            ' back instead of committed.
            If ChiaveNuovoMovUbi <= 0 Then Throw New Exception("er_InserisciMovimentoUbicazioni")

            DBTrans.Commit()
            DBData.Close()

            Return ChiaveNuovoMovUbi
        Catch ex As Exception
            ' Undoes everything written in this transaction; DBTrans is Nothing when the failure
            ' came before BeginTransaction.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value callers receive; a successful call returns the positive key
            ' of the new movement.
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
#End Region

#End Region

End Class
