' Manages the attachments and material lines of a work report: adding, editing and deleting rows
' of dt_rapportini_all along with the linked document held through FunzioniDocumentale, packing
' every attachment of a report into one zip in the temporary folder, and reading and inserting
' rows of dt_rapportini_mat. Most operations come in pairs. A public overload opens its own ODBC
' connection and transaction, calls the overload that takes an open connection and transaction,
' and commits only when that call succeeds. The connection-taking overloads shown here never
' commit or roll back. They log errors and report failure as -1, False, an empty string, Nothing
' or an empty structure, so a caller can chain several of them inside one transaction.
Imports System.IO
Imports Ionic.Zip

Partial Public Class FunzioniRapportini

#Region "Allegati"

    ''' <summary>
    ''' Adds one attachment row linking report ChiaveRapportino to document CodiceDocumento and
    ''' returns the new attachment key, or -1 on any error; the caller owns the transaction and
    ''' decides whether to commit or roll back.
    ''' </summary>
    Public Function InserisciRigaAllegatoRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal CodiceDocumento As Integer _
                              , ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        '1 - recupera la chiave 
        Try
            Dim ChiaveAllegato As Integer = 0
            ' The new key is the table-wide maximum plus one, or 1 when the table is empty; for
            ' example, with a highest CHIAVE of 41 the new row gets 42. Because it runs on the
            ' caller's transaction, it sees rows that transaction has already inserted.
            Dim StrSql As String = "SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM dt_rapportini_all"
            Dim Cmd As New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Concatenating with an empty string turns the scalar into text, so a missing result
            ' gives an empty string and leaves ChiaveAllegato at 0.
            Dim Chiave As String = (Cmd.ExecuteScalar() & "").Trim
            If Chiave <> "" Then
                ChiaveAllegato = Integer.Parse(Chiave)
            End If

            '2 - inserisci riga
            If ChiaveAllegato <= 0 Then
                Throw New Exception("er_InserisciRigaAllegatoRapportino_CalcoloChiave")
            End If

            StrSql = "INSERT INTO dt_rapportini_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERAPPORTINO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO,UTENTECREAZIONE,DATACREAZIONE)"

            ' The audit columns take the session, user, tab application and company from Login,
            ' and INUSE starts at 0 with an empty lock program and STATO.
            StrSql &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            StrSql &= "'" & Login.Azienda & "','',"
            StrSql &= ChiaveAllegato & ","
            StrSql &= ChiaveRapportino & ","
            StrSql &= CodiceDocumento & ","
            StrSql &= "'" & Utility.ValidateString(DescrizioneAllegato) & "',"
            StrSql &= "'" & Utility.ValidateString(TipoDocumento) & "',"
            StrSql &= "'" & Utility.ValidateString(Login.Utente) & "',"
            StrSql &= "CURRENT_TIMESTAMP)"

            Cmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Anything other than exactly one affected row counts as a failure, so the caller sees
            ' -1 and can roll back.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirigaallegato_dt_rapportini_all")
            End If

            Return ChiaveAllegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure sentinel; no rollback happens here because the transaction belongs
            ' to the caller.
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the attachment update on its own connection and transaction and commits only when both
    ''' the row update and the document attribute update succeed; on any error it rolls back and
    ''' returns False.
    ''' </summary>
    Public Function ModificaAllegatoRapportino(ByVal ChiaveRapportino As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String _
                              , ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If ModificaAllegatoRapportino(DBdata, DBdataTran, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, Tipo, Numero, Data) = False Then
                Throw New Exception("er_ModificaAllegatoRapportino")
            End If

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
    ''' Updates the description and type of one attachment row and then the attributes of its linked
    ''' document, all in the caller's transaction, returning True only if both steps succeed.
    ''' </summary>
    Public Function ModificaAllegatoRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String _
                              , ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        '1 - Aggiorna dt_rapportini_all
        '2 - Aggiorna Documentale
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim StrSql As String = "UPDATE dt_rapportini_all SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' A Nothing description or type is stored as an empty string in the row, while the
            ' original values are passed unchanged to the document update further down.
            StrSql &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione Is Nothing, "", Descrizione)) & "',"
            StrSql &= " TIPODOCUMENTO='" & Utility.ValidateString(If(Tipo Is Nothing, "", Tipo)) & "'"
            StrSql &= " WHERE CHIAVE = " & ChiaveAllegato
            ' The row matches when it belongs to the current company or has no company (NULL or
            ' empty).
            StrSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Dim Cmd As New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Exactly one row must change; a missing key or a row of another company makes the
            ' method fail before the document is touched.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            ' The document update uses the same connection and transaction, so a failure here lets
            ' the caller roll back the row update as well.
            If Documentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) = False Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes an attachment using two connections, the company database and the archive database,
    ''' each with its own transaction, because removing the document can touch both.
    ''' </summary>
    Public Function EliminaAllegatoRapportino(ByVal Chiave As String, Optional ByVal ChiaveDocEliminato As Integer = 0) As Boolean

#Region "Variabili"
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArch As New Odbc.OdbcConnection
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
#End Region

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArch.ConnectionString = Login.DBArchivioString
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction

            ' The worker receives both open transactions and is the only place where rows and
            ' files are removed.
            If EliminaAllegatoRapportino(DBdata, DBdataTran, DBArch, DBArchTran, Chiave, ChiaveDocEliminato) = False Then
                Throw New Exception("er_EliminaAllegato")
            End If

            DBdataTran.Commit()
            ' Clearing the reference after commit means that if the archive commit then throws,
            ' the catch block rolls back only the archive transaction and does not try to roll
            ' back one already committed.
            DBdataTran = Nothing
            DBArchTran.Commit()
            DBdata.Close()
            DBArch.Close()
            Return True

        Catch ex As Exception
            ' Each transaction is rolled back only if it was actually started; a failure while
            ' opening the archive connection still leaves the data transaction to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the attachment row with key Chiave and, unless told otherwise, the document it
    ''' points to, using the caller's two transactions; returns False on a non-numeric key, a
    ''' missing row or any failed deletion.
    ''' </summary>
    Public Function EliminaAllegatoRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction _
                                    , ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal Chiave As String, Optional ByVal ChiaveDocEliminato As Integer = 0) As Boolean
        Try
            Dim ChiaveNumerica As Integer = 0
            ' The key arrives as text and must parse as an integer because it is built into the
            ' delete condition as a number.
            If Not Integer.TryParse(Chiave, ChiaveNumerica) Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If

            ' The row is read before it is deleted so that its document code is still known for
            ' the file removal below.
            Dim RigaAllegato As AllegatoRapportino = RecuperaAllegatoRapportino(DBdata, DBdataTran, Chiave)
            If RigaAllegato.Chiave <= 0 Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If

            Dim Condizione As New System.Collections.Specialized.StringCollection
            Condizione.Add("CHIAVE=" & ChiaveNumerica)
            ' Only rows of the current company or with an empty company are deleted; DeleteRecord
            ' must report at least one row, otherwise the method fails.
            Condizione.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_all", Condizione, True) <= 0 Then
                Throw New Exception("er_delete_dt_rapportini_all_" & Chiave)
            End If

            ' Passing 0 always removes the linked document. A nonzero ChiaveDocEliminato skips the
            ' removal only when it equals the attachment's document code. For example, 57 against
            ' a CodiceDocumento of 57 skips it, while 57 against 60 still removes document 60.
            If ChiaveDocEliminato = 0 OrElse RigaAllegato.CodiceDocumento <> ChiaveDocEliminato Then
                Dim Documentale As New FunzioniDocumentale(Login)
                If Documentale.EliminaFile(DBdata, DBdataTran, DBArch, DBArchTran, RigaAllegato.CodiceDocumento) = False Then
                    Throw New Exception("er_EliminaFile_" & RigaAllegato.CodiceDocumento)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the attachments zip on its own read-only connection and returns the zip path, or an
    ''' empty string on failure.
    ''' </summary>
    Public Function GeneraZipAllegatiRapportino(ByVal ChiaveRapportino As Integer) As String
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Risultato As String = GeneraZipAllegatiRapportino(DBData, ChiaveRapportino)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Collects every attachment of the report, copies each file into the temporary folder under a
    ''' name that is unique within the archive, adds it to the zip, and returns the zip's full path.
    ''' Any failure returns an empty string.
    ''' </summary>
    Public Function GeneraZipAllegatiRapportino(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRapportino As Integer) As String
        Try
            Dim TestataRapportio As TestataRapportino = Nothing
            Dim Data As String = ""

            ' The report header must exist, because its date names the zip and its key selects the
            ' attachments.
            TestataRapportio = RecuperaTestataRapportino(DBData, ChiaveRapportino, True)
            If TestataRapportio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloRapportino_" & ChiaveRapportino)
            End If

            Data = TestataRapportio.Data

            Dim Documento As FunzioniDocumentale.DocumentProperty = Nothing
            Dim Documentale As New FunzioniDocumentale(Login)
            '1 - Crea cartella temporanea per lo zip file
            Dim ZipFilePath As String = ""
            Dim FileAppoggio As String = ""
            Using Zip As New ZipFile

                '2 - Instanzia il tmp file e lo zip file e Aggiungi allegati  - nella cartella tmp - allo zip file

                Dim Name As String = "Attachments_"
                ' The archive name is "Attachments_" followed by the report date after it passes
                ' through ValidateString with the date match type.
                Name &= Utility.ValidateString(Data, TelnoVan.TelnoVan.MatchType.Data)

                ZipFilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporaneo, "GENERIC", "", "", 0, "") & "\" & Name & ".zip"
                ' Any archive left in the temporary folder from an earlier run with the same name
                ' is removed before the new one is written.
                If File.Exists((ZipFilePath + "").Trim) Then
                    File.Delete((ZipFilePath + "").Trim)
                End If

                Zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression

                Dim ArrayAllegati As New ArrayList
                ' Nothing means the lookup failed, while an empty list is valid and leads to an
                ' archive with no entries.
                ArrayAllegati = RecuperaAllegatiRapportino(DBData, TestataRapportio.Chiave, Nothing)
                If ArrayAllegati Is Nothing Then
                    Throw New Exception("er_RecuperaAllegatiRapportino_" & TestataRapportio.Chiave)
                End If

                Dim Conta As New Hashtable
                Dim Info As FileInfo = Nothing
                Dim FileName As String = ""
                Dim OriginalFileName As String = ""
                Dim FileNameE As String = ""
                Dim TmpName As String = ""

                If ArrayAllegati.Count > 0 Then
                    Dim InputFile As String = ""
                    Dim AllegatoRapportino As New AllegatoRapportino
                    Dim CodiceDocumento As Integer = 0
                    For Fl As Integer = 0 To ArrayAllegati.Count - 1
                        CodiceDocumento = 0
                        InputFile = ""
                        AllegatoRapportino = CType(ArrayAllegati(Fl), AllegatoRapportino)
                        ' Attachments without a positive document code are skipped and add nothing
                        ' to the zip.
                        If AllegatoRapportino.CodiceDocumento > 0 Then
                            CodiceDocumento = AllegatoRapportino.CodiceDocumento
                        End If

                        If CodiceDocumento > 0 Then
                            Documento = Documentale.ProprietaDocumento(DBData, CodiceDocumento)
                            ' Once a document code is present, a missing document or an
                            ' unresolvable file path aborts the whole zip instead of skipping that
                            ' attachment.
                            If Documento.Codice <= 0 Then
                                Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)
                            End If
                            InputFile = GeneraUrlFile(DBData, Documento)
                            If (InputFile + "").Trim = "" Then
                                Throw New Exception("er_GeneraUrlFile_" & Documento.Codice)
                            End If
                        End If


                        If (InputFile + "").Trim <> "" Then
                            ' A resolved path whose file is not on disk is skipped without an
                            ' error.
                            If File.Exists((InputFile + "").Trim) Then
                                Dim Esito As Boolean = False
                                Try
                                    Info = New FileInfo(InputFile)
                                    FileName = Info.Name
                                    FileNameE = Info.Extension

                                    OriginalFileName = FileName
                                    ' Conta counts how many times each file name has been seen, so
                                    ' equal names get a numeric suffix. For example, three files
                                    ' named report.pdf become report.pdf, report(1).pdf and
                                    ' report(2).pdf.
                                    If Conta.ContainsKey(FileName) AndAlso Conta(FileName) > 0 Then ' Modificato il nome per duplicato file all'interno della stessa riunione
                                        '0 - Crea nome alternativo
                                        TmpName = (FileName.Replace(FileNameE, "") & "(" & Conta(FileName) & ")" & FileNameE)

                                        Conta(FileName) += 1

                                    Else ' copia il file modello locale 
                                        TmpName = FileName
                                        Conta.Add(FileName, 1)
                                    End If


                                    ' The file is copied into the temporary folder under its
                                    ' unique name, overwriting any earlier copy, so the zip entry
                                    ' carries that name.
                                    FileAppoggio = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporaneo, "GENERIC", "", "", 0, "") & "\" & TmpName
                                    File.Copy(InputFile, FileAppoggio, True) ' Sovrascrive le estensioni di PWDesk;

                                    ' The empty directory argument places each entry at the root
                                    ' of the archive.
                                    Zip.AddFile((FileAppoggio + "").Trim, "")
                                    ' The archive is saved after each added file, and any copy or
                                    ' zip error is logged here and turned into an exception that
                                    ' aborts the loop.
                                    Zip.Save((ZipFilePath + "").Trim)
                                    Esito = True
                                Catch ex As Exception
                                    Utility.LogRecord(ex, Login.Utente)
                                    Esito = False
                                End Try
                                If Esito = False Then
                                    Throw New Exception("er_zip.AddFile " & (InputFile + "").Trim & " KRapportino: " & TestataRapportio.Chiave)
                                End If
                            End If
                        End If
                    Next
                End If

                ' This final save also writes the archive when the report has no attachments to
                ' add.
                Zip.Save((ZipFilePath + "").Trim)
                Zip.Dispose()

            End Using

            ' The returned path points to the saved zip in the temporary folder; the copied
            ' attachment files are left there as well.
            Return (ZipFilePath + "").Trim

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Turns a document's storage reference into a local file path according to its path type,
    ''' returning an empty string when the file cannot be found or the type is not handled.
    ''' </summary>
    Private Function GeneraUrlFile(ByRef DBData As Odbc.OdbcConnection, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim FileName As String = ""

            ' Absolute and relative paths are used only when the file already exists. Database
            ' documents are extracted into the temporary folder, and PWArchivio documents are
            ' fetched through FunzioniDocumentale.
            Select Case Doc.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto
                    If Doc.File <> "" AndAlso File.Exists(Doc.File) Then
                        FileName &= Doc.File.ToString.Trim
                    End If
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    ' A relative path is resolved against Login.RootPath with a forward slash.
                    If Doc.File <> "" AndAlso File.Exists(Login.RootPath + "/" + Doc.File) Then
                        FileName = Login.RootPath + "/" + Doc.File.ToString.Trim
                    End If
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.Database
                    Dim TmpFile As String = Doc.File
                    ' Any earlier temporary copy with the same name is deleted before the document
                    ' content is written again.
                    Dim pathTemporaneo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporaneo, "GENERIC", "", "", 0, "") & "\" & TmpFile
                    If File.Exists(pathTemporaneo) Then
                        File.Delete(pathTemporaneo)
                    End If
                    If Documentale.RecuperaFileFromDatabase(Doc.Codice, pathTemporaneo) = False Then
                        Throw New Exception("er_RecuperaFileFromDatabase")
                    End If
                    FileName = pathTemporaneo
                    Exit Select
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    Dim PathFileInArchivio As String = Documentale.RecuperaFileFromPWArchivio(DBData, Doc.Codice)
                    If (PathFileInArchivio + "").Trim = "" Then
                        Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    End If
                    FileName = PathFileInArchivio
                    Exit Select
            End Select

            ' An empty result is treated as an error by GeneraZipAllegatiRapportino.
            Return FileName
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "Materiali"


    ''' <summary>
    ''' Maps the row at the enumerator's current position into a MaterialeRapportino by column name.
    ''' MoveNext must already have been called, and any read or conversion error gives an empty
    ''' structure.
    ''' </summary>
    Public Function RiempiStrutturaMaterialeRapportino(ByVal RigheDati As System.Collections.IEnumerator) As MaterialeRapportino
        Try
            Return New MaterialeRapportino With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveRapportino = RigheDati.Current("CHIAVERAPPORTINO"),
                .MaterialeInserito = RigheDati.Current("MATERIALEINSERITO"),
                .QtaInserita = RigheDati.Current("QTAINSERITA"),
                .UMInserita = RigheDati.Current("UMINSERITA"),
                .Prodotto = RigheDati.Current("PRODOTTO"),
                .Qta = RigheDati.Current("QTA"),
                .UM = RigheDati.Current("UM"),
                .UtenteCreazione = RigheDati.Current("UTENTECREAZIONE"),
                .DataCreazione = RigheDati.Current("DATACREAZIONE")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New MaterialeRapportino
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection just to read one material row and returns an empty structure on failure.
    ''' </summary>
    Public Function RecuperaMaterialeRapportino(ByVal Chiave As Integer) As MaterialeRapportino
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As MaterialeRapportino = RecuperaMaterialeRapportino(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New MaterialeRapportino
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaMaterialeRapportino(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As MaterialeRapportino
        Try
            Return RecuperaMaterialeRapportino(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New MaterialeRapportino
        End Try
    End Function
    ''' <summary>
    ''' Reads the material row with key Chiave, using the transaction only when one is supplied, so
    ''' the same code serves plain reads and reads inside an open transaction.
    ''' </summary>
    Public Function RecuperaMaterialeRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As MaterialeRapportino
        Try
            Dim StrSql As String = "SELECT * FROM dt_rapportini_mat WHERE CHIAVE=" & Chiave
            Dim Cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Dim DbReader As New Odbc.OdbcDataAdapter(Cmd)
            Dim Recset As New DataTable
            DbReader.Fill(Recset)
            Dim RigheDati As System.Collections.IEnumerator
            RigheDati = Recset.Rows.GetEnumerator()
            Dim Risultato As New MaterialeRapportino

            ' If several rows were returned the last one wins; with no rows the result stays an
            ' empty MaterialeRapportino.
            While RigheDati.MoveNext
                Risultato = RiempiStrutturaMaterialeRapportino(RigheDati)
            End While
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New MaterialeRapportino
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection and returns all material rows of report ChiaveRapportino, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function RecuperaListaMaterialeRapportino(ByVal ChiaveRapportino As Integer) As List(Of MaterialeRapportino)
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As List(Of MaterialeRapportino) = RecuperaListaMaterialeRapportino(DBdata, ChiaveRapportino)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaMaterialeRapportino(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRapportino As Integer) As List(Of MaterialeRapportino)
        Try
            Return RecuperaListaMaterialeRapportino(DBdata, Nothing, ChiaveRapportino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An empty list means the report has no materials, while Nothing means the query or mapping
    ''' failed.
    ''' </summary>
    Public Function RecuperaListaMaterialeRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRapportino As Integer) As List(Of MaterialeRapportino)
        Try
            Dim StrSql As String = "SELECT * FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO=" & ChiaveRapportino
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)
            Dim Risultato As New List(Of MaterialeRapportino)

            While RigheDati.MoveNext
                Risultato.Add(RiempiStrutturaMaterialeRapportino(RigheDati))
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a material line inside its own transaction and commits only when the transactional
    ''' overload returns a positive key. It returns that key, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciMaterialeRapportino(ByVal ChiaveRapportino As Integer, ByVal MaterialeInserito As String, ByVal QtaInserita As Decimal, ByVal UMInserita As String,
                                      ByVal Prodotto As String, ByVal Qta As Decimal, ByVal UM As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciMaterialeRapportino(DBdata, DBdataTran, ChiaveRapportino, MaterialeInserito, QtaInserita, UMInserita, Prodotto, Qta, UM)

            If Chiave <= 0 Then
                Throw New Exception("Er_Insert")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


#End Region


End Class
