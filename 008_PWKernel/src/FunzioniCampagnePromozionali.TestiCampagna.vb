' Manages the promotional campaign texts and restores a gadget detail row. Each row of
' dt_promo_testo ties a campaign, a language and a kind, 'A' for Attuale or 'T' for Temporaneo, to
' a document saved through FunzioniDocumentale. Public overloads without connection arguments open
' their own connections and transactions, call the overload that takes them, then commit on
' success or roll back on failure. The inner overloads log any error and return a sentinel (False,
' -1 or an empty TestoCampagna) instead of throwing. Reads go through RecuperaTestoCampagna and
' RiempiStrutturaTestoCampagna, and inserts and the release of the temporary text write files
' before registering them.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniCampagnePromozionali
#Region "Funzioni Gestione Gadget In Omaggio Dettaglio Campagna"
    ''' <summary>
    ''' Runs inside the caller's transaction and does not commit. It asks Utility.SetFlag to act on
    ''' column STATO of the dt_promo_dett_omag row filtered by CHIAVE, passing an empty string as
    ''' the second argument.
    ''' </summary>
    Public Function RipristinaGadgetInOmaggioDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Esito As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_promo_dett_omag", "", "STATO", New System.Collections.Specialized.StringCollection From {"CHIAVE=" & Chiave})
            ' Any result other than 1 from SetFlag counts as failure and is turned into False by
            ' the Catch.
            If Esito <> 1 Then Throw New Exception("er_RipristinaGadgetInOmaggioDettaglioCampagna")

            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
#Region "Funzioni Modifiche Testo Campagna Promozionale"
    ''' <summary>
    ''' Reads only RigheDati.Current, so the caller must already have called MoveNext and got True.
    ''' The enumerator is never advanced here.
    ''' </summary>
    Private Function RiempiStrutturaTestoCampagna(ByRef RigheDati As IEnumerator(Of DataRow)) As TestoCampagna
        Try
            Dim TestoCampagnaTemp As TestoCampagna = New TestoCampagna()
            ' CBool, CStr and CInt fail on a DBNull in these columns. That sends control to the
            ' Catch, which logs the error and returns an empty structure.
            TestoCampagnaTemp.Inuse = CBool(RigheDati.Current("INUSE"))
            TestoCampagnaTemp.UserInuse = CStr(RigheDati.Current("USERINUSE"))
            TestoCampagnaTemp.PrgInuse = CStr(RigheDati.Current("PRGINUSE"))
            TestoCampagnaTemp.Chiave = CInt(RigheDati.Current("CHIAVE"))
            TestoCampagnaTemp.ChiaveCampagna = CInt(RigheDati.Current("CHIAVECAMPAGNA"))
            ' Concatenating with "" turns a DBNull into an empty string, and the value is trimmed
            ' and upper-cased, so "a " maps to Attuale. Any value other than A or T leaves
            ' TipoTesto as a new TestoCampagna has it.
            Select Case (RigheDati.Current("ATT_TEMP") & "").ToString.Trim.ToUpper
                Case "A"
                    TestoCampagnaTemp.TipoTesto = TipoTestoCampagna.Attuale
                Case "T"
                    TestoCampagnaTemp.TipoTesto = TipoTestoCampagna.Temporaneo
            End Select
            TestoCampagnaTemp.Lingua = CStr(RigheDati.Current("LINGUA"))
            TestoCampagnaTemp.CodiceDocumento = CInt(RigheDati.Current("CODICEDOCUMENTO"))
            ' Unlike the other columns, IMMAGINIALLEGATE is concatenated with "" first, so a NULL
            ' image list becomes an empty string instead of an error.
            TestoCampagnaTemp.ImmaginiAllegate = CStr(RigheDati.Current("IMMAGINIALLEGATE") & "")
            Return TestoCampagnaTemp

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            ' Callers test Chiave <= 0 to detect a lookup that produced no usable row.
            Return New TestoCampagna()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a text by its own CHIAVE using a private connection with no transaction. The
    ''' Finally closes the connection if the Try path threw before closing it.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByVal ChiaveTesto As Integer) As TestoCampagna
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Valore As TestoCampagna = RecuperaTestoCampagna(DBData, Nothing, ChiaveTesto)

            DBData.Close()
            Return Valore
        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByRef DBdata As OdbcConnection, ByVal ChiaveTesto As Integer) As TestoCampagna
        Try
            Dim Valore As TestoCampagna = RecuperaTestoCampagna(DBdata, Nothing, ChiaveTesto)
            Return Valore
        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        End Try
    End Function

    ''' <summary>
    ''' Core lookup by text key. ChiaveTesto is an Integer, so only digits reach the SQL. If no row
    ''' matches, the empty TestoCampagna created before the loop is returned. If several rows match,
    ''' the last one enumerated wins.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTesto As Integer) As TestoCampagna
        Try
            Dim Testo As String = "SELECT * FROM dt_promo_testo WHERE CHIAVE=" & ChiaveTesto
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Testo, Nothing)
            ' A Nothing enumerator means the query could not be run. The SQL text is put into the
            ' exception message so it ends up in the log.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Testo)
            Dim TestoCampagnaTemp As TestoCampagna = New TestoCampagna()
            While Righe.MoveNext()
                TestoCampagnaTemp = RiempiStrutturaTestoCampagna(Righe)
            End While
            Return TestoCampagnaTemp

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup by campaign, language and kind, on a private connection that the Finally always
    ''' closes.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByVal ChiaveCampagna As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoCampagna) As TestoCampagna
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Valore As TestoCampagna = RecuperaTestoCampagna(DBData, Nothing, ChiaveCampagna, Lingua, TipoTesto)

            DBData.Close()
            Return Valore
        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on the caller's open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByRef DBdata As OdbcConnection, ByVal ChiaveCampagna As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoCampagna) As TestoCampagna
        Try
            Dim Valore As TestoCampagna = RecuperaTestoCampagna(DBdata, Nothing, ChiaveCampagna, Lingua, TipoTesto)
            Return Valore
        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        End Try
    End Function

    ''' <summary>
    ''' Core lookup by campaign, language and kind, which the modify, delete and release operations
    ''' use to find their row.
    ''' </summary>
    Public Function RecuperaTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal Lingua As String, ByVal TipoTesto As TipoTestoCampagna) As TestoCampagna
        Try
            Dim TestoCampagnaTemp As TestoCampagna = New TestoCampagna()
            Dim Testo As String = "SELECT * FROM dt_promo_testo WHERE CHIAVECAMPAGNA=" & ChiaveCampagna
            ' A null Lingua becomes an empty string, and single quotes are doubled, so O'X is sent
            ' as LINGUA='O''X'.
            Testo &= " AND LINGUA='" & If(Lingua, "").Replace("'", "''") & "'"
            ' Only Attuale and Temporaneo add an ATT_TEMP filter. For any other TipoTesto both
            ' kinds match, and the last row enumerated is returned.
            Select Case TipoTesto
                Case TipoTestoCampagna.Attuale
                    Testo &= " AND ATT_TEMP='A'"
                Case TipoTestoCampagna.Temporaneo
                    Testo &= " AND ATT_TEMP='T'"
            End Select
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Testo, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Testo)
            While Righe.MoveNext()
                TestoCampagnaTemp = RiempiStrutturaTestoCampagna(Righe)
            End While
            Return TestoCampagnaTemp

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return New TestoCampagna()
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for inserting a text. It opens the company database and the archive database, each
    ''' with its own transaction, because the document save writes through both. The inserted text
    ''' starts with an empty image list, and the new text key is returned, or -1 on failure.
    ''' </summary>
    Public Function InserisciTestoCampagna(ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String, ByVal TestoDocumento As Object) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            Dim Chiave As Integer = InserisciTestoCampagna(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveCampagna, TipoTesto, Lingua, CStr(TestoDocumento), "")
            ' The inner overload signals failure with a key <= 0 instead of throwing, so the
            ' failure is converted to an exception here to reach the rollback.
            If Chiave <= 0 Then Throw New Exception("er_InserisciTestoCampagna")

            DBDataTran.Commit()
            ' Clearing the company transaction after its commit stops the Catch from rolling back
            ' a committed transaction if the archive commit then throws.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return Chiave

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner insert working inside the caller's two transactions. It writes the decoded text to a
    ''' temporary file, saves it as a document through SalvaFile, then adds the dt_promo_testo row
    ''' that points to that document. It returns the new CHIAVE, or -1 after logging.
    ''' </summary>
    Public Function InserisciTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String, ByVal TestoDocumento As String, ByVal ElencoImmagini As String) As Integer
        Try
            Dim Funzioni As FunzioniDocumentale = New FunzioniDocumentale(Login)

            ' The language goes through ValidateString with AlphabeticOnly before becoming part of
            ' a file name.
            Dim LinguaFile As String = Utility.ValidateString(If(Lingua IsNot Nothing, Lingua, ""), TelnoVan.TelnoVan.MatchType.AlphabeticOnly)
            ' Target document name under the campaign's TESTOPROMO path. For example, an Attuale
            ' text in language IT ends in TestoA_IT.txt, and a Temporaneo one ends in
            ' TestoT_IT.txt.
            Dim NomeFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.App, "TESTOPROMO", "PROMO", CStr(ChiaveCampagna), 0, "") & "Testo" & If(TipoTesto = TipoTestoCampagna.Attuale, "A", "T") & "_" & LinguaFile & ".txt"
            ' The temporary file in the GENERIC download path is stamped with the time to the
            ' second in the form yyMMddHHmmss.
            Dim NomeFileTemp As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectDownload, "GENERIC", "", "", 0, "") & "Temp" & DateTime.Now.ToString("yyMMddHHmmss") & ".txt"

            Using WriterFile As StreamWriter = New StreamWriter(NomeFileTemp)
                ' The text arrives URL-encoded and is decoded before writing, so "a%20b" or "a+b"
                ' is stored as "a b". The Using block closes the file before SalvaFile reads it.
                WriterFile.Write(System.Web.HttpUtility.UrlDecode(TestoDocumento))
            End Using

            ' Inserimento documento
            ' ---------------------
            Dim CodiceDocumento As Integer = Funzioni.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, NomeFileTemp, 0, "Testo campagna promozionale", "TESTOCAMPAGNAPROM", "", "CAMPAGNAPROMOZIONALE", CStr(ChiaveCampagna), Login.Utente, 0, "txt", CInt(DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            If CodiceDocumento <= 0 Then Throw New Exception("er_SalvaFile")

            ' Inserimento Testo Campagna
            ' --------------------------
            Dim Chiave As Integer = 1
            ' The next key is MAX(CHIAVE)+1, read within the caller's transaction. If the table is
            ' empty, MAX returns NULL, the concatenation gives "", and Chiave stays 1. If the
            ' maximum is 17, the new key is 18.
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_promo_testo"
            Dim DBCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim MAXCHIAVE As String = DBCommand.ExecuteScalar() & ""
            If MAXCHIAVE <> "" Then Chiave = Integer.Parse(MAXCHIAVE) + 1

            ' The new row starts unlocked (INUSE 0, with empty USERINUSE and PRGINUSE) and with an
            ' empty STATO. PWDATA is taken from the database's CURRENT_TIMESTAMP.
            SQLString = "INSERT INTO dt_promo_testo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,CHIAVECAMPAGNA,ATT_TEMP,LINGUA,CODICEDOCUMENTO,IMMAGINIALLEGATE)"
            SQLString &= " VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.AlphabeticOnly) & "','',"
            SQLString &= Chiave & ","
            SQLString &= ChiaveCampagna & ","
            ' ATT_TEMP receives 'A' or 'T' according to the kind, matching the filter used by the
            ' lookup.
            If TipoTesto = TipoTestoCampagna.Attuale Then SQLString &= "'A',"
            If TipoTesto = TipoTestoCampagna.Temporaneo Then SQLString &= "'T',"
            SQLString &= "'" & Utility.ValidateString(If(Lingua IsNot Nothing, Lingua, ""), TelnoVan.TelnoVan.MatchType.AlphabeticOnly) & "',"
            SQLString &= CodiceDocumento & ","
            ' The image list is stored as given, with a null list becoming empty and single quotes
            ' doubled.
            SQLString &= "'" & If(ElencoImmagini, "").Replace("'", "''") & "')"
            DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim Righe As Integer = DBCommand.ExecuteNonQuery()
            ' Exactly one inserted row is required, and any other count is reported as a failure.
            If Righe <> 1 Then Throw New Exception("er_InserisciDettagliCampagna")

            Return Chiave

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Wrapper for modifying a text. Only the company database is opened, because the inner
    ''' overload just reads the rows and rewrites the file on disk.
    ''' </summary>
    Public Function ModificaTestoCampagna(ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String, ByVal TestoDocumento As Object) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaTestoCampagna(DBData, DBDataTran, ChiaveCampagna, TipoTesto, Lingua, CStr(TestoDocumento)) Then Throw New Exception("er_ModificaTestoCampagna")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the text for the campaign, language and kind, then reads its document properties to
    ''' get the file path, and overwrites that file with the decoded text. Neither the document
    ''' record nor the dt_promo_testo row is changed.
    ''' </summary>
    Public Function ModificaTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String, ByVal TestoDocumento As String) As Boolean
        Try
            Dim Funzioni As FunzioniDocumentale = New FunzioniDocumentale(Login)

            ' Recupero il testo della Campagna
            Dim TestoCampagnaTemp As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveCampagna, Lingua, TipoTesto)
            ' A key <= 0 means no text exists for this campaign, language and kind.
            If TestoCampagnaTemp.Chiave <= 0 Then Throw New Exception("er_RecuperaTestoCampagna")

            ' Recuperare il Documento
            Dim ProprietaDocumentoTemp As FunzioniDocumentale.DocumentProperty = Funzioni.ProprietaDocumento(DBdata, DBdataTran, CLng(TestoCampagnaTemp.CodiceDocumento))
            If ProprietaDocumentoTemp.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")
            Dim NomeFile As String = ProprietaDocumentoTemp.File
            ' A relative document path is resolved against Login.RootPath, so a stored path p
            ' becomes RootPath\p. An absolute path is used as stored.
            If ProprietaDocumentoTemp.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo Then NomeFile = Login.RootPath & "\" & ProprietaDocumentoTemp.File

            ' Modificare il Documento
            If File.Exists(NomeFile) Then
                Using WriterFile As StreamWriter = New StreamWriter(NomeFile)
                    WriterFile.Write(System.Web.HttpUtility.UrlDecode(TestoDocumento))
                End Using
            End If

            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for deleting a text. Both databases take part because the document removal goes
    ''' through the archive connection. The Finally closes the archive connection first, then the
    ''' company connection.
    ''' </summary>
    Public Function EliminaTestoCampagna(ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If Not EliminaTestoCampagna(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveCampagna, TipoTesto, Lingua) Then Throw New Exception("er_EliminaTestoCampagna")

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the document through EliminaFile first, then the dt_promo_testo row. If either step
    ''' fails, the method returns False so that the wrapper can roll back both transactions.
    ''' </summary>
    Public Function EliminaTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal TipoTesto As TipoTestoCampagna, ByVal Lingua As String) As Boolean
        Try
            ' Recupero il testo della campagna
            Dim TestoCampagnaTemp As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveCampagna, Lingua, TipoTesto)
            If TestoCampagnaTemp.Chiave <= 0 Then Throw New Exception("er_RecuperaTestoCampagna")

            ' Eliminare il Documento
            Dim Funzioni As FunzioniDocumentale = New FunzioniDocumentale(Login)
            If Not Funzioni.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, TestoCampagnaTemp.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            ' Eliminazione del testo della campagna
            Dim NumRighe As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_promo_testo", New System.Collections.Specialized.StringCollection From {"CHIAVE=" & TestoCampagnaTemp.Chiave}, True)
            ' The delete must affect exactly one row, the one whose key was just looked up.
            If NumRighe <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wrapper that promotes the temporary text of a campaign and language to the current one,
    ''' using both databases and their transactions.
    ''' </summary>
    Public Function RilasciaTestoCampagna(ByVal ChiaveCampagna As Integer, ByVal Lingua As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            Dim Ris As Boolean = RilasciaTestoCampagna(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveCampagna, Lingua)
            If Not Ris Then Throw New Exception("er_RilasciaTestoCampagna")

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' The Temporaneo text must exist, and its file path is resolved the same way as in
    ''' ModificaTestoCampagna. If an Attuale text exists, its document is overwritten with a copy of
    ''' the temporary file. Otherwise a new Attuale text is inserted with the temporary content and
    ''' the temporary text's image list. The temporary text itself is left in place.
    ''' </summary>
    Public Function RilasciaTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal Lingua As String) As Boolean
        Try
            Dim Funzioni As FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' Recupero il testo in Stato Temporaneo della Campagna
            Dim TestoCampagnaTem As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveCampagna, Lingua, TipoTestoCampagna.Temporaneo)
            If TestoCampagnaTem.Chiave <= 0 Then Throw New Exception("er_RecuperaTestoCampagna")

            ' Recuperare il Documento Temporaneo
            Dim ProprietaDocumentoTem As FunzioniDocumentale.DocumentProperty = Funzioni.ProprietaDocumento(DBdata, DBdataTran, CLng(TestoCampagnaTem.CodiceDocumento))
            If ProprietaDocumentoTem.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")
            Dim NomeFileTemp As String = ProprietaDocumentoTem.File
            If ProprietaDocumentoTem.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo Then NomeFileTemp = Login.RootPath & "\" & ProprietaDocumentoTem.File

            ' Recupero il testo in Stato Attuale della Campagna
            Dim TestoCampagnaAtt As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveCampagna, Lingua, TipoTestoCampagna.Attuale)

            ' Choosing the branch by the Attuale key decides whether the existing current document
            ' is overwritten or a new text row and document are created.
            If TestoCampagnaAtt.Chiave > 0 Then
                ' C'è un testo Attuale, lo sovrascrivo con una copia del testo temporaneo
                Dim NomeFileAttuale As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectDownload, "GENERIC", "", "", 0, "") & "Testo_" & DateTime.Now.ToString("yyMMddHHmmss") & ".txt"
                If File.Exists(NomeFileTemp) Then
                    ' Il file esiste
                    File.Copy(NomeFileTemp, NomeFileAttuale, True)
                End If
                ' Replaces the content of the current document with the copied file, marked with
                ' an absolute path type. The Nothing arguments are passed as they stand, and a
                ' returned code <= 0 counts as failure.
                Dim CodiceDocumentoAttuale As Integer = CInt(Funzioni.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CLng(TestoCampagnaAtt.CodiceDocumento), NomeFileAttuale, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.Assoluto))
                If CodiceDocumentoAttuale <= 0 Then Throw New Exception("er_SovraScriviFile")
            Else
                ' Non c'è un testo Attuale, lo creo
                Dim TestoDocumentoAttuale As String = ""
                ' Reads the temporary file line by line and rejoins the lines with
                ' Environment.NewLine, without a final line break. A file holding "a", newline,
                ' "b", newline therefore gives "a", newline, "b". A missing file yields an empty
                ' text.
                If File.Exists(NomeFileTemp) Then
                    Dim Lettore As StreamReader = File.OpenText(NomeFileTemp)
                    Dim Riga As String
                    Do While Lettore.Peek <> -1
                        Riga = Lettore.ReadLine()
                        TestoDocumentoAttuale &= Riga & If(Lettore.Peek <> -1, Environment.NewLine, "")
                    Loop
                    Lettore.Close()
                End If
                ' The text is URL-encoded because InserisciTestoCampagna URL-decodes what it
                ' receives, so the content survives the round trip unchanged.
                Dim Res As Integer = InserisciTestoCampagna(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveCampagna, TipoTestoCampagna.Attuale, Lingua, System.Web.HttpUtility.UrlEncode(TestoDocumentoAttuale), TestoCampagnaTem.ImmaginiAllegate)
                If Res <= 0 Then Throw New Exception("er_InserisciTestoCampagna")
            End If

            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that attaches an image to a text. It opens both databases with transactions, calls
    ''' the overload that takes them, and commits both on success or rolls both back after logging a
    ''' failure.
    ''' </summary>
    Public Function InserisciImmagineTestoCampagna(ByVal ChiaveTesto As Integer, ByVal TipoDocumento As String, ByVal OriginalPath As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If Not InserisciImmagineTestoCampagna(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveTesto, TipoDocumento, OriginalPath, FileTemporaneo) Then Throw New Exception("er_InserisciImmagineTestoCampagna")

            DBDataTran.Commit()
            ' The company transaction is cleared after its commit, so a failure in the archive
            ' commit rolls back only the archive transaction.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            'Scrive l'errore nel Log eventi
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

#End Region
End Class
