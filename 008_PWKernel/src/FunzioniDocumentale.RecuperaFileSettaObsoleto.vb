' Reads and updates document records over ODBC. It copies the stored DOCUMENTO blob of
' archiviodocumenti into memory or onto disk, extracts the first entry of a zip archive under
' Login.PWArchivioPath into a temporary folder, records and lists download traces in
' dt_arch_dwnld, and marks dt_arch rows obsolete or unlinked. Most operations come in overload
' families: one opens its own connection from a Login connection string, one takes a connection
' and passes Nothing as the transaction, and the full one runs the SQL, enlisting in the
' transaction when given. Every method catches exceptions, logs them through Utility.LogRecord
' with Login.Utente, and signals failure as False, Nothing or an empty string instead of
' rethrowing; inner checks throw coded messages only to reach that catch.
Partial Public Class FunzioniDocumentale
#Region "Variabili"
#End Region
#Region "Cancella File"
    ''' <summary>
    ''' Success is judged by the file being absent afterwards, not by Delete returning; File.Delete
    ''' does not throw when the file is already missing from an existing folder, so that case yields
    ''' True.
    ''' </summary>
    Private Function DeleteFile(ByVal FilePath As String) As Boolean
        Try
            System.IO.File.Delete(FilePath)
            Return Not System.IO.File.Exists(FilePath)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Cancella File da Database"
    ''' <summary>
    ''' Deletes the archive row inside the caller's transaction; a key that matches no row affects
    ''' zero rows and is turned into a logged False, and commit or rollback stays with the caller.
    ''' </summary>
    Private Function DeleteFileFromDatabase(ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivoTran As Odbc.OdbcTransaction, ByVal ChiaveDocumento As Integer) As Boolean
        Try
            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer
            s = "DELETE FROM archiviodocumenti WHERE CHIAVE=" & ChiaveDocumento
            ObjCmd = New Odbc.OdbcCommand(s, DBArchivio, DBArchivoTran)
            nRec = ObjCmd.ExecuteNonQuery()
            If nRec <= 0 Then Throw New Exception("er_DeleteFileFromDatabase_" & ChiaveDocumento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "TraceDownload"
    ''' <summary>
    ''' Records the download outside any transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function TraceDownloadFile(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer) As Boolean
        Try
            'metodo con transazione nullo
            Return TraceDownloadFile(DBdata, Nothing, ChiaveDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one trace row for the document, with the user and company taken from Login and the
    ''' key written into CODICEDOCUMENTO as a quoted text literal; the remaining columns get fixed
    ''' empty or zero values.
    ''' </summary>
    Public Function TraceDownloadFile(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDocumento As Integer) As Boolean
        Try
            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer

            s = "INSERT INTO dt_arch_dwnld (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEDOCUMENTO)VALUES("
            ' The two ? markers are positional ODBC placeholders, bound in the order of the
            ' AddWithValue calls below: first PWUTENTE, then DITTA, so any new placeholder must
            ' keep that order.
            s = s & "0,'','',?,'',?,'','" & ChiaveDocumento & "')"

            ObjCmd = Nothing
            ' When a transaction is supplied the command must carry it, since ADO.NET refuses to
            ' execute a command on a connection with a pending local transaction unless the
            ' command is enlisted in it.
            If Not DBdataTran Is Nothing Then
                ObjCmd = New Odbc.OdbcCommand(s, DBdata, DBdataTran)
            Else
                ObjCmd = New Odbc.OdbcCommand(s, DBdata)
            End If
            ' If(x, "") turns a Nothing value into an empty string, so the parameter is never
            ' bound to Nothing.
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))

            nRec = ObjCmd.ExecuteNonQuery()
            If nRec <= 0 Then Throw New Exception("er_DownloadFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points at; the caller must already have called
    ''' MoveNext, and this method never moves it. A DBNull or missing column makes its conversion
    ''' throw, so that row comes back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTraceDownload(ByVal RigheDati As IEnumerator(Of DataRow)) As TraceDownload
        Try
            Dim Generico As New TraceDownload

            With RigheDati
                Generico.Chiave = CInt(.Current.Item("CHIAVE"))
                Generico.CodiceDocumento = CInt(.Current.Item("CODICEDOCUMENTO"))
                Generico.DataDownload = CDate(.Current.Item("PWDATA"))
                Generico.Utente = CStr(.Current.Item("PWUTENTE"))
            End With

            Return Generico
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when no trace exists for the key and Nothing when the query fails, so
    ''' callers must test for both; rows come back in table order.
    ''' </summary>
    Public Function RecuperaTraceDownloadFile(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer) As ArrayList
        Try
            Dim ListaDocumenti As New ArrayList

            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand
            Dim ObjDBdatAdapter As Odbc.OdbcDataAdapter
            Dim DTBDati As DataTable
            Dim Generico As TraceDownload

            s = "SELECT * FROM  dt_arch_dwnld WHERE CODICEDOCUMENTO=" & ChiaveDocumento

            ObjCmd = New Odbc.OdbcCommand(s, DBdata)
            ObjDBdatAdapter = New Odbc.OdbcDataAdapter(ObjCmd)
            DTBDati = New DataTable
            ObjDBdatAdapter.Fill(DTBDati)

            Dim Righe As IEnumerator(Of DataRow) = DTBDati.Rows.Cast(Of DataRow)().GetEnumerator()
            While Righe.MoveNext
                ' A row that fails to convert is still added, as a Nothing element, so the list
                ' count always equals the row count.
                Generico = RiempiStrutturaTraceDownload(Righe)
                ListaDocumenti.Add(Generico)
            End While

            Return ListaDocumenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Recupero Documenti"
    ''' <summary>
    ''' Opens its own connection to the archive database, writes the blob to the destination path
    ''' without a transaction, and closes the connection in Finally even when the inner call fails.
    ''' </summary>
    Public Function RecuperaFileFromDatabase(ByVal ChiaveDocumento As Integer, ByVal IndirizzoDestinazione As String) As Boolean
        Dim DBArchivio As New Odbc.OdbcConnection

        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

            ' The inner overload reports failure as False; throwing here sends it to the shared
            ' catch so this overload logs it and returns False as well.
            If Not RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, ChiaveDocumento, IndirizzoDestinazione) Then Throw New Exception("er_RecuperaFileFromDatabase")

            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Nothing returned from the catch converts to False for a Boolean function.
    ''' </summary>
    Public Function RecuperaFileFromDatabase(ByRef DBArchivio As Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer, ByVal IndirizzoDestinazione As String) As Boolean
        Try
            Return RecuperaFileFromDatabase(DBArchivio, Nothing, ChiaveDocumento, IndirizzoDestinazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaFileFromDatabase(ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivoTran As Odbc.OdbcTransaction, ByVal ChiaveDocumento As Integer, ByVal IndirizzoDestinazione As String) As Boolean
        Try
            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer

            ' An existing destination file is removed first because FileMode.CreateNew below
            ' throws when the file exists; if the blob read then fails, the old file is already
            ' gone.
            If IO.File.Exists(IndirizzoDestinazione) Then IO.File.Delete(IndirizzoDestinazione)

            s = "SELECT DOCUMENTO FROM archiviodocumenti WHERE CHIAVE=" & ChiaveDocumento
            ObjCmd = Nothing

            If DBArchivoTran Is Nothing Then
                ObjCmd = New Odbc.OdbcCommand(s, DBArchivio)
            Else
                ObjCmd = New Odbc.OdbcCommand(s, DBArchivio, DBArchivoTran)
            End If

            ' ExecuteScalar gives Nothing when no row matches, which CType keeps as Nothing; a
            ' DBNull column value cannot be cast to Byte() and throws instead, and both end as
            ' False.
            Dim Documento As Byte() = CType(ObjCmd.ExecuteScalar, Byte())
            If Documento Is Nothing Then Throw New Exception("er_RecuperaFileFromDatabase")

            ' Using disposes the stream even when Write throws, so a partial file is never left
            ' open.
            Using DocumentoFS As New IO.FileStream(IndirizzoDestinazione, IO.FileMode.CreateNew)
                DocumentoFS.Write(Documento, 0, Documento.Length)
                DocumentoFS.Close()
            End Using

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the file-writing self-opening overload, but the blob is returned
    ''' in memory, with Nothing on any failure.
    ''' </summary>
    Public Function RecuperaFileFromDatabase(ByVal ChiaveDocumento As Integer) As Byte()
        Dim DBArchivio As New Odbc.OdbcConnection

        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

            Dim Documento As Byte() = RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, ChiaveDocumento)
            If Documento Is Nothing Then Throw New Exception("er_RecuperaFileFromDatabase")

            DBArchivio.Close()

            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    Public Function RecuperaFileFromDatabase(ByRef DBArchivio As Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer) As Byte()
        Try
            Return RecuperaFileFromDatabase(DBArchivio, Nothing, ChiaveDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query as the file-writing overload; an unmatched key gives Nothing from ExecuteScalar
    ''' and is thrown so the failure reaches the log.
    ''' </summary>
    Public Function RecuperaFileFromDatabase(ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivoTran As Odbc.OdbcTransaction, ByVal ChiaveDocumento As Integer) As Byte()
        Try
            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand

            s = "SELECT DOCUMENTO FROM archiviodocumenti WHERE CHIAVE=" & ChiaveDocumento
            ObjCmd = Nothing

            If DBArchivoTran Is Nothing Then
                ObjCmd = New Odbc.OdbcCommand(s, DBArchivio)
            Else
                ObjCmd = New Odbc.OdbcCommand(s, DBArchivio, DBArchivoTran)
            End If

            Dim Documento As Byte() = CType(ObjCmd.ExecuteScalar, Byte())
            If Documento Is Nothing Then Throw New Exception("er_RecuperaFileFromDatabase")

            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Generazione percorso
    Public Function RecuperaFileFromPWArchivio(ByVal CodiceDocumento As Integer) As String
        ' The company database connection, not the archive one, is opened here because it is the
        ' connection handed to ProprietaDocumento for the property lookup.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaFileFromPWArchivio(DBData, DBDataTran, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaFileFromPWArchivio(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceDocumento As Integer) As String
        Try
            Return RecuperaFileFromPWArchivio(DBdata, Nothing, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaFileFromPWArchivio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceDocumento As Integer) As String
        Try
            ' A Codice of zero or less in the returned properties is treated as document not
            ' found.
            Dim DPDoc As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDocumento)
            If DPDoc.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)

            Return RecuperaFileFromPWArchivio(DPDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the archive file is missing and an empty string when it holds no
    ''' entries, since PathApertura keeps its initial value when the loop never runs.
    ''' </summary>
    Public Function RecuperaFileFromPWArchivio(ByVal Documento As DocumentProperty) As String
        Try
            If IO.File.Exists(Login.PWArchivioPath & "\" & Documento.File) Then

                Dim PathApertura As String = ""
                Dim PathTemporaneo As String

                PathTemporaneo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathFileGenerici, "GENERIC", "", "", 0, "")
                ' The target folder is the generic path plus the document code and a backslash, so
                ' document 42 with first entry scan.pdf yields the generic path followed by
                ' 42\scan.pdf.
                PathTemporaneo = PathTemporaneo & CStr(Documento.Codice) & "\"

                Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Login.PWArchivioPath & "\" & Documento.File)
                    For Each ze As Ionic.Zip.ZipEntry In zip
                        PathApertura = PathTemporaneo & ze.FileName
                        ' Overwriting is tried first so a reopened document replaces the earlier
                        ' copy; if that attempt throws, a second one with DoNotOverwrite keeps the
                        ' existing copy, whose path is still returned.
                        Try
                            ze.Extract(PathTemporaneo, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                        Catch
                            ze.Extract(PathTemporaneo, Ionic.Zip.ExtractExistingFileAction.DoNotOverwrite)
                        End Try
                        ' Exit For stops after the first entry, so any later entries in the
                        ' archive are never extracted.
                        Exit For
                    Next
                    zip.Dispose()
                End Using

                Return PathApertura
            End If
            Return Nothing
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Publishes a single-section A4 portrait PDF with no content under the generic path, named
    ''' DOC_ plus the current time as yyyyMMddHHmmss plus .pdf, and returns its full path or an
    ''' empty string on failure.
    ''' </summary>
    Private Function GeneraPdfVuoto() As String

        Try

            Dim NomeDocumento As String = "DOC_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".pdf"

            Dim PathNomeFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathFileGenerici, "GENERIC", "", "", 0, "") & NomeDocumento

            'Crea vuoto così non sovrascrive file già fatti
            Dim Doc As New Siberix.Report.Report
            Dim Section As Siberix.Report.Section.ISection

            Section = Doc.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            Doc.Publish(PathNomeFile, Siberix.Report.FileFormat.PDF)

            Return PathNomeFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function
