' Reads and updates ticket topics (an_ticket_argo), ticket types (an_ticket_tipologia) and ticket
' attachments (dt_ticket_all) over ODBC, with the session values taken from Login. Most operations
' come in pairs: a public overload opens its own connection, plus a transaction when it writes,
' and passes it to an overload that takes the caller's connection and transaction, so several
' steps can share one unit of work. When UsaDittaNuovo is set, queries touch only rows with no
' company or with Login.Azienda. Errors are logged with Utility.LogRecord and returned as False,
' Nothing or -1 instead of being raised. Adding an attachment first archives the file through
' FunzioniDocumentale, then inserts the row that links the ticket to the stored document.
Imports TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniTicket

#Region "Argomenti"
    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back. On any failure it
    ''' returns False, and the caller decides whether to roll back.
    ''' </summary>
    Public Function ModificaArgomento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Descrizione As String, Icona As Integer, Colore As Integer, GrupUtentiAss As String,
                                      GGAlert1InizioDefault As Integer, GGAlert2InizioDefault As Integer,
                                      GGAlert1FineDefault As Integer, GGAlert2FineDefault As Integer, DtPrevObbligatorie As Boolean, IsArgoGlobale As Boolean,
                                      UtenzeGestioneEsclusiva As String, UtenzeVisualizzaAll As String, EscludiDaRapp As Boolean) As Boolean
        Try
            ' Reads the topic first so that an unknown code fails with a message naming that code,
            ' before the UPDATE is built.
            Dim ArgoDB As Argomento = RecuperaArgomento(DBdata, DBdataTran, Codice)
            If ArgoDB.Codice = "" Then
                Throw New Exception("er_RecuperaArgomento_" & Codice)
            End If
            ' Integer and boolean values are written straight into the SQL text. Every string
            ' value goes through a positional "?" parameter instead.
            Dim Statement As String = "UPDATE an_ticket_argo SET"
            Statement &= " PWDATA=" & "CURRENT_TIMESTAMP" & ","
            Statement &= " PWUTENTE=?,"
            Statement &= " PWPROGRAMMA=?,"
            Statement &= " DESCRIZIONE=?,"
            Statement &= " ICONA=" & Icona & ","
            Statement &= " COLORE=" & Colore & ","
            Statement &= " GRUPUTENTIASS=?,"
            Statement &= " GGALERT1INIZIODEFAULT=" & GGAlert1InizioDefault & ","
            Statement &= " GGALERT2INIZIODEFAULT=" & GGAlert2InizioDefault & ","
            Statement &= " GGALERT1FINEDEFAULT=" & GGAlert1FineDefault & ","
            Statement &= " GGALERT2FINEDEFAULT=" & GGAlert2FineDefault & ","
            ' Booleans are stored as integers through Utility.Convert_BooleanToInt.
            Statement &= " DATEPREVISTEOBBLIGATORIE=" & Utility.Convert_BooleanToInt(DtPrevObbligatorie) & ","
            Statement &= " ISARGOGLOBALE=" & Utility.Convert_BooleanToInt(IsArgoGlobale) & ","
            Statement &= " UTENZEGESTIONEESCLUSIVA=?,"
            Statement &= " UTENZEVISUALIZZAALL=?,"
            Statement &= " ESCLUDIDARAPPORTINI=" & Utility.Convert_BooleanToInt(EscludiDaRapp)
            Statement &= " WHERE CODICE=?"
            ' Limits the update to topics that have no company or belong to the logged-in company.
            If UsaDittaNuovo Then Statement &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim command As New OdbcCommand(Statement, DBdata, DBdataTran)
            ' ODBC parameters are positional, so they must be added in the same order as the "?"
            ' marks: user, program, description, group, exclusive users, view-all users, code,
            ' then the company when that filter is on.
            command.Parameters.AddWithValue("?", Login.Utente)
            command.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ' A null string is stored as an empty string instead of NULL.
            command.Parameters.AddWithValue("?", If(Descrizione, ""))
            command.Parameters.AddWithValue("?", If(GrupUtentiAss, ""))
            command.Parameters.AddWithValue("?", If(UtenzeGestioneEsclusiva, ""))
            command.Parameters.AddWithValue("?", If(UtenzeVisualizzaAll, ""))
            command.Parameters.AddWithValue("?", If(Codice, ""))
            If UsaDittaNuovo Then command.Parameters.AddWithValue("?", Login.Azienda)
            ' Exactly one row must change. Zero rows, for example when the company filter excludes
            ' the topic, counts as a failure.
            If command.ExecuteNonQuery <> 1 Then Throw New Exception("er_EditArgomento_" & ArgoDB.Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and a transaction of its own, so the delete is committed only when the
    ''' inner overload reports success. Otherwise it is rolled back.
    ''' </summary>
    Public Function EliminaArgomento(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaArgomento(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_EliminaArgomento_" & Codice)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, so there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction. It builds the WHERE conditions as text and lets
    ''' Utility.DeleteRecord run the delete.
    ''' </summary>
    Public Function EliminaArgomento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Codice As String) As Boolean
        Try
            Dim CondWhere As New Collections.Specialized.StringCollection
            ' Single quotes in the code are doubled so the literal stays valid SQL. For example,
            ' O'K becomes 'O''K'.
            CondWhere.Add("CODICE='" & Replace(Codice, "'", "''") & "'")
            If UsaDittaNuovo Then
                CondWhere.Add("(DITTA IS NULL OR DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' The delete must report exactly one affected row. A missing or filtered-out code is a
            ' failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_argo", CondWhere, True) <> 1 Then
                Throw New Exception("ErrDeleteArgomento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a read-only connection with no transaction and returns the inner overload's list. It
    ''' returns Nothing if the connection fails.
    ''' </summary>
    Public Function RecuperaCodiciArgomentoPerUtenza(ByRef CodiceUtente As String, GestisciTicket As Boolean) As List(Of String)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaCodiciArgomentoPerUtenza = RecuperaCodiciArgomentoPerUtenza(DBdata, DBdataTran, CodiceUtente, GestisciTicket)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the codes of active topics, meaning STATO is NULL or empty. When GestisciTicket is
    ''' True, all of them are returned with no user filter.
    ''' </summary>
    Public Function RecuperaCodiciArgomentoPerUtenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef CodiceUtente As String, GestisciTicket As Boolean) As List(Of String)
        Try
            Dim Lista As New List(Of String)
            Dim Sql As String = "SELECT CODICE FROM an_ticket_argo WHERE (STATO IS NULL OR STATO = '')" &
                                If(GestisciTicket, "", " AND (UTENZEVISUALIZZAALL LIKE ? OR UTENZEGESTIONEESCLUSIVA LIKE '' OR UTENZEGESTIONEESCLUSIVA LIKE ?)")
            ' The user code is matched anywhere in the stored text. For example, user "ROSSI"
            ' gives "%ROSSI%", which matches "BIANCHI;ROSSI;VERDI".
            Dim Filtro As String = "%" & CodiceUtente & "%"
            ' The same filter value is bound twice, once for each "?" in the user condition. The
            ' parameterless call is used only when the condition was not appended.
            Dim Enumeratore As IEnumerator(Of DataRow) = If(GestisciTicket, LeggiRighe(DBdata, DBdataTran, Sql), LeggiRighe(DBdata, DBdataTran, Sql, Filtro, Filtro))
            While Enumeratore.MoveNext
                Lista.Add(Enumeratore.Current("CODICE"))
            End While
            ' Returns an empty list when no topic qualifies, and Nothing only after an error.
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that opens its own connection and has no transaction, like the code-only version
    ''' above.
    ''' </summary>
    Public Function RecuperaArgomentiPerUtenza(CodiceUtente As String, GestisciTicket As Boolean) As List(Of Argomento)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaArgomentiPerUtenza = RecuperaArgomentiPerUtenza(DBdata, DBdataTran, CodiceUtente, GestisciTicket)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same active-state and user rules as RecuperaCodiciArgomentoPerUtenza, but reads
    ''' whole rows and builds a full Argomento for each one.
    ''' </summary>
    Public Function RecuperaArgomentiPerUtenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceUtente As String, GestisciTicket As Boolean) As List(Of Argomento)
        Try
            Dim Lista As New List(Of Argomento)
            Dim Sql As String = "SELECT * FROM an_ticket_argo WHERE (STATO IS NULL OR STATO = '')" &
                                If(GestisciTicket, "", " AND (UTENZEVISUALIZZAALL LIKE ? OR UTENZEGESTIONEESCLUSIVA LIKE '' OR UTENZEGESTIONEESCLUSIVA LIKE ?)")
            Dim Filtro As String = "%" & CodiceUtente & "%"
            Dim Enumeratore As IEnumerator(Of DataRow) = If(GestisciTicket, LeggiRighe(DBdata, DBdataTran, Sql), LeggiRighe(DBdata, DBdataTran, Sql, Filtro, Filtro))
            While Enumeratore.MoveNext
                ' RiempiStrutturaArgomento receives the enumerator itself, already moved to the
                ' current row.
                Lista.Add(RiempiStrutturaArgomento(Enumeratore))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that opens its own connection for the type list. It returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaTipologiePerUtenza(CodiceUtente As String, GestisciTicket As Boolean) As List(Of Tipologia)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaTipologiePerUtenza = RecuperaTipologiePerUtenza(DBdata, DBdataTran, CodiceUtente, GestisciTicket)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Applies the topic visibility rules to an_ticket_tipologia: only active types, and the user
    ''' filter only when GestisciTicket is False.
    ''' </summary>
    Public Function RecuperaTipologiePerUtenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef CodiceUtente As String, GestisciTicket As Boolean) As List(Of Tipologia)
        Try
            Dim Lista As New List(Of Tipologia)
            Dim Sql As String = "SELECT * FROM an_ticket_tipologia WHERE (STATO IS NULL OR STATO = '')" &
                                If(GestisciTicket, "", " AND (UTENZEVISUALIZZAALL LIKE ? OR UTENZEGESTIONEESCLUSIVA LIKE '' OR UTENZEGESTIONEESCLUSIVA LIKE ?)")
            Dim Filtro As String = "%" & CodiceUtente & "%"
            Dim Enumeratore As IEnumerator(Of DataRow) = If(GestisciTicket, LeggiRighe(DBdata, DBdataTran, Sql), LeggiRighe(DBdata, DBdataTran, Sql, Filtro, Filtro))
            While Enumeratore.MoveNext
                Lista.Add(RiempiStrutturaTipologia(Enumeratore))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs a parameterized query and loads every row into a DataTable before the command is
    ''' disposed. The rows stay readable after the connection moves on.
    ''' </summary>
    Private Function LeggiRighe(DBdata As OdbcConnection, DBdataTran As OdbcTransaction, Sql As String, ParamArray Valori() As Object) As IEnumerator(Of DataRow)
        Using command As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Values are bound in the order they are passed, which must match the order of the "?"
            ' marks in Sql.
            For Each Valore As Object In Valori
                command.Parameters.AddWithValue("?", Valore)
            Next
            Dim Tabella As New DataTable
            Using adapter As New OdbcDataAdapter(command)
                adapter.Fill(Tabella)
            End Using
            Dim Righe As New List(Of DataRow)
            For Each Riga As DataRow In Tabella.Rows
                Righe.Add(Riga)
            Next
            ' Returns a fresh list enumerator that sits before the first row, so callers must call
            ' MoveNext before reading Current.
            Return Righe.GetEnumerator()
        End Using
    End Function
#End Region

#Region "Allegati Ticket"
    ''' <summary>
    ''' Copies one data-reader row into an AllegatoTicket. The reader must already be positioned on
    ''' a row by Read. Any conversion error is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoTicket(ByRef DBRead As OdbcDataReader) As AllegatoTicket
        Try
            Return New AllegatoTicket With
            {
                .Chiave = DBRead("CHIAVE"),
                .ChiaveTicket = DBRead("CHIAVETICKET"),
                .CodiceDocumento = DBRead("CODICEDOCUMENTO"),
                .Descrizione = DBRead("DESCRIZIONE"),
                .TipoDocumento = DBRead("TIPODOCUMENTO")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for a single lookup and closes it in Finally, whatever the outcome.
    ''' </summary>
    Public Function RecuperaAllegatoTicket(Chiave As Integer) As AllegatoTicket
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaAllegatoTicket = RecuperaAllegatoTicket(DBdata, DBdataTran, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaAllegatoTicket(ByRef DBdata As OdbcConnection, Chiave As Integer) As AllegatoTicket
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAllegatoTicket(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty AllegatoTicket, not Nothing, when no row matches. If several rows match,
    ''' the last one read wins.
    ''' </summary>
    Public Function RecuperaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AllegatoTicket
        Try
            Dim Struttura As New AllegatoTicket
            ' ''Funzioni normali
            Dim SQLString As String = "SELECT * FROM dt_ticket_all WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If
            Dim command As New OdbcCommand(SQLString, DBdata, DBdataTran)
            If UsaDittaNuovo Then command.Parameters.AddWithValue("?", Login.Azienda)
            Dim DBRead As OdbcDataReader = command.ExecuteReader()
            Do While DBRead.Read
                Struttura = RiempiStrutturaAllegatoTicket(DBRead)
            Loop
            ' The reader is closed before returning, which frees the connection for the caller's
            ' next command.
            DBRead.Close()
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection and passes the optional type and publication filters through to
    ''' the inner overload unchanged.
    ''' </summary>
    Public Function RecuperaAllegatiTicket(ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaAllegatiTicket = RecuperaAllegatiTicket(DBdata, DBdataTran, ChiaveTicket, TipoDocumento, Pubblicazione)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for a caller-owned connection with no transaction.
    ''' </summary>
    Public Function RecuperaAllegatiTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAllegatiTicket(DBdata, DBdataTran, ChiaveTicket, TipoDocumento, Pubblicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the attachments of one ticket, optionally narrowed by document type and by the
    ''' publication level of that type in an_tipidoc.
    ''' </summary>
    Public Function RecuperaAllegatiTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' ''Funzioni normali
            Dim SQLString As String = "SELECT * FROM dt_ticket_all WHERE CHIAVETICKET=" & ChiaveTicket
            ' The command is created empty so that parameters can be added at the same time as
            ' their "?" marks. The text, connection and transaction are set just before it runs.
            Dim command As New OdbcCommand()
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' The company parameter is added first because its "?" comes first in the text.
                ' For example, with the company filter on and TipoDocumento "FAT", the values
                ' bound are Login.Azienda and then "FAT".
                command.Parameters.AddWithValue("?", Login.Azienda)
            End If
            ' A null or empty TipoDocumento means no type filter.
            If If(TipoDocumento, "") <> "" Then
                SQLString &= " AND TIPODOCUMENTO=?"
                command.Parameters.AddWithValue("?", TipoDocumento)
            End If
            ' NonSpecificata skips the publication filter. Any other value is compared by its
            ' integer value in a subquery on an_tipidoc.
            If Pubblicazione <> FunzioniDocumentale.Pubblicazione.NonSpecificata Then
                SQLString &= " AND TIPODOCUMENTO IN (SELECT CODICE FROM an_tipidoc WHERE PUBBLICAZIONE = " & CInt(Pubblicazione) & ")"
            End If
            command.CommandText = SQLString
            command.Connection = DBdata
            command.Transaction = DBdataTran
            Dim DBRead As OdbcDataReader = command.ExecuteReader()
            Do While DBRead.Read
                Lista.Add(RiempiStrutturaAllegatoTicket(DBRead))
            Loop
            DBRead.Close()
            ' Returns an empty list for a ticket with no attachments, and Nothing only after an
            ' error.
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens two connections, the company database and the archive database, each with its own
    ''' transaction, because the file is stored in the archive while the attachment row goes in the
    ''' company database.
    ''' </summary>
    Public Function InserisciAllegatoTicket(ChiaveTicket As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArch As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            DBArch.ConnectionString = Login.DBArchivioString
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction
            Dim ChiaveAllegato As Integer = InserisciAllegatoTicket(DBdata, DBdataTran, DBArch, DBArchTran, ChiaveTicket, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            ' The inner overload signals failure with a key of zero or less. Throwing here sends
            ' control to the rollback of both transactions.
            If ChiaveAllegato <= 0 Then
                Throw New Exception("er_InserisciAllegatoTicket")
            End If
            ' The company transaction is committed first and then set to Nothing, so a failure
            ' while committing the archive does not try to roll back work already committed.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchTran.Commit()
            DBdata.Close()
            DBArch.Close()
            Return ChiaveAllegato
        Catch ex As Exception
            ' Rolls back whichever transactions are still pending, then reports failure as -1.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's two transactions. The steps must run in this order: check that the ticket
    ''' exists, archive the file, then insert the attachment row that points to the archived
    ''' document code.
    ''' </summary>
    Public Function InserisciAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ChiaveTicket As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Integer
        Try
            ' ''Leggere il ticket x avere le chiavi di riferimento
            Dim Ticket As Ticket = RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
            ' A ticket key of zero or less from RecuperaTicket is treated as not found.
            If Ticket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)
            End If
            ' ''Archiviare il file
            Dim DocCls As New FunzioniDocumentale(Login)
            Dim OrigUploadedClean As String = If(OriginalUploadedFile, "")
            ' The extension keeps its dot and the file name drops the folder path, with the system's
            ' separator. For example, "/dir/report.pdf" gives ".pdf" and "report.pdf".
            Dim Estensione As String = If(OrigUploadedClean.LastIndexOf(".") > OrigUploadedClean.LastIndexOf("\"), OrigUploadedClean.Substring(OrigUploadedClean.LastIndexOf("."), OrigUploadedClean.Length - OrigUploadedClean.LastIndexOf(".")), "")
            Dim NomeFile As String = IO.Path.GetFileName(OrigUploadedClean)
            ' FileTemporaneo arrives encrypted and is decrypted with Utility.DecryptData to get
            ' the path of the uploaded temporary file.
            Dim FileTemporaneoDecript As String = Utility.DecryptData(FileTemporaneo)
            ' ''Descrizione documento/revisione
            Dim DescrDoc As String = "Allegato Project"
            If If(DescrizioneAllegato, "").Trim <> "" Then DescrDoc = DescrizioneAllegato
            ' ''SalvaFile
            Dim CodiceDocumento As Long = DocCls.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, NomeFile, FileTemporaneoDecript, 0, DescrDoc, If(TipoDocumento, ""), NumeroDocumento, FunzioniTicket.CodContatoreTicket, ChiaveTicket, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' A document code of 0 from SalvaFile means the file was not archived.
            If CodiceDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            Dim ChiaveAllegato As Integer = InserisciRigaAllegatoTicket(DBdata, DBdataTran, ChiaveTicket, CodiceDocumento, DescrizioneAllegato, TipoDocumento)
            If ChiaveAllegato <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            Return ChiaveAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Computes the next attachment key and inserts the row inside the caller's transaction, so the
    ''' row is undone if the caller rolls back.
    ''' </summary>
    Public Function InserisciRigaAllegatoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer, CodiceDocumento As Integer, DescrizioneAllegato As String, TipoDocumento As String) As Integer
        Try
            Dim ChiaveAllegato As Integer = 0
            ' The next key is the highest CHIAVE plus one, or 1 for an empty table. For example, a
            ' highest key of 41 gives 42.
            Dim Sql As String = "SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM dt_ticket_all"
            Dim dbCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Concatenating with "" turns an empty scalar result into an empty string, which
            ' leaves the key at 0 and makes the method fail.
            Dim Chiave As String = (dbCommand.ExecuteScalar & "").trim
            If Chiave <> "" Then
                ChiaveAllegato = Integer.Parse(Chiave)
            End If
            If ChiaveAllegato <= 0 Then
                Throw New Exception("er_InserisciRigaAllegatoTicket_CalcoloChiave")
            End If
            ''''inserimento dell'allegato
            Sql = "INSERT INTO dt_ticket_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' The row starts unlocked (INUSE 0) and with an empty state. USERINUSE takes the
            ' session id, and PWDATA takes the database's current timestamp.
            Sql &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,"
            Sql &= "?,'',"
            ' The three integer keys are written as literals between the parameterized values.
            Sql &= ChiaveAllegato & ","
            Sql &= ChiaveTicket & ","
            Sql &= CodiceDocumento & ","
            Sql &= "?,"
            Sql &= "?)"
            dbCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Six values, bound in the order of their "?" marks: session, user, program, company,
            ' description and document type.
            dbCommand.Parameters.AddWithValue("?", Login.SessionID)
            dbCommand.Parameters.AddWithValue("?", Login.Utente)
            dbCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ' The company column is left empty when the company filter is off.
            dbCommand.Parameters.AddWithValue("?", If(UsaDittaNuovo, Login.Azienda, ""))
            dbCommand.Parameters.AddWithValue("?", If(DescrizioneAllegato, ""))
            dbCommand.Parameters.AddWithValue("?", If(TipoDocumento, ""))
            ' The insert must add exactly one row, or the key is not returned.
            If dbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If
            Return ChiaveAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Opens the company and archive connections with a transaction on each and hands both to the
    ''' overload that takes connections. The commits happen only if that overload returns True.
    ''' </summary>
    Public Function ModificaAllegatoTicket(ChiaveTicket As Integer, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdocCol As New OdbcConnection(Login.DBArchivioString)
        Dim DBdocColTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBdocCol.Open()
            DBdocColTran = DBdocCol.BeginTransaction
            If Not ModificaAllegatoTicket(DBdata, DBdataTran, DBdocCol, DBdocColTran,
                                          ChiaveTicket, ChiaveAllegato, ChiaveDocumento,
                                          DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento
                                          ) Then
                Throw New Exception("er_ModificaAllegatoTicket")
            End If
            ' The company commit comes first and its transaction is then cleared, so the Catch
            ' rolls back only what is still pending.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBdocColTran.Commit()
            DBdata.Close()
            DBdocCol.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBdocColTran IsNot Nothing Then DBdocColTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes both connections whether the update succeeded or not.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBdocCol.State <> ConnectionState.Closed Then DBdocCol.Close()
        End Try
    End Function
#End Region
End Class
