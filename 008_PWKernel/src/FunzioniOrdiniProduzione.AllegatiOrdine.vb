' Manages two kinds of data attached to production orders: reference rows, which are built from a
' product's customer references and whose notes are copied onto the order line, and file
' attachments, which are rows in dt_ordprz_all that point to a document stored through
' FunzioniDocumentale. Most operations come in overload layers. The outer overload opens the
' company connection, plus the archive connection when files are involved, and starts a
' transaction on each; an optional middle overload reuses a caller's open connection; the core
' overload takes a connection and transaction, does the work, and only returns a result. Every
' method catches its own exceptions, logs them with Utility.LogRecord and Login.Utente, and
' returns False or Nothing, so callers must check return values. Commit and rollback happen only
' in the layer that began the transaction.
Partial Public Class FunzioniOrdiniProduzione

    'Sottoprogramma per calcolare (e salvare) le referenze di riga per un ordine/riga.
    Public Function CalcolaReferenzeRiga(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal DataValidita As Integer, ByVal CaricaNotePrecedenti As Boolean) As Boolean
        ' The whole body runs inside the caller's connection and transaction, so every insert
        ' below commits or rolls back together with the caller's other work.
        Try
            Dim objProdotto As New FunzioniProdotti(Login)
            ' References are looked up for the given product and entity, of the customer kind,
            ' valid at DataValidita; the result is a list of ReferenzaProdotto items.
            Dim ArrayReferenzeRiga As System.Collections.ArrayList = objProdotto.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)

            ' If the list is empty the loop body never runs and the function returns True without
            ' writing anything.
            For Each ReferenzaRiga As FunzioniProdotti.ReferenzaProdotto In ArrayReferenzeRiga
                ' The two branches differ only in the first step: with CaricaNotePrecedenti True
                ' the reference row itself is inserted before its notes; with False only the notes
                ' are copied to the order line.
                If CaricaNotePrecedenti Then
                    ' A failed insert becomes an exception carrying the order key, which the Catch
                    ' below turns into a False result.
                    If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ReferenzaRiga.CodiceReferenzaProdotto, ReferenzaRiga.DescrizioneReferenzaProdotto, ReferenzaRiga.Etichette, ReferenzaRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveOrdine)
                    Dim ArrayNote As System.Collections.ArrayList = objProdotto.RecuperaListaNoteReferenza(DBdata, DBdataTran, ReferenzaRiga.Chiave)
                    ' Nothing from the note lookup is treated as an error, while an empty list
                    ' simply copies no notes.
                    If ArrayNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & ReferenzaRiga.Chiave)
                    For Each Nota As FunzioniProdotti.NoteReferenzaProdotto In ArrayNote
                        ' AndAlso short-circuits, so the insert runs only for notes flagged for
                        ' the sales order; the last argument is True only when
                        ' RiportaSuOrdineProduzione equals SuTutti.
                        If CBool(Nota.RiportaSuOrdineVendita) AndAlso
                           Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveOrdine, Nota.Nota, Nota.TipoNota, Nota.RiportaSuOrdineProduzione = TelnoVan.TelnoVan.TipoRiportoNota.SuTutti) Then
                            Throw New Exception("er_InserisciNotaRigaOrdine" & Nota.Chiave)
                        End If
                    Next
                Else
                    Dim ArrayNote As System.Collections.ArrayList = objProdotto.RecuperaListaNoteReferenza(DBdata, DBdataTran, ReferenzaRiga.Chiave)
                    If ArrayNote Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & ReferenzaRiga.Chiave)
                    For Each Nota As FunzioniProdotti.NoteReferenzaProdotto In ArrayNote
                        ' Same note copy as the other branch: flagged notes only, with the last
                        ' argument set from the SuTutti comparison.
                        If CBool(Nota.RiportaSuOrdineVendita) AndAlso
                           Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveOrdine, Nota.Nota, Nota.TipoNota, Nota.RiportaSuOrdineProduzione = TelnoVan.TelnoVan.TipoRiportoNota.SuTutti) Then
                            Throw New Exception("er_InserisciNotaRigaOrdine" & Nota.Chiave)
                        End If
                    Next
                End If
                ' Exit For stops after the first reference, so only the first element returned by
                ' CalcolaReferenza is processed; for example, with three references, only the
                ' first gets its row and notes.
                Exit For
            Next
            Return True
        Catch ex As Exception
            ' No rollback here, because the transaction belongs to the caller; the caller sees
            ' False and decides whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained entry point: it opens the company database from Login.DBAziendaString, runs
    ''' the core delete in a new transaction, and commits only if the core returns True.
    ''' </summary>
    Public Function EliminaReferenzaDaOrdine(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The core only logs and returns False, so this Throw is what sends the flow to the
            ' rollback in the Catch.
            If Not EliminaReferenzaDaOrdine(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_EliminaReferenzeRiga")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and this check
            ' avoids calling Rollback on a transaction that never started.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes the connection on every exit path; on success it is already
            ' closed, so the check prevents a second Close.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open. It still owns the
    ''' transaction it starts, so DBdata must not already have an active transaction.
    ''' </summary>
    Public Function EliminaReferenzaDaOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaReferenzaDaOrdine(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_EliminaReferenzeRiga")
            DBdataTran.Commit()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Core delete: removes every dt_ordprz_ref row of the given order inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function EliminaReferenzaDaOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try

            Dim Criteri As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            Criteri.Add("CHIAVEORDINE=" & ChiaveOrdine)
            ' Only a negative count from DeleteRecord counts as failure, so an order with no
            ' reference rows (0 deleted) still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_ref", Criteri, True) < 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same open, transaction, core call, commit pattern as EliminaReferenzaDaOrdine, but it
    ''' targets a single reference row by its key.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caller-connection variant: the connection stays open, and the transaction is begun and
    ''' committed or rolled back here.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga")

            DBdataTran.Commit()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function EliminaReferenzaRiga(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try

            Dim Criteri As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ' The criterion is the row key CHIAVE rather than CHIAVEORDINE, so at most the one
            ' reference row with that key is deleted.
            Criteri.Add("CHIAVE=" & ChiaveReferenza)

            Dim ritorno As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_ref", Criteri, True)
            ' As in the order-wide delete, 0 rows deleted is not an error; only a negative return
            ' throws.
            If ritorno < 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#Region "Allegati_Ordini"
    ''' <summary>
    ''' In-memory copy of one dt_ordprz_all row; CodiceDocumento is the archive document code
    ''' produced when the file was saved.
    ''' </summary>
    Public Structure AllegatoOrdine
        Dim Chiave As Integer
        Dim ChiaveOridne As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure
    ''' <summary>
    ''' Maps the current reader row into an AllegatoOrdine by column name. It only reads the row and
    ''' never advances the reader.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoOrdine(ByRef DBRead As System.Data.IDataReader) As AllegatoOrdine
        Dim ReadRow As AllegatoOrdine
        Try
            ReadRow = New AllegatoOrdine
            ReadRow.Chiave = DBRead("CHIAVE")
            ReadRow.ChiaveOridne = DBRead("CHIAVEORDINE")
            ReadRow.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            ' A DBNull in a text column cannot be converted to String, so a NULL DESCRIZIONE or
            ' TIPODOCUMENTO throws and lands in the Catch.
            ReadRow.Descrizione = DBRead("DESCRIZIONE")
            ReadRow.TipoDocumento = DBRead("TIPODOCUMENTO")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Assigning Nothing to a structure resets it to its default values, so a failed row
            ' comes back with Chiave 0 and Nothing strings rather than as a null reference.
            ReadRow = Nothing
        End Try
        RiempiStrutturaAllegatoOrdine = ReadRow
    End Function
    ''' <summary>
    '''  Cerca una riga della tabella allegati ordini
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga da caricare</param>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoOrdine
        ' Opens its own connection for a single read; no transaction is begun, because the read
        ' changes nothing.
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim Result As AllegatoOrdine
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

            ' DBdataTran is always Nothing here, so the core builds its command without a
            ' transaction.
            Result = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses a caller's open connection without a transaction by passing Nothing to the core
    ''' overload.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoOrdine
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoOrdine
        Try
            Dim ReadRow As New AllegatoOrdine
            ' The filter is on the row key CHIAVE alone; Chiave is an Integer, so the concatenated
            ' value is always numeric.
            Dim Sql As String = "SELECT * FROM dt_ordprz_all WHERE CHIAVE=" & Chiave
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' An OdbcCommand must carry the connection's active transaction when one exists, so
            ' the constructor is chosen by whether a transaction was passed in.
            If DBdataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim MyTable As DataTable = New DataTable
            ' The rows are buffered into a DataTable and read back through CreateDataReader, so
            ' the database reader is released before the mapping runs.
            DBAdapter.Fill(MyTable)
            Dim DBRead As IDataReader = MyTable.CreateDataReader()
            ' Each pass overwrites ReadRow, so if several rows matched, the last one read would be
            ' returned.
            While DBRead.Read()
                ReadRow = RiempiStrutturaAllegatoOrdine(DBRead)
            End While
            DBRead.Close()
            ' When no row matches, the loop never runs and the freshly created default structure
            ' comes back with Chiave 0.
            Return ReadRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing from a function typed as a structure also gives the default value,
            ' so a caller cannot tell a failure from a missing row except through the log.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Caricamento di tutte le righe della tabella allegato ordine relative ad un determinato ordine e tipo documento.
    ''' </summary>
    Public Function RecuperaAllegati(ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As System.Collections.ArrayList
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim Result As System.Collections.ArrayList
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            ' TipoDocumento is passed through unchanged, and Nothing means no filter on document
            ' type.
            Result = RecuperaAllegati(DBdata, DBdataTran, ChiaveOrdine, TipoDocumento)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caricamento di tutte le righe della tabella allegato ordine relative ad un determinato ordine e tipo documento.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As System.Collections.ArrayList
        Try
            ' Caller-connection variant with no transaction; the optional TipoDocumento is
            ' forwarded as given.
            Return RecuperaAllegati(DBdata, Nothing, ChiaveOrdine, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As System.Collections.ArrayList
        Try
            Dim Result As New System.Collections.ArrayList
            ' Rows are limited to the current company (Login.Azienda) and the order, unlike
            ' RecuperaAllegato, which filters on the key alone.
            Dim Sql As String = "SELECT * FROM dt_ordprz_all WHERE DITTA='" & Login.Azienda & "' AND CHIAVEORDINE=" & ChiaveOrdine
            If TipoDocumento IsNot Nothing Then
                ' ODBC binds "?" placeholders by position, so the name given to AddWithValue below
                ' does not matter; the order of parameters does.
                Sql &= " AND TIPODOCUMENTO=?"
            End If
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' The parameter is added only when the placeholder was appended, which keeps the
            ' parameter count equal to the number of "?" marks.
            If TipoDocumento IsNot Nothing Then DBCommand.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBCommand)
            Dim MyTable As DataTable = New DataTable
            DBAdapter.Fill(MyTable)
            Dim DBread As IDataReader = MyTable.CreateDataReader()
            While DBread.Read()
                ' Each element is a boxed AllegatoOrdine; a row that fails to map is still added,
                ' as a default structure with Chiave 0.
                Result.Add(RiempiStrutturaAllegatoOrdine(DBread))
            End While
            DBread.Close()
            ' An order with no attachments returns an empty list, while Nothing is returned only
            ' after an exception.
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserisce il nuovo allegato al documento. (aprendo le sessioni per gestirle in transazione.)
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' Attachments touch two databases: the company database, which holds dt_ordprz_all, and
        ' the archive database used by the document store. Each gets its own transaction.
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' Both transactions are handed to the core by reference, so the file save and the link
            ' row are written under the same pair of transactions.
            If Not InserisciAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveOrdine, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then Throw New Exception("er_InserisciAllegato")

            DBdataTran.Commit()
            ' The company transaction is cleared right after its commit, so if the archive commit
            ' then fails, the Catch skips rolling back a transaction that has already committed.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' Either transaction may still be Nothing if opening the connection or beginning the
            ' transaction failed, which is why each rollback is guarded.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Core insert: first stores the file through the document functions, then writes the
    ''' dt_ordprz_all row that links the order to the new document code. The order matters, because
    ''' the row needs that code.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try

            Dim objDocumentale As New FunzioniDocumentale(Login)

            ' A Nothing file name is turned into "" so that the LastIndexOf and Substring calls
            ' below cannot fail on a null string.
            Dim NomeCorto As String = If(OriginalUploadedFile Is Nothing, "", OriginalUploadedFile)
            ' Ext runs from the last "." to the end. For example, "C:\Doc\ordine.pdf" gives
            ' ".pdf", which becomes "pdf" after the Replace passed to SalvaFile. A name with no
            ' "." after the last "\", including Nothing turned into "" above, gets an empty
            ' extension.
            Dim Ext As String = If(NomeCorto.LastIndexOf(".") > NomeCorto.LastIndexOf("\"), NomeCorto.Substring(NomeCorto.LastIndexOf("."), NomeCorto.Length - NomeCorto.LastIndexOf(".")), "")
            ' Keeps the text after the last "\": "C:\Doc\ordine.pdf" gives "ordine.pdf", and a
            ' name without "\" gives LastIndexOf -1, so the start is 0 and the whole name is kept.
            Dim NomeLungo As String = NomeCorto.ToString.Substring(NomeCorto.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted, and the readable path to the uploaded temporary
            ' file is obtained with Utility.DecryptData.
            Dim FilePath As String = Utility.DecryptData(FileTemporaneo)
            ' The document is saved with the "ORDINEPRODUZIONE" context and the order key; a
            ' Nothing TipoDocumento becomes "", and the extension is passed without its dot.
            Dim CodiceDocumento As Integer = objDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeLungo, FilePath, 0, DescrizioneAllegato, If(TipoDocumento, ""), NumeroDocumento, "ORDINEPRODUZIONE", ChiaveOrdine, Login.Utente, 0, Ext.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' A returned code of 0 is treated as a failed save, and nothing is written to
            ' dt_ordprz_all.
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' A failure here throws, so the outer overload rolls back both databases, including
            ' the document just saved.
            If Not InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOrdine, CodiceDocumento, DescrizioneAllegato, TipoDocumento) Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    '''  Inserisce nella tabella di allegato ordine il riferimento al documento salvato.
    ''' </summary>
    ''' <param name="CodiceDocumento">Codice del documento salvato in archivio</param>
    Public Function InserisciRigaAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Boolean
        ' Writes the link row inside the caller's transaction; the audit columns take the user,
        ' the application and the current timestamp from Login.
        Try
            Dim Sql As String = "INSERT INTO dt_ordprz_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            Sql &= " VALUES(0,'','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Login.Azienda & "','',"
            ' The new key is computed inside the INSERT as the table-wide maximum plus one, and
            ' COALESCE gives 1 when the table is empty; for example, a current maximum of 41
            ' yields 42.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_all AS NEWK),"
            Sql &= ChiaveOrdine & ","
            Sql &= CodiceDocumento & ","
            ' Text values go through Utility.ValidateString with the Testo match type before being
            ' placed between quotes in the statement.
            Sql &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            Sql &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Testo) & "')"
            Dim DBCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' The insert must affect exactly one row; any other count becomes an exception and a
            ' False result.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Modifica un allegato 
    ''' </summary>
    ''' <param name="ChiaveAllegato">Chiave della riga nella tabella allegati dell'ordine da modificare</param>
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        ' Opens the company and archive databases with a transaction on each, using the same
        ' commit order and Nothing reset as InserisciAllegato.
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBarchivio As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBarchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBarchivio.ConnectionString = Login.DBArchivioString
            DBarchivio.Open()
            DBarchivioTran = DBarchivio.BeginTransaction
            ' DataDocumento arrives as a string and is converted with CInt; a non-numeric value
            ' throws inside the Try, which rolls back both transactions and returns False.
            If Not ModificaAllegato(DBdata, DBdataTran, DBarchivio, DBarchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento) Then Throw New Exception("er_ModificaAllegatoPratica")
            DBdataTran.Commit()
            ' Clearing the company transaction after its commit keeps the Catch from rolling it
            ' back if the archive commit fails.
            DBdataTran = Nothing
            DBarchivioTran.Commit()
            DBdata.Close()
            DBarchivio.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBarchivioTran Is Nothing Then DBarchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBarchivio.State <> ConnectionState.Closed Then DBarchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica un allegato 
    ''' </summary>
    ''' <param name="DBarchivio">Connessione a database Archivio</param>
    ''' <param name="DBarchivioTran">Transazione su database Archivio</param>
    ''' <param name="ChiaveAllegato">Chiave della riga nella tabella allegati dell'ordine da modificare</param>
    Public Function ModificaAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            ' The order of arguments differs from this method's parameter list:
            ' ModificaRigaAllegato takes ChiaveAllegato first and Chiave second.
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
    ''' Modifica un allegato su database ditta
    ''' </summary>
    ''' <param name="ChiaveAllegato">Chiave della riga nella tabella allegati dell'ordine da modificare</param>
    ''' <param name="ChiaveDocumento">Chiave del documento da modificare </param>
    ''' <param name="Numero">Estremi documento</param>
    ''' <param name="Data">Data documento</param>
    Public Function ModificaRigaAllegato(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        ' The document is checked before the row is changed, so a missing document leaves
        ' dt_ordprz_all untouched.
        Try

            Dim objDocumentale As FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' ProprietaDocumento loads the stored properties of the document; a Codice of 0 or
            ' less is read as "document not found" and throws before any update.
            Dim ProprietaDocumento As FunzioniDocumentale.DocumentProperty = objDocumentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)

            'Controllo su vecchio doc da modificare
            If ProprietaDocumento.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            'Aggiornamento programmato solo ed esclusivamente su dt_ordprz_all
            Dim Sql As String = "UPDATE dt_ordprz_all SET"
            ' The audit columns are refreshed on every update, the same way the insert fills them.
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The description and type are bound as positional "?" parameters, in the same order
            ' as the AddWithValue calls below.
            Sql &= " DESCRIZIONE=?,"
            Sql &= " TIPODOCUMENTO=?"
            ' The row is chosen by ChiaveAllegato alone; the key is an Integer, so the
            ' concatenated value is numeric.
            Sql &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim DBCommand As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Nothing values are sent as "" so that the parameters always carry a string.
            DBCommand.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            DBCommand.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))

            ' Exactly one row must change; a count of 0, as for a key that does not exist, is
            ' reported as a failure.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If
            ' The archive attributes are updated in the same transaction after the row update,
            ' keeping the document's existing owner (EleIntestatario); a failure here makes the
            ' caller roll back the row update as well.
            If Not objDocumentale.ModificaAttributiFile(DBdata, DBdataTran, ProprietaDocumento.Codice, Tipo, Numero, Data, Descrizione, ProprietaDocumento.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & ProprietaDocumento.Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Elimina un allegato dell'ordine, in transazione su database ditta e archivio.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        ' Deletion spans both databases, with the same open, transaction, commit and rollback
        ' sequence as InserisciAllegato.
        Dim DBdata As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            ' The core call receives both transactions, so its work on either database is
            ' committed or rolled back together.
            If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")
            DBdataTran.Commit()
            ' As in the insert, the company transaction is cleared after its commit so that a
            ' later failure rolls back only the archive transaction.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes whichever connection is still open, including after an exception
            ' thrown partway through opening them.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function
#End Region
End Class
