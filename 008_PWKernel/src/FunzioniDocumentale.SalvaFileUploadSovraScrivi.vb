' Stores and replaces document files for rows of dt_arch. SalvaFile_insert creates the row, then
' fills in the path and send state once the generated key is known. SovraScriviFile updates an
' existing row, removes its previous content and writes the new file by storage kind: a copy under
' the root path, a blob row in archiviodocumenti, or a zip in the PWArchivio folder, encrypting
' when the document group asks for it. The private helpers log errors and report them by return
' value. The overloads that take no connections open their own, wrap the work in transactions and
' commit or roll back.
Imports System.IO
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports Siberix.ReportWriter
Imports Ionic.Zip
Imports TelnoVan
Imports System.Drawing.Imaging

Partial Public Class FunzioniDocumentale

#Region "Gestione File"

    ''' <summary>
    ''' Inserts one dt_arch row and returns its new CODICE, or -1 after logging the failed SQL and
    ''' the exception. Text values go through positional ODBC parameters; numbers, dates and fixed
    ''' codes are written into the SQL. The caller's transaction is used throughout, so committing
    ''' or rolling back stays with the caller.
    ''' </summary>
    Public Function SalvaFile_insert(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal NewFilePath As String, ByVal AliasCodice As Integer, ByVal Descrizione As String, ByVal TipoDocumento As String, ByVal NumeroDocumento As String, ByVal TipoRiferimento As String, ByVal CodiceRiferimento As String, ByVal UtenteProprietario As String, ByVal Versione As Integer, ByVal Mime As String, ByVal DataDocumento As Integer, ByVal TipoPercorso As TipoPercorso, ByVal Comunicazione As Integer, ByVal EleIntestatario As String, ByVal DataSalvataggio As Date, ByVal DocPadre As Integer) As Integer
        Dim FunctionReturnValue As Integer = 0
        Dim mySQL As String = ""
        Dim Parametri As New List(Of String)

        Try
            Dim StatoApprovazione As StatoApprovazioneDoc = StatoApprovazioneDoc.NonInApprovazione
            ' The document type's group decides the initial approval state and the CRIPTATO flag.
            ' An empty group code means the type has no group, and the row stays
            ' NonInApprovazione.
            Dim TipoGruppoDoc As PWKernel.FunzioniDocumentale.TipoGruppoDoc = Me.RecuperaTipoGruppoDoc(dbData, dbDataTran, TipoDocumento, True)
            If If(TipoGruppoDoc.Codice, "").Trim <> "" Then
                If TipoGruppoDoc.RichiestaApprovazione = True Then StatoApprovazione = StatoApprovazioneDoc.InAttesaApprovazione
            End If

            'INSERT
            mySQL = "INSERT INTO dt_arch (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            mySQL = mySQL & "ALIAS,TIPO,NUMERO,DATA,DATAORASALVATAGGIO,TIPOPERCORSO,PERCORSO,TIPORIFERIMENTO,RIFERIMENTO,"
            mySQL = mySQL & "UTENTEPROPRIETARIO,VERSIONE,MIME,DESCRIZIONE,CONTROLLOFILE,CONTROLLOFILEUTENTE,COMUNICAZIONE,OBSOLETO,CODICEVERSIONEATT,STATOINVIO,ELEINTESTATARIO,DOCPADRE,"
            mySQL = mySQL & "STATOAPPROVAZIONE,CHIAVETICKET,USERAPPROVAZIONE,DATAAPPROVAZIONE,CRIPTATO)"
            ' The first three placeholders take user, application and company in this order. ODBC
            ' parameters bind by position, so every Parametri.Add must follow the order of the "?"
            ' marks in the SQL.
            mySQL = mySQL & " VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Parametri.Add(Login.Utente & "")
            Parametri.Add(Login.ApplicazioneDelTab & "")
            Parametri.Add(Login.Azienda & "")
            mySQL = mySQL & CStr(AliasCodice) & ","
            mySQL = mySQL & "?,"
            Parametri.Add(TipoDocumento & "")
            mySQL = mySQL & "?,"
            Parametri.Add(NumeroDocumento & "")
            mySQL = mySQL & DataDocumento.ToString & ","
            ' The invariant culture and fixed pattern keep the literal independent of the server's
            ' regional settings.
            mySQL = mySQL & "'" & DataSalvataggio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Select Case TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto
                    mySQL = mySQL & "'" & "ASSOLUTO" & "',"
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    mySQL = mySQL & "'" & "RELATIVO" & "',"
                Case FunzioniDocumentale.TipoPercorso.Arxivar
                    mySQL = mySQL & "'" & "ARXIVAR" & "',"
                Case FunzioniDocumentale.TipoPercorso.Database
                    mySQL = mySQL & "'" & "DATABASE" & "',"
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    mySQL = mySQL & "'" & "PWARCHIVIO" & "',"
            End Select
            ' A relative path is stored without the root prefix. With RootPath "D:\Doc" and
            ' NewFilePath "D:\Doc\a\b.pdf", PERCORSO becomes "a\b.pdf". PWArchivio gets the
            ' placeholder 'TEMP', because its real path contains the CODICE that is not known
            ' until after the insert.
            Select Case TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    mySQL = mySQL & "?,"
                    Parametri.Add(NewFilePath.Replace(Login.RootPath & "\", ""))
                Case FunzioniDocumentale.TipoPercorso.Database
                    mySQL = mySQL & "?,"
                    Parametri.Add(NewFilePath & "")
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    mySQL = mySQL & "'TEMP',"
                Case Else
                    mySQL = mySQL & "?,"
                    Parametri.Add(NewFilePath & "")
            End Select
            mySQL = mySQL & "?,"
            Parametri.Add(TipoRiferimento & "")
            mySQL = mySQL & "?,"
            Parametri.Add(CodiceRiferimento & "")
            mySQL = mySQL & "?,"
            Parametri.Add(UtenteProprietario & "")
            mySQL = mySQL & CStr(Versione) & ","
            mySQL = mySQL & "?,"
            Parametri.Add(Mime & "")
            mySQL = mySQL & "?,"
            ' Pads to 255 characters, cuts there and trims, so a short description is unchanged
            ' and a longer one is truncated to 255. A Nothing description raises here, and the
            ' method returns -1.
            Parametri.Add(Descrizione.PadRight(255, " "c).Substring(0, 255).Trim)
            ' The Select tests ControlloFile.Corretto against itself, so CONTROLLOFILE always
            ' receives 'C'. The Select on the next lines does the same for CONTROLLOFILEUTENTE.
            Select Case ControlloFile.Corretto
                Case ControlloFile.Corretto
                    mySQL = mySQL & "'C',"
                Case ControlloFile.Errato
                    mySQL = mySQL & "'E',"
                Case ControlloFile.Parziale
                    mySQL = mySQL & "'P',"
                Case Else
                    mySQL = mySQL & "'',"
            End Select
            Select Case ControlloFile.Corretto
                Case ControlloFile.Corretto
                    mySQL = mySQL & "'C',"
                Case ControlloFile.Errato
                    mySQL = mySQL & "'E',"
                Case ControlloFile.Parziale
                    mySQL = mySQL & "'P',"
                Case Else
                    mySQL = mySQL & "'',"
            End Select
            mySQL = mySQL & CStr(Comunicazione) & ","
            ' OBSOLETO and CODICEVERSIONEATT start at 0. CODICEVERSIONEATT is set to the new key
            ' by the UPDATE below.
            mySQL = mySQL & "0,"
            mySQL = mySQL & "0,"
            mySQL = mySQL & "'" & Me.ConvertiStatoInvio_DaEnumeratore_ACodice(PWKernel.FunzioniDocumentale.StatoInvioDocumento.NonInviato) & "',"
            mySQL = mySQL & "?,"
            Parametri.Add(EleIntestatario & "")
            mySQL = mySQL & CStr(DocPadre) & ","
            ' The approval state is written as its integer value, followed by an empty ticket key,
            ' user 0 and a NULL approval date.
            mySQL = mySQL & CStr(StatoApprovazione) & "," & "0, '', NULL,"         'chiave ticket sempre vuota in inserimento di un nuovo doc
            mySQL = mySQL & Utility.Convert_BooleanToInt(TipoGruppoDoc.Cripta)    'criptato
            mySQL = mySQL & ")"


            'EXECUTE
            Dim dbCommand As OdbcCommand = New OdbcCommand(mySQL, dbData, dbDataTran)
            For Each Parametro As String In Parametri
                dbCommand.Parameters.AddWithValue("", Parametro)
            Next
            ' Exactly one affected row is required. Any other count becomes an exception, and the
            ' method returns -1.
            If dbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_archivio")

            '----------------------------------------------------------------------------

            '----------------------------------- CODICE
            mySQL = "SELECT LAST_INSERT_ID()"
            ' The new row's key is the CODICE this connection generated for the insert just
            ' above, so a row that another session adds meanwhile is not read. It becomes the
            ' return value, CODICEVERSIONEATT and the archive file name.
            dbCommand = New OdbcCommand(mySQL, dbData, dbDataTran)
            Dim cod As Object = dbCommand.ExecuteScalar
            ' A missing or NULL key leaves the result at 0, which the next check turns into a
            ' failure.
            If Not IsNothing(cod) AndAlso cod IsNot DBNull.Value Then FunctionReturnValue = Integer.Parse(cod)
            If FunctionReturnValue <= 0 Then Throw New Exception("er_Codice")
            '----------------------------------------------------------------------------

            '----------------------------------- Stato di invio del documento
            Dim StatoInvio As PWKernel.FunzioniDocumentale.StatoInvioDocumento = PWKernel.FunzioniDocumentale.StatoInvioDocumento.NonInviato
            ' A version above 0 gets its send state computed from the saved row. Version 0 or
            ' below keeps NonInviato.
            If Versione > 0 Then
                'La Versione è maggiore di 0
                StatoInvio = Me.CalcolaStatoInvioDocumento(dbData, dbDataTran, FunctionReturnValue)
            End If
            '-----------------------------------------------------------------------------

            '----------------------------------- UPDATE
            mySQL = "UPDATE dt_arch"
            mySQL = mySQL & " SET CODICEVERSIONEATT=" & FunctionReturnValue & ","
            ' For PWArchivio the 'TEMP' placeholder is replaced by Year\Month\CODICE.zip. This is
            ' the same layout SalvaFilePWArchivio uses to write the zip, and the month is not
            ' zero-padded, so month 3 gives folder "3".
            If TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.PWArchivio Then _
                mySQL = mySQL & " PERCORSO='" & Utility.ValidateString(DataSalvataggio.Year & "\" & DataSalvataggio.Month & "\" & FunctionReturnValue & ".zip") & "',"

            mySQL = mySQL & " STATOINVIO='" & ConvertiStatoInvio_DaEnumeratore_ACodice(StatoInvio) & "'"
            mySQL = mySQL & " WHERE CODICE=" & FunctionReturnValue
            'EXECUTE
            dbCommand = New OdbcCommand(mySQL, dbData, dbDataTran)
            If dbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_update_dt_archivio")

        Catch e As Exception
            Utility.LogRecord("sql", mySQL, TelnoVan.TelnoVan.LogLevel.Error, "PWNET")
            Utility.LogRecord(e, Login.Utente)
            FunctionReturnValue = -1
        End Try
        Return FunctionReturnValue
    End Function

    ''' <summary>
    ''' Copies the source file to the destination. When overwriting is off and the destination
    ''' already exists, it returns NotUploaded without copying. A copy error is logged and returned
    ''' as ErrorUploading.
    ''' </summary>
    Private Function UploadFile(ByVal FileSorgente As String, ByVal FileDestinatario As String, ByVal Sovrascrivi As Boolean) As UploadErrors
        UploadFile = UploadErrors.NotUploaded
        Dim CodeDoc As Object
        Try
            Dim myAryList As ArrayList = New ArrayList
            If Sovrascrivi = False AndAlso File.Exists(FileDestinatario) Then
                CodeDoc = Utility.GetCodeValue(Login.DBAziendaString, "dt_arch", FileDestinatario, "PERCORSO", "CODICE", False, Nothing, "")
                Dim CodiceTrovato As Long
                If Long.TryParse(Convert.ToString(CodeDoc), CodiceTrovato) Then myAryList.Add(CodiceTrovato)
                Return UploadErrors.NotUploaded
            Else
                File.Copy(FileSorgente, FileDestinatario, Sovrascrivi)
                Return UploadErrors.Uploaded
            End If
        Catch e As Exception
            Utility.LogRecord(e, Login.Utente)
            Return UploadErrors.ErrorUploading
        End Try
        Return UploadFile
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, encrypting it first when CriptaFile is set, and inserts it
    ''' as the DOCUMENTO blob of archiviodocumenti under ChiaveDocumento. Runs on the archive
    ''' connection and transaction. Returns False after logging on any error.
    ''' </summary>
    Private Function SalvaFileToDatabase(ByRef DBArchivio As OdbcConnection, ByRef DBArchivoTran As OdbcTransaction, ByVal FilePathOrigine As String, ByVal ChiaveDocumento As Integer, ByVal CriptaFile As Boolean, ByVal objDoc As PWKernel.FunzioniDocumentale.DocumentProperty) As Boolean

        Try
            '-----------Dimensioni del file da aggiungere in archivio
            Dim objFileToUpload As New IO.FileInfo(FilePathOrigine)
            ' DIMENSIONI records the size of the source file on disk. When the content is
            ' encrypted, this can differ from the length of the stored bytes.
            Dim intDim As Integer = objFileToUpload.Length
            '--------------------------------------------------------
            Dim vFile() As Byte = Nothing
            Using myStream As New FileStream(FilePathOrigine, FileMode.Open)
                If CriptaFile Then
                    'CRIPTO IL CONTENUTO DEL DOCUMENTO
                    Dim objFM As New FileManager.FileManager(Login)
                    ' The crypt settings come from the document's own properties, so decryption
                    ' needs the same DocumentProperty data.
                    objFM.Load(myStream, objDoc.ToCryptDocument(Login))
                    Using memoryStream As MemoryStream = objFM.CryptToStream(0)
                        ReDim vFile(memoryStream.Length - 1)
                        Dim r As Integer = memoryStream.Read(vFile, 0, memoryStream.Length)
                    End Using
                Else
                    'LASCIO IL CONTENUTO DEL DOCUMENTO INALTERATO
                    ReDim vFile(myStream.Length - 1)
                    Dim Dim1 As Integer = myStream.Read(vFile, 0, CInt(myStream.Length))
                End If
                myStream.Close()
            End Using
            ' An empty file is refused here, so no zero-length blob row is ever inserted.
            If vFile Is Nothing OrElse vFile.Length <= 0 Then Throw New Exception("er_LeggiFile.Read_" & FilePathOrigine)
            '-----------------------------------------------------------------

            Dim sSql As String = "INSERT INTO  archiviodocumenti " &
                "(CHIAVE,DOCUMENTO,DIMENSIONI) VALUES " &
                "(" & ChiaveDocumento & ",?," & intDim & ")"

            'EXECUTE
            Dim AddCmd As New OdbcCommand(sSql, DBArchivio, DBArchivoTran)
            AddCmd.Parameters.AddWithValue("", vFile.ToArray)
            If AddCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_SalvaFileToDatabase")
            Return True
        Catch e As Exception
            Utility.LogRecord(e, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compresses one file into PWArchivioPath\Year\Month\CodiceDoc.zip, creating the year and
    ''' month folders when they are missing. An existing zip is deleted first only when Sovrascrivi
    ''' is set; otherwise the call fails. Returns False after logging on any error.
    ''' </summary>
    Private Function SalvaFilePWArchivio(ByVal FilePathOrigine As String, ByVal CodiceDoc As Integer, ByVal DataSalvataggio As DateTime, ByVal Sovrascrivi As Boolean, ByVal NomeFile As String) As Boolean
        Try
            If If(Me.Login.PWArchivioPath, "").Trim = "" Then Throw New Exception("er_Login.PWArchivioPath")
            If IO.Directory.Exists(If(Me.Login.PWArchivioPath, "")) = False Then Throw New Exception("er_Login.PWArchivioPath_" & Me.Login.PWArchivioPath)
            If IO.File.Exists(FilePathOrigine) = False Then Throw New Exception("er_FilePathOrigine_" & FilePathOrigine)

            ' NomeFile decides the name of the entry inside the zip. A bare name is placed in the
            ' generic temp folder, and the source is copied there so the entry gets that name. A
            ' name containing "\" is used as a full path.
            If If(NomeFile, "").Trim <> "" Then
                Dim FilePathOrigineNuovo As String = NomeFile
                If NomeFile.IndexOf("\") = -1 Then
                    FilePathOrigineNuovo = Me.Utility.CreatePath(TypePath.PathTemp, "GENERIC", "", "", 0, "") & NomeFile
                End If
                If FilePathOrigine <> FilePathOrigineNuovo Then
                    IO.File.Copy(FilePathOrigine, FilePathOrigineNuovo, True)
                    FilePathOrigine = FilePathOrigineNuovo
                End If
            End If

            Using myZip As New ZipFile
                'Stabilisco opzioni di compressione ZIP
                myZip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                'Aggiungo File allo ZIP
                myZip.AddFile(FilePathOrigine, "")

                '1) Controllo Esistenza Folder Anno
                Dim objDI As New IO.DirectoryInfo(Login.PWArchivioPath & "\" & DataSalvataggio.Year)
                If objDI.Exists = False Then IO.Directory.CreateDirectory(Login.PWArchivioPath & "\" & DataSalvataggio.Year)
                objDI = New IO.DirectoryInfo(Login.PWArchivioPath & "\" & DataSalvataggio.Year & "\" & DataSalvataggio.Month)
                If objDI.Exists = False Then IO.Directory.CreateDirectory(Login.PWArchivioPath & "\" & DataSalvataggio.Year & "\" & DataSalvataggio.Month)

                '2) Salvataggio in PWArchivio
                If IO.File.Exists(Login.PWArchivioPath & "\" & DataSalvataggio.Year & "\" & DataSalvataggio.Month & "\" & CodiceDoc & ".zip") = True Then
                    If Sovrascrivi = False Then
                        Throw New Exception("er_FILE_EXIST_" & CodiceDoc)
                    Else
                        IO.File.Delete(Login.PWArchivioPath & "\" & DataSalvataggio.Year & "\" & DataSalvataggio.Month & "\" & CodiceDoc & ".zip")
                    End If
                End If
                myZip.Save(Login.PWArchivioPath & "\" & DataSalvataggio.Year & "\" & DataSalvataggio.Month & "\" & CodiceDoc & ".zip")
                myZip.Dispose()
            End Using
            Return True
        Catch e As Exception
            Utility.LogRecord(e, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the company and archive connections, each with its own transaction, and delegates to
    ''' the overload below. Both transactions commit only when that overload returns a non-zero
    ''' code. Returns the document code, or 0 on failure.
    ''' </summary>
    Public Function SovraScriviFile(ByVal Codice As Long, ByVal FileTemporaneo As String, Optional ByVal CodiceProprietario As String = Nothing, Optional ByVal Versione As String = Nothing, Optional ByVal Mime As String = Nothing, Optional ByVal Percorso As String = Nothing, Optional ByVal TipoPercorso As TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto) As Long
        Dim dbData As OdbcConnection = New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Dim dbArchivio As OdbcConnection = New OdbcConnection
        Dim dbArchivioTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            dbArchivio.ConnectionString = Login.DBArchivioString
            dbArchivio.Open()
            dbArchivioTran = dbArchivio.BeginTransaction

            Dim NewCodiceDoc As Long = SovraScriviFile(dbData, dbDataTran, dbArchivio, dbArchivioTran, Codice, FileTemporaneo, CodiceProprietario, Versione, Mime, Percorso, TipoPercorso)
            If NewCodiceDoc = 0 Then Throw New Exception("er_SovraScriviFile")
            dbDataTran.Commit()
            ' Clearing the data transaction after its commit keeps the Catch from rolling it back
            ' if the archive commit then fails.
            dbDataTran = Nothing
            dbArchivioTran.Commit()
            dbData.Close()
            SovraScriviFile = NewCodiceDoc
        Catch e As Exception
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            If dbArchivioTran IsNot Nothing Then
                dbArchivioTran.Rollback()
            End If
            Utility.LogRecord(e, Login.Utente)
            SovraScriviFile = 0
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
            If dbArchivio.State <> ConnectionState.Closed Then dbArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored file of document Codice inside the caller's transactions and returns
    ''' Codice, or 0 after logging. Order: read the current properties, refuse documents in
    ''' substitutive archiving, update the row, re-read it, remove the old content, write the new
    ''' file, then encrypt in place when the group requires it.
    ''' </summary>
    Public Function SovraScriviFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Codice As Long, ByVal FileTemporaneo As String, Optional ByVal UtenteProprietario As String = Nothing, Optional ByVal Versione As String = Nothing, Optional ByVal Mime As String = Nothing, Optional ByVal Percorso As String = Nothing, Optional ByVal TipoPercorso As TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto) As Long
        Try
            '-------------------------------------------------------------------------------------------------
            '1) Recupero informazioni per la specifica dell'utente Collegato sul documento in input
            Dim prop As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, Codice)
            If prop.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & Codice)

            Dim DataSalvataggio As DateTime = DateTime.Now
            ' A document found in substitutive archiving, or a failed check, stops the overwrite
            ' before anything is changed.
            Dim CheckInArchiviazioneSostitutiva As stResult = Me.CheckDocumentoInArchiviazioneSostitutiva(DBdata, DBdataTran, prop.Codice)
            If CheckInArchiviazioneSostitutiva = stResult.errore Then Throw New Exception("er_CheckDocumentoInArchiviazioneSostitutiva_" & prop.Codice)
            If CheckInArchiviazioneSostitutiva = stResult.trovato Then Throw New Exception("er_DocumentoInArchiviazioneSostutiva_" & prop.Codice)
            '--------------------------------------------------------------------------------------------------
            Dim queryStr As String = "UPDATE dt_arch SET"
            Dim Parametri As New List(Of String)
            queryStr = queryStr & " DATAORASALVATAGGIO='" & DataSalvataggio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' Optional arguments left as Nothing keep their current column values. Only the
            ' supplied ones are added, each with its positional parameter.
            If UtenteProprietario IsNot Nothing Then
                queryStr = queryStr & " UTENTEPROPRIETARIO=?,"
                Parametri.Add(UtenteProprietario & "")
            End If
            If Versione IsNot Nothing Then
                queryStr = queryStr & " VERSIONE=? ,"
                Parametri.Add(Versione)
            End If
            If Mime IsNot Nothing Then
                queryStr = queryStr & " MIME=? ,"
                Parametri.Add(Mime)
            End If
            ' PWArchivio always gets a freshly built Year\Month\Codice.zip path from the new save
            ' time. Percorso then serves only as the zip entry name passed to SalvaFilePWArchivio.
            If TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio Then
                queryStr = queryStr & " PERCORSO='" & Utility.ValidateString(DataSalvataggio.Year & "\" & DataSalvataggio.Month & "\" & Codice & ".zip") & "',"
            ElseIf Percorso IsNot Nothing Then
                queryStr = queryStr & " PERCORSO=? ,"
                Parametri.Add(Percorso.Replace(Login.RootPath & "\", ""))
            End If
            If TipoPercorso <> 0 Then
                Select Case TipoPercorso
                    Case FunzioniDocumentale.TipoPercorso.Assoluto
                        queryStr = queryStr & " TIPOPERCORSO='" & "ASSOLUTO" & "',"
                    Case FunzioniDocumentale.TipoPercorso.Relativo
                        queryStr = queryStr & " TIPOPERCORSO='" & "RELATIVO" & "',"
                    Case FunzioniDocumentale.TipoPercorso.Arxivar
                        queryStr = queryStr & " TIPOPERCORSO='" & "ARXIVAR" & "',"
                    Case FunzioniDocumentale.TipoPercorso.Database
                        queryStr = queryStr & " TIPOPERCORSO='" & "DATABASE" & "',"
                    Case FunzioniDocumentale.TipoPercorso.PWArchivio
                        queryStr = queryStr & " TIPOPERCORSO='" & "PWARCHIVIO" & "',"
                End Select
            End If
            ' Drops the trailing comma of the last assignment. DATAORASALVATAGGIO is always
            ' present, so at least one assignment exists.
            queryStr = queryStr.Remove(queryStr.Length - 1, 1)
            queryStr = queryStr & " WHERE CODICE=" & Codice

            'EXECUTE
            Dim dbCommand As OdbcCommand = New OdbcCommand(queryStr, DBdata, DBdataTran)
            dbCommand.Transaction = DBdataTran
            For Each Parametro As String In Parametri
                dbCommand.Parameters.AddWithValue("", Parametro)
            Next
            If dbCommand.ExecuteNonQuery <= 0 Then Throw New Exception("Error updating row in table.")

            '-------------------------------------------------------------------------------------------------
            '2) Recupero la nuova versione del documento
            Dim objNewProp As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, Codice)
            If objNewProp.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & Codice)
            Dim TipoDoc As PWKernel.FunzioniDocumentale.TipoGruppoDoc = RecuperaTipoGruppoDoc(DBdata, DBdataTran, objNewProp.TipoDocumento, True)
            '-------------------------------------------------------------------------------------------------
            '3) Cancello il vecchio file
            Select Case prop.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Database
                    If DeleteFileFromDatabase(DBArchivio, DBArchivioTran, prop.Codice) = False Then Throw New Exception("er_DeleteFileFromDatabase")
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    If If(prop.File, "").Trim <> "" Then
                        If IO.File.Exists(prop.File) Then
                            If DeleteFile(prop.File) = False Then
                            End If
                        End If
                    End If
            End Select
            '--------------------------------------------------------------------------------------------------
            If TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto Then TipoPercorso = prop.TipoPercorso

            '4) Eseguo l'upload secondo quanto stabilito in configurazione
            Select Case TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    ' A relative document is overwritten in place at RootPath plus its stored
                    ' path, with overwriting allowed.
                    Select Case UploadFile(FileTemporaneo, Login.RootPath & "\" & prop.File, True)
                        Case UploadErrors.ErrorUploading, UploadErrors.NotUploaded
                            Throw New Exception("Error_Uploaded")
                    End Select
                Case FunzioniDocumentale.TipoPercorso.Database
                    ' A Versione of -1 and an empty temp file must go together. In that case a
                    ' blank PDF is generated, stored and then deleted. Any other version requires
                    ' a temp file.
                    If If(FileTemporaneo, "").Trim = "" AndAlso Versione > -1 Then Throw New Exception("er_FileTemp_Versione")
                    If If(FileTemporaneo, "").Trim <> "" AndAlso Versione = -1 Then Throw New Exception("er_FileTemp_Versione")
                    If Versione = -1 Then FileTemporaneo = GeneraPdfVuoto()
                    If SalvaFileToDatabase(DBArchivio, DBArchivioTran, FileTemporaneo, Codice, TipoDoc.Cripta, objNewProp) = False Then Throw New Exception("er_SalvaFileToDatabase")
                    If Versione = -1 AndAlso If(FileTemporaneo, "").Trim <> "" Then IO.File.Delete(FileTemporaneo)
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    If If(FileTemporaneo, "").Trim = "" AndAlso Versione > -1 Then Throw New Exception("er_FileTemp_Versione")
                    If If(FileTemporaneo, "").Trim <> "" AndAlso Versione = -1 Then Throw New Exception("er_FileTemp_Versione")
                    If Versione = -1 Then FileTemporaneo = GeneraPdfVuoto()
                    ' Overwriting is allowed because the zip path keeps the same code, and the
                    ' save time may fall in a month that already holds an earlier zip.
                    If SalvaFilePWArchivio(FileTemporaneo, Codice, DataSalvataggio, True, Percorso) = False Then Throw New Exception("er_SalvaFileToDatabase")
                    If Versione = -1 AndAlso If(FileTemporaneo, "").Trim <> "" Then IO.File.Delete(FileTemporaneo)
            End Select

            '--------------------------------------------------------------------------------------------------
            'Cripto il documento se il gruppo stabilisce che lo debba essere
            If If(TipoDoc.Codice, "").Trim <> "" AndAlso TipoDoc.Cripta = True Then
                ' Database content was already encrypted by SalvaFileToDatabase using
                ' TipoDoc.Cripta, so only file-based kinds are encrypted here.
                If TipoPercorso <> FunzioniDocumentale.TipoPercorso.Database Then
                    Dim objFM As New FileManager.FileManager(Login)
                    Dim objDocToCrypt As TelnoVan.Documents.CryptDocument = objNewProp.ToCryptDocument(Login)
                    objFM.Load(objDocToCrypt)

                    '5) Cripto e salvo il vecchio file e lo ricopio sul percorso del nuovo
                    Dim FileTempCript As String = objDocToCrypt.PercorsoFile & ".pwcpt"
                    ' Encrypts to a side file with the .pwcpt suffix, copies it over the document
                    ' path and removes the side file, so the document path ends up holding the
                    ' encrypted content.
                    If objFM.CryptToFile(FileTempCript, 0) = False Then Throw New Exception("er_CryptFileToFile")
                    IO.File.Copy(FileTempCript, objDocToCrypt.PercorsoFile, True)
                    IO.File.Delete(FileTempCript)
                End If
            End If
            Return Codice
        Catch e As Exception
            Utility.LogRecord(e, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Changes the document's attributes and then rebuilds the folder of DocPadre, both in one
    ''' company transaction. Either both are committed or neither is. Returns False after logging
    ''' when either step fails.
    ''' </summary>
    Public Function ModificaAttributiFile(ByVal CodiceDoc As Integer, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer, ByVal Descrizione As String, ByVal Intestatario As String, Optional ByVal DocPadre As Integer = 0) As Boolean
        Dim dbData As OdbcConnection = New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            If ModificaAttributiFile(dbData, dbDataTran, CodiceDoc, Tipo, Numero, Data, Descrizione, Intestatario, DocPadre) = False Then Throw New Exception("er_ModificaAttributiFile_" & DocPadre)

            '----------------------------------- RILANCIO RICALCOLO DEL FASCICOLO
            If CreaFascioloDaDocumento(dbData, dbDataTran, DocPadre) = False Then Throw New Exception("er_CreaFascioloDaDocumento_" & DocPadre)
            '---------------------------------------------------------------------------------------

            dbDataTran.Commit()
            dbData.Close()
            ModificaAttributiFile = True
        Catch e As Exception
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            Utility.LogRecord(e, Login.Utente)
            ModificaAttributiFile = False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

#End Region

End Class
