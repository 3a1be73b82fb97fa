Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniCampagnePromozionali

#Region " Allegati le Promozioni "

    ''' <summary>
    ''' Saves the uploaded image in the archive and appends its document code to the text's
    ''' IMMAGINIALLEGATE. Everything runs inside the caller's transactions and nothing is committed
    ''' here. On False the caller must roll back both, because the file may already be saved.
    ''' </summary>
    Public Function InserisciImmagineTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveTesto As Integer, ByVal TipoDocumento As String, ByVal OriginalPath As String, ByVal FileTemporaneo As String) As Boolean
        Try
            ' Prendo tutti i dati del testo campagna da aggiornare
            Dim DatiTestoCampagna As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveTesto)

            ' Controllo il risultato dell'operazione di recupero
            If DatiTestoCampagna.Chiave <= 0 Then Throw New Exception("er_RecuperaTestoCampagna")

            ' Creo il path da inserire in tabella
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The extension keeps its dot, so "foto.jpg" gives ".jpg". A name without a dot after
            ' the last backslash gets an empty extension.
            Dim Estensione As String = If(OriginalPath.LastIndexOf(".") > OriginalPath.LastIndexOf("\"), OriginalPath.Substring(OriginalPath.LastIndexOf("."), OriginalPath.Length - OriginalPath.LastIndexOf(".")), "")
            Dim NomeFileRelativo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Documentale, TipoDocumento, "", "", 0, "") & "Immagine_" & Date.Now.ToString("yyyyMMddHHmmss") & Estensione.ToString
            ' The temporary upload path arrives encrypted and is decrypted before the archive
            ' reads it.
            Dim FileName As String = Utility.DecryptData(FileTemporaneo)

            ' Aggiorno il path e gli dico di spostarlo sul file system
            Dim CodiceDocumento As Integer = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileRelativo, FileName, 0, "Immagine Testo Campagna", TipoDocumento & "", "", "TESTOCAMPAGNAPROMOZIONALE", ChiaveTesto, Login.Utente, 0, Estensione.Replace(".", ""), Date.Today.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            ' Only 0 is treated as a failure of SalvaFile.
            If CodiceDocumento = 0 Then Throw New Exception("er_InserisciImmagineTestoCampagna")

            ' E' il primo allegato?
            Dim List As String = ""
            ' IMMAGINIALLEGATE holds comma-separated document codes: "12,15" plus code 20 becomes
            ' "12,15,20", and an empty list becomes just "20".
            If (DatiTestoCampagna.ImmaginiAllegate & "").Trim <> "" Then
                List = DatiTestoCampagna.ImmaginiAllegate & "," & CodiceDocumento
            Else
                List = CodiceDocumento
            End If

            ' Aggiorno il codice documento 
            If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_testo", List, "IMMAGINIALLEGATE", New Specialized.StringCollection From {"CHIAVE=" & DatiTestoCampagna.Chiave}) <> 1 Then Throw New Exception("er_InserisciImmagineTestoCampagna")

            ' Torno l'ok
            Return True
        Catch ex As Exception
            ' Loggo
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns both connections and transactions: commits only if the inner deletion succeeds,
    ''' otherwise rolls both back.
    ''' </summary>
    Public Function EliminaImmagineTestoCampagna(ByVal ChiaveTesto As Integer, ByVal CodiceDocumento As Integer) As Boolean
        ' Apro la connessione 
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Dim DBAziendaTran As OdbcTransaction = Nothing

        ' Apro la connessione 
        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing

        ' Provo a leggere, in caso di errore esco con eccezione
        Try
            ' Apro la connessione ed inizio la transazione
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            ' Apro la connessione ed inizio la transazione
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' Cancello il file
            If Not EliminaImmagineTestoCampagna(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveTesto, CodiceDocumento) Then Throw New Exception("er_EliminaImmagineTestoCampagna")

            ' Committo tutte le transazioni
            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBArchivio.Close()

            DBAziendaTran.Commit()
            DBAzienda.Close()

            Return True
        Catch Ex As Exception
            ' Rollback della transazione
            If Not DBAziendaTran Is Nothing Then DBAziendaTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()

            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return False
        Finally
            ' Chiudo le connessioni 
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transactions and never commits. A False return means the archive
    ''' deletion may already have happened, so the caller must roll back both.
    ''' </summary>
    Public Function EliminaImmagineTestoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveTesto As Integer, ByVal CodiceDocumento As Integer) As Boolean
        Try
            ' Prendo tutti i dati del testo campagna da aggiornare
            Dim DatiTestoCampagna As TestoCampagna = RecuperaTestoCampagna(DBdata, DBdataTran, ChiaveTesto)

            ' Controllo il risultato dell'operazione di recupero
            If DatiTestoCampagna.Chiave <= 0 Then Throw New Exception("er_RecuperaTestoCampagna")

            ' In un primo momento cancello il documento
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The document is removed before its code leaves the list. If the list update then
            ' fails, the wrapper's rollback restores both.
            If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            ' Elimino l'associazione
            Dim List As String = ("," & DatiTestoCampagna.ImmaginiAllegate & ",").Replace("," & CodiceDocumento & ",", ",")

            ' Aggiorno l'elenco delle immagini allegate
            If Utility.SetFlag(DBdata, DBdataTran, "dt_promo_testo", List.Trim(",".ToCharArray), "IMMAGINIALLEGATE", New Specialized.StringCollection From {"CHIAVE=" & DatiTestoCampagna.Chiave}) <> 1 Then Throw New Exception("er_InserisciImmagineTestoCampagna")

            ' Torno l'ok
            Return True
        Catch ex As Exception
            ' Loggo
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function RiempiStrutturaAllegatoCampagna(ByRef RigheDati As IEnumerator(Of DataRow), ByVal DescrizioniInLingua As ArrayList) As AllegatoCampagna
        Try
            ' Riempio la struttura 
            Dim Allegato As New AllegatoCampagna

            ' Current must already be positioned by a MoveNext that returned True. A DBNull in any
            ' of these columns fails the conversion and the method returns Nothing.
            Allegato.Inuse = RigheDati.Current("INUSE")
            Allegato.UserInuse = RigheDati.Current("USERINUSE")
            Allegato.PrgInuse = RigheDati.Current("PRGINUSE")
            Allegato.Chiave = RigheDati.Current("CHIAVE")
            Allegato.ChiaveCampagna = RigheDati.Current("CHIAVECAMPAGNA")
            Allegato.CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO")
            Allegato.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' An empty or null flag leaves the default False. Any other text that is not "true" or
            ' "false" (case ignored) makes Parse throw, and the whole attachment comes back as
            ' Nothing.
            If (RigheDati.Current("PREDEFINITO") & "").trim <> "" Then Allegato.Predefinito = Boolean.Parse(RigheDati.Current("PREDEFINITO"))
            Allegato.TipoDocumento = RigheDati.Current("TIPODOCUMENTO")
            Allegato.TipoImmagine = RigheDati.Current("TIPOIMMAGINE")
            If (RigheDati.Current("VISUALIZZAWEB") & "").trim <> "" Then Allegato.VisualizzaWeb = Boolean.Parse(RigheDati.Current("VISUALIZZAWEB"))

            ' Carico le descrizioni nelle varie lingue 
            If Not DescrizioniInLingua Is Nothing Then
                ' Clone is a shallow copy. Each attachment gets its own list, so adding or
                ' removing entries does not change the caller's list or another attachment's.
                Allegato.DescrizioniInLingua = DescrizioniInLingua.Clone
            End If

            Return Allegato
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegatoCampagna(ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As AllegatoCampagna
        ' Apro la connessione
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)

        ' Provo a leggere, in caso di errore esco con eccezione
        Try
            ' Apro la connessione ed inizio la transazione
            DBAzienda.Open()

            ' Assegno il risultato a una variabile, per poterlo tornare dopo aver chiuso la connessione
            Dim RigaTornata As AllegatoCampagna = RecuperaAllegatoCampagna(DBAzienda, Nothing, Chiave, MultiLingua)

            ' Chiudo la connessione
            DBAzienda.Close()

            ' Torno il risultato
            Return RigaTornata
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        Finally
            ' Chiudo la connessione (se aperta)
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the transactional overload, reading with no transaction.
    ''' </summary>
    Public Function RecuperaAllegatoCampagna(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As AllegatoCampagna
        Try
            ' Ritorno il risultato
            Return RecuperaAllegatoCampagna(DBdata, Nothing, Chiave, MultiLingua)
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegatoCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As AllegatoCampagna
        Try
            ' Recupero le lingue 
            Dim List As ArrayList = Nothing

            ' Descriptions in dt_promo_all_desc are keyed by the attachment key, so they are read
            ' with the same Chiave as the row.
            If MultiLingua Then
                Dim Lingue As New FunzioniLingue(Login)   ' Instanzio la classe lingue
                List = Lingue.RecuperaListaLingue(DBdata, DBdataTran, "dt_promo_all_desc", Chiave, True)   ' Recupero le descrizioni nelle varie lingue
            End If

            ' Preparo la query di lettura
            Dim Sql = "SELECT * FROM dt_promo_all WHERE CHIAVE=" & Chiave

            ' Eseguo la query
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            ' GetIEnumerator returns Nothing on a failed query. Raising it here makes the method
            ' return Nothing instead of an empty attachment.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            ' Se ho trovato qualcosa lo metto in pasto alla struttura generica
            Dim Allegato As New AllegatoCampagna
            While Righe.MoveNext
                ' If no row matches, a new empty AllegatoCampagna is returned, not Nothing.
                ' Nothing means an error. If several rows match, the last one read wins.
                Allegato = RiempiStrutturaAllegatoCampagna(Righe, List)
            End While

            ' Ritorno il risultato
            Return Allegato
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only opens a connection, with no transaction. The inner overload receives Nothing for it.
    ''' </summary>
    Public Function RecuperaAllegatiCampagna(ByVal ChiaveCampagna As Integer, ByVal MultiLingua As Boolean, ByVal TipoDocumento As String, ByVal TipoImmagine As String) As ArrayList
        ' Apro la connessione
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)

        ' Provo a leggere, in caso di errore esco con eccezione
        Try
            ' Apro la connessione ed inizio la transazione
            DBAzienda.Open()

            ' Assegno il risultato a una variabile, per poterlo tornare dopo aver chiuso la connessione
            Dim RigaTornata As ArrayList = RecuperaAllegatiCampagna(DBAzienda, Nothing, ChiaveCampagna, MultiLingua, TipoDocumento, TipoImmagine)

            ' Chiudo la connessione
            DBAzienda.Close()

            ' Torno il risultato
            Return RigaTornata
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        Finally
            ' Chiudo la connessione (se aperta)
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaAllegatiCampagna(ByRef DBdata As OdbcConnection, ByVal ChiaveCampagna As Integer, ByVal MultiLingua As Boolean, ByVal TipoDocumento As String, ByVal TipoImmagine As String) As ArrayList
        Try
            ' Ritorno il risultato
            Return RecuperaAllegatiCampagna(DBdata, Nothing, ChiaveCampagna, MultiLingua, TipoDocumento, TipoImmagine)
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegatiCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal MultiLingua As Boolean, ByVal TipoDocumento As String, ByVal TipoImmagine As String) As ArrayList
        Try
            ' Istanzio la classe delle lingue
            Dim Lingue As New FunzioniLingue(Login)

            ' Lista degli allegati da tornare
            Dim Allegati As New ArrayList

            ' Preparo la query di lettura
            Dim Sql = "SELECT * FROM dt_promo_all WHERE CHIAVECAMPAGNA=" & ChiaveCampagna

            ' Controllo di aver caricato il corretto tipo di documento 
            If (TipoDocumento & "").Trim <> "" Then Sql = Sql & " AND TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento & "", TelnoVan.TelnoVan.MatchType.Generico) & "'"
            ' An empty filter is left out, so an empty TipoDocumento or TipoImmagine returns every
            ' type for the campaign.
            If (TipoImmagine & "").Trim <> "" Then Sql = Sql & " AND TIPOIMMAGINE='" & Utility.ValidateString(TipoImmagine & "", TelnoVan.TelnoVan.MatchType.Generico) & "'"

            ' Eseguo la query
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            ' Se ho trovato qualcosa lo metto in pasto alla struttura generica
            While Righe.MoveNext
                ' Recupero le lingue 
                Dim List As ArrayList = Nothing
                If MultiLingua Then
                    ' Runs one language query per attachment row, using that row's key.
                    List = Lingue.RecuperaListaLingue(DBdata, DBdataTran, "dt_promo_all_desc", Righe.Current("CHIAVE"), True)   ' Recupero le descrizioni nelle varie lingue
                End If

                ' A row that fails to map is added to the list as Nothing, so callers must allow
                ' for Nothing entries.
                Allegati.Add(RiempiStrutturaAllegatoCampagna(Righe, List))
            End While

            ' Ritorno il risultato
            Return Allegati
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns both transactions. Returns the new attachment key, or -1 after rolling both back.
    ''' </summary>
    Public Function InserisciAllegato( _
        ByVal ChiaveCampagna As Integer, _
        ByVal DescrizioneAllegato As String, _
        ByVal TipoDocumento As String, _
        ByVal OriginalUploadedFile As String, _
        ByVal FileTemporaneo As String, _
        ByVal TipoImmagine As String, _
        ByVal Predefinito As Boolean, _
        ByVal VisualizzaSulWeb As Boolean, _
        ByVal MultiLingua As Boolean, _
        ByVal DescrizioniInLingua As ArrayList) As Integer
        ' Apro la connessione al database aziendale
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Dim DBAziendaTran As OdbcTransaction = Nothing

        ' Apro la connessione al servizio archivio
        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing

        ' Provo a leggere, in caso di errore esco con eccezione
        Try
            ' Apro la connessione ed inizio la transazione
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' Assegno il risultato ad una variabile, cosicché io posso chiudere la connessione e poi tornare il valore
            Dim Chiave As Integer = InserisciAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveCampagna, DescrizioneAllegato, TipoDocumento, OriginalUploadedFile, FileTemporaneo, TipoImmagine, Predefinito, VisualizzaSulWeb, MultiLingua, DescrizioniInLingua)

            ' Mi assicuro che tutto sia andato bene confermando le transazioni e tornando la chiave appena inserita
            If Chiave <= 0 Then Throw New Exception("er_InserisciAllegato")

            DBAziendaTran.Commit()
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()

            Return Chiave
        Catch Ex As Exception
            ' Rollback della transazione
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return -1
        Finally
            ' Chiudo la connessione (se aperta)
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    Public Function InserisciAllegato( _
        ByRef DBdata As OdbcConnection, _
        ByRef DBdataTran As OdbcTransaction, _
        ByRef DBArchivio As OdbcConnection, _
        ByRef DBArchivioTran As OdbcTransaction, _
        ByVal ChiaveCampagna As Integer, _
        ByVal DescrizioneAllegato As String, _
        ByVal TipoDocumento As String, _
        ByVal OriginalUploadedFile As String, _
        ByVal FileTemporaneo As String, _
        ByVal TipoImmagine As String, _
        ByVal Predefinito As Boolean, _
        ByVal VisualizzaSulWeb As Boolean, _
        ByVal MultiLingua As Boolean, _
        ByVal DescrizioniInLingua As ArrayList) As Integer
        Try
            ' Istanzio le funzioni definite per gestire i documenti
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            ' Salvo il nuovo file con l'estensione originale
            ' Salvo fisicamente il file 
            Dim Estensione As String = If((OriginalUploadedFile & "").LastIndexOf(".") > (OriginalUploadedFile & "").LastIndexOf("\"), (OriginalUploadedFile & "").Substring((OriginalUploadedFile & "").LastIndexOf("."), (OriginalUploadedFile & "").Length - (OriginalUploadedFile & "").LastIndexOf(".")), "")
            ' The stored name is the document-type path, "Allegato_", a 14-digit timestamp down to
            ' the second, then the original extension.
            Dim NomeFileRelativo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Documentale, TipoDocumento, "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & Estensione.ToString
            Dim FileName As String = Utility.DecryptData(FileTemporaneo)

            ' Aggiorno il path e gli dico di spostarlo sul file system
            Dim CodiceDocumento As Integer = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileRelativo, FileName, 0, "Allegato Campagna Promozionale", TipoDocumento & "", "", "CAMPAGNAPROMOZIONALE", ChiaveCampagna, Login.Utente, 0, Estensione.Replace(".", ""), Date.Today.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
            ' Controllo che sia andato a buon fine
            If CodiceDocumento = 0 Then Throw New Exception("er_inserisciallegato")

            ' Aggiorno la riga dell'allegato 
            Dim ChiaveRiga As Integer = InserisciRigaAllegato(DBdata, DBdataTran, ChiaveCampagna, CodiceDocumento, DescrizioneAllegato, Predefinito, TipoDocumento, TipoImmagine, VisualizzaSulWeb, MultiLingua, DescrizioniInLingua)
            ' The row is written only after the file is saved, because the row stores the document
            ' code SalvaFile returned.
            If ChiaveRiga <= 0 Then Throw New Exception("er_inserisciallegato")

            ' Se ho inserito un immagine predefinita devo togliere il predefinito a tutti gli altri allegati di questo tipo
            If Predefinito Then
                Dim Condizione As New Specialized.StringCollection
                Condizione.Add("DITTA='" & Login.Azienda & "'")
                ' CHIAVE is compared here as quoted text, unlike CHIAVECAMPAGNA on the next line.
                Condizione.Add("CHIAVE<>'" & ChiaveRiga & "'")
                Condizione.Add("CHIAVECAMPAGNA=" & ChiaveCampagna)
                Condizione.Add("TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento & "", TelnoVan.TelnoVan.MatchType.Generico) & "'")
                Condizione.Add("TIPOIMMAGINE='" & Utility.ValidateString(TipoImmagine & "", TelnoVan.TelnoVan.MatchType.Generico) & "'")
                ' The updated row count is not checked: zero rows is the normal result when this
                ' is the first attachment of its kind.
                Utility.SetFlag(DBdata, DBdataTran, "dt_promo_all", "false", "PREDEFINITO", Condizione)
            End If

            ' Torno l'ok
            Return ChiaveRiga
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Predefinito is a String, so a Boolean from the caller arrives as "True" or "False" and is
    ''' stored capitalised, while VISUALIZZAWEB is stored lower case. Boolean.Parse in
    ''' RiempiStrutturaAllegatoCampagna reads both forms.
    ''' </summary>
    Public Function InserisciRigaAllegato( _
        ByRef DBdata As OdbcConnection, _
        ByRef DBdataTran As OdbcTransaction, _
        ByVal ChiaveCampagna As String, _
        ByVal CodiceDocumento As Integer, _
        ByVal DescrizioneAllegato As String, _
        ByVal Predefinito As String, _
        ByVal TipoDocumento As String, _
        ByVal TipoImmagine As String, _
        ByVal VisualizzaSulWeb As Boolean, _
        ByVal MultiLingua As Boolean, _
        ByVal DescrizioniInLingua As ArrayList) As Integer
        Try
            ' Imposto la chiave con cui inserisco 
            Dim Chiave As Integer = 1

            ' Controllo se ci sono righe con chiave
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_promo_all"
            Dim dacMaxChiave As New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim UltimaChiave As String = dacMaxChiave.ExecuteScalar & ""
            If UltimaChiave <> "" Then Chiave = Integer.Parse(UltimaChiave) + 1

            ' Preparo il comando sql di inserimento principale
            Sql = "INSERT INTO dt_promo_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECAMPAGNA,CODICEDOCUMENTO,DESCRIZIONE,PREDEFINITO,TIPODOCUMENTO,TIPOIMMAGINE,VISUALIZZAWEB)"
            Sql = Sql & " VALUES(0,'','',"
            ' Audit fields record the current user and application. INUSE, USERINUSE and PRGINUSE
            ' start empty.
            Sql = Sql & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & "'" & Login.Azienda & "','',"
            Sql = Sql & Chiave & ","
            Sql = Sql & ChiaveCampagna & ","
            Sql = Sql & CodiceDocumento & ","
            Sql = Sql & "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            Sql = Sql & "'" & Utility.ValidateString(Predefinito & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            Sql = Sql & "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            Sql = Sql & "'" & Utility.ValidateString(TipoImmagine, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            Sql = Sql & "'" & VisualizzaSulWeb.ToString.ToLower & "')"

            Dim dac As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Anything other than exactly one inserted row is treated as a failure.
            If dac.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            ' Se non è multilingua ho finito
            If MultiLingua Then
                ' Lavoro sulle varie lingue 
                ' Instanzio la classe lingue
                Dim Lingue As New FunzioniLingue(Login)

                ' Come codice ci metto la nuova chiave d'appartenenza che è quella inserita nella tabella
                Dim DescrizioniLinguaDest As New ArrayList
                For Each Str As FunzioniLingue.StrutturaLingua In DescrizioniInLingua
                    ' Each description added to DescrizioniLinguaDest carries the new attachment
                    ' key as Codice, linking dt_promo_all_desc rows to this row.
                    Str.Codice = Chiave
                    DescrizioniLinguaDest.Add(Str)
                Next

                ' Inserisco gli eventuali valori
                If Not Lingue.InserisciValori(DBdata, DBdataTran, "dt_promo_all_desc", DescrizioniLinguaDest, True) Then Throw New Exception("er_inserisciallegato")
            End If

            ' Torno l'ok
            Return Chiave
        Catch Ex As Exception
            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Owns both transactions and commits them only if the transactional overload succeeds.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String, ByVal MultiLingua As Boolean) As Boolean
        ' Apro la connessione al database aziendale
        Dim DBAzienda As New OdbcConnection(Login.DBAziendaString)
        Dim DBAziendaTran As OdbcTransaction = Nothing

        ' Apro la connessione al servizio archivio
        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing

        ' Provo a leggere, in caso di errore esco con eccezione
        Try
            ' Apro la connessione ed inizio la transazione
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' Rimuovo l'allegato 
            If Not EliminaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Chiave, MultiLingua) Then Throw New Exception("er_EliminaAllegato")

            ' Confermo le transazioni
            DBAziendaTran.Commit()
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()

            DBAzienda.Close()
            DBArchivio.Close()

            Return True
        Catch Ex As Exception
            ' Rollback della transazione
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            ' Loggo
            Utility.LogRecord(Ex, Login.Utente)

            Return False
        Finally
            ' Chiudo la connessione (se aperta)
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

#End Region


End Class