#Region "Organizzazioni dei documenti"
    ''' <summary>
    ''' Runs the unlink in its own transaction on the company database: commit only when the inner
    ''' overload returns True, otherwise roll back in the catch, with the connection closed in
    ''' Finally.
    ''' </summary>
    Public Function SlegaDocumentoDaChiaveDoc(ByVal CodiceDocumento As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, CodiceDocumento) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc_" & CodiceDocumento)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The update and both area removals run on the caller's transaction, so they succeed or fail
    ''' together as long as the caller rolls back on False.
    ''' </summary>
    Public Function SlegaDocumentoDaChiaveDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceDocumento As Integer) As Boolean
        Try
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer
            Dim sSQL As String

            'setta obsoleto
            sSQL = "UPDATE dt_arch"
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " STATO='A',"
            sSQL = sSQL & " ALIAS=0,"
            sSQL = sSQL & " OBSOLETO=1"
            sSQL = sSQL & " WHERE CODICE=" & CodiceDocumento
            ' The command is always built with DBdataTran, so this overload needs the caller's
            ' open transaction on a connection that has one pending.
            ObjCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            nRec = ObjCmd.ExecuteNonQuery()

            ' Exactly one row must match CODICE; zero or several matches return False so the
            ' caller rolls back.
            If nRec <> 1 Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc")

            ' The document is then removed from the mail sending area and the transit area, in
            ' that order, with its key passed as text; the last flag is False for the mail area
            ' and True for transit.
            Dim NuovaFuntione As New FunzioniInvioDocumenti(Login)

            If Not NuovaFuntione.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CStr(CodiceDocumento), False) Then _
                Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & CodiceDocumento)

            If Not NuovaFuntione.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CStr(CodiceDocumento), True) Then _
               Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & CodiceDocumento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction pattern as the self-opening unlink: commit on True, rollback on False or on
    ''' an exception.
    ''' </summary>
    Public Function SettaObsoletoTutteVersioni(ByVal TipoRiferimento As String, ByVal ChiaveAliasDoc As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaObsoletoTutteVersioni(DBdata, DBdataTran, TipoRiferimento, ChiaveAliasDoc) Then Throw New Exception("er_SettaObsoletoTutteVersioni")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks obsolete every row whose ALIAS equals the key, whose TIPORIFERIMENTO matches, and
    ''' whose RIFERIMENTO equals that same key as text; zero matching rows still counts as success,
    ''' since only a negative count fails.
    ''' </summary>
    Public Function SettaObsoletoTutteVersioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiferimento As String, ByVal ChiaveAliasDoc As Integer) As Boolean
        Try
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer
            Dim sSQL As String

            sSQL = "UPDATE dt_arch"
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " OBSOLETO=1"
            ' For ChiaveAliasDoc 15 the filter reads WHERE ALIAS=15 AND TIPORIFERIMENTO=? AND
            ' RIFERIMENTO='15'.
            sSQL = sSQL & " WHERE ALIAS=" & ChiaveAliasDoc
            sSQL = sSQL & " AND TIPORIFERIMENTO=?"
            sSQL = sSQL & " AND RIFERIMENTO='" & ChiaveAliasDoc & "'"

            ObjCmd = Nothing
            ' Unlike the unlink update, a Nothing transaction is accepted here and the update then
            ' runs on its own.
            If DBdataTran Is Nothing Then
                ObjCmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                ObjCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Parameters bind in placeholder order: user, program, then the reference type used in
            ' the WHERE clause.
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ObjCmd.Parameters.AddWithValue("?", If(TipoRiferimento, ""))

            nRec = ObjCmd.ExecuteNonQuery()
            If nRec < 0 Then Throw New Exception("er_updateobsoleto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the version update in its own transaction on the company database, committing only
    ''' when the inner overload returns True.
    ''' </summary>
    Public Function SettaObsoletoXNewVersione(ByVal TipoRiferimento As String, ByVal ChiaveAliasDoc As Integer, ByVal CodiceDocuVersioneAtt As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SettaObsoletoXNewVersione(DBdata, DBdataTran, TipoRiferimento, ChiaveAliasDoc, CodiceDocuVersioneAtt) Then Throw New Exception("er_SettaObsoletoXNewVersione")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Marks obsolete every version that shares the alias and reference type except the current
    ''' one, pointing each at it through CODICEVERSIONEATT; with alias 7, current version 30 and
    ''' rows 10, 20 and 30, rows 10 and 20 get OBSOLETO=1 and CODICEVERSIONEATT=30 while row 30 is
    ''' unchanged.
    ''' </summary>
    Public Function SettaObsoletoXNewVersione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiferimento As String, ByVal ChiaveAliasDoc As Integer, ByVal CodiceDocuVersioneAtt As Integer) As Boolean
        Try
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer

            Dim sSQL As String
            sSQL = "UPDATE dt_arch"
            sSQL = sSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " OBSOLETO=1,"
            sSQL = sSQL & " CODICEVERSIONEATT=" & CodiceDocuVersioneAtt
            sSQL = sSQL & " WHERE ALIAS=" & ChiaveAliasDoc
            sSQL = sSQL & " AND TIPORIFERIMENTO=?"
            sSQL = sSQL & " AND CODICE<>" & CodiceDocuVersioneAtt

            ObjCmd = Nothing
            If DBdataTran Is Nothing Then
                ObjCmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                ObjCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ObjCmd.Parameters.AddWithValue("?", If(TipoRiferimento, ""))

            nRec = ObjCmd.ExecuteNonQuery()
            ' Zero updated rows is success, as for the first version of an alias, where only the
            ' current row exists.
            If nRec < 0 Then Throw New Exception("er_updateobsoleto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps both updates in one transaction, so the previous document and the rows pointing to it
    ''' change together or not at all.
    ''' </summary>
    Public Function SettaObsoletoXNewDoc(ByVal CodiceDocPrecedente As Integer, ByVal CodiceDocuVersioneAtt As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SettaObsoletoXNewDoc(DBdata, DBdataTran, CodiceDocPrecedente, CodiceDocuVersioneAtt) Then Throw New Exception("er_SettaObsoletoXNewDoc")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' First marks the previous document obsolete, then redirects every row that named it as
    ''' current version. If rows 5 and 8 have CODICEVERSIONEATT=12 and 12 is replaced by 20, then
    ''' row 12 and rows 5 and 8 all end with OBSOLETO=1 and CODICEVERSIONEATT=20.
    ''' </summary>
    Public Function SettaObsoletoXNewDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceDocPrecedente As Integer, ByVal CodiceDocuVersioneAtt As Integer) As Boolean

        Try
            Dim s As String
            Dim ObjCmd As Odbc.OdbcCommand
            Dim nRec As Integer

            s = "UPDATE dt_arch"
            s = s & " SET PWDATA=CURRENT_TIMESTAMP,"
            s = s & " PWUTENTE=?,"
            s = s & " PWPROGRAMMA=?,"
            s = s & " OBSOLETO=1,"
            s = s & " CODICEVERSIONEATT=" & CodiceDocuVersioneAtt
            s = s & " WHERE CODICE=" & CodiceDocPrecedente

            ObjCmd = New Odbc.OdbcCommand(s, DBdata, DBdataTran)
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            nRec = ObjCmd.ExecuteNonQuery()
            ' A previous code that matches no row is not an error, because only a negative count
            ' fails.
            If nRec < 0 Then Throw New Exception("er_updateobsoletocodice")

            s = "UPDATE dt_arch"
            s = s & " SET PWDATA=CURRENT_TIMESTAMP,"
            s = s & " PWUTENTE=?,"
            s = s & " PWPROGRAMMA=?,"
            s = s & " OBSOLETO=1,"
            s = s & " CODICEVERSIONEATT=" & CodiceDocuVersioneAtt
            s = s & " WHERE CODICEVERSIONEATT=" & CodiceDocPrecedente
            ObjCmd = New Odbc.OdbcCommand(s, DBdata, DBdataTran)
            ObjCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ObjCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            nRec = ObjCmd.ExecuteNonQuery()
            If nRec < 0 Then Throw New Exception("er_updateobsoleto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Delegates to the overload that takes Login and Utility explicitly, passing this instance's
    ''' own.
    ''' </summary>
    Public Function ConvertiStatoInvio_DaEnumeratore_ACodice(ByVal Enumeratore As StatoInvioDocumento) As String
        Try
            Return ConvertiStatoInvio_DaEnumeratore_ACodice(Login, Utility, Enumeratore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
