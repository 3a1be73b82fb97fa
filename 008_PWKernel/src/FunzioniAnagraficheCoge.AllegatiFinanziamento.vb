' Manages attachment rows in dt_finan_all, each linking a financing record (KFINAN) to a document
' stored through FunzioniDocumentale. Each write operation has two layers: a public entry point
' opens the company and archive databases, begins a transaction on each, calls an overload that
' takes those connections and transactions, then commits both or rolls both back. The inner
' overloads log their errors and report failure by returning False, -1 or Nothing instead of
' throwing, so the outer layer turns a False into an exception to reach its rollback. Inserting
' saves the file before writing the row, while deleting reads the row, deletes it, then removes
' the file.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagraficheCoge

#Region " Personalizzazione Relazione anagrafe"

    ''' <summary>
    ''' Opens its own company connection with no transaction and delegates to the transactional
    ''' overload. Any failure is logged and gives Nothing, whereas an empty ArrayList means the
    ''' query ran but matched no rows, so callers must tell the two apart.
    ''' </summary>
    Public Function RecuperaAllegatiFinanziamento(ByVal KFinan As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Allegati As ArrayList
            Dim Tran As OdbcTransaction = Nothing

            Allegati = RecuperaAllegatiFinanziamento(DBData, Tran, KFinan, TipoDocumento)
            ' Closed here on success; the Finally block closes it when an exception skipped this
            ' line.
            DBData.Close()
            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves it open; opening
    ''' and closing stay with the caller.
    ''' </summary>
    Public Function RecuperaAllegatiFinanziamento(ByRef DBdata As OdbcConnection, ByVal KFinan As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Tran As OdbcTransaction = Nothing
            Return RecuperaAllegatiFinanziamento(DBdata, Tran, KFinan, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rows are scoped to the current company and to KFinan, and each row is mapped by
    ''' RiempiStrutturaAllegatoFinanziamento. The command is bound to DBdataTran when one is given,
    ''' so reads made inside an open transaction run within it.
    ''' </summary>
    Public Function RecuperaAllegatiFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFinan As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DbRR As OdbcDataReader = Nothing
        Try
            Dim AllegatiFinanziamento As New ArrayList
            Dim strSQL As String = "SELECT * FROM dt_finan_all WHERE DITTA='" & Login.Azienda & "' AND KFINAN=" & KFinan
            ' A Nothing or all-blank TipoDocumento adds no filter, so every document type for the
            ' financing is returned.
            If If(TipoDocumento, "").Trim <> "" Then strSQL &= " AND TIPODOCUMENTO=?"

            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position and ignores the parameter name, so this test
            ' must match the one that added the placeholder or the counts disagree.
            If If(TipoDocumento, "").Trim <> "" Then DbCommand.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)

            DbRR = DbCommand.ExecuteReader()
            While DbRR.Read()
                AllegatiFinanziamento.Add(RiempiStrutturaAllegatoFinanziamento(DbRR))
            End While
            DbRR.Close()
            Return AllegatiFinanziamento
        Catch ex As Exception
            ' The reader is closed on failure so the caller's connection can run further commands.
            If DbRR IsNot Nothing AndAlso Not DbRR.IsClosed Then DbRR.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in a company transaction and an archive transaction, since the saved file
    ''' and its attachment row span both databases.
    ''' </summary>
    Public Function InserisciAllegatoFinanziamento(ByVal KFinan As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not InserisciAllegatoFinanziamento(DBData, DBDataTran, DBArchivio, DBArchivioTran, KFinan, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If

            DBDataTran.Commit()
            ' Cleared after its commit so the catch block does not roll back an already committed
            ' transaction; if the archive commit then fails, only the archive transaction is
            ' rolled back.
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A transaction is Nothing when the failure came before BeginTransaction, for example
            ' when Open failed, and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Steps run in order: load the financing header, store the file in the document archive, set
    ''' its search filters, then write the attachment row pointing at the new document. Any step
    ''' failing returns False, and the outer caller rolls back all of it.
    ''' </summary>
    Public Function InserisciAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KFinan As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim Finanziamento As TestataFinanziamento = RecuperaTestataFinanziamento(DBdata, DBdataTran, KFinan)
            ' A header whose Chiave is zero or negative is treated as not found for this KFinan.
            If Finanziamento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFinanziamento_" & KFinan)

            Dim Documentale As New FunzioniDocumentale(Login)
            Dim OriginalFile As String = If(OriginalUploadedFile, "")
            ' Everything from the last dot onward is the extension, so "C:\doc\contratto.pdf"
            ' gives ".pdf". A name with no dot after the last backslash gets an empty extension.
            Dim ext As String = If(OriginalFile.LastIndexOf(".") > OriginalFile.LastIndexOf("\"), OriginalFile.Substring(OriginalFile.LastIndexOf("."), OriginalFile.Length - OriginalFile.LastIndexOf(".")), "")
            ' Keeps what follows the last backslash, so "C:\doc\contratto.pdf" gives
            ' "contratto.pdf"; with no backslash LastIndexOf is -1, the start index becomes 0, and
            ' the whole string is kept.
            Dim NomeFile As String = OriginalFile.ToString.Substring(OriginalFile.LastIndexOf("\") + 1)

            ' FileTemporaneo arrives encrypted; its decrypted value is what SalvaFile receives as
            ' the file to store.
            Dim Temp As String = Utility.DecryptData(FileTemporaneo)
            ' SalvaFile returns the key of the stored document, with 0 taken as failure. The
            ' extension is passed without its dot (".pdf" becomes "pdf"), and "FINANZIAMENTO" with
            ' the header key records which record owns the document.
            Dim versionDocu As Integer = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, Temp, 0, DescrizioneAllegato, If(TipoDocumento, ""),
                                                               NumeroDocumento, "FINANZIAMENTO", Finanziamento.Chiave, Login.Utente, 0, ext.Replace(".", ""), DataDocumento,
                                                               FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If versionDocu = 0 Then Throw New Exception("er_SalvaFile")

            ' Only the financing's currency and total amount are given as search filters; every
            ' other filter field is left blank or zero.
            If Not Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, versionDocu, "", "", 0, "", "", "", "", "", "", "", "", "", "", 0, Finanziamento.Valuta, Finanziamento.ImportoTot, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' Not binds more loosely than the comparison, so this reads Not (key > 0), and the -1
            ' failure result raises the exception.
            If Not InserisciRigaAllegatoFinanziamento(DBdata, DBdataTran, Finanziamento.Chiave, versionDocu, DescrizioneAllegato, TipoDocumento) > 0 Then
                Throw New Exception("er_InserisciAllegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The new key is MAX(CHIAVE)+1 across the whole table, not per company, read with FOR UPDATE
    ''' inside the caller's transaction to lock the rows while the insert follows. With a highest
    ''' key of 41 the new row gets 42. Returns the new key, or -1 on any error.
    ''' </summary>
    Public Function InserisciRigaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFinan As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim Chiave As Integer = 1
            Dim strSQL As String = "SELECT MAX(CHIAVE) FROM dt_finan_all FOR UPDATE"
            Dim DbCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Appending "" turns a DBNull result from an empty table into "", so Chiave keeps its
            ' starting value of 1.
            Dim MaxChiave As String = DbCommand.ExecuteScalar() & ""
            If MaxChiave.Trim <> "" Then Chiave = Integer.Parse(MaxChiave) + 1

            ' The in-use columns start cleared, the audit columns come from Login, and STATO
            ' starts empty.
            strSQL = "INSERT INTO dt_finan_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KFINAN,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            strSQL &= " VALUES(0,'','', CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            strSQL &= Chiave & ","
            strSQL &= KFinan & ","
            strSQL &= CodiceDocumento & ","
            ' Free-text values go through Utility.ValidateString before being placed between
            ' quotes in the statement.
            strSQL &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.mtString) & "',"
            strSQL &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.mtString) & "')"
            DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Any count other than exactly one inserted row is treated as failure.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaAllegato")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same two-transaction pattern as the insert; DataDocumento arrives as a string and is
    ''' converted to Integer by the inner overload.
    ''' </summary>
    Public Function ModificaAllegatoFinanziamento(ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not ModificaAllegatoFinanziamento(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiaveDocumento,
                                                 DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If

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
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    Public Function ModificaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                                  ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String,
                                                  ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Try
            ' CInt throws on a non-numeric DataDocumento, which is caught and returned as False.
            ' NumeroDocumento and the date reach only the document's attributes, because the
            ' attachment row has no columns for them.
            If Not ModificaRigaAllegatoFinanziamento(DBdata, DBdataTran, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, CInt(DataDocumento)) Then
                Throw New Exception("er_modificaallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The document must exist before anything is written: a Codice of zero or less stops the
    ''' update. The row then gets new description, type and audit columns, and the document gets the
    ''' same values, keeping its existing EleIntestatario.
    ''' </summary>
    Public Function ModificaRigaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer,
                                                      ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim KeyDocumento As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If KeyDocumento.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)

            Dim strSQL As String = "UPDATE dt_finan_all SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Nothing becomes "" and the values are trimmed for the row, while
            ' ModificaAttributiFile receives Descrizione and Tipo exactly as passed.
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, "").Trim, TelnoVan.TelnoVan.MatchType.mtString) & "',"
            strSQL &= " TIPODOCUMENTO='" & Utility.ValidateString(If(Tipo, "").Trim, TelnoVan.TelnoVan.MatchType.mtString) & "'"
            strSQL &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim DbCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one row must match ChiaveAllegato; an unknown key fails the whole
            ' modification.
            If DbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaAllegato_" & ChiaveAllegato)

            If Not Documentale.ModificaAttributiFile(DBdata, DBdataTran, KeyDocumento.Codice, Tipo, Numero, Data, Descrizione, KeyDocumento.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & KeyDocumento.Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the attachment key as a string; the inner overload converts it to an integer.
    ''' </summary>
    Public Function EliminaAllegatoFinanziamento(ByVal Chiave As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegatoFinanziamento(DBData, DBDataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegatoFinanziamento_" & Chiave)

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
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    Public Function EliminaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                 ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            ' Loaded before deleting because the row holds CodiceDocumento, which is needed
            ' afterwards to remove the stored file. A non-numeric Chiave makes CInt throw,
            ' returning False.
            Dim Allegato As AllegatoFinanziamento = RecuperaAllegatoFinanziamento(DBdata, DBdataTran, CInt(Chiave))
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoFinanziamento_" & Chiave)

            Dim wh As New Collections.Specialized.StringCollection
            wh.Add("CHIAVE=" & Chiave)

            ' A result of zero or less is treated as no row deleted for this key.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_finan_all", wh, True) <= 0 Then Throw New Exception("er_delete dt_finan_all " & Chiave)

            Dim Documentale As New FunzioniDocumentale(Login)
            ' The stored document is removed through both connections, inside the same
            ' transactions as the row deletion, so a failure here also undoes the row delete.
            If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
