Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniCicliProduzione

#Region "Campi"

#End Region

#Region "Allegati Common"

    ''' <summary>
    ''' Questa funzione consente il recupero delle informazioni relative a una specifica riga, identificata dalla chiave della tabella, 
    ''' loggata su database aziendale. Restituisce un oggetto <see cref="AllegatoFaseCiclo"/>.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="ChiaveAllegato">La chiave dell'allegato.</param>
    Public Function RecuperaAllegatoFaseCiclo(ByRef DBdata As OdbcConnection, _
                                              ByVal ChiaveAllegato As Integer) As FunzioniCicliProduzione.AllegatoFaseCiclo

        Try

            ' Passes no transaction, so the query runs on the given open connection outside any
            ' transaction.
            Return RecuperaAllegatoFaseCiclo(DBdata, Nothing, ChiaveAllegato)

        Catch ex As Exception
            ' Exceptions are logged and turned into Nothing, so callers must test for it.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle informazioni relative a una specifica riga, identificata dalla chiave della tabella, 
    ''' loggata una transazione su database aziendale. Restituisce un oggetto <see cref="AllegatoFaseCiclo"/>.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveAllegato">La chiave dell'allegato.</param>
    Public Function RecuperaAllegatoFaseCiclo(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal ChiaveAllegato As Integer) As FunzioniCicliProduzione.AllegatoFaseCiclo

        Try

            Dim Allegato As New AllegatoFaseCiclo

            Dim SQL As String = "SELECT * FROM dt_prz_cicli_all WHERE CHIAVE=" & ChiaveAllegato
            Dim SQLCommand As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be attached to that
            ' transaction or ADO.NET refuses to execute it. It is only left unattached when no
            ' transaction was passed.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQL, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If

            Dim Adapter As New OdbcDataAdapter(SQLCommand)
            Dim dt As New DataTable
            ' The reader below walks the rows buffered in the DataTable, not the connection, so no
            ' reader stays open on it while other commands run.
            Adapter.Fill(dt)
            Dim RDallegati As IDataReader = dt.CreateDataReader
            While RDallegati.Read
                ' Each row overwrites the previous one, so with several matches the last one read
                ' wins. With none, the object created above is returned unchanged.
                Allegato = RiempiStrutturaAllegatoFaseCiclo(RDallegati)
            End While
            RDallegati.Close()
            RDallegati = Nothing
            SQLCommand = Nothing

            Return Allegato


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle informazioni relative a tutti gli allegati corrispondenti ai filtri specificati,
    ''' loggata su database aziendale. Restituisce un oggetto di tipo <see cref="System.Collections.ArrayList"/>.
    ''' </summary>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="TipoDocumento">Il tipo del documento (opzionale).</param>
    ''' <param name="TipoImmagine">Il tipo di immagine (opzionale).</param>
    Public Function RecuperaAllegatiFaseCiclo(ByVal ChiaveCiclo As Integer, _
                                              Optional ByVal TipoDocumento As String = Nothing, _
                                              Optional ByVal TipoImmagine As String = Nothing) As System.Collections.ArrayList
       
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            ' This overload opens its own connection and closes it in Finally whether the query
            ' succeeds or not. Callers that already hold a connection or a transaction use the
            ' overloads below.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Allegati As System.Collections.ArrayList = RecuperaAllegatiFaseCiclo(DBData, _
                                                                                     ChiaveCiclo, _
                                                                                     TipoDocumento, _
                                                                                     TipoImmagine)

            DBData.Close()
            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure. An empty list means the query ran and matched no rows.
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle informazioni relative a tutti gli allegati corrispondenti ai filtri specificati,
    ''' loggata su database aziendale. Restituisce un oggetto di tipo <see cref="System.Collections.ArrayList"/>.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="TipoDocumento">Il tipo del documento (opzionale).</param>
    ''' <param name="TipoImmagine">Il tipo di immagine (opzionale).</param>
    Public Function RecuperaAllegatiFaseCiclo(ByRef DBdata As OdbcConnection, _
                                              ByVal ChiaveCiclo As Integer, _
                                              Optional ByVal TipoDocumento As String = Nothing, _
                                              Optional ByVal TipoImmagine As String = Nothing) As System.Collections.ArrayList

        Try

            Return RecuperaAllegatiFaseCiclo(DBdata, Nothing, ChiaveCiclo, TipoDocumento, TipoImmagine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle informazioni relative a tutti gli allegati corrispondenti ai filtri specificati,
    ''' loggata una transazione su database aziendale. Restituisce un oggetto di tipo <see cref="System.Collections.ArrayList"/>.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="DBdataTran">Transazione al database.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="TipoDocumento">Il tipo del documento (opzionale).</param>
    ''' <param name="TipoImmagine">Il tipo di immagine (opzionale).</param>
    Public Function RecuperaAllegatiFaseCiclo(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal ChiaveCiclo As Integer, _
                                              Optional ByVal TipoDocumento As String = Nothing, _
                                              Optional ByVal TipoImmagine As String = Nothing) As System.Collections.ArrayList

        Try

            Dim Allegati As New System.Collections.ArrayList

            ' The cycle key is an Integer and is concatenated directly. The text filters go
            ' through parameters.
            Dim SQL As String = "SELECT * FROM dt_prz_cicli_all WHERE DITTA=? AND CHIAVECICLO=" & ChiaveCiclo
            ' Nothing and "" both mean no document-type filter, because the concatenation turns
            ' Nothing into "". The image-type test below differs: only Nothing skips it, so
            ' passing "" filters on rows whose TIPOIMMAGINE is empty.
            If TipoDocumento & "" <> "" Then SQL = SQL & " AND TIPODOCUMENTO=?"
            If TipoImmagine IsNot Nothing Then SQL = SQL & " AND TIPOIMMAGINE=?"
            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQL, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' The company filter always applies. Concatenating with "" sends an empty string
            ' rather than a null when no company is set.
            SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If TipoDocumento & "" <> "" Then SQLCommand.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            ' ODBC binds ? placeholders by position and ignores these names. The parameters must
            ' therefore be added in the same order the placeholders were appended: DITTA, then
            ' TIPODOCUMENTO, then TIPOIMMAGINE. Adding one without its placeholder, or the
            ' reverse, shifts every value that follows.
            If TipoImmagine IsNot Nothing Then SQLCommand.Parameters.AddWithValue("@TIPOIMMAGINE", TipoImmagine)

            Dim Adapter As New OdbcDataAdapter(SQLCommand)
            Dim dt As New DataTable
            Adapter.Fill(dt)
            Dim RDallegati As IDataReader = dt.CreateDataReader
            While RDallegati.Read
                Allegati.Add(RiempiStrutturaAllegatoFaseCiclo(RDallegati))
            End While
            RDallegati.Close()
            RDallegati = Nothing
            SQLCommand = Nothing

            Return Allegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente l'inserimento di un allegato legato a un ciclo di produzione. Restituisce True se l'inserimento è riuscito.
    ''' </summary>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="DescrizioneAllegato">La descrizione dell'allegato.</param>
    ''' <param name="TipoDocumento">Il tipo di file.</param>
    ''' <param name="OriginalUploadedFile">Percorso di origine del file.</param>
    ''' <param name="FileTemporaneo">Percorso del file temporaneo del server.</param>
    ''' <param name="TipoImmagine">Se il file è la tipologia immagine, indica la tipologia.</param>
    Public Function InserisciAllegatoFaseCiclo(ByVal ChiaveCiclo As Integer, _
                                               ByVal DescrizioneAllegato As String, _
                                               ByVal TipoDocumento As String, _
                                               ByVal OriginalUploadedFile As String, _
                                               ByVal FileTemporaneo As String, _
                                               ByVal TipoImmagine As String) As Boolean

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Each connection gets its own transaction. Both commit only after the whole insert
            ' succeeded, and any exception rolls both back.
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not InserisciAllegatoFaseCiclo(DBData, _
                                              DBDataTran, _
                                              DBArchivio, _
                                              DBArchivioTran, _
                                              ChiaveCiclo, _
                                              DescrizioneAllegato, _
                                              TipoDocumento, _
                                              OriginalUploadedFile, _
                                              FileTemporaneo, _
                                              TipoImmagine) Then Throw New Exception("er_InserisciAllegatoFaseCiclo")

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A transaction still Nothing here means its BeginTransaction was never reached, so
            ' there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            ' Finally closes whatever is still open after success, failure or an early exception,
            ' and runs after the rollback in the Catch.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            DBArchivio = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente l'inserimento di un allegato legato a un ciclo di produzione. Restituisce True se l'inserimento è riuscito.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="DBArchivio">Connessione al database documentale.</param>
    ''' <param name="DBArchivioTran">Transazione al database documentale.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="DescrizioneAllegato">La descrizione dell'allegato.</param>
    ''' <param name="TipoDocumento">Il tipo di file.</param>
    ''' <param name="OriginalUploadedFile">Percorso di origine del file.</param>
    ''' <param name="FileTemporaneo">Percorso del file temporaneo del server.</param>
    ''' <param name="TipoImmagine">Se il file è la tipologia immagine, indica la tipologia.</param>
    Public Function InserisciAllegatoFaseCiclo(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByRef DBArchivio As OdbcConnection, _
                                               ByRef DBArchivioTran As OdbcTransaction, _
                                               ByVal ChiaveCiclo As Integer, _
                                               ByVal DescrizioneAllegato As String, _
                                               ByVal TipoDocumento As String, _
                                               ByVal OriginalUploadedFile As String, _
                                               ByVal FileTemporaneo As String, _
                                               ByVal TipoImmagine As String) As Boolean

        Dim FunzioniDocumentale As FunzioniDocumentale = Nothing
        Dim PercorsoOrigine As String = ""
        Dim NomeFileOrigine As String = ""
        Dim EstensioneFile As String = ""
        Dim PercorsoTemporaneo As String = ""
        Dim CodiceDocumento As Integer = 0

        Dim Predefinito As Boolean = False

        Try

            'verifico se validare l'immagine come predefinita
            If TipoDocumento = "IMMAGINE" Then
                ' Only image attachments take part in the default rule. A new image becomes the
                ' default when no row of the same cycle, document type and image type is already
                ' flagged 'true'. Every other document type is inserted with Predefinito False.
                Dim SQLCount As String = "SELECT COUNT(*) FROM dt_prz_cicli_all " & _
                    "WHERE PREDEFINITO='true' AND " & _
                    "CHIAVECICLO=" & ChiaveCiclo & " AND " & _
                    "TIPODOCUMENTO=? AND " & _
                    "TIPOIMMAGINE=?"
                ' The count runs in the caller's transaction, so rows inserted earlier in that
                ' same transaction are counted too.
                Dim SQLCommand As New OdbcCommand(SQLCount, DBdata, DBdataTran)
                SQLCommand.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento & "")
                SQLCommand.Parameters.AddWithValue("@TIPOIMMAGINE", TipoImmagine & "")
                Dim NumeroRecord As String = SQLCommand.ExecuteScalar() & ""
                ' An ExecuteScalar result of Nothing or DBNull became "" above. An empty result is
                ' treated like a zero count, so the new image becomes the default.
                If (NumeroRecord & "").Trim <> "" AndAlso Integer.Parse(NumeroRecord) > 0 Then
                    Predefinito = False
                Else
                    Predefinito = True
                End If
            End If

            'SalvaFile
            FunzioniDocumentale = New FunzioniDocumentale(Login)

            ' A Nothing path becomes "".
            PercorsoOrigine = If(OriginalUploadedFile, "")
            ' Keeps the text after the last backslash, so "C:\tmp\disegno.pdf" becomes
            ' "disegno.pdf". With no backslash, LastIndexOf gives -1 and the whole string is kept.
            NomeFileOrigine = PercorsoOrigine.ToString.Substring(PercorsoOrigine.LastIndexOf("\") + 1)
            ' The extension runs from the last dot to the end. For example, "C:\tmp\disegno.pdf"
            ' gives ".pdf", and "pdf" once the dot is removed below. A name with no dot gets an
            ' empty extension.
            EstensioneFile = If(NomeFileOrigine.LastIndexOf(".") >= 0, NomeFileOrigine.Substring(NomeFileOrigine.LastIndexOf("."), NomeFileOrigine.Length - NomeFileOrigine.LastIndexOf(".")), "")
            ' The temporary path arrives encrypted and is decrypted before being handed to the
            ' archive.
            PercorsoTemporaneo = Utility.DecryptData(FileTemporaneo)

            CodiceDocumento = FunzioniDocumentale.SalvaFile(DBdata, _
                                                            DBdataTran, _
                                                            DBArchivio, _
                                                            DBArchivioTran, _
                                                            NomeFileOrigine, _
                                                            PercorsoTemporaneo, _
                                                            0, _
                                                            "Allegato Fase Ciclo Produzione", _
                                                            TipoDocumento & "", _
                                                            "", _
                                                            "FASECICLOPRODUZIONE", _
                                                            ChiaveCiclo, _
                                                            Login.Utente, _
                                                            0, _
                                                            EstensioneFile.Replace(".", ""), _
                                                            Date.Today.ToString("yyyyMMdd"), _
                                                            FunzioniDocumentale.TipoPercorso.Database, _
                                                            0, _
                                                            "", _
                                                            0)

            ' A zero document code means the archive save failed. Throwing here makes this
            ' function return False, and the wrapper then rolls back both the company and the
            ' archive transactions.
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' The default flag worked out above is written with the row, and the document code
            ' links the row to the archived file.
            If InserisciAllegatoFaseCiclo_Dati(DBdata, _
                                               DBdataTran, _
                                               ChiaveCiclo, _
                                               CodiceDocumento, _
                                               DescrizioneAllegato, _
                                               Predefinito, _
                                               TipoDocumento, _
                                               TipoImmagine) <= 0 Then Throw New Exception("er_InserisciAllegatoFaseCiclo_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente l'inserimento di un allegato legato a un ciclo di produzione (dati su database).
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="CodiceDocumento">Il codice del file collegato.</param>
    ''' <param name="DescrizioneAllegato">La descrizione dell'allegato.</param>
    ''' <param name="Predefinito">Indica se l'allegato corrente è il predefinito per condizione TipoImmagine e TipoDocumento.</param>
    ''' <param name="TipoDocumento">Il tipo del documento.</param>
    ''' <param name="TipoImmagine">Il tipo di immagine.</param>
    Private Function InserisciAllegatoFaseCiclo_Dati(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveCiclo As Integer, _
                                                     ByVal CodiceDocumento As Integer, _
                                                     ByVal DescrizioneAllegato As String, _
                                                     ByVal Predefinito As Boolean, _
                                                     ByVal TipoDocumento As String, _
                                                     ByVal TipoImmagine As String) As Integer

        Try

            ' Keys are MAX(CHIAVE)+1 over the whole table, not per cycle or company. An empty
            ' table gives a null MAX, hence "" and the starting key 1. With a current maximum of
            ' 41, the new row gets 42.
            Dim ChiaveAllegato As Integer = 1
            Dim SQL As String = "SELECT MAX(CHIAVE) FROM dt_prz_cicli_all"
            Dim SQLCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim MaxChiave As String = SQLCommand.ExecuteScalar() & ""
            If MaxChiave.Trim <> "" Then ChiaveAllegato = Integer.Parse(MaxChiave) + 1

            SQL = "INSERT INTO dt_prz_cicli_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECICLO,CODICEDOCUMENTO,DESCRIZIONE,PREDEFINITO,TIPODOCUMENTO,TIPOIMMAGINE)"
            ' A new row starts with INUSE 0, empty USERINUSE, PRGINUSE and STATO.
            SQL = SQL & " VALUES(0,'','',"
            ' PWDATA takes the database server's timestamp; user and application come from the
            ' login.
            SQL = SQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & "'" & Login.Azienda & "','',"
            SQL = SQL & ChiaveAllegato & ","
            SQL = SQL & ChiaveCiclo & ","
            SQL = SQL & CodiceDocumento & ","
            SQL = SQL & "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.SQL) & "',"
            ' PREDEFINITO is stored as the lowercase text 'true' or 'false'. The count and the
            ' flag updates compare against these exact strings, so another casing would not be
            ' found as default.
            SQL = SQL & "'" & Predefinito.ToString.ToLower & "',"
            SQL = SQL & "'" & Utility.ValidateString(TipoDocumento, MatchType.SQL) & "',"
            SQL = SQL & "'" & Utility.ValidateString(TipoImmagine, MatchType.SQL) & "')"
            SQLCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' Exactly one affected row counts as success. Any other count throws, so the caller's
            ' transaction is rolled back.
            If SQLCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            ' The caller treats any value <= 0 as failure. That is why the Catch returns -1 while
            ' success returns the positive new key.
            Return ChiaveAllegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente l'eliminazione di un allegato legato a un ciclo di produzione. Restituisce True se l'eliminazione è riuscita.
    ''' </summary>
    ''' <param name="Chiave">La chiave dell'allegato.</param>
    Public Function EliminaAllegatoFaseCiclo(ByVal Chiave As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegatoFaseCiclo(DBData, _
                                            DBDataTran, _
                                            DBArchivio, _
                                            DBArchivioTran, _
                                            Chiave) Then Throw New Exception("er_EliminaAllegatoFaseCiclo")

            ' Both transactions commit only after the row, the archived file and any replacement
            ' default have all been handled.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            DBArchivio = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione consente l'eliminazione di un allegato legato a un ciclo di produzione. Restituisce True se l'eliminazione è riuscita.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="DBArchivio">Connessione al database documentale.</param>
    ''' <param name="DBArchivioTran">Transazione al database documentale.</param>
    ''' <param name="Chiave">La chiave del allegato.</param>
    Public Function EliminaAllegatoFaseCiclo(ByRef DBdata As OdbcConnection, _
                                             ByRef DBdataTran As OdbcTransaction, _
                                             ByRef DBArchivio As OdbcConnection, _
                                             ByRef DBArchivioTran As OdbcTransaction, _
                                             ByVal Chiave As String) As Boolean
        Try

            'Generalita'
            Dim Allegato As AllegatoFaseCiclo = RecuperaAllegatoFaseCiclo(DBdata, _
                                                                          DBdataTran, _
                                                                          Chiave)
            ' A key with no matching row yields an empty AllegatoFaseCiclo rather than Nothing, so
            ' the key is tested here. A Nothing from a failed lookup makes this line throw and the
            ' function return False.
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")

            Dim Key As New System.Collections.Specialized.StringCollection
            ' The delete is restricted to the current company and to the key read back from the
            ' row.
            Key.Add("DITTA='" & Login.Azienda & "'")
            Key.Add("CHIAVE='" & Allegato.Chiave & "'")
            ' The row is deleted before a replacement default is searched for. Because the search
            ' below runs in the same transaction, MAX(CHIAVE) cannot pick the row being removed.
            If Utility.DeleteRecord(DBdata, _
                                    DBdataTran, _
                                    "dt_prz_cicli_all", _
                                    Key, _
                                    True) <= 0 Then Throw New Exception("er_DeleteRecord")

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The archived file is removed only after the row delete succeeded. A failure here
            ' makes the function return False, and the wrapper rolls back the row delete as well.
            If Not FunzioniDocumentale.EliminaFile(DBdata, _
                                                   DBdataTran, _
                                                   DBArchivio, _
                                                   DBArchivioTran, _
                                                   Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            'Verifica se è il predefinito
            If Allegato.Predefinito Then

                'Cerco una immagine di riserva
                Dim SQLMAX As String = "SELECT MAX(CHIAVE) FROM dt_prz_cicli_all WHERE " & _
                    "DITTA=? AND  " & _
                    "CHIAVECICLO='" & Allegato.ChiaveCiclo & "' AND " & _
                    "TIPODOCUMENTO=? AND " & _
                    "TIPOIMMAGINE=?"
                Dim SQLCommand As New OdbcCommand(SQLMAX, DBdata, DBdataTran)
                SQLCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                SQLCommand.Parameters.AddWithValue("@TIPODOCUMENTO", Allegato.TipoDocumento & "")
                SQLCommand.Parameters.AddWithValue("@TIPOIMMAGINE", Allegato.TipoImmagine & "")
                ' With no other attachment of the same company, cycle, document type and image
                ' type, MAX returns null, the string is "" and no default is set. Since keys come
                ' from MAX+1, the highest remaining key is the most recently inserted attachment.
                Dim ChiaveMAX As String = SQLCommand.ExecuteScalar & ""
                If (ChiaveMAX & "").Trim <> "" Then
                    'Sostituisco l'immagine
                    Dim NewKey As New System.Collections.Specialized.StringCollection
                    NewKey.Add("DITTA='" & Login.Azienda & "'")
                    NewKey.Add("CHIAVE=" & Integer.Parse(ChiaveMAX))
                    ' Exactly one row must be flagged, otherwise the whole delete fails and is
                    ' rolled back.
                    If Utility.SetFlag(DBdata, _
                                       DBdataTran, _
                                       "dt_prz_cicli_all", _
                                       "true", _
                                       "PREDEFINITO", _
                                       NewKey) <> 1 Then Throw New Exception("er_SetFlag")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione consente la modifica di un allegato legato a un ciclo di produzione. Restituisce True se la modifica è riuscita.
    ''' </summary>
    ''' <param name="ChiaveAllegato">La chiave dell'allegato.</param>
    ''' <param name="Descrizione">La descrizione.</param>
    ''' <param name="Predefinito">Impostare come predefinito.</param>
    Public Function ModificaAllegatoFaseCiclo(ByVal ChiaveAllegato As Integer, _
                                              ByVal Descrizione As String, _
                                              ByVal Predefinito As Boolean) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Changing a description or a default touches only the company database, so one
            ' transaction is enough.
            DBDataTran = DBData.BeginTransaction

            If Not ModificaAllegatoFaseCiclo(DBData, _
                                             DBDataTran, _
                                             ChiaveAllegato, _
                                             Descrizione, _
                                             Predefinito) Then Throw New Exception("er_ModificaAllegatoFaseCiclo")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione consente la modifica di un allegato legato a un ciclo di produzione. Restituisce True se la modifica è riuscita.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveAllegato">La chiave dell'allegato.</param>
    ''' <param name="Descrizione">La descrizione.</param>
    ''' <param name="Predefinito">Impostare come predefinito.</param>
    Public Function ModificaAllegatoFaseCiclo(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal ChiaveAllegato As Integer, _
                                              ByVal Descrizione As String, _
                                              ByVal Predefinito As Boolean) As Boolean

        Try

            'Generalita'
            Dim Allegato As AllegatoFaseCiclo = RecuperaAllegatoFaseCiclo(ChiaveAllegato)
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")

            Dim Key As New System.Collections.Specialized.StringCollection


            'Aggiorno la descrizione
            Key.Add("CHIAVE=" & ChiaveAllegato)
            If Utility.SetFlag(DBdata, _
                               DBdataTran, _
                               "dt_prz_cicli_all", _
                               Descrizione, _
                               "DESCRIZIONE", _
                               Key) <> 1 Then Throw New Exception("er_modificadescrizioneallegato")

            'Controllo se è cambiato il flag Predefinito
            If Allegato.Predefinito <> Predefinito Then

                Key = New System.Collections.Specialized.StringCollection
                Key.Add("DITTA='" & Login.Azienda & "'")
                Key.Add("CHIAVE='" & Allegato.Chiave & "'")
                ' The chosen row is updated first. When it becomes the default, the block below
                ' clears every other row of the same company, cycle, document type and image type.
                If Utility.SetFlag(DBdata, _
                                   DBdataTran, _
                                   "dt_prz_cicli_all", _
                                   Predefinito.ToString.ToLower, _
                                   "PREDEFINITO", _
                                   Key) <> 1 Then Throw New Exception("er_ImpostaImmaginePredefinita")

                If Predefinito Then
                    Key = New System.Collections.Specialized.StringCollection
                    Key.Add("DITTA='" & Login.Azienda & "'")
                    Key.Add("CHIAVE<>'" & Allegato.Chiave & "'")
                    Key.Add("CHIAVECICLO=" & Allegato.ChiaveCiclo)
                    Key.Add("TIPODOCUMENTO='" & Allegato.TipoDocumento & "'")
                    Key.Add("TIPOIMMAGINE='" & Allegato.TipoImmagine & "'")
                    ' The result is not checked because zero rows is a valid outcome when no other
                    ' attachment shares the group.
                    Utility.SetFlag(DBdata, _
                                    DBdataTran, _
                                    "dt_prz_cicli_all", _
                                    "false", _
                                    "PREDEFINITO", _
                                    Key)

                End If

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Commenti"

    ''' <summary>
    ''' Questa funzione consente il recupero di una nota legata a un ciclo di produzione.
    ''' </summary>
    ''' <param name="ChiaveNota">La chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNotaFaseCiclo(ByVal ChiaveNota As Integer, _
                                          Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passes no transaction, so the read runs on the connection opened above.
            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaFaseCiclo(DBData, Nothing, ChiaveNota, ModalitaRestituzione)

            DBData.Close()

            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero di una nota legata a un ciclo di produzione.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="ChiaveNota">La chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNotaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                          ByVal ChiaveNota As Integer, _
                                          Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Return RecuperaNotaFaseCiclo(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero di una nota legata a un ciclo di produzione.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveNota">La chiave della nota.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNotaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal ChiaveNota As Integer, _
                                          Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim nostraClass As New FunzioniCommenti(Login)

            Dim SortFields As New System.Collections.Specialized.StringCollection
            ' This collection carries the CHIAVE condition that selects the single note from
            ' dt_prz_cicli_note.
            SortFields.Add("CHIAVE=" & ChiaveNota)

            Return nostraClass.PrelevaNota(DBdata, DBdataTran, _
                                           "dt_prz_cicli_note", _
                                           ModalitaRestituzione, SortFields, _
                                           Nothing, True, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle note legate a un ciclo di produzione.
    ''' </summary>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNoteFaseCiclo(ByVal ChiaveCiclo As Integer, _
                                          ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As System.Collections.ArrayList

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passes no transaction, so the read runs on the connection opened above.
            Dim Note As System.Collections.ArrayList = RecuperaNoteFaseCiclo(DBData, Nothing, ChiaveCiclo, ModalitaRestituzione)

            DBData.Close()

            Return Note
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle note legate a un ciclo di produzione.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNoteFaseCiclo(ByRef DBdata As OdbcConnection, _
                                          ByVal ChiaveCiclo As Integer, _
                                          ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As System.Collections.ArrayList

        Try
            Return RecuperaNoteFaseCiclo(DBdata, Nothing, ChiaveCiclo, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente il recupero delle note legate a un ciclo di produzione.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="ModalitaRestituzione">La modalità di restituzione del commento.</param>
    Public Function RecuperaNoteFaseCiclo(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal ChiaveCiclo As Integer, _
                                          ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As System.Collections.ArrayList

        Try
            Dim nostraClass As New FunzioniCommenti(Login)

            Dim SortFields As New System.Collections.Specialized.StringCollection
            ' This collection carries the CHIAVECICLO condition, so every note of the cycle is
            ' returned.
            SortFields.Add("CHIAVECICLO=" & ChiaveCiclo)

            Return nostraClass.PrelevaNote(DBdata, DBdataTran, _
                                           "dt_prz_cicli_note", _
                                           ModalitaRestituzione, SortFields, _
                                           Nothing, True, "", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Questa funzione consente l'inserimento di una nota legata a un ciclo di produzione. Restituisce True se l'inserimento è riuscito.
    ''' </summary>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="Nota">La nota.</param>
    Public Function InserisciNotaFaseCiclo(ByVal ChiaveCiclo As Integer, ByVal Nota As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The note insert runs in its own transaction and commits only when
            ' InserisciNotaFaseCiclo returns True.
            DBDataTran = DBData.BeginTransaction

            If Not InserisciNotaFaseCiclo(DBData, _
                                          DBDataTran, _
                                          ChiaveCiclo, _
                                          Nota) Then Throw New Exception("er_InserisciNotaFaseCiclo")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            DBData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Questa funzione consente l'inserimento di una nota legata a un ciclo di produzione. Restituisce True se l'inserimento è riuscito.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale.</param>
    ''' <param name="DBdataTran">Transazione al database aziendale.</param>
    ''' <param name="ChiaveCiclo">La chiave del ciclo.</param>
    ''' <param name="Nota">La nota.</param>
    Public Function InserisciNotaFaseCiclo(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal ChiaveCiclo As Integer, ByVal Nota As String) As Boolean
        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            Dim Filtri As New Hashtable
            ' The hashtable holds the column and value that tie the new note row to its cycle.
            Filtri.Add("CHIAVECICLO", ChiaveCiclo)
            ' A result <= 0 counts as failure, so the wrapper rolls the note insert back.
            If FunzioniCommenti.InserisciNuovoCommento(DBdata, _
                                                       DBdataTran, _
                                                       "dt_prz_cicli_note", _
                                                       Filtri, _
                                                       Nota, _
                                                       True, "", False, _
                                                       "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
