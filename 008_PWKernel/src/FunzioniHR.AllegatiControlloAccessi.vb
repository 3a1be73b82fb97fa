' Reads, adds, updates and removes employee attachment rows in an_hr_dipendenti_all, keeping each
' row in step with a document stored through FunzioniDocumentale, and reads employee
' access-control data from an_hr_dip_coac. Most operations come in up to three overloads: one
' opens its own company connection (and, for insert and delete, an archive connection with its own
' transactions), one takes an open connection and passes a Nothing transaction, and one does the
' work inside the caller's connection and transaction. Writers never commit inside the innermost
' overload; the outer one owns commit and rollback. Every failure is logged and turned into
' Nothing, False or -1 rather than rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Opens a company-database connection only for this call and hands it to the transactional
    ''' overload with no transaction.
    ''' </summary>
    Public Function RecuperaAllegatoDaCodDocumento(CodDipendente As String, CodDocumento As Integer) As Allegato
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaAllegatoDaCodDocumento = RecuperaAllegatoDaCodDocumento(DBData, Nothing, CodDipendente, CodDocumento)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoDaCodDocumento = Nothing
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection on every path,
            ' including an exception thrown after Open.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegatoDaCodDocumento(ByRef DBdata As OdbcConnection, CodDipendente As String, CodDocumento As Integer) As Allegato
        Try
            RecuperaAllegatoDaCodDocumento = RecuperaAllegatoDaCodDocumento(DBdata, Nothing, CodDipendente, CodDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoDaCodDocumento = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the attachment whose document code matches, or Nothing when no row matches or the
    ''' query fails.
    ''' </summary>
    Public Function RecuperaAllegatoDaCodDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodDipendente As String, CodDocumento As Integer) As Allegato
        Try
            Dim strSql As String

            ' Rows with a null or empty DITTA match for every company, so an attachment saved
            ' without a company is found as well as one saved under Login.Azienda.
            strSql = "SELECT * FROM an_hr_dipendenti_all WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICEDIPENDENTE = '" & Utility.ValidateString(Trim(CodDipendente), 4) & "' AND CODICEDOCUMENTO=" & CodDocumento
            Dim DB As OdbcDataReader = Utility.GetOdbcDataReader(DBdata, DBdataTran, strSql)
            ' A Nothing reader is turned into an exception so that the query text reaches the log.
            If DB Is Nothing Then Throw New Exception("er_GetOdbcDataReader_" & strSql)

            RecuperaAllegatoDaCodDocumento = Nothing
            ' If several rows match, each one overwrites the result, so the last row read is
            ' returned.
            Do While DB.Read
                RecuperaAllegatoDaCodDocumento = RiempiStrutturaAllegatoDipendente(DB)
            Loop

            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoDaCodDocumento = Nothing
        End Try
    End Function

    Public Function RecuperaAllegati(CodiceDipendente As String, TipoDocumento As String, CategoriaAllegato As CategoriaAllegato) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaAllegati = RecuperaAllegati(DBData, Nothing, CodiceDipendente, TipoDocumento, CategoriaAllegato)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegati = Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, CodiceDipendente As String, TipoDocumento As String, CategoriaAllegato As CategoriaAllegato) As ArrayList
        Try
            RecuperaAllegati = RecuperaAllegati(DBdata, Nothing, CodiceDipendente, TipoDocumento, CategoriaAllegato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegati = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the filter step by step, then maps each row into an Allegato and adds it to the
    ''' returned ArrayList.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceDipendente As String, TipoDocumento As String, CategoriaAllegato As CategoriaAllegato) As ArrayList
        Try
            Dim strSql As String

            ' Here DITTA must equal the current company exactly, so rows with a null or empty
            ' company, which RecuperaAllegatoDaCodDocumento does accept, are not listed.
            strSql = "SELECT * FROM an_hr_dipendenti_all WHERE DITTA='" & Login.Azienda & "' AND CODICEDIPENDENTE='" & Utility.ValidateString(CodiceDipendente, 4) & "'"
            ' A type that is empty or only spaces adds no filter, so every type is returned.
            If Trim(TipoDocumento) <> "" Then
                strSql += " AND TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento, 4) & "'"
            End If
            ' CategoriaAllegato.Nessuno means any category; any other value is written into the
            ' SQL as its numeric enum value.
            If CategoriaAllegato <> CategoriaAllegato.Nessuno Then
                strSql += " AND CATEGORIA = " & CategoriaAllegato
            End If

            Dim DB As OdbcDataReader = Utility.GetOdbcDataReader(DBdata, DBdataTran, strSql)
            If DB Is Nothing Then Throw New Exception("er_GetOdbcDataReader_" & strSql)

            ' No matching rows gives an empty list, while an error gives Nothing, so callers can
            ' tell the two apart.
            RecuperaAllegati = New ArrayList
            Do While DB.Read
                Dim Allegato As Allegato = RiempiStrutturaAllegatoDipendente(DB)
                RecuperaAllegati.Add(Allegato)
            Loop

            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegati = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the company and archive databases, each with its own transaction, because the inner
    ''' overload writes to both.
    ''' </summary>
    Public Function InserisciAllegato(CodiceDipendente As String, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String, AllegatoDaInviarePerMail As Boolean, Categoria As CategoriaAllegato, Note As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' DataDocumento arrives as a String and is converted to the Integer parameter of the
            ' inner overload at this call; a value that cannot be converted throws and the method
            ' returns False.
            If Not InserisciAllegato(DBData, DBdataTran, DBArchivio, DBArchivioTran, CodiceDipendente, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, AllegatoDaInviarePerMail, Categoria, Note) Then Throw New Exception("er_InserisciAllegato")

            ' The two commits are separate and run in this order: archive first, then company
            ' database, so company rows never point to an unsaved document.
            DBArchivioTran.Commit()
            ' Clearing the variable right after Commit keeps the Catch block from calling Rollback
            ' on a transaction that is already committed, for example when the company commit
            ' fails after the archive one succeeded.
            DBArchivioTran = Nothing
            DBdataTran.Commit()
            DBdataTran = Nothing

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            ' Only transactions still not committed are rolled back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks that the employee exists, saves the uploaded file as an archive document, sets its
    ''' search filters, then inserts the attachment row that points to it. All work runs in the two
    ''' transactions passed in, and nothing is committed here.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, CodiceDipendente As String, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As Integer, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String, AllegatoDaInviarePerMail As Boolean, Categoria As CategoriaAllegato, Note As String) As Boolean
        Try
            ' A blank Codice in the returned record means the employee was not found, so nothing
            ' is saved.
            If Trim(PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodiceDipendente).Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodiceDipendente)

            Dim FAllegati As New FunzioniDocumentale(Login)
            ' Concatenating with "" turns a Nothing file name into an empty string, so the string
            ' calls below never run on Nothing.
            Dim OrUploadedFile As String = OriginalUploadedFile & ""
            ' The extension is taken from the last "." onward, so "C:\docs\cv.pdf" gives ".pdf". A
            ' name with no "." after the last "\" gets an empty extension.
            Dim Estensione As String = If(OrUploadedFile.LastIndexOf(".") > OrUploadedFile.LastIndexOf("\"), OrUploadedFile.Substring(OrUploadedFile.LastIndexOf("."), OrUploadedFile.Length - OrUploadedFile.LastIndexOf(".")), "")
            ' Keeps only the part after the last "\", so "C:\docs\cv.pdf" gives "cv.pdf"; with no
            ' "\" LastIndexOf returns -1 and the whole name is kept.
            Dim Descrizione As String = OrUploadedFile.ToString.Substring(OrUploadedFile.LastIndexOf("\") + 1)
            ' FileTemporaneo holds the temporary path in encrypted form; only the decrypted path
            ' is passed to SalvaFile.
            Dim PercorsoFileTemporaneo As String = Utility.DecryptData(FileTemporaneo)

            'SALVATAGGIO ALLEGATO
            Dim CodiceDocumento As Long = FAllegati.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Descrizione, PercorsoFileTemporaneo, 0, DescrizioneAllegato, TipoDocumento & "", NumeroDocumento, "HR", CodiceDipendente, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceDipendente, 0)
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")
            If Not FAllegati.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, CodiceDipendente, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' InserisciRigaAllegato returns the new row key or -1, so any value of 0 or less means
            ' the row was not written.
            If InserisciRigaAllegato(DBdata, DBdataTran, CodiceDipendente, CodiceDocumento, DescrizioneAllegato, TipoDocumento, Categoria, Note) <= 0 Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one attachment row for the employee and returns its CHIAVE, or -1 on any failure. It
    ''' must run on the caller's connection and transaction so that the read-back of the key sees
    ''' the row just inserted.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceDipendente As String, CodiceDocumento As Integer, DescrizioneAllegato As String, TipoDocumento As String, Categoria As CategoriaAllegato, Note As String) As Integer
        Try
            'INSERIMENTO RIGA
            Dim StrSqlINSERT As String = "INSERT INTO an_hr_dipendenti_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEDIPENDENTE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO,CATEGORIA,NOTE)"
            ' USERINUSE is set to the session ID; the key lookup below relies on this value to
            ' find the row again.
            StrSqlINSERT &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the INSERT as the table-wide maximum plus one, so with a
            ' highest CHIAVE of 41 the new row gets 42, and an empty table gives 1.
            StrSqlINSERT &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_dipendenti_all AS NEWK),"
            StrSqlINSERT &= "'" & Utility.ValidateString(CodiceDipendente, 4) & "',"
            StrSqlINSERT &= CodiceDocumento & ","
            StrSqlINSERT &= "'" & Utility.ValidateString(DescrizioneAllegato, 4) & "',"
            StrSqlINSERT &= "'" & Utility.ValidateString(TipoDocumento, 4) & "',"
            StrSqlINSERT &= Categoria & ","
            StrSqlINSERT &= "'" & Utility.ValidateString(Note, 10) & "')"

            Dim TotRighe As Integer
            Dim Comando As New OdbcCommand(StrSqlINSERT, DBdata, DBdataTran)
            TotRighe = Comando.ExecuteNonQuery

            ' Anything other than exactly one affected row is treated as failure.
            If TotRighe <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            'RECUPERO l'ULTIMA CHIAVE UTILIZZATA PER IL DIPENDENTE E IL DOCUMENTO INSERITO
            StrSqlINSERT = "SELECT MAX(CHIAVE) FROM an_hr_dipendenti_all WHERE USERINUSE = '" & Login.SessionID & "'"
            Comando = New OdbcCommand(StrSqlINSERT, DBdata, DBdataTran)
            Dim sChiave As String = Comando.ExecuteScalar
            Dim iChiave As Integer = 0
            ' A null result, a value that is not an integer, or a key of 0 or less is treated as
            ' failure.
            If sChiave Is DBNull.Value OrElse Not Integer.TryParse(Trim(sChiave), iChiave) OrElse iChiave <= 0 Then Throw New Exception("er_" & StrSqlINSERT)

            Return iChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only the company database is opened here, with a single transaction, because the row update
    ''' and the document-attribute update both go through DBData.
    ''' </summary>
    Public Function ModificaAllegato(CodDipendente As String, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, Note As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            ' DataDocumento is a String here and is converted to the Integer Data parameter at
            ' this call.
            If Not ModificaRigaAllegato(DBData, DBdataTran, CodDipendente, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento, Note) Then Throw New Exception("er_ModificaRigaAllegato")

            DBdataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks that the linked document exists, updates the descriptive fields of the attachment
    ''' row, then updates the document's attributes, including number and date, which are not stored
    ''' on the row. The document's original holder is passed back unchanged. Both writes run in the
    ''' caller's transaction.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodDipendente As String, ChiaveAllegato As Integer, ChiaveDocumento As Integer, Descrizione As String, Tipo As String, Numero As String, Data As Integer, Note As String) As Boolean
        Try
            Dim FAllegati As New FunzioniDocumentale(Login)

            'RECUPERO IL DOCUMENTO ORIGINALE
            Dim DocOrigine As FunzioniDocumentale.DocumentProperty = FAllegati.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            ' A Codice of 0 or less means the document was not found; this check runs before any
            ' row is changed.
            If DocOrigine.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)

            'AGGIORNAMENTO RIGA
            Dim strSql As String = "UPDATE an_hr_dipendenti_all SET"
            strSql &= " PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE='" & Login.Utente & "',"
            strSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, 4) & "',"
            strSql &= " TIPODOCUMENTO='" & Utility.ValidateString(Tipo, 4) & "',"
            strSql &= " NOTE='" & Utility.ValidateString(Note, 10) & "'"
            ' The row is chosen by CHIAVE alone.
            strSql &= " WHERE CHIAVE = " & ChiaveAllegato
            Dim TotRighe As Integer
            Dim Comando As New OdbcCommand(strSql, DBdata, DBdataTran)
            TotRighe = Comando.ExecuteNonQuery

            ' The update must touch exactly one row, so a key with no row fails before the
            ' document attributes are changed.
            If TotRighe <> 1 Then Throw New Exception("er_modificarigaallegato")

            'SALVATAGGIO ALLEGATO
            If Not FAllegati.ModificaAttributiFile(DBdata, DBdataTran, DocOrigine.Codice, Tipo, Numero, Data, Descrizione, DocOrigine.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & DocOrigine.Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens both databases with transactions for the full delete. Unlike the insert, it commits
    ''' the company database first and then the archive.
    ''' </summary>
    Public Function EliminaAllegato(Chiave As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegato(DBData, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")

            DBdataTran.Commit()
            ' Cleared after commit so that, if the archive commit then fails, the Catch block
            ' rolls back only the archive transaction.
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's company transaction but opens, commits and closes its own archive
    ''' transaction. The archive change is therefore committed here, whether or not the caller later
    ''' commits or rolls back DBdataTran.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As String) As Boolean
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")

            DBArchivioTran.Commit()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes in this order: attachment row, archive document, then the employee's CV link if it
    ''' pointed to that document. All steps use the transactions passed in, and any failure returns
    ''' False so that the caller can roll back.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As String) As Boolean
        Try
            Dim iChiave As Integer = 0
            ' The key is trimmed and parsed, so " 42 " becomes 42, while "abc", an empty string or
            ' Nothing fails.
            If Not Integer.TryParse(Trim(Chiave & ""), iChiave) Then Throw New Exception("er_Chiave_" & Chiave)

            'RECUPERO DATI ALLEGATO
            Dim INFAllegato As Allegato = RecuperaAllegato(DBdata, DBdataTran, iChiave.ToString)
            ' A Chiave of 0 or less in the result is treated as no attachment found.
            If INFAllegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato_" & Chiave)

            'ELIMINAZIONE RIGA ALLEGATO
            Dim aCampi As New Collections.Specialized.StringCollection
            aCampi.Add("CHIAVE=" & iChiave)
            ' Each entry in aCampi is a condition of the form "FIELD=value"; a result of 0 or less
            ' means nothing was deleted.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_hr_dipendenti_all", aCampi, True) <= 0 Then Throw New Exception("er_delete_an_hr_dipendenti_all" & Chiave)

            'ELIMINAZIONE ALLEGATO
            Dim FAllegati As New FunzioniDocumentale(Login)
            ' The archive document is removed through both connections, using the document code
            ' saved from the row before it was deleted.
            If Not FAllegati.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, INFAllegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            'VERIFICA SE L'ALLEGATO ELIMINATO ERA IL CV DEL DIPENDENTE
            Dim DatiCVDip As DatiCVDipendente = PrelevaAnagraficaDatiCV(DBdata, DBdataTran, INFAllegato.CodiceDipendente)
            ' A blank Codice means the employee has no CV record, so there is no link to check.
            If Trim(DatiCVDip.Codice) <> "" Then
                'SE DOC_CV = CHIAVEDOCUMENTO, VIENE ELIMINATO IL LEGAME AL DOCUMENTO
                If DatiCVDip.KDocCV = INFAllegato.CodiceDocumento Then
                    ' Passing 0 removes the CV's link to a document, so the CV never points to the
                    ' deleted file.
                    If Not LegaDatiCVDocCV(DBdata, DBdataTran, INFAllegato.CodiceDipendente, 0) Then Throw New Exception("er_LegaDatiCVDocCV_" & INFAllegato.CodiceDipendente)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the columns of the current DataRow of the enumerator into a DatiControlloAccessi; the
    ''' caller must already have moved the enumerator onto a row. A column value that CType cannot
    ''' convert, such as a database null, makes the method log the error and return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDatiControlloAccessi(RigheDati As Collections.IEnumerator) As DatiControlloAccessi
        Try
            Dim RetDati As New DatiControlloAccessi
            RetDati.CodDipendente = CType(RigheDati.Current("CODDIPENDENTE"), String)
            RetDati.Badge1 = CType(RigheDati.Current("BADGE1"), String)
            RetDati.Badge2 = CType(RigheDati.Current("BADGE2"), String)
            RetDati.BadgeHex1 = CType(RigheDati.Current("BADGEHEX1"), String)
            RetDati.BadgeHex2 = CType(RigheDati.Current("BADGEHEX2"), String)
            RetDati.Squadra = CType(RigheDati.Current("SQUADRA"), String)
            RetDati.CodiceUUID = CType(RigheDati.Current("UUID"), String)
            ' RESPONSABILESEDE is converted to Boolean, so a numeric column value becomes False
            ' for 0 and True for any other number.
            RetDati.ResponsabileSede = CType(RigheDati.Current("RESPONSABILESEDE"), Boolean)
            RetDati.ListaSedi = CType(RigheDati.Current("LISTASEDI"), String)

            Return RetDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company connection for the lookup and closes it in Finally.
    ''' </summary>
    Public Function RecuperaDatiControlloAccesso(Dipendente As String) As DatiControlloAccessi
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaDatiControlloAccesso = RecuperaDatiControlloAccesso(DBData, Nothing, Dipendente)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiControlloAccesso = Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaDatiControlloAccesso(ByRef DBData As OdbcConnection, Dipendente As String) As DatiControlloAccessi
        Try
            RecuperaDatiControlloAccesso = RecuperaDatiControlloAccesso(DBData, Nothing, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiControlloAccesso = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the access-control data of one employee, or Nothing when no row matches or an error
    ''' occurs.
    ''' </summary>
    Public Function RecuperaDatiControlloAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String) As DatiControlloAccessi
        Try
            Dim sSQL As String = ""

            ' As for attachments, rows with a null or empty DITTA match for any company, as well
            ' as rows of the current company.
            sSQL = "SELECT * FROM an_hr_dip_coac WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODDIPENDENTE = '" & Utility.ValidateString(Trim(Dipendente), 4) & "'"
            Dim Righe As Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            RecuperaDatiControlloAccesso = Nothing
            ' Each matching row overwrites the result, so the last row read is returned; if a row
            ' fails to map, the result for that row is Nothing.
            Do While Righe.MoveNext
                RecuperaDatiControlloAccesso = RiempiStrutturaDatiControlloAccessi(Righe)
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiControlloAccesso = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a company connection for the badge lookup and passes it, with a Nothing transaction,
    ''' to the three-argument overload.
    ''' </summary>
    Public Function RecuperaDatiControlloAccessoDaBadge(Badge As String) As DatiControlloAccessi
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaDatiControlloAccessoDaBadge = RecuperaDatiControlloAccessoDaBadge(DBData, Nothing, Badge)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiControlloAccessoDaBadge = Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaDatiControlloAccessoDaBadge(ByRef DBData As OdbcConnection, Badge As String) As DatiControlloAccessi
        Try
            RecuperaDatiControlloAccessoDaBadge = RecuperaDatiControlloAccessoDaBadge(DBData, Nothing, Badge)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDatiControlloAccessoDaBadge = Nothing
        End Try
    End Function

End Class
