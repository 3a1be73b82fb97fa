' Handles maintenance and control records for equipment in table dt_attr_coman: it archives a PDF
' for a record, updates external-processing progress from a transport document or from a deleted
' order line, manages record locks, and reads, inserts and edits the notes in dt_attr_coman_note.
' Many operations come as overload pairs. The self-contained overload opens a connection on
' Login.DBAziendaString, usually begins a transaction, calls the overload that takes a connection
' and transaction, commits on success and rolls back on failure. Inner overloads never rethrow:
' they log through Utility.LogRecord and report failure as 0, False or Nothing. A caller sharing
' one transaction across several of them must therefore check each result itself.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Data.OleDb

Imports PWKernel.PWDocumentale.FirmaDigitale
Imports PWKernel.PWDocumentale.FirmaDigitale.Constants

Partial Public Class FunzioniAttrezzature

  ''' <summary>
  ''' Returns the key of the archived document, or 0 on any failure. If a document of type
  ''' TipoDocumento is already linked to the record's key, its file is replaced. Otherwise a new
  ''' document is saved and its search filters are set. The transactions belong to the caller and
  ''' are not rolled back here.
  ''' </summary>
  Public Function ArchiviaDocContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveContrManuten As String, ByVal IndirizzoFileTemporaneo As String, ByVal TipoDocumento As String) As Integer
    Try
      Dim FunzDoc As New FunzioniDocumentale(Login)

      ' CInt on the string key throws for non-numeric input. The catch below turns that into a
      ' return of 0.
      Dim ContrManutenAttr As ContrManutenAttrezzatura = RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, CInt(ChiaveContrManuten))
      If Not ContrManutenAttr.Chiave > 0 Then
        Throw New Exception("er_RecuperaContrManutenAttrezzatura")
      End If

      Dim ChiaveDocumento As Integer = 0
      ' With CodiceProdotto "ABC" and Chiave 42 this gives "CM_ABC_42.pdf". Both the overwrite
      ' branch and the new-document branch use the same name, so archiving the same record again
      ' keeps the name.
      Dim NomeFileDoc As String = "CM_" & ContrManutenAttr.CodiceProdotto & "_" & ContrManutenAttr.Chiave & ".pdf"

      ' A Codice greater than 0 means a document of this type already exists for the record. That
      ' choice decides between replacing and creating.
      Dim DocumentoContrManutenAttr As FunzioniDocumentale.DocumentProperty = FunzDoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, ContrManutenAttr.Chiave, TipoDocumento)
      If DocumentoContrManutenAttr.Codice > 0 Then
        ' The existing document row is kept and only its file is replaced from the temporary path.
        ' The omitted optional arguments take their defaults.
        ChiaveDocumento = FunzDoc.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocumentoContrManutenAttr.Codice, IndirizzoFileTemporaneo, , , , NomeFileDoc, FunzioniDocumentale.TipoPercorso.Database)
        If Not ChiaveDocumento > 0 Then
          Throw New Exception("er_SovraScriviFile")
        End If
      Else
        Dim NomeDoc As String = "CM_" & ContrManutenAttr.CodiceProdotto & "_" & ContrManutenAttr.Chiave
        ' DataInizio is read as an eight-digit yyyyMMdd value and shown as dd/MM/yyyy. Any other
        ' form makes ParseExact throw, and the method returns 0.
        Dim DescrizioneDoc As String = "Scheda Controllo/Manutenzione " & ContrManutenAttr.CodiceProdotto & " del " & Date.ParseExact(CStr(ContrManutenAttr.DataInizio), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
        ' The new document is tied to the record key and to the context "CONTRMANUTENATTREZZO"
        ' with the original string key. The current user and DataInizio are stored with it.
        ChiaveDocumento = FunzDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileDoc, IndirizzoFileTemporaneo, ContrManutenAttr.Chiave,
                              DescrizioneDoc, TipoDocumento, NomeDoc,
                              "CONTRMANUTENATTREZZO", ChiaveContrManuten, Login.Utente, 1, "pdf", ContrManutenAttr.DataInizio, FunzioniDocumentale.TipoPercorso.Database)

        If Not ChiaveDocumento > 0 Then
          Throw New Exception("er_SalvaFile")
        End If

        ' Carica filtri del documento
        If Not FunzDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDocumento, "", ContrManutenAttr.CodiceProdotto) Then
          ' Filters are set only for a newly created document. An overwritten document keeps the
          ' filters it already has.
          Throw New Exception("er_SettaFiltriRicercaDocumento")
        End If
      End If

      Return ChiaveDocumento

    Catch ex As Exception
      ' Only logs the error. Any rows written so far stay in the caller's transactions, so the
      ' caller must act on the 0 result.
      Utility.LogRecord(ex, Login.Utente)
      Return 0
    End Try
  End Function


