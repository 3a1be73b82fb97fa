' Manages three kinds of data attached to a sales invoice: uploaded documents, advance payments,
' and links to orders. Most operations come as a pair: a public wrapper opens its own
' connection(s), begins a transaction on each, calls the overload that takes connections and
' transactions, then commits or rolls back. The overloads never commit; they work inside the
' caller's transaction, log any exception through Utility.LogRecord and report failure as False,
' -1 or Nothing instead of throwing. Attachments span the company and archive databases: the file
' is saved through FunzioniDocumentale and a dt_fatven_all row points at its document code.
' Advances live in dt_fatven_acco and can trigger a recalculation of the invoice header, while
' order links are kept as a key list in the header row of dt_fatven_head.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Saves an uploaded file as an attachment of the invoice inside the caller's transactions. The
    ''' steps are: load the header, save the file through the document archive linked to
    ''' "FATTURAVENDITA" and the invoice key, set the document's search filters, then insert the
    ''' dt_fatven_all row. Any failing step returns False, but writes from earlier steps are not
    ''' undone here; the caller must roll back both transactions.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try

            Dim Fattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            ' A header key of zero or less means the invoice could not be loaded, so nothing is
            ' saved.
            If Fattura.Chiave <= 0 Then Throw New Exception("er_TestataFatturaVendita")
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim NomeFile As String = ""
            ' Nothing becomes an empty string, so the LastIndexOf and Substring calls below never
            ' run on a null reference.
            Dim UploadedFile As String = If(OriginalUploadedFile, "")
            ' The extension runs from the last dot to the end, so "C:\doc\fattura.pdf" gives
            ' ".pdf". A name with no dot after the last backslash (including Nothing, which became
            ' empty above) gets an empty extension.
            Dim Estensione As String = If(UploadedFile.LastIndexOf(".") > UploadedFile.LastIndexOf("\"), UploadedFile.Substring(UploadedFile.LastIndexOf("."), UploadedFile.Length - UploadedFile.LastIndexOf(".")), "")
            ' Takes the name after the last backslash, so "C:\doc\fattura.pdf" gives
            ' "fattura.pdf". With no backslash, LastIndexOf returns -1, the start index becomes 0,
            ' and the whole string is kept.
            NomeFile = UploadedFile.ToString.Substring(UploadedFile.LastIndexOf("\") + 1)

            ' FileTemporaneo arrives encrypted; the decrypted value is the temporary path that
            ' SalvaFile reads the file from.
            Dim PathFileTemp As String = Utility.DecryptData(FileTemporaneo)

            ' The extension is passed without its dot, so ".pdf" becomes "pdf". The document is
            ' tied to the invoice through the "FATTURAVENDITA" label and ChiaveFattura, and to the
            ' header's IntestatarioOriginale.
            Dim CodiceDocumento As Integer = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, PathFileTemp, 0, DescrizioneAllegato, If(TipoDocumento, ""), NumeroDocumento, "FATTURAVENDITA", ChiaveFattura, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Fattura.IntestatarioOriginale, 0)

            ' SalvaFile's result is the new document code; 0 is treated as failure, and any other
            ' value is used as the key in the next two calls.
            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            Dim CodSog As String = Fattura.ClienteFatturazione
            Dim Nome As String = ""
            ' Search filters use the invoice's original holder and the billing customer code;
            ' every other filter is passed empty or zero.
            If Not Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, Fattura.IntestatarioOriginale, "", 0, "", CodSog, Nome, "", "", "", "", "", "", "", 0, "", Decimal.Zero, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            ' InserisciRigaAllegato returns -1 on error and 0 when the new key could not be read
            ' back, so both count as failure.
            If InserisciRigaAllegato(DBdata, DBdataTran, ChiaveFattura, CodiceDocumento, DescrizioneAllegato, TipoDocumento) <= 0 Then Throw New Exception("er_inserisciallegato")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_fatven_all row and returns its key. The key is computed inside the INSERT as
    ''' the table-wide MAX(CHIAVE)+1, or 1 on an empty table through COALESCE; for example, a
    ''' maximum of 41 gives 42. The result is 0 if the key cannot be read back, and -1 on any error.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim Query As String = "INSERT INTO dt_fatven_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' The session ID goes into USERINUSE; the read-back query below relies on this to find
            ' the row just inserted.
            Query += " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Query += "'" & Login.Azienda & "','',"
            Query += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_all AS NEWK),"
            Query += ChiaveFattura & ","
            Query += CodiceDocumento & ","
            ' Text values pass through ValidateString before being placed between single quotes.
            Query += "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Nothing) & "',"
            Query += "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Nothing) & "'"
            Query += ")"

            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count fails the call.
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Dim Chiave As Integer = 0

            ' Reads the key back as the highest CHIAVE tagged with this session. The query runs in
            ' the same transaction, so it sees the uncommitted insert.
            Query = "SELECT MAX(CHIAVE) FROM dt_fatven_all WHERE USERINUSE = '" & Login.SessionID & "'"
            cmdr = New OdbcCommand(Query, DBdata, DBdataTran)
            ' Appending "" turns a null or DBNull result into an empty string, which leaves Chiave
            ' at 0.
            Dim Chiave1 As String = cmdr.ExecuteScalar & ""
            If Chiave1 <> "" Then Chiave = Integer.Parse(Chiave1)

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens the company and archive databases, each with its own transaction, and
    ''' delegates to the overload. The String DataDocumento is converted to the overload's Integer
    ''' at the call. A non-numeric value throws there and ends in the rollback path.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not ModificaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then Throw New Exception("er_ModificaAllegatoPratica")

            ' The company transaction commits first. Clearing DBdataTran afterwards means that if
            ' the archive commit throws, the catch block rolls back only the archive transaction
            ' and does not touch the committed one.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            ' Only transactions still held are rolled back. Either may be Nothing if the failure
            ' happened before it was begun.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes connections left open on the error path; the success path has already closed
            ' them inside Try.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload that updates an existing attachment within the caller's transactions. Only the
    ''' company connection is used. NumeroDocumento and DataDocumento reach only the archived
    ''' document's attributes, not the dt_fatven_all row.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            If Not ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then Throw New Exception("er_modificaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the description and type on the attachment row, then the same values plus number and
    ''' date on the archived document. The document must exist before anything is written; if either
    ''' update fails, False is returned and the caller's rollback undoes the row change.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            ' The loaded document provides the Codice and EleIntestatario passed to
            ' ModificaAttributiFile below.
            Dim OriginalDocument As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If OriginalDocument.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            Dim Query As String = "UPDATE dt_fatven_all SET"
            Query += " PWDATA=CURRENT_TIMESTAMP,"
            Query += " PWUTENTE='" & Login.Utente & "',"
            Query += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' ODBC binds "?" placeholders by position, so the AddWithValue calls below must stay
            ' in the order DESCRIZIONE, then TIPODOCUMENTO.
            Query += " DESCRIZIONE=?,"
            Query += " TIPODOCUMENTO=?"
            Query += " WHERE CHIAVE = " & ChiaveAllegato
            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            ' Nothing is stored as an empty string in both columns.
            cmdr.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            cmdr.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
            ' The WHERE on ChiaveAllegato must match exactly one row.
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificarigaallegato")
            ' The document receives Tipo and Descrizione as passed, without the empty-string
            ' substitution used for the row.
            If Not Documentale.ModificaAttributiFile(DBdata, DBdataTran, OriginalDocument.Codice, Tipo, Numero, Data, Descrizione, OriginalDocument.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & OriginalDocument.Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that deletes an attachment, using the same two-connection, two-transaction pattern
    ''' as ModificaAllegato.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")

            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dt_fatven_all row first, then the archived file whose code was read before the
    ''' delete. If EliminaFile fails, False is returned and the caller's rollback restores the row.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim ChiaveNumerica As Integer
            ' The key must parse as an integer under the invariant culture. Surrounding spaces and
            ' a leading sign are accepted, and anything else fails at once.
            If Not Integer.TryParse(Chiave, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ChiaveNumerica) Then Throw New Exception("er_Allegato_ChiaveNonValida")
            ' Reformatting the parsed value normalises the text, so " 42" becomes "42" before it
            ' is used in the lookup and in the "CHIAVE=" delete condition.
            Chiave = ChiaveNumerica.ToString(Globalization.CultureInfo.InvariantCulture)

            Dim ObjAllegato As AllegatoFattura = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            ' A key of zero or less means no attachment exists with this key.
            If ObjAllegato.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Chiave)

            Dim CollectionKey As New Collections.Specialized.StringCollection
            CollectionKey.Add("CHIAVE=" & Chiave)
            ' DeleteRecord gets one condition, for example "CHIAVE=42"; a count of zero or less
            ' means nothing was deleted.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_all", CollectionKey) <= 0 Then Throw New Exception("er_delte_dt_fatven_all_" & Chiave)

            Dim Documentale As New FunzioniDocumentale(Login)
            ' Uses CodiceDocumento from the record loaded before the row was deleted.
            If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ObjAllegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the reader's current row to an AccontoFattura, relying on implicit conversion of each
    ''' column value. A DBNull or incompatible value throws, is logged, and yields Nothing, which
    ''' the caller adds to its list as is.
    ''' </summary>
    Private Function RiempiStrutturaAccontoFattura(ByRef DBRead As OdbcDataReader) As AccontoFattura
        Try
            Return New AccontoFattura With {.Chiave = DBRead("CHIAVE"), .ChiaveFattura = DBRead("CHIAVEFATTURA"), .Valore = DBRead("VALORE"), .Pagamento = DBRead("PAGAMENTO"), .Data = DBRead("DATA"), .ChiaveFatturaAcconto = DBRead("CHIAVEFATTURAACCONTO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads without a transaction on a connection it opens and closes itself; returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaListaAccontiFattura(ByVal ChiaveFattura As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Result As ArrayList
            Result = RecuperaListaAccontiFattura(DBdata, Nothing, ChiaveFattura)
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
    ''' Convenience overload for an open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaAccontiFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Return RecuperaListaAccontiFattura(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every dt_fatven_acco row for the invoice as AccontoFattura items. The result is an
    ''' empty list when there are none and Nothing on error. The transaction is attached to the
    ''' command only when one is given.
    ''' </summary>
    Public Function RecuperaListaAccontiFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Dim Result As New ArrayList
            Dim SqlString As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA=" & ChiaveFattura
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New OdbcCommand(SqlString, DBdata, DBdataTran)
            Else
                DBCommand = New OdbcCommand(SqlString, DBdata)
            End If

            Dim DBRead As OdbcDataReader = DBCommand.ExecuteReader
            While DBRead.Read
                Result.Add(RiempiStrutturaAccontoFattura(DBRead))
            End While
            DBRead.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that inserts an advance in its own transaction, so the row and any header
    ''' recalculation commit or roll back together.
    ''' </summary>
    Public Function InserisciAcconto(ByVal ChiaveFattura As Integer, ByVal ChiaveFatturaAcconto As Integer, ByVal Data As Integer, ByVal Valore As String, ByVal TipoPagamento As String, ByVal AggTestata As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciAcconto(DBdata, DBdataTran, ChiaveFattura, ChiaveFatturaAcconto, Data, Valore, TipoPagamento, AggTestata) Then Throw New Exception("er_InserisciAcconto")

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
    ''' Inserts one dt_fatven_acco row, using a key computed as MAX(CHIAVE)+1, or 1 on an empty
    ''' table. When AggTestata is set, it then recalculates the invoice header in the same
    ''' transaction, and a failed recalculation fails the whole insert.
    ''' </summary>
    Public Function InserisciAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveFatturaAcconto As Integer, ByVal Data As Integer, ByVal Valore As String, ByVal TipoPagamento As String, ByVal AggTestata As Boolean) As Boolean
        Try
            Dim Query As String = "INSERT INTO dt_fatven_acco (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,VALORE,PAGAMENTO,DATA,CHIAVEFATTURAACCONTO)"
            Query += " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Query += "'" & Login.Azienda & "','',"
            Query += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_acco AS NEWK),"
            Query += ChiaveFattura & ","
            ' Commas become dots before invariant parsing, so "1250,50" is written as 1250.50. A
            ' value such as "1.250,50" becomes "1.250.50", which fails to parse, and the call
            ' returns False.
            Query += Decimal.Parse(Valore.ToString.Replace(",", "."), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) & ","
            Query += "'" & Utility.ValidateString(TipoPagamento, TelnoVan.TelnoVan.MatchType.Nothing) & "',"
            ' The date and the advance-invoice key are written as bare numbers.
            Query += Data & "," & ChiaveFatturaAcconto & ")"

            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAcconto")

            If AggTestata Then
                ' The string "inserisciacconto" is passed to the header update along with fixed
                ' flags; the delete path passes the same flags with its own label.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, False, "inserisciacconto", True, True, False, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that deletes an advance and optionally recalculates the header in one transaction.
    ''' </summary>
    Public Function EliminaAcconto(ByVal ChiaveFattura As Integer, ByVal ChiaveAcconto As Integer, ByVal AggiornaFattura As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaAcconto(DBdata, DBdataTran, ChiaveFattura, ChiaveAcconto, AggiornaFattura) Then Throw New Exception("er_InserisciAcconto")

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
    ''' Deletes by advance key alone; ChiaveFattura is used only to choose which header to
    ''' recalculate. The delete must affect exactly one row.
    ''' </summary>
    Public Function EliminaAcconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveAcconto As Integer, ByVal AggiornaFattura As Boolean) As Boolean
        Try
            Dim Query As String = "DELETE FROM dt_fatven_acco WHERE CHIAVE=" & ChiaveAcconto
            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_deletedt_fatturevendita_acconti")

            If AggiornaFattura Then
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura, False, "eliminaacconto", True, True, False, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that adds an order link in its own transaction.
    ''' </summary>
    Public Function InserisciLegameOrdine(ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciLegameOrdine(DBdata, DBdataTran, ChiaveFattura, ChiaveOrdine) Then Throw New Exception("er_InserisciLegameOrdine_" & ChiaveOrdine & "_" & ChiaveFattura)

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
    ''' Adds an order key to the invoice's order list and rewrites the header's CHIAVIORDINE text
    ''' from StrChiaviOrdine. A key already in the list is rejected, so each order appears at most
    ''' once.
    ''' </summary>
    Public Function InserisciLegameOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim ObjFattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

            ' Keys are compared as strings, so the order key is converted with CStr for both the
            ' check and the Add.
            If ObjFattura.ListaOrdini.Contains(CStr(ChiaveOrdine)) Then Throw New Exception("er_ChiaveOrdineGiaUtilizzata_" & ChiaveOrdine & "_" & ChiaveFattura)

            ObjFattura.ListaOrdini.Add(CStr(ChiaveOrdine))
            ' The list is assigned to itself after the in-place Add and before StrChiaviOrdine is
            ' read for the update below; keep that order.
            ObjFattura.ListaOrdini = ObjFattura.ListaOrdini

            Dim Query As String = "UPDATE dt_fatven_head SET"
            Query += " PWDATA=CURRENT_TIMESTAMP,"
            Query += " PWUTENTE='" & Login.Utente & "',"
            Query += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The whole key list is written back, replacing the previous CHIAVIORDINE value.
            Query += " CHIAVIORDINE='" & Utility.ValidateString(ObjFattura.StrChiaviOrdine, TelnoVan.TelnoVan.MatchType.Nothing) & "'"
            Query += " WHERE CHIAVE=" & ChiaveFattura
            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            ' Exactly one header row must match the invoice key.
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_EliminaLegameOrdine_Dati_" & ObjFattura.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that removes an order link in its own transaction.
    ''' </summary>
    Public Function EliminaLegameOrdine(ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaLegameOrdine(DBdata, DBdataTran, ChiaveFattura, ChiaveOrdine) Then Throw New Exception("er_EliminaLegameOrdine_" & ChiaveOrdine & "_" & ChiaveFattura)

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
    ''' Removes an order key from the invoice's list and rewrites CHIAVIORDINE. A key that is not in
    ''' the list is not an error: the header is still updated with the unchanged list and the audit
    ''' columns, and True is returned.
    ''' </summary>
    Public Function EliminaLegameOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim ObjFattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If ObjFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

            If ObjFattura.ListaOrdini.Contains(CStr(ChiaveOrdine)) Then
                ' Remove returning False after Contains succeeded is treated as a failure.
                If Not ObjFattura.ListaOrdini.Remove(CStr(ChiaveOrdine)) Then Throw New Exception("er_ObjFattura.ListaOrdini.Remove_" & ChiaveOrdine & "_" & ChiaveFattura)
                ObjFattura.ListaOrdini = ObjFattura.ListaOrdini
            End If

            Dim Query As String = "UPDATE dt_fatven_head SET"
            Query += " PWDATA=CURRENT_TIMESTAMP,"
            Query += " PWUTENTE='" & Login.Utente & "',"
            Query += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Query += " CHIAVIORDINE='" & Utility.ValidateString(ObjFattura.StrChiaviOrdine, TelnoVan.TelnoVan.MatchType.Nothing) & "'"
            Query += " WHERE CHIAVE=" & ChiaveFattura
            Dim cmdr As New OdbcCommand(Query, DBdata, DBdataTran)
            If cmdr.ExecuteNonQuery <> 1 Then Throw New Exception("er_EliminaLegameOrdine_Dati_" & ObjFattura.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
