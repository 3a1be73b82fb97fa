' Stores and reads return communications in dt_resi_comun, drives document counters through
' FunzioniPegasoWeb, archives a return's document through FunzioniDocumentale, and maintains
' pickup-document rows in dt_docritiro. Most operations come in pairs. A self-contained overload
' opens a connection from Login.DBAziendaString, begins a transaction, calls the overload that
' takes a connection and transaction, and commits only when that call reports success (a positive
' key or True); otherwise it rolls back. The inner overloads can therefore be chained by a caller
' inside one larger transaction. Exceptions are logged with Utility.LogRecord and turned into
' Nothing, -1, 0 or False, so callers must check the return value.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniResiComm

#Region "ComunicazioneResoComm"
  ''' <summary>
  ''' Convenience overload for reading outside a transaction: it passes Nothing as the transaction,
  ''' so the command is created on the bare connection.
  ''' </summary>
  Public Function RecuperaObjComunicazioneResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                   ByVal Chiave As Integer) As ComunicazioneResoComm
    Try
      Return RecuperaObjComunicazioneResoComm(DBdata, Nothing, Chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Looks the communication up by CHIAVE alone, with no DITTA filter. When no row matches it
  ''' returns a freshly constructed, unfilled object rather than Nothing. If several rows matched,
  ''' the last one read would win. Nothing is returned only when an exception occurs, which lets a
  ''' caller tell "not found" from "failed".
  ''' </summary>
  Public Function RecuperaObjComunicazioneResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                   ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                   ByVal Chiave As Integer) As ComunicazioneResoComm
    Try
      Dim strSQL As String = "SELECT * FROM dt_resi_comun WHERE CHIAVE=" & Chiave
      Dim Command As System.Data.Odbc.OdbcCommand = Nothing
      ' A command on a connection with a pending local transaction has to be enlisted in it, so
      ' the transaction-aware constructor is used whenever one is supplied; the same choice recurs
      ' in every method below.
      If DBdataTran Is Nothing Then
        Command = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
      Else
        Command = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      Dim da As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(Command)
      Dim dt As DataTable = New DataTable()
      da.Fill(dt)
      ' RiempiStrutturaComunicazioneResoComm receives the enumerator itself and reads the row it
      ' is currently positioned on.
      Dim dr As IEnumerator(Of System.Data.DataRow) = dt.Rows.GetEnumerator()
      Dim oComunicazioneResoComm As New ComunicazioneResoComm
      While dr.MoveNext
        oComunicazioneResoComm = RiempiStrutturaComunicazioneResoComm(dr)
      End While
      Return oComunicazioneResoComm
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Read-only, so no transaction is opened; the connection is closed either in the happy path or
  ''' in Finally.
  ''' </summary>
  Public Function RecuperaComunicazioniResoComm(ByVal KResoComm As Integer) As ArrayList
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      Dim ListRet As ArrayList = RecuperaComunicazioniResoComm(DBData, KResoComm)
      DBData.Close()
      Return ListRet
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    Finally
      ' State is a ConnectionState value; Closed is 0 and converts to False, so any other state
      ' closes the connection.
      If DBData.State Then DBData.Close()
    End Try
  End Function

  Public Function RecuperaComunicazioniResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                ByVal KResoComm As Integer) As ArrayList
    Try
      Return RecuperaComunicazioniResoComm(DBdata, Nothing, KResoComm)
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns every communication of the current company (DITTA) for one return: an empty list when
  ''' there are none, Nothing on error.
  ''' </summary>
  Public Function RecuperaComunicazioniResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                ByVal KResoComm As Integer) As ArrayList
    Try
      Dim ListRet As New ArrayList
      Dim strSQL As String = "SELECT * FROM dt_resi_comun WHERE DITTA='" & Me.Login.Azienda & "' AND KRESOCOMM=" & KResoComm
      Dim Command As System.Data.Odbc.OdbcCommand = Nothing
      If DBdataTran Is Nothing Then
        Command = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
      Else
        Command = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      Dim da As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(Command)
      Dim dt As DataTable = New DataTable()
      da.Fill(dt)
      Dim dr As IEnumerator(Of System.Data.DataRow) = dt.Rows.GetEnumerator()
      While dr.MoveNext
        ListRet.Add(RiempiStrutturaComunicazioneResoComm(dr))
      End While
      Return ListRet
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Wraps the insert in its own transaction; a returned key of 0 or less is turned into an
  ''' exception, so the row is rolled back and -1 is returned.
  ''' </summary>
  Public Function InserisciComunicazioneResoComm(ByVal KResoComm As Integer,
                                                 ByVal CorpoMail As String,
                                                 ByVal Destinatario As String,
                                                 ByVal Tipologia As Tipologia,
                                                 ByVal CC As String) As Integer
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBTrans As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTrans = DBData.BeginTransaction()
      Dim ChiaveImp As Integer = InserisciComunicazioneResoComm(DBData, DBTrans, KResoComm, CorpoMail, Destinatario, Tipologia, CC)
      If ChiaveImp <= 0 Then
        Throw New Exception("er_InserisciComunicazioneResoComm")
      End If
      DBTrans.Commit()
      DBData.Close()
      Return ChiaveImp
    Catch ex As Exception
      If DBTrans IsNot Nothing Then DBTrans.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return -1
    Finally
      If DBData.State Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns the new CHIAVE, or -1 on error. It returns 0 when the read-back finds nothing, which
  ''' the wrapper above also treats as failure.
  ''' </summary>
  Public Function InserisciComunicazioneResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                 ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                 ByVal KResoComm As Integer,
                                                 ByVal CorpoMail As String,
                                                 ByVal Destinatario As String,
                                                 ByVal Tipologia As Tipologia,
                                                 ByVal CC As String) As Integer
    Try
      Dim DbCommand As System.Data.Odbc.OdbcCommand = Nothing
      Dim strSQL As String = ""
      'INSERISCO NEW COMUNICAZIONERESO
      strSQL = "INSERT INTO dt_resi_comun (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,KRESOCOMM,CORPOMAIL,DESTINATARIO,DATAORAINVIO,TIPOLOGIA,UTENTECREAZIONE,CC)"
      strSQL += " VALUES(0,'" & Me.Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "','','" & Me.Login.Azienda & "',"
      ' The key is computed inside the INSERT: with a current maximum of 41 the row gets 42, and
      ' on an empty table COALESCE yields 1.
      strSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_resi_comun AS NEWK),"
      strSQL += KResoComm & ","
      strSQL += "'" & Utility.ValidateString(If(CorpoMail, ""), TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "',"
      strSQL += "'" & Utility.ValidateString(If(Destinatario, ""), TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "',"
      ' The send time is stored as invariant text to the minute, with no seconds. Tipologia is
      ' concatenated as its numeric enum value.
      strSQL += "'" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'," & Tipologia & ",'" & Me.Login.Utente & "',"
      strSQL += "'" & Utility.ValidateString(If(CC, ""), TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "')"
      If DBdataTran Is Nothing Then
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
      Else
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
      End If
      ' Exactly one inserted row is expected; any other count goes to the Catch and yields -1.
      If DbCommand.ExecuteNonQuery() <> 1 Then
        Throw New Exception()
      Else
        Dim KRicDest As Integer = 0
        ' The key is read back as the highest CHIAVE written with this session's id in USERINUSE,
        ' which the INSERT above stored. Run inside the same transaction, it sees the row just
        ' added.
        strSQL = "SELECT MAX(CHIAVE) FROM dt_resi_comun WHERE USERINUSE='" & Me.Login.SessionID & "'"
        If DBdataTran Is Nothing Then
          DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
        Else
          DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
        End If
        ' Concatenating with "" turns a Nothing or DBNull scalar into an empty string, so an empty
        ' result leaves KRicDest at 0 instead of failing in Integer.Parse.
        Dim ris As String = DbCommand.ExecuteScalar & ""
        If ris <> "" Then
          KRicDest = Integer.Parse(ris)
        End If
        Return KRicDest
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Deletes one communication in its own transaction; a False from the inner overload rolls back
  ''' and returns False.
  ''' </summary>
  Public Function EliminaComunicazioneResoComm(ByVal Chiave As Integer) As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBTrans As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTrans = DBData.BeginTransaction()
      If Not EliminaComunicazioneResoComm(DBData, DBTrans, Chiave) Then
        Throw New Exception("er_EliminaComunicazioneResoCOmm")
      End If
      DBTrans.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      If DBTrans IsNot Nothing Then DBTrans.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    Finally
      If DBData.State Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Succeeds only when Utility.DeleteRecord reports exactly one row for the CHIAVE filter; zero or
  ''' several rows raise ErrDelete, which is logged and returned as False.
  ''' </summary>
  Public Function EliminaComunicazioneResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                               ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                               ByRef Chiave As Integer) As Boolean
    Try
      Dim Filtro As New Collections.Specialized.StringCollection()
      Filtro.Add("CHIAVE=" & Chiave)
      If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_comun", Filtro, True) = 1 Then
        Throw New Exception("ErrDelete")
      Else
        Return True
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Runs the counter update in its own transaction and commits only on True.
  ''' </summary>
  Public Function SettaContatoreNumeroResoComm(ByVal NumeroResoComm As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBTrans As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTrans = DBData.BeginTransaction()
      If Not SettaContatoreNumeroResoComm(DBData, DBTrans, NumeroResoComm, AnnoContatore, listConfNumDoc) Then
        Throw New Exception("er_SettaContatoreNumeroResoComm")
      End If
      DBTrans.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      If DBTrans IsNot Nothing Then DBTrans.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    Finally
      If DBData.State Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Delegates to FunzioniPegasoWeb.SettaContatoreNumeroDoc on the caller's connection and
  ''' transaction, passing through the number, the counter year and the numbering configuration
  ''' list.
  ''' </summary>
  Public Function SettaContatoreNumeroResoComm(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                               ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal NumeroResoComm As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
    Try
      Dim Funzioni As New FunzioniPegasoWeb(Me.Login)
      If Not Funzioni.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroResoComm, AnnoContatore, listConfNumDoc) Then
        Throw New Exception("er_SettaContatoreNumeroDoc")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' SessionID defaults to the literal text "SessionID" when not supplied.
  ''' </summary>
  Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBTrans As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBTrans = DBData.BeginTransaction()
      If Not SbloccaContatore(DBData, DBTrans, SbloccaInteroLogin, SessionID) Then
        Throw New Exception("er_SbloccaContatore")
      End If
      DBTrans.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      If DBTrans IsNot Nothing Then DBTrans.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    Finally
      If DBData.State Then DBData.Close()
    End Try
  End Function
  ''' <summary>
  ''' The connection and transaction received here are not passed on:
  ''' FunzioniPegasoWeb.SbloccaContatore is called with only the login-wide flag, the session id and
  ''' an empty string.
  ''' </summary>
  Public Function SbloccaContatore(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Try
      Dim Funzioni As New FunzioniPegasoWeb(Me.Login)
      If Not Funzioni.SbloccaContatore(SbloccaInteroLogin, SessionID, "") Then
        Throw New Exception("er_SbloccaContatore")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Uses two databases, the company one and the archive one, each with its own transaction. It
  ''' returns the new document key, or 0 on any failure.
  ''' </summary>
  Public Function ArchiviaDocReso(ByVal ChiaveReso As Integer,
                                   ByVal IndirizzoFileTemporaneo As String,
                                   ByVal OriginalUploadedFile As String,
                                   ByVal InsertAllegato As Boolean) As Integer
    Dim DBData As New System.Data.Odbc.OdbcConnection
    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
    Dim DBArchivio As New System.Data.Odbc.OdbcConnection
    Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Me.Login.DBAziendaString
      DBData.Open()
      DBDataTran = DBData.BeginTransaction()
      DBArchivio.ConnectionString = Me.Login.DBArchivioString
      DBArchivio.Open()
      DBArchivioTran = DBArchivio.BeginTransaction()
      Dim ChiaveDoc As Integer = ArchiviaDocReso(DBData,
                                                 DBDataTran,
                                                 DBArchivio,
                                                 DBArchivioTran,
                                                 ChiaveReso,
                                                 IndirizzoFileTemporaneo,
                                                 OriginalUploadedFile,
                                                 InsertAllegato)
      If ChiaveDoc <= 0 Then
        Throw New Exception("er_ArchiviaDocReso")
      End If
      DBDataTran.Commit()
      ' The company transaction is cleared once committed, so a failure while committing the
      ' archive transaction does not try to roll the committed one back in the Catch.
      DBDataTran = Nothing
      DBArchivioTran.Commit()
      DBData.Close()
      DBArchivio.Close()
      Return ChiaveDoc
    Catch ex As Exception
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return 0
    Finally
      If DBData.State Then DBData.Close()
      If DBArchivio.State Then DBArchivio.Close()
    End Try
  End Function

  ''' <summary>
  ''' Archives a file as a new version of the return's "RESO" document. In order, it deletes a
  ''' pending version, saves the new file, sets search filters, marks older versions obsolete, flags
  ''' the return as archived and optionally replaces its attachments. Every step runs on the
  ''' caller's two transactions, and any failed step makes the whole method return 0.
  ''' </summary>
  Public Function ArchiviaDocReso(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                   ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                   ByRef DBArchivio As System.Data.Odbc.OdbcConnection,
                                   ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction,
                                   ByVal ChiaveReso As Integer,
                                   ByVal IndirizzoFileTemporaneo As String,
                                   ByVal OriginalUploadedFile As String,
                                   ByVal InsertAllegato As Boolean) As Integer
    Try
      Dim Funzioni As New FunzioniDocumentale(Me.Login)
      Dim TestataReso As FunzioniResiComm.TestataReso = RecuperaTestataReso(DBdata, DBdataTran, ChiaveReso)
      ' A header key of 0 or less means the return was not found.
      If TestataReso.Chiave <= 0 Then
        Throw New Exception("er_RecuperaReso_" & ChiaveReso)
      End If
      Dim DocResoComm As FunzioniDocumentale.DocumentProperty = Funzioni.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataReso.Chiave, "RESO")
      ' An existing document stored with version -1 is removed for good before the new one is
      ' saved.
      If DocResoComm.Codice > 0 AndAlso DocResoComm.Versione = -1 Then
        If Not Funzioni.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocResoComm.Codice) Then 'Elimino il file definitivamente
          Throw New Exception("er_EliminaFile")
        End If
      End If
      'Inserisco il nuovo documento
      Dim Versione As Integer = 0
      ' The version follows the stored one. With no prior document it is 0. A prior version 2
      ' gives 3. A prior version -1, just deleted above, gives 0 again.
      If DocResoComm.Codice > 0 Then
        Versione = DocResoComm.Versione + 1
      End If
      Dim NomeDoc As String = ""
      Dim Estensione As String = ""
      ' The name is built from the header date (yyyyMMdd text) and key. For key 57 at version 2
      ' with no upload name, it is "RESO_<date>_57_2.pdf"; version 0 adds no suffix.
      NomeDoc = "RESO_" & TestataReso.Data & "_" & TestataReso.Chiave
      If Versione > 0 Then
        NomeDoc &= "_" & Versione
      End If
      If OriginalUploadedFile <> "" Then
        'Prendo l'estensione del file
        Estensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
        NomeDoc &= "." & Estensione
      Else
        Estensione = "pdf"
        NomeDoc &= ".pdf"
      End If
      Dim DescDoc As String = ""
      ' The description is Italian only for language "IT" and English otherwise. ParseExact needs
      ' the header date as exactly yyyyMMdd, and any other text throws, which ends in 0.
      If Me.Login.Lingua.ToUpper = "IT" Then
        DescDoc &= "Reso Commerciale n. " & TestataReso.Numero & " del " & Date.ParseExact(TestataReso.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
      Else
        DescDoc &= "Commercial Return n." & TestataReso.Numero & " of " & Date.ParseExact(TestataReso.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
      End If
      ' SalvaFile stores the file in both databases under the validated name and returns the new
      ' document key; 0 or less is a failure.
      Dim nChiaveDoc As Integer = Funzioni.SalvaFile(DBdata,
                                                   DBdataTran,
                                                   DBArchivio,
                                                   DBArchivioTran,
                                                   Utility.ValidateString(NomeDoc, TelnoVan.TelnoVan.MatchType.File),
                                                   IndirizzoFileTemporaneo,
                                                   TestataReso.Chiave,
                                                   DescDoc,
                                                   "RESO",
                                                   TestataReso.Chiave,
                                                   "RESO",
                                                   TestataReso.Chiave,
                                                   Me.Login.Utente,
                                                   Versione,
                                                   Estensione,
                                                   TestataReso.Data,
                                                   FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataReso.Cliente, 0)
      If nChiaveDoc <= 0 Then
        Throw New Exception("er_SalvaFile")
      End If
      ' Registers the return's customer as search keys for the new document; the remaining filters
      ' are left empty or zero.
      If Not Funzioni.SettaFiltriRicercaDocumento(DBdata, DBdataTran, nChiaveDoc, TestataReso.Cliente, "", 0, "", TestataReso.Cliente, TestataReso.Cliente, "", "", "", "", "", "", "", 0, "", Decimal.Zero, Nothing) Then
        Throw New Exception("er_SettaFiltriRicercaDocumento")
      End If
      'Devo settare come obsoleto il reso corrente
      If Not Funzioni.SettaObsoletoXNewVersione(DBdata, DBdataTran, "RESO", TestataReso.Chiave, nChiaveDoc) Then
        Throw New Exception("er_SettaObsoletoXNewVersione")
      End If
      If Versione > -1 Then
        'Setto come archiviato il reso corrispondente
        If Not SettaArchiviato(DBdata, DBdataTran, TestataReso.Chiave, True) Then
          Throw New Exception("er_SettaArchiviato_ResoComm_" & TestataReso.Chiave)
        End If
      End If
      ' When requested, every existing attachment of the return is deleted and a single attachment
      ' row pointing to the new document, with the same description, is inserted.
      If InsertAllegato Then
        Dim dt As ArrayList = RecuperaAllegati(DBdata, DBdataTran, TestataReso.Chiave, "RESO")
        If dt Is Nothing Then
          Throw New Exception("er_RecuperaAllegati_ResoComm_" & TestataReso.Chiave)
        End If
        'Elimino gli allegati precedenti
        For Each AllegatoReso As AllegatoReso In dt
          If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoReso.Chiave, False) Then
            Throw New Exception("er_EliminaAllegato_" & AllegatoReso.Chiave)
          End If
        Next
        If InserisciRigaAllegato(DBdata, DBdataTran, TestataReso.Chiave, nChiaveDoc, DescDoc, "RESO") <= 0 Then
          Throw New Exception("er_InserisciRigaAllegato_" & TestataReso.Chiave)
        End If
      End If
      Return nChiaveDoc
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Appends a document number to the LISTADOC of the open (INVIATO=0) pickup row for a carrier. If
  ''' several open rows exist, the list is read from the last one, but the UPDATE rewrites all of
  ''' them. A carrier with no open row makes the UPDATE affect nothing, so the method fails. On
  ''' failure the caller's transaction is rolled back here before False is returned.
  ''' </summary>
  Public Function AggiungiDocRitiro(ByRef DBData As OdbcConnection, _
                                 ByVal DBDataTran As OdbcTransaction, _
                                 ByVal NumeroDoc As String, _
                                 ByVal Note As String, _
                                 ByVal Azione As String, _
                                 ByVal VettoreRif As String) As Boolean
    Try
      Dim strSQL As String = ""
      strSQL = "SELECT * FROM dt_docritiro " & _
               "WHERE INVIATO=0" & _
               " AND VETTORERIF='" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "'"
      Dim Listadoc As String = ""
      Dim DbCommand As New OdbcCommand(strSQL, DBData, DBDataTran)
      Dim da As New OdbcDataAdapter(DbCommand)
      Dim dt As New DataTable
      da.Fill(dt)
      Dim dr As IEnumerator(Of System.Data.DataRow) = dt.Rows.GetEnumerator()
      While dr.MoveNext
        Listadoc = dr.Current("LISTADOC")
      End While

      strSQL = "UPDATE dt_docritiro SET"
      strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
      strSQL &= " PWUTENTE='" & Me.Login.Utente & "',"
      strSQL &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
      strSQL &= " STATO='',"
      strSQL &= " DITTA='" & Me.Login.Azienda & "',"
      ' NumeroDoc is trimmed only for this emptiness test; the appended value is used as passed.
      If Not String.IsNullOrEmpty(If(NumeroDoc, "").Trim) Then
        If Not String.IsNullOrEmpty(If(Listadoc, "").Trim) Then
          ' The number is compared with each comma-separated entry: with "100,205" adding "300"
          ' gives "100,205,300", and "12" is appended even when "112" is already listed.
          If Array.IndexOf(Listadoc.Split(","c), NumeroDoc) < 0 Then
            strSQL &= " LISTADOC='" & Utility.ValidateString(Listadoc & "," & NumeroDoc, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "',"
          End If
        Else
          strSQL &= " LISTADOC='" & Utility.ValidateString(NumeroDoc, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "',"
        End If
      End If
      ' When NumeroDoc is empty or already listed, no LISTADOC clause is added. The comma left
      ' after DITTA is then dropped, and only the audit fields and DITTA are rewritten.
      If strSQL.EndsWith(",") Then
        strSQL = strSQL.Remove(strSQL.Length - 1, 1)
      End If
      strSQL &= " WHERE INVIATO=0" & _
                      " AND VETTORERIF='" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "'"
      DbCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
      If DbCommand.ExecuteNonQuery() = 0 Then
        Throw New Exception("Er_AggiungiDoc_" & NumeroDoc)
      End If
      Return True
    Catch ex As Exception
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Funzione che inserisce una nuova riga nella tabella dei documenti di ritiro
  ''' </summary>
  ''' <param name="DBData">Riferimento alla connessione al database</param>
  ''' <param name="DBDataTran">Transazione con il database</param>
  ''' <param name="ListaResi">Lista dei resi</param>
  ''' <param name="ListaDoc">Lista dei documenti</param>
  ''' <param name="VettoreRif">Vettore di riferimento</param>
  ''' <returns>Ritorna True se l'inserimento è avvenuto, altrimenti False</returns>
  Public Function InserisciDocRitiro(ByRef DBData As OdbcConnection, _
                                 ByVal DBDataTran As OdbcTransaction, _
                                 ByVal ListaResi As String, _
                                 ByVal ListaDoc As String, _
                                 ByVal VettoreRif As String) As Boolean
    ' The new row is created open (INVIATO 0, DATAORAINVIO 0, empty UTENTEINVIO), which makes it
    ' the row AggiungiDocRitiro targets for this carrier. ListaResi, ListaDoc and VettoreRif are
    ' trimmed, so Nothing for any of them throws and ends in False.
    Try
      Dim strSQL As String = ""
      strSQL = "INSERT INTO dt_docritiro (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,LISTARESI,LISTADOC,INVIATO,DATAORAINVIO,UTENTEINVIO,VETTORERIF)"
      strSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "','','" & Me.Login.Azienda & "',"
      ' LISTARESI is bound as an ODBC positional "?" marker. ODBC matches parameters by order, not
      ' by the "@LISTARESI" name added below.
      strSQL &= "?,"
      strSQL &= "'" & Utility.ValidateString(ListaDoc.Trim, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "',"
      strSQL &= "0,"
      strSQL &= "0,"
      strSQL &= "'',"
      strSQL &= "'" & Utility.ValidateString(VettoreRif.Trim, TelnoVan.TelnoVan.MatchType.TextBoxMemo) & "'"
      strSQL &= ")"
      Dim DbCommand As System.Data.Odbc.OdbcCommand = Nothing
      If DBDataTran Is Nothing Then
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData)
      Else
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
      End If
      DbCommand.Parameters.AddWithValue("@LISTARESI", ListaResi.Trim)
      If DbCommand.ExecuteNonQuery() = 0 Then
        Throw New Exception("Er_InserisciBartoliniddt")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Replaces the whole LISTARESI of one row, with Nothing stored as an empty string. Chiave must
  ''' parse as an integer, or the FormatException ends in False, as does a key matching no row.
  ''' </summary>
  Public Function ModificaDocRitiro(ByRef DBData As OdbcConnection, _
                                 ByVal DBDataTran As OdbcTransaction, _
                                 ByVal Chiave As String,
                                 ByVal ListaResi As String) As Boolean
    Try
      Dim strSQL As String = "UPDATE dt_docritiro SET"
      strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
      strSQL &= " PWUTENTE='" & Me.Login.Utente & "',"
      strSQL &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
      strSQL &= " LISTARESI=?"
      strSQL &= " WHERE CHIAVE=" & Integer.Parse(Chiave)
      Dim DbCommand As System.Data.Odbc.OdbcCommand = Nothing
      If DBDataTran Is Nothing Then
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData)
      Else
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
      End If
      DbCommand.Parameters.AddWithValue("@LISTARESI", If(ListaResi, ""))
      If DbCommand.ExecuteNonQuery() = 0 Then
        Throw New Exception("er_ModificaDocRitiro")
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Closes a pickup row. It sets INVIATO to 1 and records the minute-precision send time and user,
  ''' after which AggiungiDocRitiro no longer selects it. A non-numeric key or a key matching no row
  ''' rolls back the caller's transaction and returns False.
  ''' </summary>
  Public Function SetInviatoDocRitiro(ByRef DBData As OdbcConnection, _
                                        ByVal DBDataTran As OdbcTransaction,
                                        ByVal ChiaveRiga As String) As Boolean
    Try
      Dim strSQL As String = "UPDATE dt_docritiro SET"
      strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
      strSQL &= " PWUTENTE='" & Me.Login.Utente & "',"
      strSQL &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
      strSQL &= " INVIATO=1,"
      strSQL &= " DATAORAINVIO='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
      strSQL &= " UTENTEINVIO='" & Me.Login.Utente & "'"
      strSQL &= " WHERE CHIAVE=" & Integer.Parse(ChiaveRiga)
      Dim DbCommand As System.Data.Odbc.OdbcCommand = Nothing
      If DBDataTran Is Nothing Then
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData)
      Else
        DbCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
      End If
      If DbCommand.ExecuteNonQuery() = 0 Then
        Throw New Exception("Er_SetInviato_" & ChiaveRiga)
      End If
      Return True
    Catch ex As Exception
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Me.Login.Utente)
      Return False
    End Try
  End Function
End Class
