' Sales-order notes, number counters and attachments are read and written here, with each write
' operation in two layers. The outer method opens a connection from Login.DBAziendaString, starts
' a transaction and calls an overload that takes that connection and transaction. It commits when
' the overload returns True and rolls back when it returns False or throws. Inner overloads catch
' and log their own errors and return False, -1 or Nothing instead of throwing, so several of them
' can be chained inside one caller's transaction. Attachment writes use a second connection to the
' archive database with its own transaction. Read methods accept a Nothing transaction.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports PWDataEngine.PWDataDefinition
Imports PWDataEngine.PWDataEngine


Partial Public Class FunzioniOrdiniVendita

#Region "Note"
    ''' <summary>
    ''' Opens its own connection and transaction for a single note update. The inner overload
    ''' reports failure as False rather than throwing, so that False is turned into an exception
    ''' here. The Catch then rolls back anything the inner call already wrote, such as a changed
    ''' note whose order header refresh then failed.
    ''' </summary>
    Public Function ModificaNotaRigaOrdine(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, ByVal IfAggiornaTestataOrdineVendita As Boolean, ByVal RiportaSuOrdineProd As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If ModificaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, Nota, RiportaNotaSuOrdine, RiportaSuAllestimento, RiportaSuDDT, RiportaSuFattura, IfAggiornaTestataOrdineVendita, RiportaSuOrdineProd) = False Then Throw New Exception("er_ModificaNotaRigaOrdine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction fails, so the check keeps
            ' the Catch block from failing on a null reference.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed, so this only closes a connection left open after
            ' an exception skipped the Close in the Try block.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The note is read before it is changed, both to prove it exists and to get its CHIAVEORDINE
    ''' code field, which the optional order header refresh needs once the update is done.
    ''' </summary>
    Public Function ModificaNotaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal RiportaSuAllestimento As Boolean, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, ByVal IfAggiornaTestataOrdineVendita As Boolean, ByVal RiportaSuOrdineProd As Boolean) As Boolean
        Try
            Dim Funzioni As New FunzioniCommenti(Login)
            Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means no note row was found for ChiaveNota.
            If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")
            Dim listacampi As New Specialized.StringCollection
            With listacampi
                ' Four flags are stored as the lowercase text 'true' or 'false', while the
                ' production-order flag is stored as an integer from Convert_BooleanToInt. Any
                ' change to a column type must keep the matching format here.
                .Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
                .Add("RIPORTASUALLESTIMENTO='" & RiportaSuAllestimento.ToString.ToLower & "'")
                .Add("RIPORTASUDDT='" & RiportaSuDDT.ToString.ToLower & "'")
                .Add("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'")
                .Add("RIPORTASUORDINEPRODUZIONE=" & Utility.Convert_BooleanToInt(RiportaSuOrdineProd))
            End With
            If Funzioni.ModificaCommento(DBdata, DBdataTran, "dt_ordven_rows_note", ChiaveNota, Nota, listacampi, False, True) = False Then Throw New Exception("er_ModificaCommento")
            If IfAggiornaTestataOrdineVendita = True Then
                ' The order key comes from the note as it was read before the update, so the
                ' header of the order that owns the note is refreshed.
                If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEORDINE"), True) Then Throw New Exception("er_AggiornaTestataOrdineVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transaction wrapper for deleting one note by key; False from the inner overload becomes an
    ''' exception so the rollback runs.
    ''' </summary>
    Public Function EliminaNotaRigaOrdine(ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataOrdineVendita As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, IfAggiornaTestataOrdineVendita) = False Then Throw New Exception("er_EliminaNotaRigaOrdine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks the note up by key, then hands the loaded Nota to the next overload, so callers that
    ''' already hold a Nota can skip this second read.
    ''' </summary>
    Public Function EliminaNotaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal IfAggiornaTestataOrdineVendita As Boolean) As Boolean
        Try
            Dim Funzioni As New FunzioniCommenti(Login)
            Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If NotaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")
            If Not EliminaNotaRigaOrdine(DBdata, DBdataTran, NotaOrigine, IfAggiornaTestataOrdineVendita) Then Throw New Exception("er_EliminaNotaRigaOrdine")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only the row whose CHIAVE matches the note. The order key for the header refresh is
    ''' taken from the Nota passed in, because the row no longer exists after the delete.
    ''' </summary>
    Public Function EliminaNotaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota, ByVal IfAggiornaTestataOrdineVendita As Boolean) As Boolean
        Try
            Dim Funzioni As New FunzioniCommenti(Login)
            Dim listawhere As New Specialized.StringCollection
            listawhere.Add("CHIAVE=" & NotaOrigine.Chiave)
            If Funzioni.EliminaCommento(DBdata, DBdataTran, "dt_ordven_rows_note", listawhere) = False Then Throw New Exception("er_EliminaCommento")
            If IfAggiornaTestataOrdineVendita = True Then
                If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEORDINE"), True) Then Throw New Exception("er_AggiornaTestataOrdineVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only a negative count from the inner overload counts as failure, so deleting zero notes
    ''' still commits and returns True.
    ''' </summary>
    Public Function EliminaNoteRigaOrdine(ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaNoteRigaOrdine(DBData, DBDataTran, ChiaveRiga, TipoNote) < 0 Then Throw New Exception("er_EliminaNoteRigaOfferta_" & ChiaveRiga)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the number of deleted note rows, or -1 on any error. With an empty or Nothing
    ''' TipoNote every note of the row goes, otherwise only those whose TIPONOTA is in the list. For
    ''' example, "'A','B'" adds the condition TIPONOTA IN ('A','B').
    ''' </summary>
    Public Function EliminaNoteRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoNote As String) As Integer
        Try
            Dim FunzioniCommento As New FunzioniCommenti(Login)
            Dim arrayList As New Specialized.StringCollection
            arrayList.Add("CHIAVERIGA=" & ChiaveRiga)
            If If(TipoNote, "").Trim <> "" Then
                ' TipoNote is pasted verbatim into the IN clause, so it must first pass
                ' IsListaValoriSql. A value that fails makes the method return -1 and delete
                ' nothing.
                If Not IsListaValoriSql(TipoNote) Then Throw New Exception("er_TipoNote")
                arrayList.Add("TIPONOTA IN (" & TipoNote & ")")
            End If
            Dim ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows_note", arrayList, True)
            If ris < 0 Then Throw New Exception("er_eliminazionecommenti")
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' True when the whole string is a comma-separated list of SQL literals, allowing spaces around
    ''' commas and at both ends. Each literal is either a single-quoted text with '' for an embedded
    ''' quote and no backslash, or a signed integer or decimal. For example, "1, -2.5" and
    ''' "'O''Neil','X'" match, while "1;2", "'a\b'" and "" do not. The ^ and $ anchors stop a valid
    ''' prefix from passing when extra text follows it.
    ''' </summary>
    Private Function IsListaValoriSql(ByVal Valori As String) As Boolean
        Const Valore As String = "(?:'(?:[^'\\]|'')*'|[+-]?\d+(?:\.\d+)?)"
        Return Regex.IsMatch(Valori, "^\s*" & Valore & "(?:\s*,\s*" & Valore & ")*\s*$")
    End Function
#End Region

#Region "Contatori"
    ''' <summary>
    ''' Transaction wrapper around the counter update, so a failed update leaves the counter tables
    ''' untouched.
    ''' </summary>
    Public Function SettaContatoreNumeroOrdineVendita(ByVal NumeroOrdineVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If SettaContatoreNumeroOrdineVendita(DBData, DBDataTran, NumeroOrdineVendita, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's connection and transaction through to SettaContatoreNumeroDoc, so the
    ''' counter change commits or rolls back together with the caller's other writes.
    ''' </summary>
    Function SettaContatoreNumeroOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOrdineVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            If Funzioni.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroOrdineVendita, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When no SessionID is given, the literal text "SessionID" is used as the default.
    ''' </summary>
    Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the flag, the session id and an empty string are forwarded to
    ''' FunzioniPegasoWeb.SbloccaContatore. The open connection and transaction are not passed to
    ''' that call.
    ''' </summary>
    Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            If Funzioni.SbloccaContatore(SbloccaInteroLogin, SessionID, "") = False Then Throw New Exception("er_SbloccaContatore")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Allegati"
    ''' <summary>
    ''' Maps the reader's current row to an AllegatoOrdine. CHIAVE, DESCRIZIONE and TIPODOCUMENTO
    ''' rely on implicit conversion, while the two codes go through CInt. A DBNull in any of these
    ''' columns throws, and the method then logs the error and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoOrdine(ByRef DBRead As OdbcDataReader) As FunzioniOrdiniVendita.AllegatoOrdine
        Try
            With RiempiStrutturaAllegatoOrdine
                .Chiave = DBRead("CHIAVE")
                .ChiaveOrdine = CInt(DBRead("CHIAVEORDINE"))
                .CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO"))
                .Descrizione = DBRead("DESCRIZIONE")
                .TipoDocumento = DBRead("TIPODOCUMENTO")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Read-only lookup on its own connection, with no transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As FunzioniOrdiniVendita.AllegatoOrdine
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAllegato = RecuperaAllegato(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without enlisting in any transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As FunzioniOrdiniVendita.AllegatoOrdine
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An OdbcCommand on a connection with a pending local transaction must be bound to that
    ''' transaction, so the command is built with DBdataTran whenever one is given.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As FunzioniOrdiniVendita.AllegatoOrdine
        Try
            ' Stays Nothing when no row matches. If several rows shared the key, the last one read
            ' would be returned.
            RecuperaAllegato = Nothing
            Dim SQLString As String = "SELECT * FROM dt_ordven_all WHERE CHIAVE=" & Chiave
            Dim sqlcomm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlcomm = New OdbcCommand(SQLString, DBdata)
            Else
                sqlcomm = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim sqlRead As OdbcDataReader = sqlcomm.ExecuteReader()
            While sqlRead.Read
                RecuperaAllegato = RiempiStrutturaAllegatoOrdine(sqlRead)
            End While
            sqlRead.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegati(ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAllegati = RecuperaAllegati(DBData, ChiaveOrdine, TipoDocumento)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, ChiaveOrdine, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when the order has no attachments, and Nothing only on an error, so
    ''' callers must tell the two apart. Rows are limited to the current company (Login.Azienda) and
    ''' the given order.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            RecuperaAllegati = New ArrayList
            Dim SQLString As String = "SELECT * FROM dt_ordven_all WHERE DITTA='" & Login.Azienda & "' AND CHIAVEORDINE=" & ChiaveOrdine
            ' The document-type filter is applied only when TipoDocumento has text, and embedded
            ' quotes are doubled. For example, d'uso is sent as 'd''uso'.
            If If(TipoDocumento, "").Trim <> "" Then SQLString = SQLString & " AND TIPODOCUMENTO='" & TipoDocumento.Replace("'", "''") & "'"
            Dim sqlcomm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlcomm = New OdbcCommand(SQLString, DBdata)
            Else
                sqlcomm = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim sqlRead As OdbcDataReader = sqlcomm.ExecuteReader()
            While sqlRead.Read
                ' When a row fails to map, RiempiStrutturaAllegatoOrdine returns Nothing and that
                ' Nothing is added to the list as it is.
                RecuperaAllegati.Add(RiempiStrutturaAllegatoOrdine(sqlRead))
            End While
            sqlRead.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An attachment spans both databases: the file goes to the archive and the link rows go to the
    ''' company database. Both transactions are opened before any work starts, and the inner
    ''' overload gets all four objects.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If InserisciAllegato(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveOrdine, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) = False Then Throw New Exception("er_InserisciAllegato")
            DBDataTran.Commit()
            ' Clearing the company transaction after its commit stops the Catch from rolling back
            ' an already committed transaction if the archive commit then fails. In that case only
            ' the archive transaction is rolled back.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the order header first, because its IntestatarioOriginale and ClienteFatturazione feed
    ''' both the stored document and its search filters. Then it saves the file, sets the filters
    ''' and finally adds the dt_ordven_all row that links the document to the order. Any step
    ''' failing returns False so the caller rolls back both databases.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim Ordine As FunzioniOrdiniVendita.TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            If Not Ordine.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            Dim Documenti As New FunzioniDocumentale(Login)
            Dim TempString As String = If(OriginalUploadedFile, "")
            ' The extension runs from the last dot: "C:\tmp\offer.v2.pdf" gives ".pdf". A name
            ' without a dot after the last backslash, or a null name turned into "", gets an empty
            ' extension.
            Dim Estensione As String = If(TempString.LastIndexOf(".") > TempString.LastIndexOf("\"), TempString.Substring(TempString.LastIndexOf("."), TempString.Length - TempString.LastIndexOf(".")), "")
            ' The client file name is everything after the last backslash. "C:\tmp\offer.v2.pdf"
            ' gives "offer.v2.pdf", and a name without a backslash is kept whole because
            ' LastIndexOf returns -1 and +1 yields index 0.
            Dim NomeFileCliente As String = TempString.ToString.Substring(TempString.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted, and only the decrypted value is used as the full
            ' path of the uploaded file.
            Dim PercorsoCompleto As String = Utility.DecryptData(FileTemporaneo)
            ' The document is tied to the order through the "ORDINEVENDITA" type and ChiaveOrdine.
            ' The extension is passed without its dot, so ".pdf" becomes "pdf". A returned code of
            ' 0 is treated as a failed save.
            Dim CodiceDocumento As Integer = Documenti.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileCliente, PercorsoCompleto, 0, DescrizioneAllegato, _
                                                If(TipoDocumento, ""), NumeroDocumento, "ORDINEVENDITA", ChiaveOrdine, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Ordine.IntestatarioOriginale, 0)
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")
            If Documenti.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, Ordine.IntestatarioOriginale, "", 0, "", Ordine.ClienteFatturazione, Ordine.IntestatarioOriginale, "", "", "", "", "", "", "", 0, "", 0D, Nothing) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' A result of zero or less covers both the -1 error value and a 0 from a failed key
            ' lookup.
            If InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOrdine, CodiceDocumento, DescrizioneAllegato, TipoDocumento) <= 0 Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts the link row and returns its new key, or -1 on error. The key is computed inside the
    ''' INSERT as MAX(CHIAVE)+1 over the whole table, or 1 when the table is empty. It is then read
    ''' back as the highest key among rows whose USERINUSE holds this session's id, so a table whose
    ''' highest key is 41 gets a new row with key 42, and 42 is returned.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim sqlstring As String = "INSERT INTO dt_ordven_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            sqlstring = sqlstring & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," _
                                & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_all AS NEWK)," & ChiaveOrdine & "," & CodiceDocumento & "," _
                                & "'" & Utility.ValidateString(DescrizioneAllegato, 4) & "'," _
                                & "'" & Utility.ValidateString(TipoDocumento, 4) & "')"
            Dim sqlcomm As New OdbcCommand(sqlstring, DBdata, DBdataTran)
            Dim ris As Integer = sqlcomm.ExecuteNonQuery()
            ' Exactly one inserted row is accepted; any other count is treated as an error.
            If ris <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Dim NuovaChiave As Integer = 0
            sqlstring = "SELECT MAX(CHIAVE) FROM dt_ordven_all WHERE USERINUSE='" & Login.SessionID & "'"
            sqlcomm = New OdbcCommand(sqlstring, DBdata, DBdataTran)
            ' Appending "" turns a Nothing scalar into an empty string, which leaves NuovaChiave
            ' at 0.
            Dim Temp As String = sqlcomm.ExecuteScalar() & ""
            If Temp <> "" Then NuovaChiave = Integer.Parse(Temp)
            Return NuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Transaction wrapper for editing an attachment. It follows the same two-database pattern as
    ''' InserisciAllegato and passes every argument unchanged to the overload that takes both
    ''' connections and both transactions.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As Integer,
                                     ByVal ChiaveAllegato As Integer,
                                     ByVal ChiaveDocumento As Integer,
                                     ByVal DescrizioneAllegato As String,
                                     ByVal NumeroDocumento As String,
                                     ByVal DataDocumento As String,
                                     ByVal TipoDocumento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If ModificaAllegato(DBData,
                                DBDataTran,
                                DBArchivio,
                                DBArchivioTran,
                                Chiave,
                                ChiaveAllegato,
                                ChiaveDocumento,
                                DescrizioneAllegato,
                                NumeroDocumento,
                                DataDocumento,
                                TipoDocumento) = False Then Throw New Exception("er_ModificaAllegatoPratica")
            DBDataTran.Commit()
            ' As in InserisciAllegato, the committed company transaction is cleared so that a
            ' failure while committing the archive rolls back only the archive side.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function

#End Region


End Class
