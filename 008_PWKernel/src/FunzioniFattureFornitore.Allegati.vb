' Manages the attachments of supplier invoices: each row in dt_fatfor_all links an invoice key to
' a document saved through FunzioniDocumentale. Each operation has a public entry point that opens
' its own connections, and an overload that works on connections and transactions the caller
' passes in. Inserts, edits and deletes open both the company database and the archive database,
' each with its own transaction, and commit both only when the inner overload returns True. Every
' method catches its own exceptions, logs them with Utility.LogRecord and reports failure as
' Nothing, False or -1 rather than throwing.
Imports System.Web
Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Reads the row the enumerator is positioned on, so MoveNext must already have returned True.
    ''' Current is an Object, so the column lookups by name are late bound on the DataRow. A missing
    ''' column or a value that can't be converted is logged and gives Nothing instead of a partial
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoFattura(ByVal RigheDati As IEnumerator) As AllegatoFattura
        Try
            RiempiStrutturaAllegatoFattura = New AllegatoFattura With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA"),
                .CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .TipoDocumento = RigheDati.Current("TIPODOCUMENTO")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Allegati"

    ''' <summary>
    ''' Opens its own company connection, reads outside any transaction, and closes the connection
    ''' on every path.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoFattura
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Allegato As AllegatoFattura = RecuperaAllegato(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State is converted to Boolean, so any state other than Closed (0) counts as True.
            ' After the normal return path this calls Close a second time, which has no effect on
            ' a connection that is already closed.
            If DBdata.State Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup on a connection the caller already holds open, with no transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoFattura
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the integer key. With no matching row, the result is the new
    ''' AllegatoFattura created below, not Nothing. Callers check Chiave &gt; 0 to tell that case
    ''' apart from a real row.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoFattura
        Try
            Dim Destinatario As New AllegatoFattura
            Dim sSQL As String = "SELECT * FROM dt_fatfor_all WHERE CHIAVE=" & Chiave
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim Ris As New Odbc.OdbcDataAdapter(cmd)
            Dim DatiScadenze As New DataTable
            Ris.Fill(DatiScadenze)
            Dim riga As IEnumerator = DatiScadenze.Rows.GetEnumerator()
            ' Each row overwrites Destinatario, so the last row read wins. If the mapping fails,
            ' the result becomes Nothing.
            Do While riga.MoveNext()
                Destinatario = RiempiStrutturaAllegatoFattura(riga)
            Loop
            RecuperaAllegato = Destinatario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when the invoice has no attachments and Nothing when the query fails.
    ''' The two results need different handling by the caller.
    ''' </summary>
    Public Function RecuperaListaAllegati(ChiaveFattura As Integer) As ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaAllegati As ArrayList = RecuperaListaAllegati(DBdata, Nothing, ChiaveFattura)
            DBdata.Close()
            Return ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Has a different name from the other list methods, but only delegates to the transactional
    ''' RecuperaListaAllegati with no transaction.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Return RecuperaListaAllegati(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Dim ListaAllegati As New ArrayList, sSQL As String = "SELECT * FROM dt_fatfor_all WHERE CHIAVEFATTURA=" & ChiaveFattura
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim Ris As New Odbc.OdbcDataAdapter(cmd)
            Dim DatiScadenze As New DataTable
            Ris.Fill(DatiScadenze)
            Dim riga As IEnumerator = DatiScadenze.Rows.GetEnumerator()
            Do While riga.MoveNext()
                ' A row that fails to map is added as Nothing, so list items can be Nothing even
                ' though the call as a whole succeeded.
                ListaAllegati.Add(RiempiStrutturaAllegatoFattura(riga))
            Loop
            RecuperaListaAllegati = ListaAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The public insert entry point. It opens both databases, each in its own transaction, so the
    ''' row, the search filters and the archived file are kept only if every step in the inner
    ''' overload succeeds.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBDatiAzienda As New Odbc.OdbcConnection, DBDatiAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection, DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDatiAzienda.ConnectionString = Login.DBAziendaString
            DBDatiAzienda.Open()
            DBDatiAziendaTran = DBDatiAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not InserisciAllegato(DBDatiAzienda, DBDatiAziendaTran, DBArchivio, DBArchivioTran, ChiaveFattura, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If
            ' The company transaction is committed first and then cleared. If the archive commit
            ' then fails, the catch block does not try to roll back a transaction that has already
            ' been committed.
            DBDatiAziendaTran.Commit()
            DBDatiAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBDatiAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' Only transactions that were actually started are rolled back. A failure while
            ' opening a connection leaves the matching variable Nothing.
            If DBDatiAziendaTran IsNot Nothing Then DBDatiAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiAzienda.State Then DBDatiAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: check the invoice header, save the file, write the search
    ''' filters, then insert the attachment row. The row needs the CodiceDocumento returned by
    ''' SalvaFile. Any failure raises an exception that is turned into False, so the caller rolls
    ''' back everything done so far.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim Destinatario As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A header lookup that finds no invoice is expected to return a key of 0 or less. The
            ' insert stops here before anything is written.
            If Not (Destinatario.Chiave > 0) Then
                Throw New Exception("er_TestataFattura")
            End If
            Dim DocumentaleFunzioni As New FunzioniDocumentale(Login)
            ' For "C:\docs\fattura.pdf" this gives the name "fattura.pdf" and the extension
            ' ".pdf", which is passed on as "pdf". A path without "\" keeps the whole string. A
            ' name without "." after the last "\" gets an empty extension.
            Dim Estensione As String = OriginalUploadedFile, NomeFileOrigine As String = OriginalUploadedFile.ToString.Substring(OriginalUploadedFile.LastIndexOf("\") + 1)
            Estensione = If(Estensione.LastIndexOf(".") > Estensione.LastIndexOf("\"), Estensione.Substring(Estensione.LastIndexOf("."), Estensione.Length - Estensione.LastIndexOf(".")), "")
            ' FileTemporaneo arrives encrypted. The decrypted value is passed to SalvaFile as the
            ' name of the temporary file to archive, while NomeFileOrigine keeps the user's
            ' original file name.
            Dim NomeDocumento As String = Utility.DecryptData(FileTemporaneo)
            ' The document is filed against the owner type "FATTURAFORNITORE" and the invoice key,
            ' with the invoice's CodiceElemento as its element. A returned code of 0 means the
            ' save failed.
            Dim CodiceDocumento As Integer = DocumentaleFunzioni.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileOrigine, NomeDocumento, 0, DescrizioneAllegato, TipoDocumento, NumeroDocumento, "FATTURAFORNITORE", ChiaveFattura, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Destinatario.CodiceElemento, 0)
            If CodiceDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            ' Setto i Dati nella Tabella per i Filtri
            If Not DocumentaleFunzioni.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, Destinatario.CodiceElemento, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If
            ' Chiave is inferred as Integer here. InserisciRigaAllegato returns -1 on failure,
            ' which the check below treats as an error.
            Dim Chiave = InserisciRigaAllegato(DBdata, DBdataTran, ChiaveFattura, CodiceDocumento, DescrizioneAllegato, TipoDocumento)
            If Not Chiave > 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the new attachment key, or -1 after logging when the key lookup or the insert fails.
    ''' It must run inside the caller's transaction, because the key is computed and used in two
    ''' separate commands.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            ' Default key when the table is empty: MAX(CHIAVE) then returns NULL, which
            ' concatenated with "" gives "" and leaves Chiave at 1.
            Dim Chiave As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_fatfor_all"
            Dim cmd As New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim Ris As String = cmd.ExecuteScalar() & ""
            If Ris.Trim <> "" Then
                ' For example, when the current maximum is 41 the new row gets key 42.
                Chiave = Integer.Parse(Ris) + 1
            End If
            sSQL = "INSERT INTO dt_fatfor_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            sSQL += " VALUES(0,'','',"
            ' ODBC binds parameters by position, not by name. The three ? markers are filled in
            ' order by PWUTENTE, PWPROGRAMMA and DITTA as added below, so the order of
            ' AddWithValue calls must follow the column order.
            sSQL += "CURRENT_TIMESTAMP,?,?,"
            sSQL += "?,'',"
            sSQL += Chiave & ","
            sSQL += ChiaveFattura & ","
            sSQL += CodiceDocumento & ","
            ' Descrizione and TipoDocumento are embedded as quoted literals after passing through
            ' Utility.ValidateString, unlike the audit columns, which are bound as parameters.
            sSQL += "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Gener_Stringa) & "',"
            sSQL += "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Gener_Stringa) & "')"
            cmd = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Exactly one affected row counts as success. Any other count is turned into an error
            ' so the caller's transaction is rolled back.
            If Not cmd.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' DataDocumento is taken as a String here, but the inner overload expects an Integer. It is
    ''' converted implicitly, so a non-numeric value raises an exception that ends in rollback and
    ''' False.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBDatiAzienda As New Odbc.OdbcConnection, DBDatiAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection, DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDatiAzienda.ConnectionString = Login.DBAziendaString
            DBDatiAzienda.Open()
            DBDatiAziendaTran = DBDatiAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not ModificaAllegato(DBDatiAzienda, DBDatiAziendaTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If
            DBDatiAziendaTran.Commit()
            DBDatiAziendaTran = Nothing
            ' The archive transaction is committed even though the edit path shown only writes
            ' through the company connection.
            DBArchivioTran.Commit()
            DBDatiAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBDatiAziendaTran IsNot Nothing Then DBDatiAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiAzienda.State Then DBDatiAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only delegates to ModificaRigaAllegato. The attachment key and the document key come first
    ''' there, and the archive connection is not used.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            If Not ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' First confirms that the linked document exists, then updates the attachment row, then the
    ''' document's attributes. Any failure returns False so the caller rolls back both changes.
    ''' Numero and Data change only the document, not dt_fatfor_all.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim DocumentaleFunzioni As New FunzioniDocumentale(Login)
            Dim Documento As FunzioniDocumentale.DocumentProperty = DocumentaleFunzioni.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            ' A document code of 0 or less means there is no document under ChiaveDocumento. The
            ' method stops before changing anything.
            If Not (Documento.Codice > 0) Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If
            '' ***** aggiornamento del documento mappato
            Dim sSQL As String = "UPDATE dt_fatfor_all SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            sSQL += " DESCRIZIONE=?,"
            sSQL += " TIPODOCUMENTO=?"
            ' The four ? markers are bound positionally by the four AddWithValue calls that
            ' follow, in the same order: user, program, description, type.
            sSQL += " WHERE CHIAVE = " & ChiaveAllegato
            Dim cmd As New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            cmd.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            ' If the WHERE clause matches no row, the count is 0 and the edit fails. The document
            ' attributes are then never touched.
            If Not cmd.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If
            ' The document keeps its current owner, because EleIntestatario is read from its
            ' stored properties and passed back unchanged.
            If Not DocumentaleFunzioni.ModificaAttributiFile(DBdata, DBdataTran, Documento.Codice, Tipo, Numero, Data, Descrizione, Documento.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & Documento.Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chiave is a String but is passed to methods that expect an Integer key. A non-numeric value
    ''' fails the conversion inside the inner overload and yields False after rollback.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        Dim DBDatiAzienda As New Odbc.OdbcConnection, DBDatiAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection, DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDatiAzienda.ConnectionString = Login.DBAziendaString
            DBDatiAzienda.Open()
            DBDatiAziendaTran = DBDatiAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not EliminaAllegato(DBDatiAzienda, DBDatiAziendaTran, DBArchivio, DBArchivioTran, Chiave) Then
                Throw New Exception("er_EliminaAllegato")
            End If
            DBDatiAziendaTran.Commit()
            DBDatiAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBDatiAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBDatiAziendaTran IsNot Nothing Then DBDatiAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiAzienda.State Then DBDatiAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' The attachment is read before its row is deleted, because the document code needed by
    ''' EliminaFile is only stored in that row.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivoTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Allegato As AllegatoFattura = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            ' If RecuperaAllegato returned Nothing, reading Chiave throws. The exception is caught
            ' below and reported as False.
            If Not Allegato.Chiave > 0 Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If
            Dim ElencoCampiWHERE As New System.Collections.Specialized.StringCollection
            ElencoCampiWHERE.Add("CHIAVE=" & Chiave)
            ' A count of zero or less deleted rows is treated as failure, so the file is not
            ' removed when the row delete did nothing.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_all", ElencoCampiWHERE, True) <= 0 Then
                Throw New Exception("er_delte_dt_fatfor_all_" & Chiave)
            End If
            Dim DocumentaleFunzioni As New FunzioniDocumentale(Login)
            ' Removes the archived document through both connections and their transactions. If
            ' this fails after the row delete, False makes the caller roll back that delete as
            ' well.
            If Not DocumentaleFunzioni.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivoTran, Allegato.CodiceDocumento) Then
                Throw New Exception("er_EliminaFile")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
