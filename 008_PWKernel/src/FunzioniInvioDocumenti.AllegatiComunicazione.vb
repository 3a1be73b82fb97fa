' Manages the attachments of a communication record and the generation of its outgoing documents,
' over ODBC against a company database and, where stored files are involved, an archive database.
' Each operation has a public entry point that opens its own connections and transactions, commits
' on success and rolls back on any exception. Overloads that take caller-owned connections and
' transactions let several steps share one unit of work. Attachment rows in dt_comunicazioni_all
' point to a document handled through FunzioniDocumentale, so insert, update and delete touch both
' the row and that document. Failures are logged and reported as False or Nothing instead of being
' thrown.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniInvioDocumenti

    ''' <summary>
    ''' Opens its own company-database connection and runs the update inside a transaction. The
    ''' commit happens whatever the inner overload returns, so a False result is passed back without
    ''' a rollback.
    ''' </summary>
    Public Function ModificaComunicazione_TipoInvio(Codice As Integer, TipoInvio As TipoInvioComunicazione) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim RitornoFunzione As Boolean = ModificaComunicazione_TipoInvio(DBData, DBDataTran, Codice, TipoInvio)

            DBDataTran.Commit()
            DBData.Close()

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing when Open or BeginTransaction failed, so the
            ' rollback only runs once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes a connection left open when an exception skipped the normal Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes the enum's integer value into TIPOINVIOMAIL for the communication with this CODICE in
    ''' the current company (Login.Azienda). Zero affected rows counts as failure: a CODICE that
    ''' belongs to another company updates nothing, throws, and the method logs and returns False.
    ''' </summary>
    Public Function ModificaComunicazione_TipoInvio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As Integer, TipoInvio As TipoInvioComunicazione) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE dt_comunicazioni SET"
            StrSql = StrSql & " TIPOINVIOMAIL=" & CInt(TipoInvio)
            StrSql = StrSql & " WHERE DITTA='" & Login.Azienda & "'"
            StrSql = StrSql & " AND CODICE=" & Codice
            Dim DBCmd As New OdbcCommand(StrSql, DBData, DBDataTran)
            If DBCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificacomunicazione_tipoinvio")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the five columns of the current reader row into a new object. A value that cannot be
    ''' converted to its property's type throws, and the method logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoComunicazione(ByRef DBRead As OdbcDataReader) As AllegatoComunicazione
        Try
            Dim RitornoFunzione As New AllegatoComunicazione
            RitornoFunzione.Chiave = DBRead.Item("CHIAVE")
            RitornoFunzione.CodiceComunicazione = DBRead.Item("CODICECOMUNICAZIONE")
            RitornoFunzione.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            RitornoFunzione.Descrizione = DBRead.Item("DESCRIZIONE")
            RitornoFunzione.TipoDocumento = DBRead.Item("TIPODOCUMENTO")
            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one attachment by key on a fresh connection with no transaction. Errors here are
    ''' logged under the fixed name PWNET, not the logged-in user.
    ''' </summary>
    Public Function RecuperaAllegatoComunicazione(Chiave As Integer) As AllegatoComunicazione
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As AllegatoComunicazione
            RitornoFunzione = RecuperaAllegatoComunicazione(DBData, Nothing, Chiave)

            DBData.Close()

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates to the three-argument lookup with no transaction, for callers whose connection has
    ''' none open.
    ''' </summary>
    Public Function RecuperaAllegatoComunicazione(ByRef DBData As OdbcConnection, Chiave As Integer) As AllegatoComunicazione
        Try
            Return RecuperaAllegatoComunicazione(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoComunicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AllegatoComunicazione
        Try
            Dim RitornoFunzione As New AllegatoComunicazione

            ' Matches on CHIAVE alone, with no DITTA filter, unlike the list query further down.
            Dim StrSql As String = "SELECT * FROM dt_comunicazioni_all WHERE CHIAVE=" & Chiave
            Dim DBCmd As OdbcCommand = Nothing

            ' The command is bound to the transaction only when one is supplied, so the same
            ' lookup serves both transactional and plain callers.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StrSql, DBdata)
            Else
                DBCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader
            ' If several rows matched, the last one read is kept.
            While DBRead.Read
                RitornoFunzione = RiempiStrutturaAllegatoComunicazione(DBRead)
            End While
            DBRead.Close()

            ' A non-positive key gives Nothing. If the filler returned Nothing, reading Chiave
            ' here throws and the catch also returns Nothing.
            If RitornoFunzione.Chiave <= 0 Then Return Nothing

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the attachments of a communication on its own connection. Omitting TipoDocumento, or
    ''' passing an empty one, returns every document type.
    ''' </summary>
    Public Function RecuperaAllegatiComunicazione(CodiceComunicazione As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As ArrayList
            RitornoFunzione = RecuperaAllegatiComunicazione(DBData, CodiceComunicazione, TipoDocumento)

            DBData.Close()

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegatiComunicazione(ByRef DBData As OdbcConnection, CodiceComunicazione As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegatiComunicazione(DBData, Nothing, CodiceComunicazione, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when nothing matches and Nothing only on error, so callers can tell
    ''' the two apart.
    ''' </summary>
    Public Function RecuperaAllegatiComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceComunicazione As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim RitornoFunzione As New ArrayList
            Dim StrSql As String = "SELECT * FROM dt_comunicazioni_all WHERE DITTA='" & Login.Azienda & "' AND CODICECOMUNICAZIONE=" & CodiceComunicazione
            ' "" & Nothing concatenates to "", so both Nothing and "" skip the type filter. The
            ' same test guards the parameter added below, which keeps the positional ? placeholder
            ' and its bound value in step.
            If ("" & TipoDocumento <> "") Then StrSql = StrSql & " AND TIPODOCUMENTO=?"
            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(StrSql, DBData)
            Else
                DBCmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            If ("" & TipoDocumento <> "") Then DBCmd.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader
            While DBRead.Read
                ' Each row is reloaded through the single-argument overload. That overload opens a
                ' separate connection outside the caller's transaction, and an entry is Nothing
                ' when that lookup fails.
                RitornoFunzione.Add(RecuperaAllegatoComunicazione(CInt(DBRead.Item("CHIAVE"))))
            End While
            DBRead.Close()

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores an uploaded file as a communication attachment. Both the company and archive
    ''' databases are opened with their own transactions, because the document store receives both
    ''' connections.
    ''' </summary>
    Public Function InserisciAllegatoComunicazione(CodiceComunicazione As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String,
                                                   OriginalUploadedFile As String, FileTemporaneo As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not InserisciAllegatoComunicazione(DBData, DBDataTran, DBArchivio, DBArchivioTran, CodiceComunicazione, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento,
                                                  OriginalUploadedFile, FileTemporaneo) Then Throw New Exception("er_InserisciAllegatoComunicazione")

            DBDataTran.Commit()
            ' Clearing the data transaction after its commit keeps the catch from rolling it back.
            ' If the archive commit then throws, only the archive side is rolled back and the data
            ' commit stands.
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
    Public Function InserisciAllegatoComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, CodiceComunicazione As Integer, DescrizioneAllegato As String,
                                                   NumeroDocumento As String, DataDocumento As String, TipoDocumento As String, OriginalUploadedFile As String, FileTemporaneo As String) As Boolean
        Try
            ' CONTROLLO ESISTENZA CHIAVE
            Dim TestoromandaComunicazione As Comunicazione
            TestoromandaComunicazione = RecuperaInformazioniComunicazione(DBData, DBDataTran, CodiceComunicazione)
            ' The communication counts as found only when its Codice is positive.
            If TestoromandaComunicazione.Codice <= 0 Then Throw New Exception("er_RecuperaInformazioniComunicazione_" & CodiceComunicazione)

            ' SALVO ALLEGATO IN PWDOC E RECUPERO CHIAVE DOCUMENTO
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim NomeFileDirectory As String = OriginalUploadedFile & ""
            ' This takes the extension from the last dot onward, dot included:
            ' "C:\tmp\verbale.pdf" gives ".pdf". A name with no dot after the last backslash gets an
            ' empty extension.
            Dim NomeFileSoloEstensione As String = If(NomeFileDirectory.LastIndexOf(".") > NomeFileDirectory.LastIndexOf("\"), NomeFileDirectory.Substring(NomeFileDirectory.LastIndexOf("."), NomeFileDirectory.Length - NomeFileDirectory.LastIndexOf(".")), "")
            ' This holds the whole name after the last backslash, extension included:
            ' "C:\tmp\verbale.pdf" gives "verbale.pdf". With no backslash, LastIndexOf returns -1
            ' and the whole string is kept.
            Dim NomeFileSenzaEstensione As String = NomeFileDirectory.ToString.Substring(NomeFileDirectory.LastIndexOf("\") + 1)
            ' The FileTemporaneo argument goes through Utility.DecryptData before it is handed to
            ' SalvaFile.
            Dim NomeFileTemporaneoCifrato As String = Utility.DecryptData(FileTemporaneo)
            Dim DescrizioneDocumento As String = "Allegato comunicazione"
            ' A blank or whitespace-only description falls back to the fixed default text for the
            ' stored document.
            If (DescrizioneAllegato & "").Trim <> "" Then DescrizioneDocumento = DescrizioneAllegato
            ' The extension is passed with its dot removed, so ".pdf" becomes "pdf". The
            ' communication code, the current user and the archive path type are passed along too.
            Dim ChiaveAllegato As Long = FunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFileSenzaEstensione, NomeFileTemporaneoCifrato, 0, DescrizioneDocumento, TipoDocumento & "", NumeroDocumento, "", CodiceComunicazione, Login.Utente, 0, NomeFileSoloEstensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' A returned key of 0 means the save failed. After a successful save, the link row is
            ' written with the caller's DescrizioneAllegato, not the defaulted text. The Long key
            ' is narrowed to the Integer CodiceDocumento parameter, so a key beyond Integer range
            ' would throw and the method would return False.
            If ChiaveAllegato = 0 Then Throw New Exception("er_SalvaFile")

            ' INSERISCO ALLEGATO TESTOROMANDA
            If Not InserisciAllegatoComunicazione(DBData, DBDataTran, CodiceComunicazione, ChiaveAllegato, DescrizioneAllegato, TipoDocumento) Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one link row. The new CHIAVE is the current maximum plus one, read inside the same
    ''' transaction: with MAX(CHIAVE) at 41 the row gets 42. When the table is empty, the
    ''' concatenated result is blank and the key stays 1.
    ''' </summary>
    Public Function InserisciAllegatoComunicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceComunicazione As Integer, CodiceDocumento As Integer, DescrizioneAllegato As String, TipoDocumento As String) As Boolean
        Try
            Dim maxId As Integer = 1
            Dim Strsql As String = "SELECT MAX(CHIAVE) FROM dt_comunicazioni_all"
            Dim DBCmd As New OdbcCommand(Strsql, DBdata, DBdataTran)
            Dim CampoChiave As String = DBCmd.ExecuteScalar & ""
            If CampoChiave.Trim <> "" Then maxId = Integer.Parse(CampoChiave) + 1

            ' The lock columns start cleared (INUSE 0, empty user and program) and STATO empty.
            ' The audit columns record the time, user and program of the insert.
            Strsql = "INSERT INTO dt_comunicazioni_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICECOMUNICAZIONE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            Strsql = Strsql & " VALUES(0,'','',"
            Strsql = Strsql & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Strsql = Strsql & "'" & Login.Azienda & "',"
            Strsql = Strsql & "'',"
            Strsql = Strsql & maxId & ","
            Strsql = Strsql & CodiceComunicazione & ","
            Strsql = Strsql & CodiceDocumento & ","
            ' Description and type go through Utility.ValidateString with the alphanumeric and
            ' space flags before being quoted into the statement.
            Strsql = Strsql & "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.AllowOnlyAlphanumeric Or TelnoVan.TelnoVan.MatchType.AllowSpace) & "',"
            Strsql = Strsql & "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.AllowOnlyAlphanumeric Or TelnoVan.TelnoVan.MatchType.AllowSpace) & "')"
            DBCmd = New OdbcCommand(Strsql, DBdata, DBdataTran)
            ' Only exactly one inserted row is accepted as success.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAllegatoComunicazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens both databases because the inner update also edits the stored document's attributes.
    ''' The commit order and the cleared data transaction follow the insert entry point's pattern.
    ''' </summary>
    Public Function ModificaAllegatoComunicazione(CodiceComunicazione As Integer, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If Not ModificaAllegatoComunicazione(DBData, DBDataTran, DBArchivio, DBArchivioTran, CodiceComunicazione, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then Throw New Exception("er_ModificaAllegatoComunicazione")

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
    ''' <summary>
    ''' Checks that the communication exists, then passes its confirmed code so the update is
    ''' limited to it. DataDocumento must be numeric text: CInt turns it into the Integer the lower
    ''' overload expects, and non-numeric text throws, so the method returns False. The lower
    ''' overload takes type before number.
    ''' </summary>
    Public Function ModificaAllegatoComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, CodiceComunicazione As Integer, ChiaveAllegato As Integer, ChiaveDocumento As Integer, DescrizioneAllegato As String, NumeroDocumento As String, DataDocumento As String, TipoDocumento As String) As Boolean
        Try
            ' CONTROLLO COMUNICAZIONE
            Dim ComunicazioneNote As Comunicazione
            ComunicazioneNote = RecuperaInformazioniComunicazione(DBData, DBDataTran, CodiceComunicazione)
            If ComunicazioneNote.Codice <= 0 Then Throw New Exception("er_RecuperaInformazioniComunicazione_" & CodiceComunicazione)
            ' MODIFICO ALLEGATO TESTOROMANDA
            If Not ModificaAllegatoComunicazione(DBData, DBDataTran, ChiaveAllegato, ComunicazioneNote.Codice, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, CInt(DataDocumento)) Then Throw New Exception("er_modificaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the link row and then the stored document's attributes in the same transaction. If
    ''' the second step fails, the method returns False, and a caller that rolls back on False also
    ''' undoes the first.
    ''' </summary>
    Public Function ModificaAllegatoComunicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAllegato As Integer, CodiceComunicazione As Integer, ChiaveDocumento As Integer, Descrizione As String, Tipo As String, Numero As String, Data As Integer) As Boolean
        Try
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim Strsql As String

            ' MODIFICA ALLEGATO TESTOROMANDA
            Strsql = "UPDATE dt_comunicazioni_all SET"
            Strsql = Strsql & " PWDATA=CURRENT_TIMESTAMP,"
            Strsql = Strsql & " PWUTENTE='" & Login.Utente & "',"
            Strsql = Strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Strsql = Strsql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.AllowOnlyAlphanumeric Or TelnoVan.TelnoVan.MatchType.AllowSpace) & "',"
            ' TIPODOCUMENTO is bound as a positional parameter, while DESCRIZIONE is quoted after
            ' Utility.ValidateString.
            Strsql = Strsql & " TIPODOCUMENTO=?"
            Strsql = Strsql & " WHERE CHIAVE = " & ChiaveAllegato
            ' A zero CodiceComunicazione drops this filter, and the update then matches by CHIAVE
            ' alone.
            If CodiceComunicazione <> 0 Then Strsql = Strsql & " AND CODICECOMUNICAZIONE = " & CodiceComunicazione
            Dim DBCmd As New OdbcCommand(Strsql, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("TIPODOCUMENTO", Tipo & "")
            ' Exactly one row must change. A key that belongs to a different communication matches
            ' nothing and fails here.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificaallegato")

            ' MODIFICA DOCUMENTO ALLEGATO
            If Not (FunzioniDocumentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0)) Then Throw New Exception("er_modificadocumentoallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an attachment together with its stored document. The key arrives as text and is
    ''' converted further down.
    ''' </summary>
    Public Function EliminaAllegatoComunicazione(Chiave As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As OdbcConnection = New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegatoComunicazione(DBData, DBDataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegato")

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
    Public Function EliminaAllegatoComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, Chiave As String) As Boolean
        Try
            ' RECUPERO ALLEGATO
            Dim Allegato As AllegatoComunicazione
            ' The row is read first, in the same transaction, because its CodiceDocumento is still
            ' needed after the row is deleted. CInt throws on non-numeric text, and a missing
            ' attachment comes back as Nothing, so reading Chiave throws; both cases end in False.
            Allegato = RecuperaAllegatoComunicazione(DBData, DBDataTran, CInt(Chiave))
            If Allegato.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Chiave)

            ' ELIMINO ALLEGATO TESTO ROMANDA
            Dim WhereFields As New Specialized.StringCollection
            ' The condition is built from the raw key text, for example "CHIAVE=27".
            WhereFields.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_comunicazioni_all", WhereFields, True) <= 0 Then Throw New Exception("er_delete_dt_comunicazioni_all_" & Chiave)

            ' ELIMINAZIONE ALLEGATO COMPLETA IN PWDOC
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The stored document is removed through both connections, after its link row is gone.
            If Not FunzioniDocumentale.EliminaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds outgoing documents for a communication inside the caller's transactions. It first
    ''' removes every document not yet sent or queued from the transit area. Then, for each element
    ''' of ArrayElementi, it works out the recipients for the communication's Tipologia and creates
    ''' one document when at least one recipient qualifies.
    ''' </summary>
    Public Function GeneraComunicazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                        ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                        CodiceComunicazione As Integer, ArrayElementi As ArrayList) As Boolean
        Try
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim DestinatariSalvati As New ArrayList

            ' RECUPERO ROMANDA E ALLEGATI
            Dim ComunicazioneRecord As Comunicazione = RecuperaInformazioniComunicazione(DBData, DBDataTran, CodiceComunicazione)
            Dim AllegatiComunicazioneRecord As ArrayList = RecuperaAllegatiComunicazione(DBData, DBDataTran, ComunicazioneRecord.Codice)

            ' CONTROLLO DOCUMENTI GIA INVIATI O IN CODA
            Dim DocumentiComunicazioneRecord As List(Of FunzioniDocumentale.DocumentProperty) = FunzioniDocumentale.RecuperaListaDocumentiComunicazione(DBData, DBDataTran, ComunicazioneRecord.Codice)
            ' A Nothing list signals a lookup failure, unlike an empty list, which simply skips
            ' the cleanup loop.
            If DocumentiComunicazioneRecord Is Nothing Then Throw New Exception("er_RecuperaListaDocumentiComunicazione_" & ComunicazioneRecord.Codice)
            For Each Documento As FunzioniDocumentale.DocumentProperty In DocumentiComunicazioneRecord

                ' Documents already sent or queued, whether in this version or another, are left
                ' untouched.
                If Documento.StatoInvio = FunzioniDocumentale.StatoInvioDocumento.Inviato OrElse
                   Documento.StatoInvio = FunzioniDocumentale.StatoInvioDocumento.InviatoAltraVersione OrElse
                   Documento.StatoInvio = FunzioniDocumentale.StatoInvioDocumento.InCodaInvio OrElse
                   Documento.StatoInvio = FunzioniDocumentale.StatoInvioDocumento.InCodaInvioAltraVersione Then Continue For

                ' A document in the transit area also has its transit mail for that recipient
                ' (EleIntestatario) deleted before the document leaves the transit list.
                If Documento.StatoInvio = FunzioniDocumentale.StatoInvioDocumento.InAreaTransito Then
                    ' ELIMINA MAIL IN TRANSITO
                    If Not EliminaMailInTransitoDaChiaveComunicazione(DBData, DBDataTran, ComunicazioneRecord.Codice, Documento.EleIntestatario) Then Throw New Exception("er_EliminaMailInTransitoDaChiaveComunicazione " & ComunicazioneRecord.Codice)
                End If
                ' ELIMINA LISTA DA AREA DI TRANSITO
                If Not EliminaListaDocumentiDaAreaDiTransito(DBData, DBDataTran, CStr(Documento.Codice), True) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito " & Documento.Codice)
            Next

            ' CICLO SUL VETTORE CONTENENTE SIA CODICI CONDOMINI CHE CODICI UTENTE CONDOMINO
            For Each CodiceCondominoStringa As String In ArrayElementi
                ' Set when at least one recipient passes the filter below. It only decides whether
                ' a document is created; the recipient values read in the loop are not passed on.
                Dim InserireComunicazione As Boolean = False
                ' CALCOLO DESTINATARI DOCUMENTO IN USCITA IN FUNZIONE TIPOLOGIA COMUNICAZIONE
                For Each DestinatarioData As ArrayList In InsericiMailInTransito_CalcolaListaDestinatari(DBData, DBDataTran, CodiceCondominoStringa, ComunicazioneRecord.Tipologia)
                    Dim CodiceCondominoDestinatario As String = DestinatarioData(0) & ""
                    Dim NomeCondominoDestinatario As String = DestinatarioData(1) & ""
                    Dim EmailDestinatario As String = DestinatarioData(2) & ""
                    Dim CellulareDestinatario As String = DestinatarioData(3) & ""
                    ' A non-numeric fifth element makes CInt throw, which ends the whole
                    ' generation with False.
                    Dim CodiceAnagrafica As Integer = CInt(DestinatarioData(4))

                    ' With TipoInvioMail set to SoloInviabili, recipients whose mobile number the
                    ' IsEmpty extension finds empty are skipped. Three recipients of whom one has
                    ' a number still produce one document; none with a number produces nothing for
                    ' that element.
                    If ComunicazioneRecord.Codice > 0 AndAlso ComunicazioneRecord.TipoInvioMail = TipoInvioComunicazione.SoloInviabili Then
                        If CellulareDestinatario.IsEmpty Then Continue For
                    End If
                    InserireComunicazione = True
                Next
                ' CREO LA COMUNICAZIONE
                If InserireComunicazione Then
                    ' Creates at most one document per element, with "txt" as its last argument.
                    ' Any failure throws, and because all work runs on the caller's transactions,
                    ' a caller that rolls back on False also undoes the earlier transit-area
                    ' deletions.
                    If Not GeneraComunicazioni_CreaDocumentoComunicazione(DBData, DBDataTran, DBArchivio, DBArchivioTran, FunzioniDocumentale, ComunicazioneRecord, CodiceCondominoStringa, "txt") Then Throw New Exception("er_generacomunicazioni")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
