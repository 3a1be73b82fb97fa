Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

#Region " Allegati Riga Inventario "

    ''' Estrae la struttura da una chiave di allegato inventario
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoInventario
        Try
            Dim risAllegato As AllegatoInventario = Nothing

            Dim strQuery As String = "SELECT * FROM dt_invent_rows_all WHERE CHIAVE=" & Chiave

            Dim objOdbcCommand As OdbcCommand = Nothing
            ' A command on a connection with an open transaction must be enlisted in it. The
            ' transaction is therefore passed whenever one is given; Nothing means the caller runs
            ' without one.
            If DBdataTran Is Nothing Then
                objOdbcCommand = New OdbcCommand(strQuery, DBdata)
            Else
                objOdbcCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            Dim objOdbcDataReader As OdbcDataReader = objOdbcCommand.ExecuteReader()
            ' With several rows for the key, the last one read wins. With no row the result stays
            ' Nothing. This lookup has no DITTA filter: the key alone selects the row.
            While objOdbcDataReader.Read()
                risAllegato = RiempiStrutturaAllegatoInventario(objOdbcDataReader)
            End While
            objOdbcDataReader.Close()

            Return risAllegato
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function

    ''' Preleva la lista delle allegati per la riga di inventario passata
    Public Function RecuperaAllegati(ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        ' Reads open their own connection but no transaction. The connection is closed in Finally
        ' whether the read succeeds or fails.
        Dim objOdbcConnection As New OdbcConnection
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            Dim objRisultato As ArrayList = RecuperaAllegati(objOdbcConnection, ChiaveRigaInventario, TipoDocumento)
            objOdbcConnection.Close()
            Return objRisultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, ChiaveRigaInventario, TipoDocumento)
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim risLista As New ArrayList
            Dim strQuery As String
            strQuery = "SELECT * FROM dt_invent_rows_all" &
                            " WHERE DITTA=? AND CHIAVERIGAINVENTARIO=" & ChiaveRigaInventario
            ' Blank or whitespace-only TipoDocumento means no type filter. The same test is
            ' repeated when adding the parameter and must stay identical, or the marker and
            ' parameter counts differ.
            If (If(TipoDocumento, "")).Trim <> "" Then strQuery &= " AND TIPODOCUMENTO=?"
            Dim objOdbcCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objOdbcCommand = New OdbcCommand(strQuery, DBdata)
            Else
                objOdbcCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by the position of the ? markers, not by name. These
            ' AddWithValue calls must stay in the same order as the markers in the query.
            objOdbcCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (If(TipoDocumento, "")).Trim <> "" Then objOdbcCommand.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            Dim objOdbcDataReader As OdbcDataReader = objOdbcCommand.ExecuteReader()
            While objOdbcDataReader.Read()
                risLista.Add(RiempiStrutturaAllegatoInventario(objOdbcDataReader))
            End While
            objOdbcDataReader.Close()

            ' An empty list means the row has no attachments. Nothing means the query failed.
            Return risLista
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserisce un allegato su un dettaglio di inventario
    ''' </summary>
    ''' <param name="ChiaveRigaInventario">Chiave della riga di inventario a cui allegare il documento</param>
    ''' <param name="DescrizioneAllegato">Descrizione dell'allegato</param>
    ''' <param name="NumeroDocumento">Numero del documento associato</param>
    ''' <param name="DataDocumento">Data di emissione del documento</param>
    ''' <param name="TipoDocumento">Stringa che individua il tipo del documento inserito:
    ''' ordine, preventivo, d.d.t, fattura</param>
    ''' <param name="OriginalUploadedFile">Percorso originale del file da allegare: va processato per restituire il nome del file originale e l'estensione</param>
    ''' <param name="FileTemporaneo">Nome del file temprario contenente il documento da allegare: va joinato con il percorso della CartellaTemp e poi 
    ''' deve essre spostato in PWArchivio <see cref="FunzioniDocumentale.PercorsoArchivio"/><see cref="FunzioniDocumentale.SalvaFile"/> </param>
    Public Function InserisciAllegato(ByVal ChiaveRigaInventario As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Dim objARCOdbcConnection As New OdbcConnection
        Dim objARCOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            objARCOdbcConnection.ConnectionString = Login.DBArchivioString
            objARCOdbcConnection.Open()
            objARCOdbcTransaction = objARCOdbcConnection.BeginTransaction()

            If Not InserisciAllegato(objOdbcConnection, objOdbcTransaction, objARCOdbcConnection, objARCOdbcTransaction, ChiaveRigaInventario, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then Throw New Exception("er_InserisciAllegato")

            ' Commits run only after the inner call returned True. The company transaction commits
            ' before the archive one.
            objOdbcTransaction.Commit()
            objOdbcTransaction = Nothing
            objARCOdbcTransaction.Commit()

            objOdbcConnection.Close()
            objARCOdbcConnection.Close()

            Return True
        Catch ex As Exception
            ' Each transaction stays Nothing until its BeginTransaction succeeds, so only
            ' transactions actually started are rolled back. If the archive connection fails to
            ' open, only the company transaction is undone.
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            If objARCOdbcTransaction IsNot Nothing Then objARCOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connections are already closed and are skipped here. After
            ' any exception this closes whichever connection is still open.
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
            If objARCOdbcConnection.State <> ConnectionState.Closed Then objARCOdbcConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un allegato su un dettaglio di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="DBdataTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="DBArchivio">Connesione con il database archivio</param>
    ''' <param name="DBArchivioTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="ChiaveRigaInventario">Chiave della riga di inventario a cui allegare il documento</param>
    ''' <param name="DescrizioneAllegato">Descrizione dell'allegato</param>
    ''' <param name="NumeroDocumento">Numero del documento associato</param>
    ''' <param name="DataDocumento">Data di emissione del documento</param>
    ''' <param name="TipoDocumento">Stringa che individua il tipo del documento inserito:
    ''' ordine, preventivo, d.d.t, fattura</param>
    ''' <param name="OriginalUploadedFile">Percorso originale del file da allegare: va processato per restituire il nome del file originale e l'estensione</param>
    ''' <param name="FileTemporaneo">Nome del file temprario contenente il documento da allegare: va joinato con il percorso della CartellaTemp e poi 
    ''' deve essre spostato in PWArchivio <see cref="FunzioniDocumentale.PercorsoArchivio"/><see cref="FunzioniDocumentale.SalvaFile"/> </param>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRigaInventario As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            ' SalvaFile receives both connections and both transactions. The archive write is
            ' undone together with the company row.
            Dim objGestioneDocumentale As New FunzioniDocumentale(Login)
            OriginalUploadedFile = If(OriginalUploadedFile, "")
            ' The extension is everything from the last dot to the end, dot included, so
            ' "C:\docs\ordine.v2.pdf" gives ".pdf". With no dot after the last backslash, or with an
            ' empty path, the extension is empty.
            Dim Estensione As String = If(OriginalUploadedFile.LastIndexOf(".") > OriginalUploadedFile.LastIndexOf("\"), OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf("."), OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".")), "")
            ' The file name is the text after the last backslash: "ordine.v2.pdf" in the same
            ' example. With no backslash the start index is -1 + 1 = 0, and the whole string is
            ' kept.
            Dim NomeFile As String = OriginalUploadedFile.ToString.Substring(OriginalUploadedFile.LastIndexOf("\") + 1)

            ' FileTemporaneo goes through Utility.DecryptData, and only the decrypted value
            ' reaches SalvaFile as the stored file name.
            Dim strNomeAllegato As String = Utility.DecryptData(FileTemporaneo)
            ' The archive file is saved first because its returned code becomes CODICEDOCUMENTO on
            ' the inventory row. The extension is passed without its dot, e.g. "pdf". Both writes
            ' share the caller's transactions, so a later failure rolls back the saved file along
            ' with the row when the caller rolls back.
            Dim intCodiceDocumento As Integer = objGestioneDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, strNomeAllegato, 0, DescrizioneAllegato, If(TipoDocumento, ""), NumeroDocumento, "", 0, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)

            ' SalvaFile reports failure as code 0. Stopping here means no inventory row is written
            ' without a document code.
            If intCodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' InserisciAllegato_Dati returns -1 after an exception and 0 when the new key cannot
            ' be read back. Both count as failure.
            If InserisciAllegato_Dati(DBdata, DBdataTran, ChiaveRigaInventario, intCodiceDocumento, DescrizioneAllegato, TipoDocumento) <= 0 Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Private Function InserisciAllegato_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaInventario As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            ' The new row is stamped with INUSE 0 and the session ID in USERINUSE. The read-back
            ' query below finds the new key by that session stamp.
            Dim strSQL As String = "INSERT INTO dt_invent_rows_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAINVENTARIO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            strSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            strSQL &= "'" & Login.Azienda & "','',"
            ' Computes the new CHIAVE inside the INSERT as the highest existing key plus one.
            ' There is no DITTA filter, so keys are counted across all companies. On an empty
            ' table COALESCE yields 1. Example: with keys 7 and 41 present, the new row gets 42.
            strSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_invent_rows_all AS NEWK),"
            strSQL &= ChiaveRigaInventario & ","
            strSQL &= CodiceDocumento & ","
            strSQL &= "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.Text) & "',"
            strSQL &= "'" & Utility.ValidateString(TipoDocumento, MatchType.Text) & "')"

            ' This helper always enlists the command in DBdataTran. It expects the caller's
            ' transaction, or Nothing when the caller has none.
            Dim objODBCCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim intRecordAffected As Integer = objODBCCommand.ExecuteNonQuery()
            ' Exactly one inserted row is required. Any other count is an error and the method
            ' returns -1.
            If intRecordAffected <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Dim intChiaveAllegatoInserito As Integer = 0
            ' Reads back the key just written by taking the highest CHIAVE stamped with this
            ' session's ID in USERINUSE. The query runs on the same transaction, so the
            ' uncommitted row is visible to it.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_invent_rows_all WHERE USERINUSE = '" & Login.SessionID & "'"
            objODBCCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim objRecordChiave As String = objODBCCommand.ExecuteScalar() & ""
            ' An empty scalar, with no row for this session, leaves the key at 0. The & "" turns a
            ' null or DBNull result into an empty string before the test.
            If objRecordChiave <> "" Then intChiaveAllegatoInserito = Integer.Parse(objRecordChiave)

            Return intChiaveAllegatoInserito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return -1
    End Function


#Region " Modifica Allegato Riga inventario "

    ''' <summary>
    ''' Modifica l'allegato della pratica
    ''' </summary>
    ''' <param name="Chiave">Chiave del dettaglio della riga di inventario</param>
    ''' <param name="ChiaveAllegato">Chiave dell'allegato da modificare</param>
    ''' <param name="ChiaveDocumento">Chiave del codice del documento allegato</param>
    ''' <param name="DescrizioneAllegato">Parametro della descrizione dell'allegato</param>
    ''' <param name="NumeroDocumento">Parametro del numero del documento associato all'allegato 
    ''' attributo della tabella posta in relazione con il file allegato</param>
    ''' <param name="DataDocumento">Parametro della data l'emissione del documento associato all'allegato 
    ''' attributo della tabella posta in relazione con il file allegato</param>
    ''' <param name="TipoDocumento">Parametro della tipologia del documento associato all'allegato attributo della tabella 
    ''' posta in relazione con il file allegato</param>
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean

        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Dim objARCOdbcConnection As New OdbcConnection
        Dim objARCOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            objARCOdbcConnection.ConnectionString = Login.DBArchivioString
            objARCOdbcConnection.Open()
            objARCOdbcTransaction = objARCOdbcConnection.BeginTransaction()

            ' DataDocumento arrives as text and is converted with CInt. A non-numeric value throws
            ' here and rolls back both transactions.
            If Not ModificaAllegato(objOdbcConnection, objOdbcTransaction, objARCOdbcConnection, objARCOdbcTransaction, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento) Then Throw New Exception("er_ModificaAllegatoPratica")

            objOdbcTransaction.Commit()
            objOdbcTransaction = Nothing
            objARCOdbcTransaction.Commit()

            objOdbcConnection.Close()
            objARCOdbcConnection.Close()
            ' Returns True only after both commits succeed. Any failure before that rolls back
            ' both transactions.
            Return True
        Catch ex As Exception
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            If objARCOdbcTransaction IsNot Nothing Then objARCOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
            If objARCOdbcConnection.State <> ConnectionState.Closed Then objARCOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Modifica l'allegato della pratica
    ''' </summary>
    ''' <param name="Chiave">Chiave del dettaglio della riga di inventario</param>
    ''' <param name="ChiaveAllegato">Chiave dell'allegato da modificare</param>
    ''' <param name="ChiaveDocumento">Chiave del codice del documento allegato</param>
    ''' <param name="DescrizioneAllegato">Parametro della descrizione dell'allegato</param>
    ''' <param name="NumeroDocumento">Parametro del numero del documento associato all'allegato 
    ''' attributo della tabella posta in relazione con il file allegato</param>
    ''' <param name="DataDocumento">Parametro della data l'emissione del documento associato all'allegato 
    ''' attributo della tabella posta in relazione con il file allegato</param>
    ''' <param name="TipoDocumento">Parametro della tipologia del documento associato all'allegato attributo della tabella 
    ''' posta in relazione con il file allegato</param>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            ' Arguments follow ModificaRigaAllegato's order: attachment key first, and Tipo before
            ' Numero. This differs from this method's own parameter order.
            If Not ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Modifica la riga dell'allegato del dettaglio di inventario che punta a PWARCHIVIO
    ''' </summary>
    ''' <param name="DBdata">Connessione alla base dati aziendale</param>
    ''' <param name="DBdataTran">Transazione in lavorazione</param>
    ''' <param name="ChiaveAllegato">Chiave della riga</param>
    ''' <param name="Chiave">Chiave del dettaglio della riga di inventario</param>
    ''' <param name="ChiaveDocumento">Chiave su PWARCHIVIO</param>
    ''' <param name="Descrizione">Descrizione del documento in PWARCHIVIO</param>
    ''' <param name="Tipo">Tipo del documento in PWARCHIVIO</param>
    ''' <param name="Numero">Numero del documento in PWARCHIVIO</param>
    ''' <param name="Data">Data del documento in PWARCHIVIO</param>
    ''' <returns>True se tutto andato a buon fine</returns>
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim objFunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The archive properties are read on the company connection and transaction passed in.
            ' The same pair is used for the attribute update further down.
            Dim objProprietaDocumento As FunzioniDocumentale.DocumentProperty = objFunzioniDocumentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            ' A code of 0 or less means the archive document was not found. Checking before the
            ' UPDATE leaves the attachment row untouched.
            If objProprietaDocumento.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)

            'procedo con la modifiaca degli attributi
            Dim strQuery As String = "UPDATE dt_invent_rows_all SET"
            ' Only description and type are stored on the attachment row. Number and date reach
            ' only the archive attributes further down.
            strQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            strQuery &= " PWUTENTE=?,"
            strQuery &= " PWPROGRAMMA=?,"
            strQuery &= " DESCRIZIONE=?,"
            strQuery &= " TIPODOCUMENTO=?"
            strQuery &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim objCommand As New OdbcCommand(strQuery, DBdata, DBdataTran)
            ' Values are added in the order of the ? markers. The & "" turns Nothing into an empty
            ' string, so no parameter is null.
            objCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCommand.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            objCommand.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            ' Exactly one row must change. Zero means no attachment has that key.
            If objCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_modificarigaallegato")

            ' modifico l'archivio
            If Not objFunzioniDocumentale.ModificaAttributiFile(DBdata, DBdataTran, objProprietaDocumento.Codice, Tipo, Numero, Data, Descrizione, objProprietaDocumento.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & objProprietaDocumento.Codice)

            Return True
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return False
    End Function

#End Region

#Region " Elimina Riga Allegato inventario "

    ''' <summary>
    ''' Elimina l'allegato da un detatglio di inventario
    ''' </summary>
    ''' <param name="Chiave">Chiave da eliminare</param>
    ''' <returns>True se eliminazione a buon fine, false altrimenti</returns>
    Public Function EliminaAllegatoRigaInventario(ByVal Chiave As String) As Boolean
        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Dim objARCOdbcConnection As New OdbcConnection
        Dim objARCOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            objARCOdbcConnection.ConnectionString = Login.DBArchivioString
            objARCOdbcConnection.Open()
            objARCOdbcTransaction = objARCOdbcConnection.BeginTransaction()

            If Not EliminaAllegatoRigaInventario(objOdbcConnection, objOdbcTransaction, objARCOdbcConnection, objARCOdbcTransaction, Chiave) Then Throw New Exception("er_EliminaAllegato")

            objOdbcTransaction.Commit()
            objOdbcTransaction = Nothing
            objARCOdbcTransaction.Commit()

            objOdbcConnection.Close()
            objARCOdbcConnection.Close()
            Return True
        Catch ex As Exception
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            If objARCOdbcTransaction IsNot Nothing Then objARCOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
            If objARCOdbcConnection.State <> ConnectionState.Closed Then objARCOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Elimina l'allegato da un detatglio di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="DBdataTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="DBArchivio">Connesione con il database archivio</param>
    ''' <param name="DBArchivioTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="Chiave">Chiave da eliminare</param>
    ''' <returns>True se eliminazione a buon fine, false altrimenti</returns>
    Public Function EliminaAllegatoRigaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            ' CInt throws on a non-numeric Chiave, and the method returns False. The attachment is
            ' read before the delete because its CodiceDocumento is still needed afterwards to
            ' remove the archive file.
            Dim AllegatoInventario As AllegatoInventario = RecuperaAllegato(DBdata, DBdataTran, CInt(Chiave))
            ' A key with no readable attachment row stops here, before anything is deleted.
            If AllegatoInventario.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Chiave)

            Dim objColumn As New StringCollection
            objColumn.Add("CHIAVE=" & Chiave)
            ' The row is deleted first, then the archive file. If EliminaFile fails, the method
            ' returns False and the wrapper rolls back both transactions, restoring the row.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_invent_rows_all", objColumn, True) <= 0 Then Throw New Exception("er_delte_dt_invent_rows_all_" & Chiave)

            Dim objGestioneDocumentale As New FunzioniDocumentale(Login)
            If Not objGestioneDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoInventario.CodiceDocumento) Then Throw New Exception("er_EliminaFile_" & AllegatoInventario.CodiceDocumento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#End Region

#Region " Note Riga Inventario "

    ''' <summary>
    ''' Preleva la lista dei commenti associate ad una riga di inventario
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della Riga di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNoteRigaInventario(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim objOdbcConnection As New OdbcConnection
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()

            ' Reads pass Nothing as the transaction, so the command runs without one.
            Dim objRisultato As ArrayList = RecuperaNoteRigaInventario(objOdbcConnection, Nothing, ChiaveRiga, ModalitaRestituzione)

            objOdbcConnection.Close()
            Return objRisultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Preleva la lista dei commenti associate ad una riga di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="ChiaveRiga">Chiave della Riga di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNoteRigaInventario(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaNoteRigaInventario(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Preleva la lista dei commenti associate ad una riga di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="DBdataTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="ChiaveRiga">Chiave della Riga di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNoteRigaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim objFunzioniNote As New FunzioniCommenti(Login)

            Dim ColumnFilter As New StringCollection
            ColumnFilter.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim ColumnSelect As New StringCollection
            ColumnSelect.Add("CHIAVERIGA")
            ColumnSelect.Add("CHIAVEINVENTARIO")
            ColumnSelect.Add("TIPONOTA")

            ' Notes are filtered by row key only. The selected columns come back with each note,
            ' and the TIPONOTA, CHIAVE order groups notes by type and then by key.
            Return objFunzioniNote.PrelevaNote(DBdata, DBdataTran, "dt_invent_rows_note", ModalitaRestituzione, ColumnFilter, ColumnSelect, True, "", "TIPONOTA,CHIAVE")
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Preleva la nota di una riga di inventario
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della Nota di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNotaRigaInventario(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim objOdbcConnection As New OdbcConnection
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()

            Dim objRisultato As FunzioniCommenti.Nota = RecuperaNotaRigaInventario(objOdbcConnection, Nothing, ChiaveNota, ModalitaRestituzione)

            objOdbcConnection.Close()
            Return objRisultato
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : Return Nothing
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Preleva la nota di una riga di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="ChiaveNota">Chiave della Nota di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNotaRigaInventario(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaInventario(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Preleva la nota di una riga di inventario
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="DBdataTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="ChiaveNota">Chiave della Nota di inventario</param>
    ''' <param name="ModalitaRestituzione">Modalita di restituzione del testo da la classe funzioniCommenti
    ''' #See FunzioniCommenti.ModalitaRestituzioneNota</param>
    Public Function RecuperaNotaRigaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim objFunzioniNote As New FunzioniCommenti(Login)

            Dim ColumnFilter As New StringCollection
            ColumnFilter.Add("CHIAVE=" & ChiaveNota)

            Dim ColumnSelect As New StringCollection
            ColumnSelect.Add("CHIAVERIGA")
            ColumnSelect.Add("CHIAVEINVENTARIO")

            ' A single note is selected by its own key, independent of the row it belongs to.
            Return objFunzioniNote.PrelevaNota(DBdata, DBdataTran, "dt_invent_rows_note", ModalitaRestituzione, ColumnFilter, ColumnSelect, True, Nothing)
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserisce la nota della riga di inventario
    '''  Questa può essere inserita: 1 Interna (non stampabile)
    '''    2 Avanti
    '''    3 Indietro
    ''' apro una connessione e una transazzione con il database aziendale
    ''' inserisco la nota
    ''' faccio il commit della transazione 
    ''' chiudo la connesione al database 
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della Riga di inventario</param>
    ''' <param name="ChiaveInventario">Chiave dell'inventario</param>
    ''' <param name="Nota">Contenuto da inserire nella tabella</param>
    ''' <param name="TipoNota">Tipo della nota da inserire:
    ''' 1- inserisco una nota interna e torno in questa pagina
    ''' 2- Inserisco una nota che deve essere visibile e devo tornare indietro
    ''' 3- Inserisco una nota che deve essere visibile e devo andare avanti
    ''' #See FunzioniCommenti.TipoNota</param>
    Public Function InserisciNotaRigaInventario(ByVal ChiaveRiga As Integer, ByVal ChiaveInventario As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean
        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            If Not InserisciNotaRigaInventario(objOdbcConnection, objOdbcTransaction, ChiaveRiga, ChiaveInventario, Nota, TipoNota) Then Throw New Exception("er_InserisciNotaRigaInventario")

            ' Notes live only in the company database, so one transaction covers the whole insert.
            objOdbcTransaction.Commit()
            objOdbcConnection.Close()

            Return True
        Catch ex As Exception
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce la nota della riga di inventario
    ''' Questa può essere inserita: 1 Interna (non stampabile)
    ''' 2 Avanti
    ''' 3 Indietro
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della Riga di inventario</param>
    ''' <param name="ChiaveInventario">Chiave dell'inventario</param>
    ''' <param name="Nota">Contenuto da inserire nella tabella</param>
    ''' <param name="TipoNota">Tipo della nota da inserire:
    ''' 1- inserisco una nota interna e torno in questa pagina
    ''' 2- Inserisco una nota che deve essere visibile e devo tornare indietro
    ''' 3- Inserisco una nota che deve essere visibile e devo andare avanti
    ''' #See FunzioniCommenti.TipoNota</param>
    Public Function InserisciNotaRigaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveInventario As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean
        Try
            Dim objFunzioniNote As New FunzioniCommenti(Login)
            Dim objPrimaryKey As New Hashtable
            ' These columns link the new note to its inventory row and inventory and record its
            ' type. A result of 0 or less from InserisciNuovoCommento is treated as failure.
            objPrimaryKey.Add("CHIAVERIGA", ChiaveRiga)
            objPrimaryKey.Add("CHIAVEINVENTARIO", ChiaveInventario)
            ' The note type is stored as an integer in TIPONOTA. It is part of the column set that
            ' links the note to its row.
            objPrimaryKey.Add("TIPONOTA", Integer.Parse(TipoNota))
            If objFunzioniNote.InserisciNuovoCommento(DBdata, DBdataTran, "dt_invent_rows_note", objPrimaryKey, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")
            Return True
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return False
    End Function
    ''' <summary>
    ''' Modifica la nota della riga di inventario passata per chiave
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota da modificare</param>
    ''' <param name="Nota">Contenuto della nota da modificare</param>
    ''' <returns>True se tutto ok</returns>
    Public Function ModificaNotaRigaInventario(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean
        ' Modification uses its own connection and transaction. The transaction commits only when
        ' the inner call returns True.
        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            ' Only the company database is involved. The single transaction is committed after the
            ' inner call returns True, and rolled back otherwise.
            If Not ModificaNotaRigaInventario(objOdbcConnection, objOdbcTransaction, ChiaveNota, Nota) Then Throw New Exception("er_ModificaNotaRigaInventario")

            objOdbcTransaction.Commit()
            objOdbcConnection.Close()
            Return True
        Catch ex As Exception
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Modifica la nota della riga di inventario passata per chiave
    ''' </summary>
    ''' <param name="DBdata">Connesione con il database aziendale</param>
    ''' <param name="DBdataTran">Momento in cui far iniziare l'elaborazione con la transaction. Nothing se l'elaborazione non è all'interno di una transaction</param>
    ''' <param name="ChiaveNota">Chiave della nota da modificare</param>
    ''' <param name="Nota">Contenuto della nota da modificare</param>
    ''' <returns>True se tutto ok</returns>
    Public Function ModificaNotaRigaInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean
        Try
            Dim objGestioneNote As New FunzioniCommenti(Login)
            ' The note must be readable by key before it is changed. A note that cannot be read
            ' ends with False, and nothing is updated.
            If RecuperaNotaRigaInventario(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html).Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaFattura")

            Dim objPrimaryKey As New StringCollection
            If Not objGestioneNote.ModificaCommento(DBdata, DBdataTran, "dt_invent_rows_note", ChiaveNota, Nota, objPrimaryKey, False, True) Then Throw New Exception("er_ModificaCommento")

            Return True
        Catch ex As Exception : Utility.LogRecord(ex, Login.Utente) : End Try
        Return False
    End Function

    ''' <summary>
    ''' Elimina un commento dalla riga di inventario passata
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave del commento da eliminare</param>
    ''' <returns>True se tutt ok, false altrimenti</returns>
    Public Function EliminaNotaRigainventario(ByVal ChiaveNota As Integer) As Boolean
        Dim objOdbcConnection As New OdbcConnection
        Dim objOdbcTransaction As OdbcTransaction = Nothing
        Try
            objOdbcConnection.ConnectionString = Login.DBAziendaString
            objOdbcConnection.Open()
            objOdbcTransaction = objOdbcConnection.BeginTransaction()

            ' The note is removed inside the company transaction. A False result rolls it back,
            ' leaving the note in place.
            If Not EliminaNotaRigainventario(objOdbcConnection, objOdbcTransaction, ChiaveNota) Then Throw New Exception("er_EliminaNotaRigainventario")

            objOdbcTransaction.Commit()
            objOdbcConnection.Close()
            Return True
        Catch ex As Exception
            If objOdbcTransaction IsNot Nothing Then objOdbcTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcConnection.State <> ConnectionState.Closed Then objOdbcConnection.Close()
        End Try
    End Function

#End Region


End Class
