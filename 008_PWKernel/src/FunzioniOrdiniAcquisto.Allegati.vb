' Reads, inserts, updates and deletes the attachments of purchase orders, and builds a new
' purchase order from selected sales-order rows. Each public operation comes in two forms. One
' opens its own connections and transactions, calls the other, then commits or rolls back. The
' other takes connections and transactions supplied by the caller and does the work, so it can
' take part in a larger transaction. An attachment lives in two places: a row in dt_ordacq_all,
' and a document stored through FunzioniDocumentale, joined by the row's CODICEDOCUMENTO. Failures
' are logged and turned into Nothing, False or -1 rather than thrown.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports Siberix
Imports System.Web.HttpContext
Imports System.IO

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Recupera un allegato
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoOrdine

        ' Delegates to the transaction-aware overload with no transaction. Any exception is logged
        ' and the caller receives Nothing instead.
        Try

            Return RecuperaAllegato(DBdata, Nothing, Chiave)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera un allegato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoOrdine

        Try

            Dim oAllegatoOrdine As New AllegatoOrdine

            ' The query is scoped to the current company (Login.Azienda) and to a single
            ' attachment key.
            Dim txtSql As String = "SELECT * FROM dt_ordacq_all WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim Cmd As OdbcCommand

            ' A command built without a transaction is used when none is supplied. Otherwise the
            ' command is enlisted in the caller's transaction, which ODBC requires when that
            ' transaction is active on the connection.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(txtSql, DBdata)
            Else
                Cmd = New OdbcCommand(txtSql, DBdata, DBdataTran)
            End If

            Dim Dtr As OdbcDataReader
            Dtr = Cmd.ExecuteReader
            ' If several rows matched, the object from the last row read is kept. If none matched,
            ' the empty AllegatoOrdine created above is returned, so callers must check its Chiave
            ' rather than test for Nothing.
            Do While Dtr.Read
                oAllegatoOrdine = RiempiStrutturaAllegatoOrdine(Dtr)
            Loop
            Dtr.Close()

            Return oAllegatoOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera gli allegati all'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati(ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList

        ' Opens a connection to the company database just for this read, and always closes it in
        ' the Finally.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ListaAllegati As ArrayList = RecuperaAllegati(DBData, ChiaveOrdine, TipoDocumento)

            DBData.Close()

            Return ListaAllegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A State of 0 is ConnectionState.Closed, so the connection is closed only if it is
            ' still open, for example after an exception.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera gli allegati all'ordine
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList

        ' Forwards to the overload that takes a transaction, passing Nothing so the command runs
        ' outside any transaction.
        Try

            Return RecuperaAllegati(DBdata, Nothing, ChiaveOrdine, TipoDocumento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera gli allegati all'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList

        Try

            Dim ListaAllegati As New ArrayList

            ' Attachments are selected by company and order key. The result is an ArrayList of
            ' AllegatoOrdine objects, which is empty when the order has none.
            Dim txtSql As String = "SELECT * FROM dt_ordacq_all WHERE DITTA='" & Login.Azienda & "' AND CHIAVEORDINE=" & ChiaveOrdine
            ' Concatenating with "" turns a Nothing TipoDocumento into an empty string, so
            ' Nothing, "" and whitespace-only values all skip the type filter.
            If Not String.IsNullOrEmpty((TipoDocumento & "").Trim) Then
                txtSql = txtSql & " AND TIPODOCUMENTO=?"
            End If

            Dim Cmd As OdbcCommand = New OdbcCommand(txtSql, DBdata, DBdataTran)
            If Not String.IsNullOrEmpty((TipoDocumento & "").Trim) Then
                ' ODBC binds "?" markers by position, so the parameter name is ignored. This
                ' parameter is added only under the same condition that appended the marker, which
                ' keeps the two in step.
                Cmd.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            End If
            Dim Dtr As OdbcDataReader
            Dtr = Cmd.ExecuteReader
            Do While Dtr.Read()
                ListaAllegati.Add(RiempiStrutturaAllegatoOrdine(Dtr))
            Loop
            Dtr.Close()

            Return ListaAllegati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un allegato
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="NumeroDocumento"></param>
    ''' <param name="DataDocumento"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <param name="OriginalUploadedFile"></param>
    ''' <param name="FileTemporaneo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegato(ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' Two independent connections are used, one to the company database and one to the archive
        ' database, each with its own transaction. The inner overload writes to both.
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            ' Setto il buffer su quale db lavoro
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            ' Setto il buffer su quale db Archivio lavoro
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The inner overload logs its own failure and returns False. Throwing here sends
            ' control to the Catch, which rolls back whichever transactions are still open.
            If Not InserisciAllegato(DBData, DBTran, DBArchivio, DBArchivioTran, ChiaveOrdine, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If

            ' The archive commits first, then the company database. A committed transaction is
            ' cleared so the Catch does not roll it back.
            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBTran.Commit()
            DBTran = Nothing

            DBData.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            ' Only transactions not yet committed and cleared are rolled back. If the archive
            ' commit succeeded and the company commit then failed, the archive changes remain.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes both connections on every path. The Close calls before Return
            ' True leave them already closed, so the State check prevents a second close.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
            If DBArchivio.State <> 0 Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un allegato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBArchivio"></param>
    ''' <param name="DBArchivioTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="NumeroDocumento"></param>
    ''' <param name="DataDocumento"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <param name="OriginalUploadedFile"></param>
    ''' <param name="FileTemporaneo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean

        Try

            ' The order header must exist within the caller's transaction. A key of 0 or less
            ' means it was not found, and the supplier it holds is needed further down.
            Dim oOrdineAcquisto As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            If oOrdineAcquisto.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
            End If

            Dim FunzioniDoc As New FunzioniDocumentale(Login)

            ' Salvo file
            Dim NomeTemp As String = OriginalUploadedFile & ""
            ' The extension runs from the last dot to the end. For "C:\temp\offerta.pdf" it is
            ' ".pdf". A name with no dot after the last backslash gets an empty extension.
            Dim Estensione As String = If(NomeTemp.LastIndexOf(".") > NomeTemp.LastIndexOf("\"), NomeTemp.Substring(NomeTemp.LastIndexOf("."), NomeTemp.Length - NomeTemp.LastIndexOf(".")), "")
            ' Takes the text after the last backslash as the file name. With no backslash,
            ' LastIndexOf returns -1 and the whole string is kept, so "offerta.pdf" stays
            ' "offerta.pdf".
            Dim NomeFile As String = NomeTemp.ToString.Substring(NomeTemp.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives in the form produced by the matching encryption routine.
            ' Utility.DecryptData turns it back into the path of the uploaded file on disk.
            Dim PathFile As String = Utility.DecryptData(FileTemporaneo)

            ' Salvo file
            Dim Codice As Integer = FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                            NomeFile, PathFile, 0, DescrizioneAllegato,
                                                            TipoDocumento & "", NumeroDocumento,
                                                            "ORDINEACQUISTO", ChiaveOrdine,
                                                            Login.Utente, 0, Estensione.Replace(".", ""),
                                                            DataDocumento,
                                                            FunzioniDocumentale.TipoPercorso.PWArchivio, 0,
                                                            oOrdineAcquisto.Fornitore, 0)
            If Codice = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Setto il codice soggetto
            If Not FunzioniDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, Codice, oOrdineAcquisto.Fornitore, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' Links the stored document to the order by inserting a dt_ordacq_all row. Any step
            ' failing here throws, so the caller rolls back both the row and the archived file.
            Dim Chiave As Integer = InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOrdine, Codice, DescrizioneAllegato, TipoDocumento)
            If Chiave <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserisce la riga per poi farci puntare perchè associata ad una riga dell'ordine
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="CodiceDocumento"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer

        ' Computes the next attachment key as MAX(CHIAVE)+1 over the whole table, across every
        ' company. For example, a maximum of 57 gives 58. The key is returned so callers can refer
        ' to the new row.
        Try

            Dim Progressivo As Integer = 1
            Dim txtsql As String = "SELECT MAX(CHIAVE) FROM dt_ordacq_all"
            Dim Cmd As OdbcCommand = New OdbcCommand(txtsql, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull. Concatenating with "" gives an empty string,
            ' so Progressivo stays at its starting value of 1.
            Dim ProgTemp As String = Cmd.ExecuteScalar & ""
            If ProgTemp.Trim <> "" Then
                Progressivo = Integer.Parse(ProgTemp) + 1
            End If

            ' The row is written as not in use (INUSE 0, empty user and program), with an empty
            ' STATO, the current timestamp, and the current user, application and company.
            txtsql = "INSERT INTO dt_ordacq_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            txtsql &= " VALUES(0,'','',"
            txtsql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            txtsql &= "'" & Login.Azienda & "','',"
            txtsql &= "" & Progressivo & ","
            txtsql &= "" & ChiaveOrdine & ","
            txtsql &= "" & CodiceDocumento & ","
            ' Description and type are embedded as SQL literals after passing through
            ' Utility.ValidateString with the LettereEncoding match type.
            txtsql &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.LettereEncoding) & "',"
            txtsql &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.LettereEncoding) & "')"

            Cmd = New OdbcCommand(txtsql, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success. Any other count throws, and the method
            ' then returns -1.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If

            Return Progressivo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Modifica un allegato
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="NumeroDocumento"></param>
    ''' <param name="DataDocumento"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            ' Setto il buffer su quale db lavoro
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            ' Setto il buffer su quale db Archivio lavoro
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The DataDocumento string is passed to an Integer parameter of the inner overload, so
            ' Visual Basic converts it implicitly. A value that cannot be converted throws, and
            ' the Catch below handles it.
            If Not ModificaAllegato(DBData, DBTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If

            ' Here the company database commits before the archive, and only the company
            ' transaction is cleared. If the archive commit then fails, the Catch calls Rollback
            ' on both objects.
            DBTran.Commit()
            DBTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
            If DBArchivio.State <> 0 Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Modifica un allegato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBArchivio"></param>
    ''' <param name="DBArchivioTran"></param>
    ''' <param name="Chiave"></param>
    ''' <param name="DescrizioneAllegato"></param>
    ''' <param name="NumeroDocumento"></param>
    ''' <param name="DataDocumento"></param>
    ''' <param name="TipoDocumento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean

        Try

            'Apporto modifica al documento
            If Not ModificaRigaAllegato(DBdata, DBdataTran,
                                       ChiaveAllegato, Chiave,
                                       ChiaveDocumento, DescrizioneAllegato,
                                       TipoDocumento, NumeroDocumento,
                                       DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean

        Try

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            ' Recupero documento origine
            Dim Documento As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If Documento.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If

            'fare qui l'update dell'allegato (perchè è un doc sorgente che punta un doc digitale)

            Dim txtsql As String = "UPDATE dt_ordacq_all SET"
            txtsql &= " PWDATA=CURRENT_TIMESTAMP,"
            txtsql &= " PWUTENTE='" & Login.Utente & "',"
            txtsql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            txtsql &= " DESCRIZIONE=?,"
            txtsql &= " TIPODOCUMENTO=?"
            txtsql &= " WHERE CHIAVE = " & ChiaveAllegato
            Dim Cmd As OdbcCommand = New OdbcCommand(txtsql, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Cmd.Parameters.AddWithValue("@TIPODOCUMENTO", Tipo & "")
            ' Exactly one updated row counts as success. A key matching no row makes the method
            ' return False.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            'Piglio i dati del documento origine e li dò anche a quello digitale
            If Not FunzioniDocumentale.ModificaAttributiFile(DBdata, DBdataTran, Documento.Codice, Tipo, Numero, Data, Descrizione, Documento.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & Documento.Codice)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function EliminaAllegato(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            ' Setto il buffer su quale db lavoro
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            ' Setto il buffer su quale db Archivio lavoro
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The inner overload returns True even when no attachment with that key exists. A
            ' missing key is therefore not an error for this wrapper.
            If Not EliminaAllegato(DBData, DBTran, DBArchivio, DBArchivioTran, Chiave) Then
                Throw New Exception("er_EliminaAllegato_" & Chiave)
            End If

            DBTran.Commit()
            DBTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
            If DBArchivio.State <> 0 Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes the attachment row and its stored document, then recalculates the print state of the
    ''' order header. The Chiave string is converted implicitly to the Integer expected by
    ''' RecuperaAllegato.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try

            ' Recupero record
            Dim Rec As AllegatoOrdine = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            ' Runs only when the lookup found a row. If RecuperaAllegato failed and returned
            ' Nothing, reading Rec.Chiave throws, and the method returns False.
            If Rec.Chiave > 0 Then
                ' Cancello allegato 
                Dim Key As New System.Collections.Specialized.StringCollection
                Key.Add("CHIAVE=" & Chiave)
                ' DeleteRecord must report at least one deleted row. The row is removed before the
                ' confirmation count below, so that count no longer includes it.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_all", Key, True) <= 0 Then
                    Throw New Exception("er_delete_dt_ordacq_all_" & Chiave)
                End If

                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                ' The document's properties are read before EliminaFile removes it, because its
                ' TipoRiferimento is needed afterwards to decide whether the print state must be
                ' reset.
                Dim oAllegatoDigitale As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBdata, DBdataTran, Rec.CodiceDocumento)
                If oAllegatoDigitale.Codice <= 0 Then
                    Throw New Exception("er_ProprietaDocumento_" & Rec.CodiceDocumento)
                End If

                ' Cancello l'allegato 
                If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Rec.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile_" & Rec.CodiceDocumento)
                End If

                ' The print state is recalculated only for documents that refer to a purchase
                ' order, whose reference type is "ORDINEACQUISTO" or "ORAC". Other attachments
                ' leave the header unchanged.
                If oAllegatoDigitale.TipoRiferimento = "ORDINEACQUISTO" OrElse oAllegatoDigitale.TipoRiferimento = "ORAC" Then
                    Dim TipoRiferimentoCercato = If(oAllegatoDigitale.TipoRiferimento = "ORAC", "ORDINEACQUISTO", "ORAC")

                    Dim statoStampa As FunzioniDocumentale.StatoStampaDocumento = FunzioniDocumentale.StatoStampaDocumento.NonStampato
                    ' Looks for another document on the same order with the same reference type.
                    ' If none is found, it tries the other of the two types, so a deleted "ORAC"
                    ' document falls back to an "ORDINEACQUISTO" one and the reverse.
                    Dim AllegatoDiConferma As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Rec.ChiaveOridne, oAllegatoDigitale.TipoRiferimento)
                    If AllegatoDiConferma.Codice = 0 Then
                        AllegatoDiConferma = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Rec.ChiaveOridne, TipoRiferimentoCercato)
                    End If
                    If AllegatoDiConferma.Codice > 0 Then
                        ' Counts the remaining rows of the order that point to that document,
                        ' allowing an empty or NULL company and state. For example, with order 42
                        ' and document 900 referenced by one row, the count is 1 and the state
                        ' becomes DocFirmato_DocConferma. Any other count picks the other state.
                        ' If no document was found at all, the state stays NonStampato.
                        Dim txtConta As String = "SELECT COUNT(*) FROM dt_ordacq_all WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVEORDINE = " & Rec.ChiaveOridne & " AND CODICEDOCUMENTO = " & AllegatoDiConferma.Codice
                        Dim CmdConta As OdbcCommand = New OdbcCommand(txtConta, DBdata, DBdataTran)
                        If CmdConta.ExecuteScalar = 1 Then
                            statoStampa = FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma
                        Else
                            statoStampa = FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso
                        End If
                    End If

                    ' Setto flag stampato
                    If Not SettaFlagStampatoTestataOrdineAcquisto(DBdata, DBdataTran, Rec.ChiaveOridne, statoStampa) Then
                        Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto_" & Rec.ChiaveOridne)
                    End If
                End If

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Public Function CreaNuovoOrdineDaRigheOrdineDiVendita(
                            ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Causale As String,
                            ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String,
                            ByVal IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, ByVal Banca As String,
                            ByVal Magazzino As String, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer,
                            ByVal ListaChiaviRigheOrdineDiVendita As String,
                            ByVal AbilitaCreazioneListini As Boolean,
                            ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean,
                            ByVal AbilitaInsAutoAnticipiInCommessa As Boolean,
                            ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean,
                            ByVal ControllaSeSommareRigheOrdine As Boolean,
                            ByVal Imballi As String,
                            ByVal Riferimenti As String,
                            ByVal ContrattoRiferimento As Integer,
                            ByVal StatoApprovazioneDoc As StatoApprovazioneDoc,
                            ByVal DataDecorrenzaPagamento As Integer) As Integer

        ' A single company-database transaction covers the header, the rows, the VAT recalculation
        ' and the numbering counter. The new order key is returned, or -1 after a rollback.
        Dim DBData As New OdbcConnection

        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload logs its own failure and returns -1. That result throws here, so
            ' the Catch rolls back everything it wrote.
            Dim Chiave As Integer = CreaNuovoOrdineDaRigheOrdineDiVendita(DBData, DBDataTran,
                                                                          NumeroOrdine, DataOrdine, Fornitore, Causale,
                                                                          ModalitaConsegna, ModalitaSpedizione, ModalitaPagamento, Valuta, Vettore, Vettore2,
                                                                          IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Banca,
                                                                          Magazzino, ContattoRifFornitore, ContattoRifSpedizione,
                                                                          ListaChiaviRigheOrdineDiVendita,
                                                                          AbilitaCreazioneListini,
                                                                          AbilitaInsAutoAggiuntiviInCommessa,
                                                                          AbilitaInsAutoAnticipiInCommessa,
                                                                          AbilitaInsAutoNoteDettagliProdotto,
                                                                          ControllaSeSommareRigheOrdine,
                                                                          Imballi,
                                                                          Riferimenti,
                                                                          ContrattoRiferimento,
                                                                          StatoApprovazioneDoc,
                                                                          DataDecorrenzaPagamento)


            If Chiave <= 0 Then
                Throw New Exception("er_CreaNuovoOrdineDaRigheOrdineDiVendita")
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return Chiave

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally

            If DBData.State <> 0 Then
                DBData.Close()
            End If

        End Try

    End Function

    Public Function CreaNuovoOrdineDaRigheOrdineDiVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Causale As String,
                                ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String,
                                ByVal IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, ByVal Banca As String,
                                ByVal Magazzino As String, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer,
                                ByVal ListaChiaviRigheOrdineDiVendita As String,
                                ByVal AbilitaCreazioneListini As Boolean,
                                ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean,
                                ByVal AbilitaInsAutoAnticipiInCommessa As Boolean,
                                ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean,
                                ByVal ControllaSeSommareRigheOrdine As Boolean,
                                ByVal Imballi As String,
                                ByVal Riferimenti As String,
                                ByVal ContrattoRiferimento As Integer,
                                ByVal StatoApprovazioneDoc As StatoApprovazioneDoc,
                                ByVal DataDecorrenzaPagamento As Integer) As Integer

        Try

            ' Creo la testata d'ordine in base agli input inseriti in maschera
            Dim Chiave As Integer = CreaTestataOrdineAcquisto(DBdata, DBdataTran,
                                                              NumeroOrdine, DataOrdine, Fornitore, Causale, Valuta,
                                                              ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2,
                                                              IndirizzoPartenza, IndirizzoAltElementoAssociato,
                                                              IndirizzoAltIndirizzoAssociato, Riferimenti,
                                                              True, Banca, Magazzino,
                                                              CInt(Date.Now.ToString("yyyyMMdd")), 0,
                                                              ContattoRifFornitore, ContattoRifSpedizione, Imballi, Nothing, ContrattoRiferimento, StatoApprovazioneDoc,
                                                              DataDecorrenzaPagamento)
            If Chiave <= 0 Then
                Throw New Exception("er_CreaTestataOrdineAcquisto")
            End If

            ' Converto le righe selezionate in Acquisto
            If Not DaRigheVenditaARigheAcquisto(DBdata, DBdataTran, Chiave, ListaChiaviRigheOrdineDiVendita, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, True, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) Then
                Throw New Exception("er_DaRigheInTranstitoARigheOrdine")
            End If

            'Ricalcolo l'esenzione IVA
            If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_RicalcolaEsenzioneIVA_" & Chiave)
            End If

            'Setto il documento sul numeratore descritto in maschera
            Dim Causali As New FunzioniAnagrafiche(Login)
            Dim Causale2 As FunzioniAnagrafiche.CausaleAcquisto = Causali.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            If (Causale2.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            ' Takes the first value of the numbering configuration returned for the purchase
            ' causal and treats it as an ArrayList. An empty list means no numbering is
            ' configured, and creation is aborted.
            Dim lista As ArrayList = CType(FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDACQ", FunzioniAnagrafiche.TipoCausale.Acquisto, Causale2.TipoCausale, Causale2.Codice).Values(0), ArrayList)
            If lista.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_ORDACQ")
            End If

            ' The year for the counter is the first four digits of DataOrdine, which is expected
            ' in yyyyMMdd form. A value with fewer than four digits throws, and the method returns
            ' -1.
            Dim Anno As Integer = CInt(DataOrdine.ToString.Substring(0, 4))
            ' Advances the document counter for that year to the order number, so the next order
            ' numbered from the same configuration does not reuse it.
            If Not SettaContatoreNumeroOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, Anno, lista) Then
                Throw New Exception("er_SettaContatoreNumeroOrdineAcquisto")
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

End Class
