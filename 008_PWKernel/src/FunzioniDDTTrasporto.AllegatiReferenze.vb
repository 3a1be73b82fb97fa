' Manages two kinds of data linked to a transport delivery note (DDT): document attachments and
' per-row product references. For an attachment, the file is stored through FunzioniDocumentale,
' which spans the company and archive databases, and a link row is kept in dt_ddttra_all. Editing
' changes the link row and the stored file's attributes; deleting removes the link row and then
' the stored file. References live in dt_ddttra_rows_ref and can be read, inserted and updated.
' Most operations come in pairs: one overload opens its own connections and transactions, calls
' the overload that takes the caller's connection and transaction, commits on success and rolls
' back on failure.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web
Imports Siberix.ReportWriter
Imports System.Drawing.Printing

Partial Public Class FunzioniDDTTrasporto


#Region "Gestione Allegati"

#Region "Gestione Allegati PWAzienda"
    ''' <summary>
    ''' Funzione che inserisce un allegato al DDT del Trasposto
    ''' </summary>
    ''' <param name="DBdata">Oggetto Connection al database aziendale</param>
    ''' <param name="DBdataTran">Oggetto Transaction dell'operazione</param>
    ''' <param name="DBArchivio">Oggetto Connection al database di archivio</param>
    ''' <param name="DBArchivioTran">Oggetto Transaction dell'operazione</param>
    ''' <param name="ChiaveDDT">Chiave del DDT del Trasposto</param>
    ''' <param name="DescrizioneAllegato">Descrizione associata all'allegato</param>
    ''' <param name="TipoDocumento">Tipo di documento</param>
    ''' <param name="OriginalUploadedFile">nomefile originale del file allegato</param>
    ''' <param name="FileTemporaneo">percorso fisico temporaneo comprensivo del nome file (XXXXXXX.EEE)</param>
    ''' <returns>True/False</returns>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ChiaveDDT As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As Integer, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Boolean
        Try
            ' The header is read first so the attachment is tied to an existing DDT; its
            ' CodiceElemento is also needed as the owning element for SalvaFile and for the search
            ' attributes.
            Dim Testata As TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            If Not (Testata.Chiave > 0) Then Throw New Exception("er_TestataDDT")

            Dim FDoc As New FunzioniDocumentale(Me.Login)

            'Determino estensione 
            Dim filename As String = If(OriginalUploadedFile, "")
            ' Takes everything from the last dot onward, e.g. "C:\tmp\bolla.pdf" gives ".pdf". A name
            ' without a dot after the last backslash gets an empty extension.
            Dim Estensione As String = If(filename.LastIndexOf(".") > filename.LastIndexOf("\"), filename.Substring(filename.LastIndexOf("."), filename.Length - filename.LastIndexOf(".")), "")
            ' When there is no backslash, LastIndexOf returns -1 and the +1 makes the substring
            ' start at 0, so "scan.jpg" stays "scan.jpg" while "C:\in\scan.jpg" becomes
            ' "scan.jpg".
            Dim NomeFileOriginale As String = filename.ToString().Substring(filename.LastIndexOf("\") + 1)

            ' SalvaFile receives the result of Utility.DecryptData on FileTemporaneo, not
            ' FileTemporaneo itself.
            Dim FileToDB As String = Utility.DecryptData(FileTemporaneo)

            ' The file is saved as belonging to the "DDTTRASPORTO" entity with key ChiaveDDT. The
            ' extension goes in without its dot (".pdf" becomes "pdf"), and a null TipoDocumento
            ' becomes "". A returned code of 0 is treated as a failed save.
            Dim CodiceDocumento As Integer = FDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileOriginale, FileToDB, 0, DescrizioneAllegato, If(TipoDocumento, ""), NumeroDocumento, "DDTTRASPORTO", ChiaveDDT, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Testata.CodiceElemento, 0)
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' Search attributes for the new document are set using only its code and the header's
            ' element. All other filters are passed blank or zero.
            If Not FDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, Testata.CodiceElemento, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' InserisciRigaAllegato returns -1 on failure and a key otherwise, so any value of 0
            ' or less aborts the whole attachment.
            If InserisciRigaAllegato(DBdata, DBdataTran, ChiaveDDT, CodiceDocumento, DescrizioneAllegato, TipoDocumento) <= 0 Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the new CHIAVE of the link row, or -1 when the insert or the read-back fails. It
    ''' runs inside the caller's transaction.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As Integer, CodiceDocumento As Integer, DescrizioneAllegato As String, TipoDocumento As String) As Integer
        Try
            Dim SQLString As String

            SQLString = "INSERT INTO dt_ddttra_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' USERINUSE is filled with the session ID so the read-back query below can find the
            ' row this session just inserted.
            SQLString &= " VALUES(0," & "'" & Login.SessionID & "','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Login.Azienda & "'," & "'',"
            ' The key is computed inside the INSERT as the table maximum plus one. With an
            ' existing maximum of 41 the new row gets 42, and on an empty table COALESCE turns the
            ' null maximum into 1.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddttra_all AS NEWK ),"
            SQLString &= ChiaveDDT & ","
            SQLString &= CodiceDocumento & ","
            SQLString &= "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.StringaSQL) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoDocumento, MatchType.StringaSQL) & "')"

            Dim cmd As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success; any other count is raised as an error
            ' and logged.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Dim NewChiave As Integer = 1
            ' The key is read back as the highest CHIAVE among rows whose USERINUSE matches this
            ' session, within the same transaction as the insert.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_ddttra_all WHERE USERINUSE = '" & Login.SessionID & "'"
            cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" turns a null scalar into an empty string, which leaves NewChiave at its
            ' default of 1 instead of failing in Integer.Parse.
            Dim GetNewKey As String = cmd.ExecuteScalar & ""
            If GetNewKey.Trim <> "" Then NewChiave = Integer.Parse(GetNewKey)

            Return NewChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company and archive connections, each with a transaction, so the edit commits
    ''' on both databases or rolls back on both. DataDocumento arrives as a String and is converted
    ''' to Integer when passed to the overload; a value that cannot be converted raises an
    ''' exception, which ends in False.
    ''' </summary>
    Public Function ModificaAllegato(Chiave As Integer, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not ModificaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then Throw New Exception("er_ModificaAllegatoPratica")

            DBdataTran.Commit()
            ' Clearing the reference after the company commit stops the Catch block from trying to
            ' roll back an already committed transaction if the archive commit then fails.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' A transaction is rolled back only if it was started and not cleared. A null
            ' reference means the failure happened before BeginTransaction.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes any connection left open on the failure paths; on success both are already
            ' closed, so this does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates to ModificaRigaAllegato with ChiaveAllegato and Chiave swapped into that method's
    ''' parameter order. The archive connection and transaction are accepted but not passed on.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As Integer, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As Integer, TipoDocumento As String) As Boolean
        Try
            Return ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the link row's description and type, then the stored document's attributes, both
    ''' inside the caller's transaction. The document must exist first, and its owning element is
    ''' reused when its attributes are rewritten.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAllegato As Integer, Chiave As Integer, ChiaveDocumento As Integer, Descrizione As String, Tipo As String, Numero As String, Data As Integer) As Boolean
        Dim sqlstring As String
        Try
            Dim FDoc As New FunzioniDocumentale(Me.Login)
            Dim ProprietaDoc As FunzioniDocumentale.DocumentProperty = FDoc.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            ' ProprietaDocumento signals a missing document with a Codice of zero or less, and
            ' that stops the edit before anything is written.
            If Not ProprietaDoc.Codice > 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)

            sqlstring = "UPDATE dt_ddttra_all SET"
            sqlstring &= " PWDATA=CURRENT_TIMESTAMP,"
            sqlstring &= " PWUTENTE='" & Login.Utente & "',"
            sqlstring &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sqlstring &= " DESCRIZIONE=?,"
            sqlstring &= " TIPODOCUMENTO=?"
            sqlstring &= " WHERE CHIAVE = " & ChiaveAllegato
            ' The "?" placeholders are bound by position under ODBC. The parameters must be added
            ' in the same order as DESCRIZIONE and TIPODOCUMENTO appear in the SQL; their names
            ' are only labels.
            Dim cmd As OdbcCommand = New OdbcCommand(sqlstring, DBdata, DBdataTran)
            ' Null description or type is stored as an empty string, not as NULL.
            cmd.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            cmd.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
            ' A ChiaveAllegato that matches no row updates 0 rows and is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificarigaallegato")

            ' Numero and Data are not stored in the link row; they reach the stored document only
            ' through ModificaAttributiFile.
            If Not FDoc.ModificaAttributiFile(DBdata, DBdataTran, ProprietaDoc.Codice, Tipo, Numero, Data, Descrizione, ProprietaDoc.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & ProprietaDoc.Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same two-database transaction pattern as the wrapper ModificaAllegato, around the deletion
    ''' of one attachment.
    ''' </summary>
    Public Function EliminaAllegato(Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")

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
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As String) As Boolean
        Try
            ' The attachment row is read before it is deleted, because its CodiceDocumento is
            ' needed afterwards to remove the stored file.
            Dim Allegato As AllegatoDDT = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            If Not Allegato.Chiave > 0 Then Throw New Exception("er_Allegato_" & Chiave)

            Dim myFields As New Collections.Specialized.StringCollection
            myFields.Add("CHIAVE=" & Chiave)
            ' The link row is deleted first and the stored file second. If the file removal fails,
            ' the caller's rollback restores the row.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_all", myFields, True) > 0 Then Throw New Exception("er_delete_dt_ddttra_all_" & Chiave)

            Dim FDoc As New FunzioniDocumentale(Login)
            If Not FDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Legge i dati delle referenze riga"
    ''' <summary>
    ''' Builds a ReferenzaRiga from the row the enumerator points at, so MoveNext must already have
    ''' returned True. Any failure reading a column or assigning it to the structure is logged and
    ''' yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As IEnumerator) As ReferenzaRiga
        Try
            Return New ReferenzaRiga With {.Chiave = RigheDati.Current("CHIAVE"),
                                           .ChiaveDDT = RigheDati.Current("CHIAVEDDT"),
                                           .ChiaveRigaDDT = RigheDati.Current("CHIAVERIGADDT"),
                                           .CodiceReferenza = RigheDati.Current("CODEREFPROD"),
                                           .DescrizioneReferenza = RigheDati.Current("DESCREFPROD"),
                                           .Etichette = RigheDati.Current("ETICHETTE"),
                                           .DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection without a transaction, reads, and closes it; the Finally block closes the
    ''' connection when the read throws.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ChiaveRigaDDT As Integer) As ReferenzaRiga
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetValue As ReferenzaRiga = RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaDDT)

            DBdata.Close()
            Return RetValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ChiaveRigaDDT As Integer) As ReferenzaRiga
        Try
            Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rows are matched by CHIAVERIGADDT and accepted when DITTA is null, empty or equal to the
    ''' current company.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRigaDDT As Integer) As ReferenzaRiga
        Try
            Dim RetValue As New ReferenzaRiga
            Dim SQLString As String = "SELECT * FROM dt_ddttra_rows_ref WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVERIGADDT=" & ChiaveRigaDDT
            Dim myCMD As OdbcCommand = Nothing
            ' A transaction is attached to the command only when one is supplied. ODBC requires a
            ' command on a connection with a pending transaction to carry that transaction.
            If DBdataTran Is Nothing Then
                myCMD = New OdbcCommand(SQLString, DBdata)
            Else
                myCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim myDA As New OdbcDataAdapter(myCMD)
            Dim myDT As New DataTable
            myDA.Fill(myDT)

            ' If several rows match, the last one read wins. If none match, the freshly
            ' constructed ReferenzaRiga is returned, not Nothing, so callers can tell "no
            ' reference" (Chiave at its default) apart from a failure.
            Dim RigheDati As IEnumerator = myDT.Rows.GetEnumerator
            While RigheDati.MoveNext
                RetValue = RiempiStrutturaReferenzaRiga(RigheDati)
            End While

            Return RetValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Inserimento/Modifica/Cancellazione dati"

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction, committing only when the insert
    ''' reports success.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ChiaveDDT As Integer, ChiaveRigaDDT As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveDDT, ChiaveRigaDDT, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one reference row inside the caller's transaction. USERINUSE and PRGINUSE are left
    ''' empty, and no CHIAVE value is supplied in the column list.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As Integer, ChiaveRigaDDT As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim SqlString As String = "INSERT INTO dt_ddttra_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEDDT,CHIAVERIGADDT,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            SqlString &= " VALUES(0,'','',"
            SqlString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SqlString &= "'" & Login.Azienda & "','',"

            SqlString &= ChiaveDDT & ","
            SqlString &= ChiaveRigaDDT & ","

            ' Each text value goes through Utility.ValidateString with MatchType.StringaSQL before
            ' being placed between quotes in the statement.
            SqlString &= "'" & Utility.ValidateString(Codice, MatchType.StringaSQL) & "',"
            SqlString &= "'" & Utility.ValidateString(Descrizione, MatchType.StringaSQL) & "',"
            SqlString &= "'" & Utility.ValidateString(Etichette, MatchType.StringaSQL) & "',"
            SqlString &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.StringaSQL) & "'"

            SqlString &= ")"
            Dim CMDinsert As OdbcCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            ' Exactly one inserted row is required; any other count fails with the row key in the
            ' message.
            If CMDinsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaDDT)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the update in its own connection and transaction, committing only when exactly one row
    ''' was changed.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ChiaveReferenza As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenzaRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all four reference fields together, so a caller that changes only one of them
    ''' must pass the current values of the others.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReferenza As Integer, Codice As String, Descrizione As String, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim SqlString As String = "UPDATE dt_ddttra_rows_ref SET"
            SqlString &= " PWDATA=CURRENT_TIMESTAMP,"
            SqlString &= " PWUTENTE='" & Login.Utente & "',"
            SqlString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SqlString &= " CODEREFPROD='" & Utility.ValidateString(Codice, MatchType.StringaSQL) & "',"
            SqlString &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, MatchType.StringaSQL) & "',"
            SqlString &= " ETICHETTE= '" & Utility.ValidateString(Etichette, MatchType.StringaSQL) & "',"
            SqlString &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, MatchType.StringaSQL) & "'"
            SqlString &= " WHERE CHIAVE=" & ChiaveReferenza

            Dim CMDupdate As OdbcCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            ' A ChiaveReferenza that matches no row updates 0 rows and is reported as a failure.
            If CMDupdate.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Calcolo Referenze DDT Trasporto"

    ''' <summary>
    ''' Opens its own connection and transaction, runs the calculation through the overload that
    ''' takes a transaction, and commits only when that overload returns True.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(CodiceProdotto As String, ChiaveDDT As Integer, ChiaveRigaDDT As Integer, CodiceElemento As String, DataValidita As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, CodiceElemento, DataValidita) Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts its own transaction on the caller's already open connection and commits or rolls it
    ''' back here; the connection is left open for the caller. Because an ODBC connection does not
    ''' allow parallel transactions, the connection must not already have one pending.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, CodiceProdotto As String, ChiaveDDT As Integer, ChiaveRigaDDT As Integer, CodiceElemento As String, DataValidita As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveDDT, ChiaveRigaDDT, CodiceElemento, DataValidita) Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBdataTran.Commit()
            Return True
        Catch ex As Exception
            ' Rolls back only when BeginTransaction succeeded; a failure to begin leaves
            ' DBdataTran null and only logs.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#End Region


End Class