#Region "Aggiorna avanzamento lavorazione esterna"

  ''' <summary>
  ''' Looks up the record with no outcome (ESITO empty) that is linked to the given order and order
  ''' line. It then sets the equipment state and progress according to TipoDDT. Finding no record is
  ''' not an error and returns True.
  ''' </summary>
  Public Function AggiornaAvanzLavEstDaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal TipoDDT As String) As Boolean
    Try
      Dim DatiContrMan As New ContrManutenAttrezzatura()

      ' The keys are integers and are concatenated without quotes. ESITO='' skips records that
      ' already have an outcome.
      Dim SelectStr As String = "SELECT * FROM dt_attr_coman WHERE ESITO=''"
      SelectStr += " AND CHIAVEORDINELAVEST=" & ChiaveOrdine
      SelectStr += " AND CHIAVERIGAORDINELAVEST=" & ChiaveRigaOrdine

      Dim Comando As OdbcCommand = Nothing
      ' The command joins the caller's transaction only when one is passed, so it reads within
      ' that same transaction.
      If DBdataTran Is Nothing Then Comando = New OdbcCommand(SelectStr, DBdata) Else Comando = New OdbcCommand(SelectStr, DBdata, DBdataTran)
      Dim AdapterContrMan As New OdbcDataAdapter(Comando)
      Dim TabellaContrMan As DataTable = New DataTable()
      AdapterContrMan.Fill(TabellaContrMan)

      ' If several rows match, the last one read wins. With no rows, the new empty instance stays
      ' and the Chiave test below skips the update.
      For Each Record As Data.DataRow In TabellaContrMan.Rows
        DatiContrMan = RiempiStrutturaContrManutenAttrezzatura(Record)
      Next
      If DatiContrMan.Chiave > 0 Then

        ' These defaults apply when TipoDDT is neither "TRASPORTO" nor "FORNITORE" (the comparison
        ' is case-sensitive). The state also stays Disponibile for a TRASPORTO record whose
        ' TipoControllo is none of the four external kinds.
        Dim NuovoStato As StatoAttrezzatura = StatoAttrezzatura.Disponibile
        Dim NuovoAvanzamento As AvanzamentoLavorazioneEsterna = AvanzamentoLavorazioneEsterna.Nessuno
        ' On "TRASPORTO" the equipment goes out for processing. The state becomes the "In..."
        ' value matching the control type, and progress becomes InLavorazioneEst.
        If TipoDDT = "TRASPORTO" Then
          Select Case DatiContrMan.TipoControllo
            Case TipoContrManutenAttrezzatura.ControlloEsternoOrdinario : NuovoStato = StatoAttrezzatura.InControlloEsternoOrdinario
            Case TipoContrManutenAttrezzatura.ControlloEsternoStraordinario : NuovoStato = StatoAttrezzatura.InControlloEsternoStraordinario
            Case TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria : NuovoStato = StatoAttrezzatura.InManutenzioneEsternaOrdinario
            Case TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria : NuovoStato = StatoAttrezzatura.InManutenzioneEsternaStraordinario
          End Select
          NuovoAvanzamento = AvanzamentoLavorazioneEsterna.InLavorazioneEst
        ElseIf TipoDDT = "FORNITORE" Then
          ' On "FORNITORE" the equipment is back from the supplier. It is marked NonDisponibile
          ' and Rientrato.
          NuovoStato = StatoAttrezzatura.NonDisponibile
          NuovoAvanzamento = AvanzamentoLavorazioneEsterna.Rientrato
        End If

        ' Every other field is passed back exactly as read, so only progress and state change.
        If Not ModificaContrManutenAttrezzatura(DBdata, DBdataTran, DatiContrMan.Chiave, DatiContrMan.TipoControllo, DatiContrMan.Descrizione, DatiContrMan.DataInizio, DatiContrMan.DipendenteInizio, DatiContrMan.Fornitore, DatiContrMan.DataConsegnaRichiesta, NuovoAvanzamento, NuovoStato, True) Then
          Throw New Exception("er_ModificaContrManutenAttrezzatura")
        End If
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Undoes the external-processing link when an order line is deleted. The linked record goes back
  ''' to the matching "Necessita..." state with progress Nessuno. It is then detached from the
  ''' order, and its link in dt_legamipass is removed. Unlike the DDT version, this lookup ignores
  ''' ESITO.
  ''' </summary>
  Public Function AggiornaAvanzLavEstDaEliminaRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer) As Boolean
    Try
      Dim DatiContrMan As New ContrManutenAttrezzatura()

      Dim SelectStr As String = "SELECT * FROM dt_attr_coman"
      SelectStr += " WHERE CHIAVEORDINELAVEST=" & ChiaveOrdine
      SelectStr += " AND CHIAVERIGAORDINELAVEST=" & ChiaveRigaOrdine

      Dim Comando As OdbcCommand = Nothing
      If DBdataTran Is Nothing Then Comando = New OdbcCommand(SelectStr, DBdata) Else Comando = New OdbcCommand(SelectStr, DBdata, DBdataTran)
      Dim AdapterContrMan As New OdbcDataAdapter(Comando)
      Dim TabellaContrMan As DataTable = New DataTable()
      AdapterContrMan.Fill(TabellaContrMan)

      For Each Record As Data.DataRow In TabellaContrMan.Rows
        DatiContrMan = RiempiStrutturaContrManutenAttrezzatura(Record)
      Next
      If DatiContrMan.Chiave > 0 Then

        ' Progress always returns to Nessuno. The state stays Disponibile when TipoControllo is
        ' not one of the four external kinds.
        Dim NuovoStato As StatoAttrezzatura = StatoAttrezzatura.Disponibile
        Dim NuovoAvanzamento As AvanzamentoLavorazioneEsterna = AvanzamentoLavorazioneEsterna.Nessuno
        Select Case DatiContrMan.TipoControllo
          Case TipoContrManutenAttrezzatura.ControlloEsternoOrdinario : NuovoStato = StatoAttrezzatura.NecessitaControlloEsternoOrdinario
          Case TipoContrManutenAttrezzatura.ControlloEsternoStraordinario : NuovoStato = StatoAttrezzatura.NecessitaControlloEsternoStraordinario
          Case TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria : NuovoStato = StatoAttrezzatura.NecessitaManutenzioneEsternaOrdinario
          Case TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria : NuovoStato = StatoAttrezzatura.NecessitaManutenzioneEsternaStraordinario
        End Select

        If Not ModificaContrManutenAttrezzatura(DBdata, DBdataTran, DatiContrMan.Chiave, DatiContrMan.TipoControllo, DatiContrMan.Descrizione, DatiContrMan.DataInizio, DatiContrMan.DipendenteInizio, DatiContrMan.Fornitore, DatiContrMan.DataConsegnaRichiesta, NuovoAvanzamento, NuovoStato, True) Then
          Throw New Exception("er_ModificaContrManutenAttrezzatura")
        End If

        ' Zero keys detach the record from the order and its line. After this, the DDT lookup by
        ' order and line no longer finds it.
        If Not CollegaContrManutenOrdineContoLavoro(DBdata, DBdataTran, DatiContrMan.Chiave, 0, 0) Then
          Throw New Exception("er_CollegaContrManutenOrdineContoLavoro")
        End If

        Dim FunzLegami As New FunzioniLegami(Login)
        ' A result of zero or less counts as failure. The method then returns False, while the
        ' state and order-key updates already made remain in the caller's transaction.
        If FunzLegami.EliminaLegame(DBdata, DBdataTran, "dt_legamipass", CStr(DatiContrMan.Chiave), "CMAT", FunzioniLegami.TipiLegami.Entrambi, "", "ORDINECONTOLAVORO", FunzioniLegami.FiltroLegame.Uguaglianza, False) <= 0 Then
          Throw New Exception("Er_EliminaLegame_CMAT_ORDINECONTOLAVORO")
        End If
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function
#End Region

#Region "Blocco Controllo/Manutenzione"

  ''' <summary>
  ''' Standalone lock: runs the inner lock in its own transaction, so the lock is committed and seen
  ''' by other sessions only if it succeeds.
  ''' </summary>
  Public Function BloccaRecordContrManutenAttrezzatura(ByVal ChiaveContrManuten As Integer) As Boolean
    Dim DBData As New OdbcConnection

    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      If Not BloccaRecordContrManutenAttrezzatura(DBData, DBDataTran, ChiaveContrManuten) Then
        Throw New Exception("er_BloccaRecordOrdineProduzione")
      End If

      DBDataTran.Commit()
      DBData.Close()

      Return True
    Catch ex As Exception

      ' Rollback runs only if BeginTransaction was reached. If Open fails, DBDataTran is still
      ' Nothing.
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      ' The Finally block closes the connection on every path, including a failed Open.
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns True if the record is already locked by anyone, without taking the lock. So True does
  ''' not prove that this session holds it. ImpostaModalitaContrManutenAttrezzatura checks the owner
  ''' before relying on this.
  ''' </summary>
  Public Function BloccaRecordContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer) As Boolean
    Try
      Dim StrutturaRicerca As New Collections.Specialized.StringCollection
      StrutturaRicerca.Add("CHIAVE=" & ChiaveContrManuten)
      Dim rl As RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrutturaRicerca, "dt_attr_coman", True)
      If Not rl.isLock Then
        ' The lock is tagged with the program name "GestioneAttrezzature". The unlock filter
        ' matches on that same name in PRGINUSE.
        If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_attr_coman", StrutturaRicerca, True, "SessionID", "GestioneAttrezzature", True) Then
          Throw New Exception("er_BloccaRecord")
        End If
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Standalone unlock in its own transaction. SessionID keeps the inner overload's sentinel
  ''' default.
  ''' </summary>
  Public Function SbloccaRecordContrManutenAttrezzatura(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Dim DBData As New OdbcConnection

    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      If Not SbloccaRecordContrManutenAttrezzatura(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
        Throw New Exception("er_SbloccaRecordContrManutenAttrezzatura")
      End If

      DBDataTran.Commit()
      DBData.Close()

      Return True
    Catch ex As Exception

      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False

    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Releases every dt_attr_coman lock of this module that matches the user filter, not one
  ''' particular record. Passing False to DBRecordLock means release.
  ''' </summary>
  Public Function SbloccaRecordContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
    Try
      Dim ListaRicerca As New Collections.Specialized.StringCollection
      If SbloccaInteroLogin Then
        ' A prefix match on IDLogin frees the locks of every session opened by this login.
        ListaRicerca.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
      Else
        ' The literal "SessionID" stands for the current session. Any other value names a specific
        ' session whose locks are freed.
        If SessionID = "SessionID" Then
          ListaRicerca.Add("USERINUSE='" & Login.SessionID & "'")
        Else
          ListaRicerca.Add("USERINUSE='" & SessionID & "'")
        End If
      End If
      ' Limits the release to locks taken by this module, so locks held by other programs are left
      ' in place.
      ListaRicerca.Add("PRGINUSE='GestioneAttrezzature'")
      If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_attr_coman", ListaRicerca, False, "SessionID", "GestioneAttrezzature", True) Then
        Throw New Exception("er_DBRecordLock")
      End If

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Blocca il record contrMan se il record risulta libero
  ''' restituisce la modalità in cui è aperta la scheda
  ''' </summary>
  ''' <param name="ChiaveContrManuten">chiave controllo-manutenzione</param>
  ''' <param name="ModalitaDaImpostare">OPZIONALE, permette di intervenire sul blocco del record </param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ImpostaModalitaContrManutenAttrezzatura(ByVal ChiaveContrManuten As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
    ' Standalone version with its own transaction. On failure it returns Nothing, which becomes
    ' the default value of ModalitaScheda.
    Dim DBData As New OdbcConnection
    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      Dim modalita As ModalitaScheda = ImpostaModalitaContrManutenAttrezzatura(DBData, DBDataTran, ChiaveContrManuten, RecordLock, ModalitaDaImpostare)

      DBDataTran.Commit()
      DBData.Close()

      Return modalita
    Catch ex As Exception
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Blocca il record contrMan se il record risulta libero
  ''' restituisce la modalità in cui è aperta la scheda
  ''' </summary>
  ''' <param name="ChiaveContrManuten">chiave controllo-manutenzione</param>
  ''' <param name="ModalitaDaImpostare">OPZIONALE, permette di intervenire sul blocco del record </param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ImpostaModalitaContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
    ' Decides whether the form opens for editing or read-only, and returns the current lock state
    ' through RecordLock. Lock held by this session: Modifica unless "visualizza" is asked and the
    ' release works. Lock held by another session: Visualizza. Free record: locked and Modifica
    ' only when "modifica" is asked.
    Try
      Dim ModalitaApertura As ModalitaScheda = Nothing

      Dim StrutturaRicerca As New Collections.Specialized.StringCollection
      StrutturaRicerca.Add("CHIAVE=" & ChiaveContrManuten)
      ' RecordLock is assigned before any branch, so the caller sees who holds the lock even when
      ' the answer is Visualizza.
      RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrutturaRicerca, "dt_attr_coman", True)
      If RecordLock.isLock Then
        ' Record lockato dall'utente loggato
        If RecordLock.UserCode = Login.SessionID Then
          ' Asking to view releases all of this session's locks in the module, not only this
          ' record's.
          If ModalitaDaImpostare.ToLower = "visualizza" Then
            If SbloccaRecordContrManutenAttrezzatura(DBdata, DBdataTran, False, "SessionID") Then
              ModalitaApertura = ModalitaScheda.Visualizza
            Else
              ' If the release fails, the lock is still held, so the form stays editable.
              ModalitaApertura = ModalitaScheda.Modifica
            End If
          Else
            ModalitaApertura = ModalitaScheda.Modifica
          End If
          ' Record lockato da un altro utente
        Else
          ModalitaApertura = ModalitaScheda.Visualizza
        End If
      Else
        ' The match ignores case. An empty ModalitaDaImpostare opens a free record read-only
        ' without locking it.
        If ModalitaDaImpostare.ToLower = "modifica" Then
          If BloccaRecordContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveContrManuten) Then
            ModalitaApertura = ModalitaScheda.Modifica
          Else
            ' Impossibile lockare il record
            ModalitaApertura = ModalitaScheda.Visualizza
          End If
        Else
          ' Record libero ma si vuole aprire in modalità visualizza
          ModalitaApertura = ModalitaScheda.Visualizza
        End If
      End If

      Return ModalitaApertura

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      ' An error yields the default ModalitaScheda value. RecordLock keeps whatever was assigned
      ' before the failure.
      Return Nothing
    End Try
  End Function
#End Region

#Region "Note"

  ''' <summary>
  ''' Crea la struttura e richiama la funzione per prelevare le note
  ''' </summary>
  ''' <param name="ChiaveContrManuten">Chiave controllo-manutenzione a cui sono legate le note</param>
  ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note/nota  (RichSimple: rich text per winform, Html: Html)</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaNoteContrManuten(ByVal ChiaveContrManuten As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    ' Reads notes on a fresh connection with no transaction and always closes it.
    Dim DBData As New OdbcConnection

    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      Dim NoteContrMan As ArrayList = RecuperaNoteContrManuten(DBData, Nothing, ChiaveContrManuten, ModalitaRestituzione)
      DBData.Close()
      Return NoteContrMan

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Overload for callers that hold an open connection but no transaction.
  ''' </summary>
  Public Function RecuperaNoteContrManuten(ByRef DBdata As OdbcConnection, ByVal ChiaveContrManuten As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try
      Return RecuperaNoteContrManuten(DBdata, Nothing, ChiaveContrManuten, ModalitaRestituzione)

    Catch ex As Exception

      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    End Try
  End Function

  ''' <summary>
  ''' Returns every note of the record as an ArrayList in the format chosen by ModalitaRestituzione.
  ''' It filters on CHIAVECONTRMANUTEN and also fetches position, report flag, author and insertion
  ''' date.
  ''' </summary>
  Public Function RecuperaNoteContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer, ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
    Try

      Dim FunzComm As New FunzioniCommenti(Login)
      Dim StrutturaWhere As New Collections.Specialized.StringCollection

      StrutturaWhere.Add("CHIAVECONTRMANUTEN=" & ChiaveContrManuten)

      Dim StrutturaRicerca As New Collections.Specialized.StringCollection
      StrutturaRicerca.Add("POSIZIONE")
      StrutturaRicerca.Add("RIPORTASUREPORT")
      StrutturaRicerca.Add("PWINUSER")
      StrutturaRicerca.Add("PWINDATE")

      Return FunzComm.PrelevaNote(DBdata, DBdataTran, "dt_attr_coman_note", ModalitaRestituzione, StrutturaWhere, StrutturaRicerca, True)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Crea la struttura e chiama la funzione per prelevare le nota
  ''' </summary>
  ''' <param name="ChiaveNota">Chiave della nota</param>
  ''' <param name="ModalitaRestituzione"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RecuperaNotaContrManuten(ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
    ' Reads one note on its own connection. The default format is Html.
    Dim DBData As New OdbcConnection

    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      Dim Nota As FunzioniCommenti.Nota = RecuperaNotaContrManuten(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
      DBData.Close()
      Return Nota

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing

    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Connection-only overload. The read runs outside any transaction.
  ''' </summary>
  Public Function RecuperaNotaContrManuten(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
    Try
      Return RecuperaNotaContrManuten(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Fetches a single note by its own CHIAVE, not by the record key, with the same extra columns as
  ''' the list version.
  ''' </summary>
  Public Function RecuperaNotaContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
    Try
      Dim FunzComm As New FunzioniCommenti(Login)
      Dim StrutturaWhere As New Collections.Specialized.StringCollection
      StrutturaWhere.Add("CHIAVE=" & ChiaveNota)

      Dim StrutturaRicerca As New Collections.Specialized.StringCollection
      StrutturaRicerca.Add("POSIZIONE")
      StrutturaRicerca.Add("RIPORTASUREPORT")
      StrutturaRicerca.Add("PWINUSER")
      StrutturaRicerca.Add("PWINDATE")

      Return FunzComm.PrelevaNota(DBdata, DBdataTran, "dt_attr_coman_note", ModalitaRestituzione, StrutturaWhere, StrutturaRicerca, True)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Standalone insert. It commits only when the returned key is positive; otherwise it rolls back
  ''' and returns 0.
  ''' </summary>
  Public Function InserisciNotaContrManuten(ByVal ChiaveContrManuten As Integer, ByVal Nota As String,
                                ByVal Posizione As String, ByVal RiportaNotaSuReport As Boolean) As Integer
    Dim DBData As New OdbcConnection

    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      Dim nuovaNota As Integer = InserisciNotaContrManuten(DBData, DBDataTran, ChiaveContrManuten, Nota, Posizione, RiportaNotaSuReport)

      If Not nuovaNota > 0 Then
        Throw New Exception("er_InserisciNotaContrManuten")
      End If
      DBDataTran.Commit()
      DBData.Close()
      Return nuovaNota

    Catch ex As Exception

      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return 0

    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Crea la struttura e richiama la funzione per inserire una nuova nota
  ''' </summary>
  ''' <param name="ChiaveContrManuten">Chiave controllo-manutenzione a cui è legata la nota</param>
  ''' <param name="Nota">Testo della nota</param>
  ''' <param name="Posizione">Posizione della nota</param>
  ''' <param name="RiportaSuReport">True se la nota deve essere riportata su report</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function InserisciNotaContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer, ByVal Nota As String,
                                ByVal Posizione As String, ByVal RiportaSuReport As Boolean) As Integer
    ' Builds the column map for a new note linked to the record and returns the new note's key, or
    ' 0. The note text is passed apart from the column map.
    Try
      Dim FunzComm As New FunzioniCommenti(Login)
      Dim campi As New Hashtable
      campi.Add("CHIAVECONTRMANUTEN", ChiaveContrManuten)
      campi.Add("POSIZIONE", Posizione)
      ' The flag is stored as the text "true" or "false".
      campi.Add("RIPORTASUREPORT", RiportaSuReport.ToString.ToLower)
      ' l'utente loggato
      campi.Add("PWINUSER", Login.Utente)
      ' The invariant culture keeps the timestamp in yyyy-MM-dd HH:mm:ss whatever the thread's
      ' culture is.
      campi.Add("PWINDATE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

      Dim ChiaveNuovaNota As Integer = FunzComm.InserisciNuovoCommento(DBdata, DBdataTran, "dt_attr_coman_note", campi, Nota, True)

      If Not ChiaveNuovaNota > 0 Then
        Throw New Exception("er_InserisciNuovoCommento")
      End If

      Return ChiaveNuovaNota

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Modifica una nota di questo record
  ''' </summary>
  ''' <param name="ChiaveNota">Chiave della nota</param>
  ''' <param name="Nota">Testo della nota</param>
  ''' <param name="Posizione">Posizione della nota</param>
  ''' <param name="RiportaNotaSuReport">True se la nota deve essere riportata su report</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ModificaNotaContrManuten(ByVal ChiaveNota As Integer, ByVal Nota As String,
                                 ByVal Posizione As String, ByVal RiportaNotaSuReport As Boolean) As Boolean
    ' Standalone edit. It calls the overload taking a connection and transaction, commits on True
    ' and rolls back on False or on error.
    Dim DBData As New OdbcConnection

    Dim DBDataTran As OdbcTransaction = Nothing
    Try
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBDataTran = DBData.BeginTransaction()

      If Not ModificaNotaContrManuten(DBData, DBDataTran, ChiaveNota, Nota, Posizione, RiportaNotaSuReport) Then
        Throw New Exception("er_ModificaNotaRigaContrManuten")
      End If

      DBDataTran.Commit()
      DBData.Close()
      Return True
    Catch ex As Exception
      If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

#End Region

End Class
