Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Documents
Imports TelnoVan.Extensions
Imports Ionic.Zip

Partial Public Class FunzioniDocumentale

#Region "Variabili"
#End Region

    ''' <summary>
    ''' Returns only current versions of the communication's documents (CODICE equal to
    ''' CODICEVERSIONEATT), limited to rows with no company or the logged-in company. On any
    ''' error it returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function RecuperaListaDocumentiComunicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComunicazione As Integer) As List(Of FunzioniDocumentale.DocumentProperty)
        Try
            Dim ReturnValues As New List(Of FunzioniDocumentale.DocumentProperty)
            ' ChiaveComunicazione is an Integer, so concatenating it cannot inject SQL text.
            ' The single ? is the company filter.
            Dim StrSql As String = "SELECT * FROM dt_arch WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)AND CODICE = CODICEVERSIONEATT AND COMUNICAZIONE = " & ChiaveComunicazione
            Dim cmmData As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmmData = New OdbcCommand(StrSql, DBdata)
            Else
                cmmData = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name, so the "@DITTA" name is ignored
            ' and this value fills the one ?. A null company becomes "", which then matches
            ' the same rows as DITTA=''.
            cmmData.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim daData As New OdbcDataAdapter(cmmData)
            Dim ds As New DataTable
            daData.Fill(ds)

            For Each rowData As DataRow In ds.Rows
                ReturnValues.Add(RiempiStrutturaDocumentProperty(rowData))
            Next
            Return ReturnValues
        Catch ex As Exception

            Call Utility.LogRecord(ex, Login.Utente)
            ' Nothing, not an empty list, signals failure.
            Return Nothing
        End Try
    End Function

