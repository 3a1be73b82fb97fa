' Reads, adds, changes and deletes the attachment rows of a practice activity in
' dt_cespiti_prat_att_all, and finds an activity in dt_cespiti_prat_att by order type, order key
' and order row key. Most operations come as a chain of overloads. The outermost opens its own
' connection, and for writes a transaction on both the company database and the archive database.
' The middle one reuses a caller's connection with no transaction, and the innermost does the work
' on whatever connection and transaction it is given. Writes touch two stores together: the file
' goes to the document archive through FunzioniDocumentale, and a row carrying its document code
' goes into the attachment table, so the outer methods commit or roll back both transactions as
' one unit. Errors are logged through Utility.LogRecord and turned into Nothing, 0 or False rather
' than passed to the caller.
Option Strict Off
Imports System.Data.Odbc

Imports PluginSettings

Imports TelnoVan
Imports System.Web
Imports System.IO
Imports System.Drawing
Imports PWEasy
Imports System.Net.Mail
Imports System.Math
Imports FileManager

Partial Public Class FunzioniCespiti

#Region "Attivita Pratica"

    ''' <summary>
    ''' Opens a connection on Login.DBAziendaString just for this lookup and delegates to the
    ''' transaction-aware overload with no transaction. The connection is closed on every path, by
    ''' the Finally block if the normal Close was skipped by an exception.
    ''' </summary>
    Public Function RecuperaAttivitaDaChiaveRigaOrdine(ByVal TipoOrdine As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal UsaDitta As Boolean) As Attivita
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBDataTran As OdbcTransaction = Nothing

            Dim Attivita As Attivita = RecuperaAttivitaDaChiaveRigaOrdine(DBdata, DBDataTran, TipoOrdine, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)

            DBdata.Close()
            Return Attivita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses a connection already opened by the caller, who keeps ownership and must close it.
    ''' Since no transaction is passed, the command is built without one, so this overload is not
    ''' meant for a connection that has a pending transaction.
    ''' </summary>
    Public Function RecuperaAttivitaDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByVal TipoOrdine As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal UsaDitta As Boolean) As Attivita
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Attivita As Attivita = RecuperaAttivitaDaChiaveRigaOrdine(DBdata, DBdataTran, TipoOrdine, ChiaveOrdine, ChiaveRigaOrdine, UsaDitta)
            Return Attivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAttivitaDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoOrdine As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal UsaDitta As Boolean) As Attivita
        Try
            ' The integer keys are written straight into the text, so only the string values need
            ' '?' markers.
            Dim SQLstring As String = "SELECT * FROM dt_cespiti_prat_att WHERE"

            SQLstring += " TIPOORDINE=?"
            SQLstring += " AND CHIAVEORDINE=" & ChiaveOrdine
            SQLstring += " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine

            ' With UsaDitta, rows whose DITTA is NULL or empty count as shared and match every
            ' company, in addition to the rows of Login.Azienda.
            If UsaDitta Then
                SQLstring += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim CMDdati As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the three-argument constructor is used whenever one is passed.
            If DBdataTran Is Nothing Then
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata)
            Else
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            ' ODBC binds '?' markers by position, not by name, so TIPOORDINE must be added before
            ' DITTA to match their order in the text.
            CMDdati.Parameters.AddWithValue("@TIPOORDINE", TipoOrdine & "")
            If UsaDitta Then CMDdati.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DAdati As New OdbcDataAdapter(CMDdati)
            Dim DTdati As New DataTable
            DAdati.Fill(DTdati)

            ' Each row overwrites the previous result, so with several matches the last row
            ' returned wins; with no match the freshly built, unfilled Attivita is returned rather
            ' than Nothing.
            Dim ListaResult As IEnumerator = DTdati.Rows.GetEnumerator
            Dim Attivita As New Attivita

            While ListaResult.MoveNext
                Attivita = RiempiStrutturaAttivitaPratica(ListaResult)
            End While

            Return Attivita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Allegati"
    ''' <summary>
    ''' Copies six columns of the reader's current row into a new attachment object; the caller must
    ''' already have called Read. If a value cannot be converted to its property's type, the error
    ''' is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoAttivitaPratica(ByRef DBRead As OdbcDataReader) As AllegatoAttivitaPratica
        Try
            Dim Allegato As New AllegatoAttivitaPratica

            Allegato.Chiave = DBRead.Item("CHIAVE")
            Allegato.ChiaveAttivita = DBRead.Item("CHIAVEATTIVITA")
            Allegato.ChiavePratica = DBRead.Item("CHIAVEPRATICA")
            Allegato.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            Allegato.Descrizione = DBRead.Item("DESCRIZIONE")
            Allegato.TipoDocumento = DBRead.Item("TIPODOCUMENTO")

            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as the activity lookup: its own connection, closed in Finally, with
    ''' the work done by the innermost overload.
    ''' </summary>
    Public Function RecuperaAllegatoAttivitaPratica(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoAttivitaPratica
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Allegato As AllegatoAttivitaPratica = RecuperaAllegatoAttivitaPratica(DBdata, DBDataTran, Chiave, UsaDitta)
            DBdata.Close()
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves closing it to the caller.
    ''' </summary>
    Public Function RecuperaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoAttivitaPratica
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim Allegato As AllegatoAttivitaPratica = RecuperaAllegatoAttivitaPratica(DBdata, DBDataTran, Chiave, UsaDitta)
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoAttivitaPratica
        Try
            Dim Allegato As New AllegatoAttivitaPratica
            ' CHIAVE is the attachment's own key. If no row matches, the empty object created
            ' above is returned; if several match, the last one read is kept.
            Dim SQLstring As String = "SELECT * FROM dt_cespiti_prat_att_all WHERE CHIAVE=" & Chiave
            If UsaDitta Then SQLstring += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            Dim CMDdati As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata)
            Else
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            If UsaDitta Then CMDdati.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBRead As OdbcDataReader = CMDdati.ExecuteReader

            'Mi faccio fornire il contenuto dell'allegato
            While DBRead.Read
                Allegato = RiempiStrutturaAllegatoAttivitaPratica(DBRead)
            End While
            DBRead.Close()
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the list built by the overload chain. Nothing means
    ''' failure, while an empty list means no attachments matched.
    ''' </summary>
    Public Function RecuperaAllegatiAttivitaPratica(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaAllegati As ArrayList = RecuperaAllegatiAttivitaPratica(DBdata, ChiavePratica, UsaDitta, TipoDocumento)
            DBdata.Close()
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction; the caller closes it.
    ''' </summary>
    Public Function RecuperaAllegatiAttivitaPratica(ByRef DBdata As OdbcConnection, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaAllegati As ArrayList = RecuperaAllegatiAttivitaPratica(DBdata, DBdataTran, ChiaveAttivita, UsaDitta, TipoDocumento)
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the attachments of one activity, newest first by PWDATA. A TipoDocumento that is
    ''' Nothing, empty or only spaces applies no type filter. The DITTA condition is placed before
    ''' CHIAVEATTIVITA so that its '?' comes before TIPODOCUMENTO's, matching the order in which the
    ''' parameters are added below.
    ''' </summary>
    Public Function RecuperaAllegatiAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim SQLstring As String = "SELECT * FROM dt_cespiti_prat_att_all WHERE "
            If UsaDitta Then SQLstring += " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            SQLstring += " CHIAVEATTIVITA=" & ChiaveAttivita
            If (TipoDocumento IsNot Nothing AndAlso TipoDocumento.Trim <> "") Then SQLstring += " AND TIPODOCUMENTO=?"
            SQLstring += " ORDER BY PWDATA DESC"

            Dim CMDdati As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata)
            Else
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            If UsaDitta Then CMDdati.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (TipoDocumento IsNot Nothing AndAlso TipoDocumento.Trim <> "") Then CMDdati.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            Dim DBRead As OdbcDataReader = CMDdati.ExecuteReader

            'Mi faccio fornire il contenuto dell'allegato
            Dim doc As AllegatoPratica
            ' Each row is turned into an AllegatoPratica by RiempiStrutturaAllegatoPratica and
            ' appended in reading order, which keeps the newest-first ordering.
            While DBRead.Read
                doc = RiempiStrutturaAllegatoPratica(DBRead)
                Lista.Add(doc)
            End While
            DBRead.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Variant that filters by a company supplied by the caller instead of Login.Azienda, with the
    ''' same connection handling as the other list methods.
    ''' </summary>
    Public Function RecuperaAllegatiAttivitaPraticaConDitta(ByVal ChiavePratica As Integer, ByVal DittaDaUsare As String, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaAllegati As ArrayList = RecuperaAllegatiAttivitaPraticaConDitta(DBdata, ChiavePratica, DittaDaUsare, TipoDocumento)
            DBdata.Close()
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaAllegatiAttivitaPraticaConDitta(ByRef DBdata As OdbcConnection, ByVal ChiaveAttivita As Integer, ByVal DittaDaUsare As String, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaAllegati As ArrayList = RecuperaAllegatiAttivitaPraticaConDitta(DBdata, DBdataTran, ChiaveAttivita, DittaDaUsare, TipoDocumento)
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatiAttivitaPraticaConDitta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal DittaDaUsare As String, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim SQLstring As String = "SELECT * FROM dt_cespiti_prat_att_all WHERE "
            ' A blank or Nothing DittaDaUsare drops the company condition entirely, so attachments
            ' of every company are listed. In the UsaDitta overloads, by contrast, a blank
            ' Login.Azienda still adds the filter and then matches only shared rows.
            If (DittaDaUsare IsNot Nothing AndAlso DittaDaUsare.Trim <> "") Then SQLstring += " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            SQLstring += " CHIAVEATTIVITA=" & ChiaveAttivita
            If (TipoDocumento IsNot Nothing AndAlso TipoDocumento.Trim <> "") Then SQLstring += " AND TIPODOCUMENTO=?"
            SQLstring += " ORDER BY PWDATA DESC"

            Dim CMDdati As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata)
            Else
                CMDdati = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            If (DittaDaUsare IsNot Nothing AndAlso DittaDaUsare.Trim <> "") Then CMDdati.Parameters.AddWithValue("@DITTA", DittaDaUsare)
            If (TipoDocumento IsNot Nothing AndAlso TipoDocumento.Trim <> "") Then CMDdati.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            Dim DBRead As OdbcDataReader = CMDdati.ExecuteReader

            'Mi faccio fornire il contenuto dell'allegato
            Dim doc As AllegatoPratica
            While DBRead.Read
                doc = RiempiStrutturaAllegatoPratica(DBRead)
                Lista.Add(doc)
            End While
            DBRead.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds a file and its attachment row as one unit. Transactions are started on both the company
    ''' and archive databases, the innermost overload does both writes, and both are committed only
    ''' when it returns a positive key; 0 means nothing was kept. DataDocumento arrives as a String
    ''' and, with Option Strict Off, is converted on the call to the Integer the inner overload
    ''' expects. A value that cannot be converted raises an error that is logged and rolled back
    ''' like any other.
    ''' </summary>
    Public Function InserisciAllegatoAttivitaPratica(ByVal ChiaveAttivita As Integer, ByVal ChiavePratica As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Integer
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As OdbcConnection = New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim Chiave As Integer = InserisciAllegatoAttivitaPratica(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAttivita, ChiavePratica, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, UsaDitta)
            ' The inner overload reports failure as 0 instead of throwing, so this check turns it
            ' into an exception that reaches the rollback.
            If Chiave <= 0 Then Throw New Exception("er_InserisciAllegatoPratica")

            DBdataTran.Commit()
            ' Clearing the reference after the commit stops the Catch block from rolling back an
            ' already committed transaction if the archive commit then fails; in that case only
            ' the archive side is rolled back.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Close is repeated here so the connections are released even when an exception
            ' skipped the Close calls above.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Checks that the activity exists, picks the next key, stores the file in the archive and then
    ''' writes the attachment row, all on the caller's connections and transactions. It neither
    ''' commits nor rolls back, leaving that to the caller, and returns 0 on any failure.
    ''' </summary>
    Public Function InserisciAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal ChiavePratica As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Integer
        Try
            'Controllo che l'attivita esista
            If RecuperaAttivitaPratica(DBdata, DBdataTran, ChiaveAttivita, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html).Chiave <= 0 Then Throw New Exception("er_RecuperaAttivitaPratica_" & ChiaveAttivita)

            ' The new key is MAX(CHIAVE)+1: with 41 as the highest key, the row gets 42. With
            ' UsaDitta the maximum is taken only over shared and current-company rows. An empty
            ' table gives a NULL maximum, which concatenated with "" becomes an empty string, so
            ' Chiave stays 1.
            Dim Chiave As Integer = 1
            Dim SQLstring As String = "SELECT MAX(CHIAVE) FROM dt_cespiti_prat_att_all"
            If UsaDitta Then SQLstring += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim CMDconta As OdbcCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            If UsaDitta Then CMDconta.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim massimo As String = CMDconta.ExecuteScalar & ""
            If massimo.Trim <> "" Then
                Chiave = Integer.Parse(massimo) + 1
            End If

            'Aggiungo il file in archivio
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim nomeoriginale As String = OriginalUploadedFile & "", estensione As String, percorsocardata As String
            ' The extension keeps its dot and runs from the last "." to the end:
            ' "C:\doc\fattura.pdf" gives ".pdf", later passed as "pdf". A name with no dot after the
            ' last backslash gets an empty extension.
            estensione = If(nomeoriginale.LastIndexOf(".") > nomeoriginale.LastIndexOf("\"), nomeoriginale.Substring(nomeoriginale.LastIndexOf("."), nomeoriginale.Length - nomeoriginale.LastIndexOf(".")), "")

            ' Keeps only the name after the last backslash: "C:\doc\fattura.pdf" gives
            ' "fattura.pdf". With no backslash LastIndexOf returns -1, so the whole string is
            ' kept.
            percorsocardata = nomeoriginale.ToString.Substring(nomeoriginale.LastIndexOf("\") + 1)
            ' The temporary path goes through Utility.DecryptData just before SalvaFile, which
            ' receives the result.
            Dim filedacaricareCrypt As String = FileTemporaneo
            Dim Descr As String = "Allegato Attivita Pratica"
            ' A blank description is replaced with a fixed text for the archive only; the
            ' attachment row below still gets DescrizioneAllegato as passed.
            If DescrizioneAllegato IsNot Nothing AndAlso DescrizioneAllegato.Trim <> "" Then
                Descr = DescrizioneAllegato
            End If

            ' The document is filed under "PRATICACESPITE" with ChiavePratica as its reference.
            ' SalvaFile gets both connections and transactions, so what it writes through them is
            ' committed or rolled back together with the attachment row by the caller. A returned
            ' code of 0 is treated as failure.
            Dim CodiceDocumento As Long = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, percorsocardata, Utility.DecryptData(filedacaricareCrypt), 0, Descr, TipoDocumento & "", NumeroDocumento, "PRATICACESPITE", ChiavePratica, Login.Utente, 0, estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            'Aggiorno la tabella degli Allegati Pratica
            Dim ChiaveAllegato As Integer = InserisciRigaAllegatoAttivitaPratica(DBdata, DBdataTran, Chiave, ChiaveAttivita, ChiavePratica, CodiceDocumento, DescrizioneAllegato, TipoDocumento, UsaDitta)
            If ChiaveAllegato <= 0 Then Throw New Exception("er_InserisciRigaAllegatoAttivitaPratica_" & ChiaveAttivita & "_CodiceDoc_" & CodiceDocumento)

            Return ChiaveAllegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Writes the attachment row with the given key and returns that key, or 0 on error. INUSE,
    ''' USERINUSE, PRGINUSE and STATO start as 0 or empty, PWDATA comes from the database clock, and
    ''' user and program come from Login. Exactly one row must be affected, otherwise an exception
    ''' gives 0.
    ''' </summary>
    Public Function InserisciRigaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAttivita As Integer, ByVal ChiavePratica As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim SQLstring As String = "INSERT INTO dt_cespiti_prat_att_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEATTIVITA,CHIAVEPRATICA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            SQLstring += " VALUES(0,'','',"
            SQLstring += "CURRENT_TIMESTAMP,?,?,"
            ' Without UsaDitta the row is stored with an empty DITTA, which the company filters
            ' elsewhere treat as shared by every company.
            If UsaDitta Then
                SQLstring += "?,"
            Else
                SQLstring += "'',"
            End If
            SQLstring += "'',"
            SQLstring += Chiave & ","
            SQLstring += ChiaveAttivita & ","
            SQLstring += ChiavePratica & ","
            SQLstring += CodiceDocumento & ","
            ' Description and type are inserted as quoted text after passing through
            ' Utility.ValidateString. User, program and company use '?' markers, bound below in
            ' the order PWUTENTE, PWPROGRAMMA, DITTA.
            SQLstring += "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            SQLstring += "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "')"

            Dim CMD As OdbcCommand = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDitta Then CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim RitornoAllegato As Integer = CMD.ExecuteNonQuery

            If RitornoAllegato <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Updates an attachment row and the attributes of its archived document inside transactions on
    ''' both databases, committing both only when the inner overloads return True. The row is found
    ''' by ChiaveAllegato. DataDocumento is converted from String to Integer on the call, as in the
    ''' insert.
    ''' </summary>
    Public Function ModificaAllegatoAttivitaPratica(ByVal ChiaveAttivita As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As OdbcConnection = New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim RitornoModifica As Boolean = ModificaAllegatoAttivitaPratica(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, UsaDitta)
            If RitornoModifica = False Then Throw New Exception("er_ModificaAllegatoPratica")

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Bridges to the overload that works on the company connection, reordering the arguments so
    ''' that type comes before number.
    ''' </summary>
    Public Function ModificaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Return ModificaAllegatoAttivitaPratica(DBdata, DBdataTran, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the description, type, user, program and timestamp of the row, then updates the
    ''' archived document's type, number, date and description through
    ''' FunzioniDocumentale.ModificaAttributiFile. Number and date are stored only on the document,
    ''' not on the row. If either step fails an exception is thrown, so the method returns False and
    ''' the caller rolls back.
    ''' </summary>
    Public Function ModificaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            'Creo gli oggetti per la gestione del file in archivio
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            Dim SQLstring As String = "UPDATE dt_cespiti_prat_att_all SET"
            SQLstring += " PWDATA=CURRENT_TIMESTAMP,"
            SQLstring += " PWUTENTE=?,"
            SQLstring += " PWPROGRAMMA=?,"
            SQLstring += " DESCRIZIONE='" & Utility.ValidateString((Descrizione & ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "',"
            SQLstring += " TIPODOCUMENTO=?"

            ' Parameters are bound by position: PWUTENTE, PWPROGRAMMA and TIPODOCUMENTO from the
            ' SET list, then DITTA from this WHERE clause, which is the order in which they are
            ' added below.
            SQLstring += " WHERE CHIAVE = " & ChiaveAllegato
            If UsaDitta Then
                SQLstring += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            If UsaDitta Then CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim RitornoAllegato As Integer = CMD.ExecuteNonQuery
            ' Zero affected rows means no attachment with that key is visible for the company; any
            ' count other than one aborts the change.
            If RitornoAllegato <> 1 Then Throw New Exception("er_modificarigaallegato")

            ' This runs after the row update, so if it fails, the row change is undone only by the
            ' caller's rollback.
            If FunzioniDocumentale.ModificaAttributiFile(ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) = False Then Throw New Exception("er_modificadocumentoallegato")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes an attachment through the six-argument overload inside transactions on both
    ''' databases, with the same commit, rollback and close sequence as the insert. ChiaveAllegato
    ''' is a String here and is also put into the error message to identify the failed key.
    ''' </summary>
    Public Function EliminaAllegatoAttivitaPratica(ByVal ChiaveAllegato As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As OdbcConnection = New Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim RitornoElimina As Boolean = EliminaAllegatoAttivitaPratica(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, UsaDitta)

            If RitornoElimina = False Then Throw New Exception("er_EliminaAllegatoAttivitaPratica_" & ChiaveAllegato)

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
#End Region

#End Region

End Class
