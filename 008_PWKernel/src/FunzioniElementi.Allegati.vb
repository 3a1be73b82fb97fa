' Reads, adds, edits and deletes the attachment rows of an element in an_enti_all, and takes or
' releases edit locks on an_enti rows. Most operations come in pairs of overloads. The outer
' overload opens its own ODBC connections from Login and starts the transactions. It calls the
' inner overload with that connection and transaction, then commits or rolls back. Inner overloads
' log any error and return Nothing, 0 or False instead of throwing, so rollback is always the
' caller's job. Adding, editing and deleting also touch the archive document through
' FunzioniDocumentale, and rows read back become AllegatoElemento through
' RiempiStrutturaAllegatoElemento.
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey.CnvKey1


Partial Public Class FunzioniElementi

    ' recupera informazioni parametro aggiuntivo
    Public Function RecuperaConfigurazioneParametroAggiuntivo(ByRef DBdata As Odbc.OdbcConnection, ByVal Campo As String) As ConfigurazioneParametroAggiuntivoElementi
        Try
            Dim sOut As New ConfigurazioneParametroAggiuntivoElementi
            ' The query uses positional ? markers, so the DITTA value must be added before the
            ' CAMPO value, in the order they appear in the WHERE.
            Dim sqlQuery As String = "SELECT * FROM pw_enti_confpagg WHERE DITTA=? AND CAMPO=?"
            Dim dbCOmm As New Odbc.OdbcCommand(sqlQuery, DBdata)
            ' Concatenating with "" turns a Nothing company or field name into an empty string
            ' before it is bound.
            dbCOmm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            dbCOmm.Parameters.AddWithValue("CAMPO", Campo & "")
            Dim dbRead As Odbc.OdbcDataReader = dbCOmm.ExecuteReader
            ' If several rows match, each one overwrites the fields, so the last row read wins.
            ' With no rows the object comes back with its default values and Campo left unset.
            While dbRead.Read
                sOut.Campo = Campo
                ' The stored TIPO code is mapped to a field type by Utility. The other columns are
                ' copied as text, and & "" turns a DBNull column into an empty string.
                sOut.TipologiaCampo = Utility.RecuperaTipologiaCampoDaCodice(dbRead("TIPO") & "")
                sOut.Valore = dbRead("VALORE") & ""
                sOut.DataBase = dbRead("DB") & ""
                sOut.CampoCodice = dbRead("CAMPOCODICE") & ""
                sOut.CampoDescrizione = dbRead("CAMPODESCRIZIONE") & ""
                sOut.CondizioneRicerca = dbRead("CONDIZIONE") & ""
                sOut.Obbligatorio = dbRead("OBBLIGATORIO") & ""
                sOut.Ordine = dbRead("ORDINE") & ""
                sOut.UtilizzaComeFiltro = dbRead("USAFILTRO") & ""
            End While
            ' The connection belongs to the caller and stays open; only the reader is closed here.
            dbRead.Close()
            Return sOut
        Catch ex As Exception
            ' Any failure, such as a missing column, is logged with the current user and returns
            ' Nothing, so callers must test for Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an AllegatoElemento from the row the enumerator currently points at, so the caller
    ''' must already have called MoveNext and got True. Values are assigned by implicit conversion.
    ''' A value that cannot be converted is logged and gives Nothing for that row.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoElemento(ByVal RigheDati As IEnumerator(Of DataRow)) As AllegatoElemento
        Try
            Return New AllegatoElemento() With {.Chiave = RigheDati.Current("CHIAVE"), _
               .TipoElemento = RigheDati.Current("TIPOELEMENTO"), _
               .CodiceElemento = RigheDati.Current("CODICEELEMENTO"), _
               .CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO"), _
               .Descrizione = RigheDati.Current("DESCRIZIONE"), _
               .TipoDocumento = RigheDati.Current("TIPODOCUMENTO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection to the company database, delegates to the overload below and
    ''' closes the connection. Returns Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaAllegati(ByVal TipoElemento As String, ByVal CodiceElemento As String, Optional TipoDocumento As String = Nothing) As List(Of AllegatoElemento)
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBout As List(Of AllegatoElemento) = RecuperaAllegati(DBAzienda, TipoElemento, CodiceElemento, TipoDocumento)
            DBAzienda.Close()
            Return DBout
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' State is tested as a Boolean, so any state other than Closed (value 0) closes the
            ' connection. This covers the error path, where the Close above was skipped.
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the attachments of one element, matched on type and code, for the logged-in company or
    ''' with no company set. TipoDocumento narrows the list only when it is not Nothing. An empty
    ''' string still adds the condition and matches only rows with an empty type.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, Optional TipoDocumento As String = Nothing) As List(Of AllegatoElemento)
        Try
            ' Rows with a NULL or empty DITTA are shared and are returned for every company.
            Dim sqlQuery As String = "SELECT * FROM an_enti_all WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')"
            ' Each value is trimmed, passed through Utility.ValidateString and only then placed
            ' between quotes in the SQL text. A Nothing argument becomes '' through & "".
            sqlQuery = sqlQuery & " AND TIPOELEMENTO='" & Utility.ValidateString((TipoElemento & "").Trim, TelnoVan.TelnoVan.MatchType.isNot) & "'"
            sqlQuery = sqlQuery & " AND CODICEELEMENTO='" & Utility.ValidateString((CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.isNot) & "'"
            If TipoDocumento IsNot Nothing Then sqlQuery = sqlQuery & " AND TIPODOCUMENTO='" & Utility.ValidateString((TipoDocumento & "").Trim, TelnoVan.TelnoVan.MatchType.isNot) & "'"
            ' GetIEnumerator returns Nothing on failure. That case is turned into an exception
            ' carrying the query, so the query text reaches the log.
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, sqlQuery)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sqlQuery)
            Dim Allegati As New List(Of AllegatoElemento)
            ' One entry is added per row. An element with no attachments yields an empty list
            ' rather than Nothing, so callers can tell it apart from a failure. A row that cannot
            ' be mapped is added as Nothing.
            While Righe.MoveNext
                Allegati.Add(RiempiStrutturaAllegatoElemento(Righe))
            End While
            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one attachment by key on its own company connection, going to the three-argument
    ''' overload with no transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoElemento
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim DBout As AllegatoElemento = RecuperaAllegato(DBAzienda, Nothing, Chiave)
            DBAzienda.Close()
            Return DBout
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Serves a caller that has a connection but no transaction, passing Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoElemento
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the attachment whose CHIAVE equals Chiave, inside the given transaction if there is
    ''' one. When no row matches, a new AllegatoElemento is returned instead of Nothing. Callers
    ''' such as EliminaAllegato check its Chiave to detect a missing row.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoElemento
        Try
            ' Chiave is an Integer, so concatenating it puts only digits into the SQL.
            Dim sqlQuery As String = "SELECT * FROM an_enti_all WHERE CHIAVE=" & Chiave
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sqlQuery)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sqlQuery)
            Dim Allegato As New AllegatoElemento
            ' If more than one row carries the key, the last one read is returned.
            While Righe.MoveNext
                Allegato = RiempiStrutturaAllegatoElemento(Righe)
            End While
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds an attachment to an element. It opens the company and archive databases, each with its
    ''' own transaction, so the attachment row and the stored file are committed or rolled back
    ''' together. Returns the new attachment key, or 0 on any failure.
    ''' </summary>
    Public Function InserisciAllegato(ByVal CodiceElemento As String, _
                                                  ByVal DescrizioneAllegato As String, _
                                                  ByVal NumeroDocumento As String, _
                                                  ByVal DataDocumento As Integer, _
                                                  ByVal TipoDocumento As String, _
                                                  ByVal OriginalUploadedFile As String, _
                                                  ByVal FileTemporaneo As String) As Integer
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'INIZIALIZZO CONNESSIONI
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            ' The inner overload returns a String. Implicit conversion turns its "0" failure value
            ' into 0, which the next line treats as a failure.
            Dim Chiave As Integer = InserisciAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, CodiceElemento, DescrizioneAllegato, _
                                                                            NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            If Chiave <= 0 Then Throw New Exception("er_InserisciAllegato")
            'COMMIT E CHIUSURA CONNESSIONI
            DBAziendaTran.Commit()
            ' Setting the company transaction to Nothing right after its commit keeps the Catch
            ' from rolling back an already committed transaction when a later step fails.
            DBAziendaTran = Nothing
            DBAzienda.Close()
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return Chiave
        Catch ex As Exception
            ' Only transactions that were actually started are rolled back. A transaction whose
            ' open or BeginTransaction failed is still Nothing.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes whichever connection the error path left open.
            If DBAzienda.State Then DBAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's two transactions. It checks that the element exists, computes the
    ''' next key, stores the uploaded file through FunzioniDocumentale, sets its search filters and
    ''' finally writes the an_enti_all row. The new key is returned as text. Any failed step logs
    ''' and returns 0, and rollback is left to the caller.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                                  ByVal CodiceElemento As String, _
                                                  ByVal DescrizioneAllegato As String, _
                                                  ByVal NumeroDocumento As String, _
                                                  ByVal DataDocumento As Integer, _
                                                  ByVal TipoDocumento As String, _
                                                  ByVal OriginalUploadedFile As String, _
                                                  ByVal FileTemporaneo As String) As String
        Try
            ' The element is loaded without addresses or optional parts. This only proves it
            ' exists and supplies the type and code stored on the row, which are used instead of
            ' the arguments.
            Dim ElementoAssociato As FunzioniElementi.AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If (ElementoAssociato.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            'DETERMINO PROSSIMA CHIAVE
            Dim ChiaveRiga As Integer = 1
            Dim sqlQuery As String = "SELECT MAX(CHIAVE) FROM an_enti_all"
            ' The MAX query runs in the caller's transaction, so rows added earlier in the same
            ' transaction are counted.
            Dim DBCommand As New Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Dim Chiave As Object = DBCommand.ExecuteScalar()
            If Chiave IsNot Nothing AndAlso Chiave IsNot System.DBNull.Value Then
                ChiaveRiga = Integer.Parse(Chiave) + 1
            End If

            Dim LocalDocumentaleFunction As New FunzioniDocumentale(Login)
            Dim FileUpload As String = OriginalUploadedFile & ""
            ' The extension is taken only when the last dot comes after the last backslash, so a
            ' dot in a folder name is ignored. Example: C:\a.b\file gives '', while
            ' C:\docs\report.pdf gives '.pdf'.
            Dim Estensione As String = If(FileUpload.LastIndexOf(".") > FileUpload.LastIndexOf("\"), FileUpload.Substring(FileUpload.LastIndexOf("."), FileUpload.Length - FileUpload.LastIndexOf(".")), "")
            ' The file name is the text after the last backslash. With no backslash, LastIndexOf
            ' returns -1 and the whole string is kept. Example: C:\docs\report.pdf gives
            ' report.pdf.
            Dim NomeFile As String = FileUpload.ToString.Substring(FileUpload.LastIndexOf("\") + 1)
            ' The temporary file path arrives encrypted and is decrypted by Utility before the
            ' file is saved.
            Dim FileTemp As String = Utility.DecryptData(FileTemporaneo)
            ' The file is saved in the archive under the element code with the tag ELEMENTO, and
            ' the extension is stored without its dot. A key of zero or less from SalvaFile counts
            ' as failure.
            Dim ChiaveDocumento As Integer = LocalDocumentaleFunction.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, FileTemp, 0, DescrizioneAllegato, TipoDocumento & "", NumeroDocumento, "ELEMENTO", CodiceElemento, Login.Utente & "", 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceElemento, 0)
            If ChiaveDocumento <= 0 Then Throw New Exception("er_SalvaFile")
            'SETTO I FILTRI DI RICERCA SUL DOCUMENTO
            If Not LocalDocumentaleFunction.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDocumento, CodiceElemento, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            'INSERISCO NUOVO ALLEGATO
            If Not InserisciRigaAllegato(DBdata, DBdataTran, ChiaveRiga, ElementoAssociato.Tipo, ElementoAssociato.Codice, ChiaveDocumento, DescrizioneAllegato, TipoDocumento) Then Throw New Exception("er_iInserisciRigaAllegato")
            Return ChiaveRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the attachment row with the lock fields cleared (INUSE 0, empty user and program) and
    ''' an empty STATO, the active state. Audit fields come from Login and the current timestamp.
    ''' Success requires exactly one affected row; anything else logs and returns False.
    ''' </summary>
    Private Function InserisciRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, _
                                                               ByVal TipoElemento As String, _
                                                                ByVal CodiceElemento As String, _
                                                                ByVal CodiceDocumento As Integer, _
                                                                ByVal DescrizioneAllegato As String, _
                                                                ByVal TipoDocumento As String) As Boolean
        Try
            ' Without a valid licence the insert stops before any SQL is built.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim SqlQuery As String = "INSERT INTO an_enti_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOELEMENTO,CODICEELEMENTO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            SqlQuery = SqlQuery & " VALUES(0,'','',"
            SqlQuery = SqlQuery & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SqlQuery = SqlQuery & "'" & Login.Azienda & "','',"
            ' Chiave and CodiceDocumento are Integers and go in unquoted. Each text value goes
            ' through ValidateString and is quoted.
            SqlQuery = SqlQuery & Chiave & ","
            SqlQuery = SqlQuery & "'" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.isNot) & "',"
            SqlQuery = SqlQuery & "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.isNot) & "',"
            SqlQuery = SqlQuery & CodiceDocumento & ","
            SqlQuery = SqlQuery & "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.isNot) & "',"
            SqlQuery = SqlQuery & "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.isNot) & "')"
            Dim DBCommand As New Odbc.OdbcCommand(SqlQuery, DBdata, DBdataTran)
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an attachment's description and type together with the attributes of its archive
    ''' document. It uses company and archive transactions opened here and returns True only after
    ''' both commits.
    ''' </summary>
    Public Function ModificaAllegato(ByVal ChiaveAllegato As Integer, _
                                                        ByVal ChiaveDocumento As Integer, _
                                                        ByVal DescrizioneAllegato As String, _
                                                        ByVal NumeroDocumento As String, _
                                                        ByVal DataDocumento As String, _
                                                        ByVal TipoDocumento As String) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'INIZIALIZZO CONNESSIONI
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not ModificaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, ChiaveAllegato, _
                                                        ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then Throw New Exception("er_ModificaAllegatoPratica")
            'COMMIT E CHIUSURA CONNESSIONI
            DBAziendaTran.Commit()
            ' As in InserisciAllegato, clearing the reference after the commit stops the Catch
            ' from rolling back a committed transaction.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to ModificaRigaAllegato and turns its False into a logged failure for the caller
    ''' to roll back.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, _
                                                      ByVal ChiaveDocumento As Integer, _
                                                      ByVal DescrizioneAllegato As String, _
                                                      ByVal NumeroDocumento As String, _
                                                      ByVal DataDocumento As Integer, _
                                                      ByVal TipoDocumento As String) As Boolean
        Try
            If Not ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then Throw New Exception("er_modificaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the licence and loads the archive document's properties. It then updates the
    ''' attachment row, and after that the document's type, number, date and description, all in the
    ''' caller's transaction. The document must exist before anything is written, and exactly one
    ''' attachment row must change.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, _
                                                                 ByVal Descrizione As String, ByVal Tipo As String, _
                                                                 ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim LocalDocumentaleFunction As New FunzioniDocumentale(Login)
            Dim DettagliDocumento As FunzioniDocumentale.DocumentProperty = LocalDocumentaleFunction.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            ' A document code of zero or less means ChiaveDocumento has no archive document, so
            ' the attachment row is left untouched.
            If DettagliDocumento.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            Dim dbSqlQuery As String = "UPDATE an_enti_all SET"
            dbSqlQuery = dbSqlQuery & " PWDATA=CURRENT_TIMESTAMP,"
            dbSqlQuery = dbSqlQuery & " PWUTENTE=?,"
            dbSqlQuery = dbSqlQuery & " PWPROGRAMMA=?,"
            dbSqlQuery = dbSqlQuery & " DESCRIZIONE=?,"
            dbSqlQuery = dbSqlQuery & " TIPODOCUMENTO=?"
            ' Text values are bound as positional parameters in the same order as the ? markers
            ' above. Only the Integer key is concatenated into the SQL.
            dbSqlQuery = dbSqlQuery & " WHERE CHIAVE = " & ChiaveAllegato
            Dim DBCommand As New Odbc.OdbcCommand(dbSqlQuery, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("DESCRIZIONE", Descrizione & "")
            DBCommand.Parameters.AddWithValue("TIPODOCUMENTO", Tipo & "")
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_modificarigaallegato")
            ' The document keeps the EleIntestatario value read from its current properties. Only
            ' type, number, date and description are replaced.
            If Not LocalDocumentaleFunction.ModificaAttributiFile(DBdata, DBdataTran, DettagliDocumento.Codice, Tipo, _
                    Numero, Data, Descrizione, DettagliDocumento.EleIntestatario, 0) Then Throw New Exception("er_ModificaAttributiFile_" & DettagliDocumento.Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an attachment and its archive file under two transactions opened here. On failure it
    ''' rolls both back and returns False.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'INIZIALIZZO CONNESSIONI
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not EliminaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato_" & Chiave)
            'COMMIT E CHIUSURA CONNESSIONI
            DBAziendaTran.Commit()
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' On failure the archive transaction is rolled back first, then the company
            ' transaction if it was not already committed.
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the attachment first to learn its document key, deletes exactly one an_enti_all row,
    ''' then deletes the archive file. A failed file deletion is only logged as an error and still
    ''' returns True, so the row deletion stands.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                         ByVal Chiave As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim Allegato As AllegatoElemento = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            ' A key with no row gives an empty AllegatoElemento whose Chiave is not positive, and
            ' that stops the delete.
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato_" & Chiave)
            Dim WhereClause As New System.Collections.Specialized.StringCollection
            WhereClause.Add("CHIAVE=" & Chiave)
            ' DeleteRecord must report exactly one deleted row; any other count aborts with an
            ' exception.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_all", WhereClause, True) <> 1 Then Throw New Exception("er_delete_an_enti_all")
            Dim LocalDocumentaleFunction As New FunzioniDocumentale(Login)
            If Not LocalDocumentaleFunction.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then
                Utility.LogRecord("er_elimina_all", "er_eliminadoc_" & Allegato.CodiceDocumento, TelnoVan.TelnoVan.LogLevel.Error, "PWNET")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock for one element in its own transaction. It commits only when the lock
    ''' was taken now or is already held by this session.
    ''' </summary>
    Public Function BloccaRecord(ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            'INIZIALIZZO CONNESSIONI
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If Not BloccaRecord(DBAzienda, DBAziendaTran, CodiceElemento, TipoElemento) Then Throw New Exception("er_BloccaRecord_" & CodiceElemento)
            'COMMIT E CHIUSURA CONNESSIONI
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the lock state of the an_enti row for this code and type, on the caller's
    ''' connection and transaction.
    ''' </summary>
    Public Function BloccaRecord(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean
        Try
            Dim WhereClause As New System.Collections.Specialized.StringCollection
            WhereClause.Add("CODICE='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.isNot) & "'")
            WhereClause.Add("TIPO='" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.isNot) & "'")
            Dim LockRecord As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, WhereClause, "an_enti", True)
            ' Three cases. An unlocked row is locked now. A row locked by Login.SessionID is
            ' already held, so True is returned with no change. A row locked by any other session
            ' raises an exception and returns False.
            If Not LockRecord.isLock Then
                ' 'GestioneElementi' is the program tag that SbloccaRecord filters on in PRGINUSE,
                ' so the two strings must stay identical.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_enti", WhereClause, True, "SessionID", "GestioneElementi", True) Then Throw New Exception("er_BloccaRecord")
            ElseIf LockRecord.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases locks in its own transaction. The inner overload decides which rows are released.
    ''' </summary>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            'INIZIALIZZO CONNESSIONI
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If Not SbloccaRecord(DBAzienda, DBAziendaTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecord")
            'COMMIT E CHIUSURA CONNESSIONI
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter for the an_enti locks to release, always limited to
    ''' PRGINUSE='GestioneElementi' so that locks from other programs are kept. The DBRecordLock
    ''' call differs from the one in BloccaRecord only in its False flag.
    ''' </summary>
    Public Function SbloccaRecord(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                    ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim WhereClause As New System.Collections.Specialized.StringCollection
            ' SbloccaInteroLogin releases every lock whose USERINUSE begins with Login.IDLogin,
            ' matched with LIKE and a trailing %. Otherwise only the locks of one session are
            ' released.
            If SbloccaInteroLogin Then
                WhereClause.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The default value 'SessionID' stands for the current Login.SessionID. Any other
                ' value is taken as an explicit session id and passed through ValidateString
                ' before quoting.
                If SessionID = "SessionID" Then
                    WhereClause.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    WhereClause.Add("USERINUSE='" & Utility.ValidateString(SessionID & "", TelnoVan.TelnoVan.MatchType.isNot) & "'")
                End If
            End If
            WhereClause.Add("PRGINUSE='GestioneElementi'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_enti", WhereClause, False, "SessionID", "GestioneElementi", True) Then Throw New Exception("er_BloccaRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