#Region "Recupero files"
    ''' <summary>
    ''' Recupera il documento che necessita di approvazione per il ticket in input.
    ''' <para>Ritorna un oggetto 'DocumentProperty' con le proprietà del documento in archivio_documenti.</para>
    ''' <para>Notare che il ritorno è un oggetto rappresentante il documento corrente (non storico).</para>
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del ticket</param>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaApprovareDaTicket(ByVal ChiaveTicket As Integer) As FunzioniDocumentale.DocumentProperty
        ' Opens its own connection to the company database and runs the query outside any
        ' transaction.
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim ritorno As DocumentProperty = RecuperaDocumentoDaApprovareDaTicket(DBdata, Nothing, ChiaveTicket)
            DBdata.Close()
            Return ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Nothing Then
                Call DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera il documento che necessita di approvazione per il ticket in input.
    ''' <para>Ritorna un oggetto 'DocumentProperty' con le proprietà del documento in archivio_documenti.</para>
    ''' <para>Notare che il ritorno è un oggetto rappresentante il documento corrente (non storico).</para>
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Session</param>
    ''' <param name="ChiaveTicket">Chiave ticket dal quale recuperare il documento</param>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaApprovareDaTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicket As Integer) As FunzioniDocumentale.DocumentProperty
        Try

            Return RecuperaDocumentoDaApprovareDaTicket(DBdata, Nothing, ChiaveTicket)
        Catch ex As Exception

            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera il documento che necessita di approvazione per il ticket in input.
    ''' <para>Ritorna un oggetto 'DocumentProperty' con le proprietà del documento in archivio_documenti.</para>
    ''' <para>Notare che il ritorno è un oggetto rappresentante il documento corrente (non storico).</para>
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Session</param>
    ''' <param name="DBdataTran">Transazione aperta sul database session</param>
    ''' <param name="ChiaveTicket">Chiave ticket dal quale recuperare il documento</param>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaApprovareDaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As FunzioniDocumentale.DocumentProperty
        Try
            Dim ritorno As FunzioniDocumentale.DocumentProperty

            ' Same company filter and CODICEVERSIONEATT condition as the communication list.
            Dim StrSql As String = "SELECT * FROM dt_arch WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE = CODICEVERSIONEATT"
            StrSql &= " AND CHIAVETICKET = " & ChiaveTicket

            Dim cmmData As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                cmmData = New OdbcCommand(StrSql, DBdata)
            Else
                cmmData = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            cmmData.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))

            Dim daData As New OdbcDataAdapter(cmmData)
            Dim ds As New DataTable
            daData.Fill(ds)

            ' There is no ORDER BY, so when several rows share the ticket the result is
            ' whichever row the driver returns last. When no row matches, ritorno keeps its
            ' initial value.
            For Each rowData As DataRow In ds.Rows
                ritorno = RiempiStrutturaDocumentProperty(rowData)
            Next
            Return ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna il percorso del documento in ingresso
    ''' Se è un file tipo database lo scarica sulla cartella temp
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPercorsoDocumento(ByVal Doc As FunzioniDocumentale.DocumentProperty) As String
        ' Uses the archive database, not the company one, because database-stored content is
        ' read from there.
        Dim DBArch As New OdbcConnection
        Try
            DBArch.ConnectionString = Me.Login.DBArchivioString
            DBArch.Open()

            Dim Percorso As String = CalcolaPercorsoDocumento(DBArch, Nothing, Doc)

            ' An empty or blank path counts as failure and is logged with the document code.
            ' Arxivar documents always end here.
            If If(Percorso, "").Trim = "" Then
                Throw New Exception("er_CalcolaPercorsoDocumento_" & Doc.Codice)
            End If
            DBArch.Close()
            Return Percorso
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBArch.State <> Nothing Then
                Call DBArch.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Ritorna il percorso del documento in ingresso
    ''' Se è un file tipo database lo scarica sulla cartella temp
    ''' </summary>
    ''' <param name="DBArch"></param>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPercorsoDocumento(ByRef DBArch As OdbcConnection, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        Try
            Return CalcolaPercorsoDocumento(DBArch, Nothing, Doc)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna il percorso del documento in ingresso
    ''' Se è un file tipo database lo scarica sulla cartella temp
    ''' </summary>
    ''' <param name="DBArch"></param>
    ''' <param name="DBArchTran"></param>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaPercorsoDocumento(ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        ' Copies the document into the temp folder according to its storage type and returns
        ' the temp path. On error it returns "".
        Try
            Dim PercorsoFileTemp As String = ""
            Select Case Doc.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto

                    ' Keeps only the part after the last backslash, e.g. "C:\a\b\doc.pdf"
                    ' gives "doc.pdf". With no backslash, LastIndexOf returns -1, so nothing
                    ' is removed.
                    Dim NomeFile As String = Doc.File.Remove(0, Doc.File.LastIndexOf("\") + 1)
                    PercorsoFileTemp = Utility.CreatePath(TypePath.Path_Temp, , , , , ) & NomeFile
                    ' The True flag overwrites an earlier temp copy with the same name. The
                    ' source file is never touched.
                    File.Copy(Doc.File, PercorsoFileTemp, True)
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    Dim NomeFile As String = Doc.File.Remove(0, Doc.File.LastIndexOf("\") + 1)
                    PercorsoFileTemp = Utility.CreatePath(TypePath.Path_Temp, , , , , ) & NomeFile
                    ' Relative paths are resolved against Login.RootPath.
                    File.Copy(Login.RootPath & "\" & Doc.File, PercorsoFileTemp, True)
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.Database
                    Dim NomeFile As String = Doc.File
                    If If(NomeFile, "").Trim = "" Then
                        ' Without a stored name, the text before the first colon of Mime is
                        ' appended as the extension.
                        NomeFile = "Doc." & Doc.Mime.Split(":"c)(0)
                    End If
                    PercorsoFileTemp = Utility.CreatePath(TypePath.Path_Temp, , , , , ) & NomeFile
                    ' An existing temp file with this name is replaced by the content read
                    ' from the database.
                    If (File.Exists(PercorsoFileTemp)) Then
                        File.Delete(PercorsoFileTemp)
                    End If
                    If (Not File.Exists(PercorsoFileTemp)) Then
                        If (RecuperaFileFromDatabase(DBArch, DBArchTran, Doc.Codice, PercorsoFileTemp) = False) Then
                            Throw New Exception("er_RecuperaFileFromDatabase_" & Doc.Codice)
                        End If
                    End If
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    PercorsoFileTemp = RecuperaFileFromPWArchivio(Doc)
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.Arxivar
                    ' No path is produced for Arxivar, so the callers treat it as a failure.
                    PercorsoFileTemp = ""
            End Select
            Return PercorsoFileTemp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna lo stream del file contenente il documento richiesto.
    ''' <para>Se riscontra un file criptato lo apre e restituisce lo stream.</para>
    ''' </summary>
    ''' <param name="ObjDoc">Documento da recuperare</param>
    ''' <param name="fileName">Parametro che restituisce il nome del file</param>
    Public Function RecuperaFileStream(ByVal ObjDoc As FunzioniDocumentale.DocumentProperty, Optional ByRef fileName As String = "") As MemoryStream
        Dim DBArch As New OdbcConnection(Login.DBArchivioString)
        Try
            DBArch.Open()

            Dim fileStream As MemoryStream = RecuperaFileStream(DBArch, Nothing, ObjDoc, fileName)

            If (fileStream Is Nothing) Then

                Throw New Exception("er_RecuperaFileStream_" & ObjDoc.Codice)
            End If
            DBArch.Close()

            Return fileStream
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBArch.State <> Nothing Then
                Call DBArch.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Ritorna lo stream del file contenente il documento richiesto.
    ''' <para>Se riscontra un file criptato lo apre e restituisce lo stream.</para>
    ''' </summary>
    ''' <param name="DBArch">Connessione aperta al database archivio documenti</param>
    ''' <param name="ObjDoc">Documento da recuperare</param>
    ''' <param name="fileName">Parametro che restituisce il nome del file</param>
    ''' <remarks></remarks>
    Public Function RecuperaFileStream(ByRef DBArch As OdbcConnection, ByVal ObjDoc As FunzioniDocumentale.DocumentProperty, Optional ByRef fileName As String = "") As MemoryStream
        Return RecuperaFileStream(DBArch, Nothing, ObjDoc, fileName)
    End Function
    ''' <summary>
    ''' Ritorna lo stream del file contenente il documento richiesto.
    ''' <para>Se riscontra un file criptato lo apre e restituisce lo stream.</para>
    ''' </summary>
    ''' <param name="DBArch">Connessione aperta al database archivio documenti</param>
    ''' <param name="DBArchTran">Transazione aperta al database Archivio</param>
    ''' <param name="ObjDoc">Documento da recuperare</param>
    ''' <param name="fileName">Parametro che restituisce il nome del file</param>
    ''' <remarks></remarks>
    Public Function RecuperaFileStream(ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal ObjDoc As FunzioniDocumentale.DocumentProperty, Optional ByRef fileName As String = "") As MemoryStream
        Try
            ' Cleared first so that a failure leaves the caller with an empty name.
            fileName = ""

            Dim stream As New MemoryStream
            If (ObjDoc.Criptato = False) Then
                Dim LocalPathFile As String = CalcolaPercorsoDocumento(DBArch, DBArchTran, ObjDoc)
                ' A path that is returned but no longer exists is also treated as failure.
                If (LocalPathFile.IsEmpty() OrElse File.Exists(LocalPathFile) = False) Then
                    Throw New Exception("er_CalcolaPercorsoDocumento_" & ObjDoc.Codice)
                End If
                Dim fileInf As New IO.FileInfo(LocalPathFile)
                fileName = fileInf.Name

                Using filestr As New FileStream(LocalPathFile,
                System.IO.FileMode.Open,
                System.IO.FileAccess.Read
                )
                    ' The file is read fully into memory so that the temp file can be deleted
                    ' before returning.
                    filestr.CopyTo(stream)
                End Using

                If (File.Exists(LocalPathFile)) Then
                    ' Deletes whatever file CalcolaPercorsoDocumento returned. For absolute
                    ' and relative paths this is the temp copy, not the source. For database
                    ' documents, deleting it makes the next call read the database again.
                    File.Delete(LocalPathFile)
                End If
            Else
                Dim fileMan As New FileManager.FileManager(Me.Login)
                Dim crypted As MemoryStream = Nothing

                ' Encrypted non-database documents are decrypted from their file location.
                ' Database ones are decrypted from bytes read out of the archive.
                If (ObjDoc.TipoPercorso <> FunzioniDocumentale.TipoPercorso.Database) Then
                    fileMan.Load(ObjDoc.ToCryptDocument(Me.Login))
                    crypted = fileMan.DecryptToStream()

                    If (ObjDoc.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio) Then
                        ' PWArchivio content is a zip inside the encryption. Only the first
                        ' entry is extracted, and its name becomes fileName.
                        Using zprive As ZipFile = ZipFile.Read(crypted)
                            For Each zfile As ZipEntry In zprive
                                zfile.Extract(stream)
                                fileName = zfile.FileName
                                Exit For ' Qualora ci fosse più di un file nell'archivio, per ora il sistema prevede l'utilizzo di uno spazio archivio per ogni documento
                            Next
                        End Using
                    Else
                        'rilevo il nome del file
                        fileName = ObjDoc.File.Split("\"c).Last()
                        crypted.CopyTo(stream)
                        crypted.Close()
                    End If
                Else
                    ' Only the text before the first colon of Mime is used as the extension. A
                    ' Mime value without a colon is used whole.
                    fileName = If(ObjDoc.File.IsNotEmpty(), ObjDoc.File, "Doc." & ObjDoc.Mime.Split(":"c)(0))
                    Dim content() As Byte = RecuperaFileFromDatabase(DBArch, DBArchTran, ObjDoc.Codice)
                    ' A Nothing result means the content could not be read from the database.
                    If content Is Nothing Then
                        Throw New Exception("er_RecuperaFileFromDatabase_" & ObjDoc.Codice)
                    End If
                    fileMan.Load(content, ObjDoc.ToCryptDocument(Me.Login))
                    fileMan.DecryptToStream().CopyTo(stream)
                End If
            End If
            ' CopyTo leaves the position at the end, so the stream is rewound for the caller.
            stream.Position = 0
            Return stream
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Update/Insert"
    ''' <summary>
    ''' Salva nel database TB_ARCH e nella cartella Path_Archive del server il file temporaneo passato.
    ''' Ritorna la chiave con cui è stato salvato
    ''' </summary>
    ''' <param name="NewFilePath">Percorso della cartella nella quale salvare il documento</param>
    ''' <param name="FilePathOrigine">Percorso del File da salvare</param>
    ''' <param name="AliasCodice">Alias codice</param>
    ''' <param name="Descrizione">Descrizione del file</param>
    ''' <param name="TipoDocumento">Tipo del documento</param>
    ''' <param name="NumeroDocumento">Numero del documento</param>
    ''' <param name="TipoRiferimento">Tipo del riferimento</param>
    ''' <param name="CodiceRiferimento">Codice di riferimento</param>
    ''' <param name="UtenteProprietario">Utente proprietario</param>
    ''' <param name="Versione">Versione del file</param>
    ''' <param name="DataDocumento">Data del documento</param>
    ''' <param name="Comunicazione">Comunicazione relativa al documento che si sta salvando</param>
    ''' <param name="TipoPercorso">Tipo percorso che definisce dove vengono salvati i file</param>
    ''' <returns></returns>
    ''' <remarks>Nel caso sia un aggiornamento Alias codice, Tipo Doc, Tipo e Codice Riferimento, Utente saranno quelli precedenti e non verranno mai aggiornati. Questi campi non sono editabili</remarks>
    Public Function SalvaFile(ByVal NewFilePath As String, ByVal FilePathOrigine As String, ByVal AliasCodice As Integer, ByVal Descrizione As String, ByVal TipoDocumento As String, Optional ByVal NumeroDocumento As String = "", Optional ByVal TipoRiferimento As String = "", Optional ByVal CodiceRiferimento As String = "", Optional ByVal UtenteProprietario As String = "", Optional ByVal Versione As Integer = 0, Optional ByVal Mime As String = "", Optional ByVal DataDocumento As Integer = 0, Optional ByVal TipoPercorso As FunzioniDocumentale.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio, Optional ByVal Comunicazione As Integer = 0, Optional ByVal EleIntestatario As String = "", Optional ByVal DocPadre As Integer = 0) As Integer
        ' Each database gets its own connection and transaction. Both are committed only after
        ' the whole save has succeeded.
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

            Dim ReturnValue As Integer = SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                   NewFilePath, FilePathOrigine, AliasCodice, Descrizione, TipoDocumento, NumeroDocumento, TipoRiferimento,
                                                   CodiceRiferimento, UtenteProprietario, Versione, Mime, DataDocumento, TipoPercorso, Comunicazione, EleIntestatario, DocPadre)

            ' A non-positive key means failure, so both transactions are rolled back.
            If (ReturnValue <= 0) Then

                Throw New Exception("er_SalvaFile")
            End If


            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()

            DBArchivio.Close()

            Return ReturnValue
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Call Utility.LogRecord(ex, Login.Utente)
            ' 0 is the failure value for callers.
            Return 0
        Finally
            If DBdata.State <> Nothing Then
                Call DBdata.Close()
            End If
            If DBArchivio.State <> Nothing Then
                Call DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Salva nel database TB_ARCH e nella cartella Path_Archive del server il file temporaneo passato.
    ''' Ritorna la chiave con cui è stato salvato
    ''' </summary>
    ''' <param name="NewFilePath">Percorso della cartella nella quale salvare il documento</param>
    ''' <param name="FilePathOrigine">Percorso del File da salvare</param>
    ''' <param name="AliasCodice">Alias codice</param>
    ''' <param name="Descrizione">Descrizione del file</param>
    ''' <param name="TipoDocumento">Tipo del documento</param>
    ''' <param name="NumeroDocumento">Numero del documento</param>
    ''' <param name="TipoRiferimento">Tipo del riferimento</param>
    ''' <param name="CodiceRiferimento">Codice di riferimento</param>
    ''' <param name="UtenteProprietario">Utente proprietario</param>
    ''' <param name="Versione">Versione del file</param>
    ''' <param name="DataDocumento">Data del documento</param>
    ''' <param name="Comunicazione">Comunicazione relativa al documento che si sta salvando</param>
    ''' <param name="TipoPercorso">Tipo percorso che definisce dove vengono salvati i file</param>
    ''' <returns></returns>
    ''' <remarks>Nel caso sia un aggiornamento Alias codice, Tipo Doc, Tipo e Codice Riferimento, Utente saranno quelli precedenti e non verranno mai aggiornati. Questi campi non sono editabili</remarks>
    Public Function SalvaFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                              ByVal NewFilePath As String, ByVal FilePathOrigine As String, ByVal AliasCodice As Integer, ByVal Descrizione As String,
                              ByVal TipoDocumento As String, ByVal NumeroDocumento As String, ByVal TipoRiferimento As String, ByVal CodiceRiferimento As String,
                              ByVal UtenteProprietario As String, ByVal Versione As Integer, ByVal Mime As String, ByVal DataDocumento As Integer, Optional ByVal TipoPercorso As FunzioniDocumentale.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio,
                              Optional ByVal Comunicazione As Integer = 0, Optional ByVal EleIntestatario As String = "", Optional ByVal DocPadre As Integer = 0) As Integer
        ' The order of steps matters. The metadata is inserted first to obtain the key, then
        ' the content is stored under that key, then encrypted, then the folder is created.
        ' Every failure returns 0 and leaves the rollback to the caller's transactions.
        Dim ReturnValue As Integer = 0
        Try
            ' One timestamp is taken so that the metadata row and the PWArchivio save share
            ' the same value.
            Dim FechaHoraSalvataggio As Date = Date.Now

            If TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio Then
                ' For PWArchivio the folder path is stored without its leading slash.
                NewFilePath = Utility.ValidateString(NewFilePath, MatchType.RemoveFrontSlash)
            End If
            'REGISTRO ANAGRAFICA DEL FILE NUOVO
            ReturnValue = SalvaFile_insert(DBdata, DBdataTran,
                                           NewFilePath, AliasCodice, Descrizione,
                                           TipoDocumento, NumeroDocumento, TipoRiferimento,
                                           CodiceRiferimento, UtenteProprietario, Versione, Mime,
                                           DataDocumento, TipoPercorso, Comunicazione, EleIntestatario, FechaHoraSalvataggio, DocPadre)

            ' The key returned by the insert is needed for the content and the encryption
            ' steps.
            If ReturnValue <= 0 Then
                Throw New Exception("er_SalvaFile_insert")
            End If

            'RECUPERO IL TIPO DI GRUPPO DI APPARTENENZA DEL DOCUMENTO
            Dim objTipoGruppoDoc = RecuperaTipoGruppoDoc(DBdata, DBdataTran, TipoDocumento, True)

            'RECUPERO LE INFORMAZIONI DI QUESTO FILE
            Dim objFile As FunzioniDocumentale.DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, ReturnValue)
            ' Reads the row back inside the same transaction, so the new, still uncommitted
            ' row is visible.
            If (objFile.Codice <= 0) Then
                Throw New Exception("er_ProprietaDocumento_" & ReturnValue)
            End If

            Select Case TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Relativo

                    Dim uploaded As FunzioniDocumentale.UploadErrors = UploadFile(FilePathOrigine, NewFilePath, True)

                    ' Only these two results are failures. Any other upload result is
                    ' accepted.
                    If uploaded = FunzioniDocumentale.UploadErrors.ErrorUploading OrElse
                        uploaded = FunzioniDocumentale.UploadErrors.NotUploaded Then

                        Throw New Exception("Error_Uploaded")
                    End If
                    Exit Select

                Case FunzioniDocumentale.TipoPercorso.Database

                    ' Versione -1 marks a new document with no source file. Any other version
                    ' requires a source file.
                    If If(FilePathOrigine, "").Trim = "" AndAlso Versione > -1 Then
                        Throw New Exception("er_FileTemp_Versione")
                    End If
                    If Versione = -1 Then
                        'SE E' NUOVO GENERO UN PDF VUOTO
                        FilePathOrigine = GeneraPdfVuoto()
                    End If
                    ' For database storage, encryption is done inside SalvaFileToDatabase from
                    ' the group's Cripta flag. That is why the encryption step below skips the
                    ' Database type.
                    If SalvaFileToDatabase(DBArchivio, DBArchivioTran, FilePathOrigine, ReturnValue, objTipoGruppoDoc.Cripta, objFile) = False Then
                        Throw New Exception("er_SalvaFileToDatabase")
                    End If
                    ' Only the generated empty PDF is deleted. A source file passed by the
                    ' caller is left in place.
                    If Versione = -1 AndAlso If(FilePathOrigine, "").Trim <> "" Then
                        IO.File.Delete(FilePathOrigine)
                    End If

                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.PWArchivio

                    If If(FilePathOrigine, "").Trim = "" AndAlso Versione > -1 Then
                        Throw New Exception("er_FileTemp_Versione")
                    End If
                    If Versione = -1 Then
                        ' New PWArchivio documents also start from a generated empty PDF.
                        FilePathOrigine = GeneraPdfVuoto()
                    End If
                    ' Passes the shared timestamp and the path without its leading slash.
                    If SalvaFilePWArchivio(FilePathOrigine, ReturnValue, FechaHoraSalvataggio, False, NewFilePath) = False Then
                        Throw New Exception("er_SalvaFilePWArchivio")
                    End If

                    If Versione = -1 AndAlso If(FilePathOrigine, "").Trim <> "" Then
                        IO.File.Delete(FilePathOrigine)
                    End If
                    Exit Select
            End Select

            '*** SE CRIPTATO E MODULO PAGAMENTO OPPURE E' UN DOCUMENTO NUOVO ALLORA CRIPTO

            If If(objTipoGruppoDoc.Codice, "").Trim <> "" AndAlso objTipoGruppoDoc.Cripta = True AndAlso TipoPercorso <> FunzioniDocumentale.TipoPercorso.Database Then

                ' This step runs only when the document group has a code and requires
                ' encryption, and the storage is not Database.
                Dim FileMan As New FileManager.FileManager(Me.Login)

                Dim docCriptato As CryptDocument = objFile.ToCryptDocument(Me.Login)
                FileMan.Load(docCriptato)


                ' The encrypted output goes to a sibling ".pwcpt" file. The original is
                ' overwritten only after encryption has succeeded, so a failure leaves the
                ' plain file intact.
                Dim localFileCriptato As String = docCriptato.PercorsoFile & ".pwcpt"
                If FileMan.CryptToFile(localFileCriptato, 0) = False Then
                    Throw New Exception("er_CryptFileToFile")
                End If

                Call File.Copy(localFileCriptato, docCriptato.PercorsoFile, True)
                ' Removes the temporary encrypted copy once it has replaced the original.
                Call File.Delete(localFileCriptato)

            End If

            ' Runs even when DocPadre is 0. A failure here fails the whole save.
            If CreaFascioloDaDocumento(DBdata, DBdataTran, DocPadre) = False Then
                Throw New Exception("er_CreaFascioloDaDocumento_" & DocPadre)
            End If

            Return ReturnValue
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' ReturnValue > 0 means the metadata insert happened. The delete runs on the
            ' caller's archive transaction, so it takes effect only if that transaction is
            ' later committed.
            If TipoPercorso = FunzioniDocumentale.TipoPercorso.Database AndAlso ReturnValue > 0 Then
                Dim StrSqlDel As String = "DELETE FROM archiviodocumenti WHERE CHIAVE=" & ReturnValue
                Dim cmmData As New OdbcCommand(StrSqlDel, DBArchivio, DBArchivioTran)
                cmmData.ExecuteNonQuery()
            End If
            ' 0 signals failure whatever step threw.
            Return 0
        End Try
    End Function
#End Region

End Class
