' Reads, creates and numbers work-order headers stored in dt_ordter_head, and copies notes onto
' new headers from the purchase causal and from the supplier. Most operations come in pairs: an
' outer overload opens its own ODBC connection on Login.DBAziendaString (and a transaction when it
' writes), and an inner overload does the work on the caller's connection and transaction without
' committing. The outer overload commits only when the inner one reports success, and rolls back
' otherwise. Reading goes from the query, through a DataTable, to
' RiempiStrutturaTestataOrdineContoLavoro, which maps one row into a TestataOrdineContoLavoro.
' Errors are logged with Utility.LogRecord against Login.Utente and turned into Nothing, False or
' -1 instead of being thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro


#Region " Testata "
    ''' <summary>
    ''' Restituisce la struttura RecuperaTestataOrdineContoLavoro popolata a partire dal corrente elemento del DataSet
    ''' </summary>
    ''' <param name="RigheDati">riga dati</param>
    ''' <returns>TestataOrdineContoLavoro</returns>
    Private Function RiempiStrutturaTestataOrdineContoLavoro(ByVal RigheDati As IEnumerator(Of System.Data.DataRow)) As TestataOrdineContoLavoro
        ' Maps the row the enumerator is positioned on into a new TestataOrdineContoLavoro, so the
        ' caller must have called MoveNext first or Current is not valid. Most columns are copied
        ' straight across. The coded text columns (order type, the three progress states and the
        ' sending state) are trimmed and translated into enumerations. Any failure, such as a
        ' missing column or a value that cannot be converted to its property's type, is logged and
        ' makes the function return Nothing instead of a partly filled record.
        Try

            ' A new record is built on every call, so nothing carries over from rows mapped
            ' earlier.
            Dim RecordTestataOrdineContoLavoro As New TestataOrdineContoLavoro

            RecordTestataOrdineContoLavoro.Chiave = RigheDati.Current("CHIAVE")
            RecordTestataOrdineContoLavoro.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            RecordTestataOrdineContoLavoro.DataOrdine = RigheDati.Current("DATAORDINE")

            ' The & "" turns a null column into an empty string before Trim, so a null or unknown
            ' code falls to Case Else and the order is treated as Lavorazione. For example, " M "
            ' trims to "M" and gives Montaggio. This comparison is case-sensitive, unlike the
            ' progress columns below, which are upper-cased first.
            Select Case (RigheDati.Current("TIPOORDINE") & "").trim
                Case "L"
                    RecordTestataOrdineContoLavoro.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione
                Case "M"
                    RecordTestataOrdineContoLavoro.TipoOrdine = TipoOrdineContoLavoroAAA.Montaggio
                Case "N"
                    RecordTestataOrdineContoLavoro.TipoOrdine = TipoOrdineContoLavoroAAA.Manutenzione
                Case Else
                    RecordTestataOrdineContoLavoro.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione
            End Select

            ' These columns are assigned as they come from the row, with no blank or null
            ' handling, so their conversion rests on the type of each target property.
            RecordTestataOrdineContoLavoro.Fornitore = RigheDati.Current("CODICEFORNITORE")
            RecordTestataOrdineContoLavoro.Causale = RigheDati.Current("CAUSALE")
            RecordTestataOrdineContoLavoro.Valuta = RigheDati.Current("VALUTA")
            RecordTestataOrdineContoLavoro.ModalitaConsegna = RigheDati.Current("MODALITACONSEGNA")
            RecordTestataOrdineContoLavoro.ModalitaSpedizione = RigheDati.Current("MODALITASPEDIZIONE")
            RecordTestataOrdineContoLavoro.ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO")
            RecordTestataOrdineContoLavoro.Vettore = RigheDati.Current("VETTORE")
            RecordTestataOrdineContoLavoro.Vettore2 = RigheDati.Current("VETTORE2")
            RecordTestataOrdineContoLavoro.IndirizzoPartenza = RigheDati.Current("INDIRIZZOPARTENZA")
            RecordTestataOrdineContoLavoro.IndirizzoAltElementoAssociato = RigheDati.Current("INDIRIZZOALTELEMENTOASSOCIATO")
            RecordTestataOrdineContoLavoro.IndirizzoAltIndirizzoAssociato = RigheDati.Current("INDIRIZZOALTINDIRIZZOASSOCIATO")
            RecordTestataOrdineContoLavoro.DataCreazione = RigheDati.Current("DATACREAZIONE")
            RecordTestataOrdineContoLavoro.Riferimenti = RigheDati.Current("RIFERIMENTI")
            RecordTestataOrdineContoLavoro.UserCreazione = RigheDati.Current("USERCREAZIONE")

            ' OpzioneIBAN starts as False, and the column is read only when it holds non-blank
            ' text, so a null or empty value never reaches the Boolean conversion.
            RecordTestataOrdineContoLavoro.OpzioneIBAN = False
            If (RigheDati.Current("OPZIONEIBAN") & "").trim <> "" Then RecordTestataOrdineContoLavoro.OpzioneIBAN = RigheDati.Current("OPZIONEIBAN")

            RecordTestataOrdineContoLavoro.Banca = RigheDati.Current("BANCA")
            RecordTestataOrdineContoLavoro.FaseLavorazione = RigheDati.Current("FASELAVORAZIONE")
            RecordTestataOrdineContoLavoro.Magazzino = RigheDati.Current("MAGAZZINO")
            RecordTestataOrdineContoLavoro.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RecordTestataOrdineContoLavoro.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
            RecordTestataOrdineContoLavoro.DataConsegnaReale = RigheDati.Current("DATACONSEGNAREALE")
            RecordTestataOrdineContoLavoro.Stampato = RigheDati.Current("STAMPATO")
            ' The sending-state code is normalised (null to empty, trimmed, upper-cased), and its
            ' translation into the enumeration is left to FunzioniDocumentale, which also receives
            ' Login and Utility.
            RecordTestataOrdineContoLavoro.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current("INVIATO") & "").ToString.Trim.ToUpper)
            RecordTestataOrdineContoLavoro.TotaleOrdine = RigheDati.Current("TOTALEORDINE")

            ' Progress codes are upper-cased, so "p" and "P" both give Parziale. A code other than
            ' N, P or C has no Case Else and leaves AvanzamentoBollettazione with the value the
            ' new record started with. The same rule holds for the invoicing and transport
            ' progress below.
            Select Case (RigheDati.Current("AVANZAMENTOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RecordTestataOrdineContoLavoro.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    RecordTestataOrdineContoLavoro.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    RecordTestataOrdineContoLavoro.AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Completata
            End Select

            RecordTestataOrdineContoLavoro.TotaleBollettato = RigheDati.Current("TOTALEBOLLETTATO")

            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RecordTestataOrdineContoLavoro.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    RecordTestataOrdineContoLavoro.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    RecordTestataOrdineContoLavoro.AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Completata
            End Select

            RecordTestataOrdineContoLavoro.TotaleFatturato = RigheDati.Current("TOTALEFATTURATO")
            RecordTestataOrdineContoLavoro.TotaleAcconto = RigheDati.Current("TOTALEACCONTO")
            RecordTestataOrdineContoLavoro.ChiaviDDTTrasportoCollegate = RigheDati.Current("CHIAVIDDTTRASPORTOCOLLEGATE")

            Select Case (RigheDati.Current("AVANZAMENTOTRASPORTO") & "").ToString.Trim.ToUpper
                Case "N"
                    RecordTestataOrdineContoLavoro.AvanzamentoTrasporto = AvanzamentoOrdineContoLavoro.NonIniziata
                Case "P"
                    RecordTestataOrdineContoLavoro.AvanzamentoTrasporto = AvanzamentoOrdineContoLavoro.Parziale
                Case "C"
                    RecordTestataOrdineContoLavoro.AvanzamentoTrasporto = AvanzamentoOrdineContoLavoro.Completata
            End Select

            RecordTestataOrdineContoLavoro.TotaleAMagazzino = RigheDati.Current("TOTALEAMAGAZZINO")
            RecordTestataOrdineContoLavoro.ContattoRifFornitore = RigheDati.Current("CONTATTORIFFORNITORE")
            RecordTestataOrdineContoLavoro.ContattoRiFSpedizione = RigheDati.Current("CONTATTORIFSPEDIZIONE")
            RecordTestataOrdineContoLavoro.Revisione = RigheDati.Current("REVISIONE")
            RecordTestataOrdineContoLavoro.PreparatoUser = RigheDati.Current("PREPARATOUSER")
            RecordTestataOrdineContoLavoro.PreparatoData = RigheDati.Current("PREPARATODATA")
            RecordTestataOrdineContoLavoro.ApprovatoUser = RigheDati.Current("APPROVATOUSER")
            RecordTestataOrdineContoLavoro.ApprovatoData = RigheDati.Current("APPROVATODATA")
            RecordTestataOrdineContoLavoro.Imballi = RigheDati.Current("IMBALLI")
            RecordTestataOrdineContoLavoro.EsenzioneIVA = RigheDati.Current("ESENZIONEIVA")
            RecordTestataOrdineContoLavoro.ContrattoRiferimento = RigheDati.Current("CONTRATTORIFERIMENTO")
            RecordTestataOrdineContoLavoro.StatoApprovazione = RigheDati.Current("STATOAPPROVAZIONE")
            RecordTestataOrdineContoLavoro.DataDecorrenzaPagamento = RigheDati.Current("DATADECORRENZAPAGAMENTO")


            Return RecordTestataOrdineContoLavoro

        Catch ex As Exception

            ' Errors are logged rather than propagated, so callers detect a failed mapping only
            ' through the Nothing result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Recupera le informazioni di un ordine di conto lavoro
    ''' </summary>
    ''' <param name="Chiave">Key</param>
    ''' <returns>TestataOrdineContoLavoro</returns>
    Public Function RecuperaTestataOrdineContoLavoro(ByVal Chiave As Integer) As TestataOrdineContoLavoro

        ' Overload that opens its own connection on the company database and reads without a
        ' transaction. The connection is created outside the Try so that the Finally can close it
        ' whatever happens.
        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Delegates to the three-argument overload with Nothing as the transaction, which then
            ' builds its command without one.
            Dim RecordOrdini As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return RecordOrdini

        Catch ex As Exception

            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Closes the connection when Open or the read threw, since the explicit Close above is
            ' skipped on error.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Recupera le informazioni di un ordine di conto lavoro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="Chiave">Key</param>
    ''' <returns>TestataOrdineContoLavoro</returns>
    Public Function RecuperaTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataOrdineContoLavoro

        ' Overload for callers that already hold an open connection but no transaction. It neither
        ' opens nor closes DBdata, which stays owned by the caller.
        Try

            Return RecuperaTestataOrdineContoLavoro(DBdata, Nothing, Chiave)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Recupera le informazioni di un ordine di conto lavoro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="Chiave">Key</param>
    ''' <returns>TestataOrdineContoLavoro</returns>
    Public Function RecuperaTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataOrdineContoLavoro

        ' Reads the header with the given key, restricted to rows whose DITTA is null, empty or
        ' equal to the current company. If no row matches, the loop never runs and the method
        ' returns the freshly created empty record, not Nothing. Nothing comes back only on an
        ' exception, including a failed mapping of a row. If several rows matched, each is mapped
        ' in turn and the last one wins.
        Try

            Dim RecordTestataOrdineContoLavoro As New TestataOrdineContoLavoro
            ' The key is an Integer and is concatenated into the text, so Chiave 42 gives "... AND
            ' CHIAVE=42". Only the company code goes through the positional ? placeholder.
            Dim strSQL As String = "SELECT * FROM dt_ordter_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim DBcommand As OdbcCommand = Nothing

            ' A command run on a connection that has an open transaction must be bound to that
            ' transaction, so it is passed only when the caller supplied one.
            If DBdataTran Is Nothing Then
                DBcommand = New OdbcCommand(strSQL, DBdata)
            Else
                DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name, so this single AddWithValue fills
            ' the only ?. Login.Azienda & "" turns a Nothing company code into an empty string.
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim Dreader As OdbcDataAdapter = New OdbcDataAdapter(DBcommand)
            Dim TestataOrdine As New DataTable
            ' Fill uses the caller's connection as it is; the connection is already open here.
            Dreader.Fill(TestataOrdine)
            Dim RigheTestata As IEnumerator = TestataOrdine.Rows.GetEnumerator
            ' Each MoveNext positions the enumerator on the next row, and the mapper reads that
            ' row through Current.
            While RigheTestata.MoveNext
                RecordTestataOrdineContoLavoro = RiempiStrutturaTestataOrdineContoLavoro(RigheTestata)
            End While

            Return RecordTestataOrdineContoLavoro

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Setta il contatore di un determinato doc
    ''' </summary>
    ''' <param name="NumeroOrdineContoLavoro">NumeroOrdineContoLavoro</param>
    ''' <param name="AnnoContatore">AnnoContatore</param>
    ''' <returns>Boolean</returns>
    Public Function SettaContatoreNumeroOrdineContoLavoro(ByVal NumeroOrdineContoLavoro As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean

        ' Entry point for updating the order-number counter. It opens a connection, starts a
        ' transaction, delegates to the overload below and commits only when that overload returns
        ' True. A False result is turned into an exception so that the same Catch path rolls back,
        ' logs and returns False.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The counter update runs inside this one transaction, so a failure rolls back
            ' whatever the delegated call already wrote.
            DBdataTran = DBdata.BeginTransaction

            If SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdineContoLavoro, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so rollback is attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Setta il contatore di un determinato doc
    ''' </summary>
    ''' <param name="NumeroOrdineContoLavoro">NumeroOrdineContoLavoro</param>
    ''' <param name="AnnoContatore">AnnoContatore</param>
    ''' <returns>Boolean</returns>
    Public Function SettaContatoreNumeroOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOrdineContoLavoro As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean

        ' Works inside the caller's connection and transaction and never commits or rolls back. It
        ' passes all inputs unchanged to FunzioniPegasoWeb.SettaContatoreNumeroDoc and turns a
        ' False result, or any exception, into a logged False so that the caller can roll back.
        Try

            Dim objPW As New FunzioniPegasoWeb(Login)
            If objPW.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroOrdineContoLavoro, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sblocca il contatore
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">SbloccaInteroLogin</param>
    ''' <returns>True/False</returns>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        ' Releases the counter using the same open, transaction, delegate and commit pattern as
        ' the counter update. SessionID defaults to the literal text "SessionID" when the caller
        ' omits it.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")

            ' The commit is reached only when the delegated release returned True.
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
    ''' Sblocca il contatore
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="SbloccaInteroLogin">SbloccaInteroLogin</param>
    ''' <returns>True/False</returns>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        ' Delegates to FunzioniPegasoWeb.SbloccaContatore, passing an empty string as the last
        ' argument. The transaction remains the caller's to commit or roll back.
        Try

            Dim objPW As New FunzioniPegasoWeb(Login)
            If objPW.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") = False Then Throw New Exception("er_SbloccaContatore")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Crea la testata dell'ordine di conto lavoro
    ''' </summary>
    ''' <param name="NumeroOrdine">NumeroOrdine</param>
    ''' <param name="DataOrdine">DataOrdine</param>
    ''' <param name="TipoOrdine">TipoOrdine</param>
    ''' <param name="Fornitore">Fornitore</param>
    ''' <param name="Causale">Causale</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="ModalitaSpedizione">ModalitaSpedizione</param>
    ''' <param name="ModalitaPagamento">ModalitaPagamento</param>
    ''' <param name="Vettore">Vettore</param>
    ''' <param name="Vettore2">Vettore2</param>
    ''' <param name="IndirizzoPartenza">IndirizzoPartenza</param>
    ''' <param name="IndirizzoAltElementoAssociato">IndirizzoAltElementoAssociato</param>
    ''' <param name="IndirizzoAltIndirizzoAssociato">IndirizzoAltIndirizzoAssociato</param>
    ''' <param name="Riferimenti">Riferimenti</param>
    ''' <param name="OpzioneIBAN">OpzioneIBAN</param>
    ''' <param name="Banca">Banca</param>
    ''' <param name="FaseLavorazione">FaseLavorazione</param>
    ''' <param name="Magazzino">Magazzino</param>
    ''' <param name="DataConsegnaRichiesta">DataConsegnaRichiesta</param>
    ''' <param name="DataConsegnaConfermata">DataConsegnaConfermata</param>
    ''' <param name="ContattoRifFornitore">ContattoRifFornitore</param>
    ''' <param name="ContattoRifSpedizione">ContattoRifSpedizione</param>
    ''' <param name="Imballi">Imballi</param>
    ''' <param name="ContrattoRiferimento">ContrattoRiferimento</param>
    ''' <param name="StatoApprovazioneDoc">StatoApprovazioneDoc</param>
    ''' <param name="DataDecorrenzaPagamento">DataDecorrenzaPagamento</param>
    ''' <returns>Int32</returns>
    Public Function CreaTestataOrdineContoLavoro(ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdineContoLavoroAAA, _
                                                 ByVal Fornitore As String, ByVal Causale As String, ByVal Valuta As String, _
                                                 ByVal ModalitaSpedizione As String, ByVal ModalitaConsegna As String, ByVal ModalitaPagamento As String, _
                                                 ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As Integer, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                                 ByVal Riferimenti As String, ByVal OpzioneIBAN As Boolean, ByVal Banca As String, _
                                                 ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                                                 ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal Imballi As String, _
                                                 ByVal ContrattoRiferimento As Integer, ByVal StatoApprovazioneDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataDecorrenzaPagamento As Integer) As Int32

        ' Creates a header in its own transaction. The overload below inserts the header and
        ' copies the notes, and the whole set is committed only if it returns a key greater than
        ' zero. Any failure rolls back the header together with any notes already written, and
        ' returns -1.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim ChiaveOrdineContoLavoro As Int32 = CreaTestataOrdineContoLavoro(DBdata, DBdataTran, _
                                                                                 NumeroOrdine, DataOrdine, TipoOrdine, _
                                                                                 Fornitore, Causale, Valuta, _
                                                                                 ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, _
                                                                                 Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, _
                                                                                 Riferimenti, OpzioneIBAN, Banca, _
                                                                                 FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                                                 ContattoRifFornitore, ContattoRifSpedizione, Imballi, _
                                                                                 ContrattoRiferimento, StatoApprovazioneDoc, DataDecorrenzaPagamento)

            ' The inner overload signals failure with -1, so any non-positive key is treated as an
            ' error and sent to the rollback path.
            If ChiaveOrdineContoLavoro <= 0 Then
                Throw New Exception("er_CreaTestataOrdineContoLavoro")
            End If

            ' The new key is returned only after the commit, so a positive result means the header
            ' and its copied notes are stored.
            DBdataTran.Commit()
            DBdata.Close()
            Return ChiaveOrdineContoLavoro
        Catch ex As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function
    ''' <summary>
    ''' Crea la testata dell'ordine di conto lavoro
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="NumeroOrdine">NumeroOrdine</param>
    ''' <param name="DataOrdine">DataOrdine</param>
    ''' <param name="TipoOrdine">TipoOrdine</param>
    ''' <param name="Fornitore">Fornitore</param>
    ''' <param name="Causale">Causale</param>
    ''' <param name="Valuta">Valuta</param>
    ''' <param name="ModalitaSpedizione">ModalitaSpedizione</param>
    ''' <param name="ModalitaPagamento">ModalitaPagamento</param>
    ''' <param name="Vettore">Vettore</param>
    ''' <param name="Vettore2">Vettore2</param>
    ''' <param name="IndirizzoPartenza">IndirizzoPartenza</param>
    ''' <param name="IndirizzoAltElementoAssociato">IndirizzoAltElementoAssociato</param>
    ''' <param name="IndirizzoAltIndirizzoAssociato">IndirizzoAltIndirizzoAssociato</param>
    ''' <param name="Riferimenti">Riferimenti</param>
    ''' <param name="OpzioneIBAN">OpzioneIBAN</param>
    ''' <param name="Banca">Banca</param>
    ''' <param name="FaseLavorazione">FaseLavorazione</param>
    ''' <param name="Magazzino">Magazzino</param>
    ''' <param name="DataConsegnaRichiesta">DataConsegnaRichiesta</param>
    ''' <param name="DataConsegnaConfermata">DataConsegnaConfermata</param>
    ''' <param name="ContattoRifFornitore">ContattoRifFornitore</param>
    ''' <param name="ContattoRifSpedizione">ContattoRifSpedizione</param>
    ''' <param name="Imballi">Imballi</param>
    ''' <param name="ContrattoRiferimento">ContrattoRiferimento</param>
    ''' <param name="StatoApprovazioneDoc">StatoApprovazioneDoc</param>
    ''' <param name="DataDecorrenzaPagamento">DataDecorrenzaPagamento</param>
    ''' <returns>Int32</returns>
    Public Function CreaTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdineContoLavoroAAA, _
                                                 ByVal Fornitore As String, ByVal Causale As String, ByVal Valuta As String, _
                                                 ByVal ModalitaSpedizione As String, ByVal ModalitaConsegna As String, ByVal ModalitaPagamento As String, _
                                                 ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As Integer, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                                 ByVal Riferimenti As String, ByVal OpzioneIBAN As Boolean, ByVal Banca As String, _
                                                 ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                                                 ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal Imballi As String, _
                                                 ByVal ContrattoRiferimento As Integer, ByVal StatoApprovazioneDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataDecorrenzaPagamento As Integer) As Int32

        ' Inserts the header and then copies notes onto it, all on the caller's connection and
        ' transaction, and returns the new key or -1. It does not roll back by itself, so on -1
        ' the caller must roll back, or a header without its notes could be committed. The insert
        ' has to come first because every note needs the key it produces.
        Try

            ' The module parameters are read once, before the insert. Here they are used only to
            ' decide whether the supplier's commercial notes are copied.
            Dim PersDizionarioPathParameter As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

            Dim ChiaveOrdineContoLavoro As Int32 = InserisciTestataOrdineContoLavoro(DBdata, DBdataTran, _
                                                                                     NumeroOrdine, DataOrdine, TipoOrdine, _
                                                                                     Fornitore, Causale, Valuta, _
                                                                                     ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, _
                                                                                     Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, _
                                                                                     Riferimenti, OpzioneIBAN, Banca, _
                                                                                     FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                                                     ContattoRifFornitore, ContattoRifSpedizione, Imballi, _
                                                                                     ContrattoRiferimento, StatoApprovazioneDoc, DataDecorrenzaPagamento)

            ' A non-positive key from the insert is thrown only to reach the Catch, which logs and
            ' returns -1 before any note is written.
            If ChiaveOrdineContoLavoro <= 0 Then
                Throw New Exception("er_InserisciTestataOrdineContoLavoro")
            End If


            ' Calcolo la Chiave MasterCode
            Dim Chiavemastercode As String = "ORDINECONTOLAVORO"

            '*** Riporto Nota Commerciale della Causale
            'Carica classe Anagrafiche
            Dim clsAna As New FunzioniAnagrafiche(Login)
            ' The purchase causal must exist. A blank code in the returned record means it was not
            ' found, and the exception message carries the causal code so it can be identified in
            ' the log.
            Dim RecordCau As FunzioniAnagrafiche.CausaleAcquisto
            RecordCau = clsAna.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            If (RecordCau.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If
            'Inserisco nota fondo se presente in causale
            If (RecordCau.Nota & "").Trim <> "" Then
                ' A non-blank causal note is added as a FONDO note marked RiportataDaCausale, with
                ' no topic, no expiry (0) and no source key, and it is not carried onto invoices
                ' or DDTs.
                If InserisciNotaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineContoLavoro, RecordCau.Nota, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.RiportataDaCausale, False, 0, False, False) = False Then
                    Throw New Exception("er_InserisciNotaTestataOrdineContoLavoro")
                End If
            End If


            'Carica classe elementi
            Dim clsEle As New FunzioniElementi(Login)
            ' Only supplier notes with no topic or with the topic PO are fetched; the filter text
            ' is handed to RecuperaNote as it is.
            Dim Filtro As New Collections.Specialized.StringCollection
            Filtro.Add("ARGOMENTONOTA IN ('','PO')")

            'Recupera note Elemento
            Dim PersArrayNote As ArrayList = clsEle.RecuperaNote(DBdata, DBdataTran, Fornitore, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Filtro)

            'Riporto sul documento le note dell'elemento.
            If PersArrayNote.Count > 0 Then
                For Each Item As FunzioniCommenti.Nota In PersArrayNote

                    Dim tipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    ' A note whose TIPONOTA is Commerciale keeps that type; every other note is
                    ' marked RiportataDaElemento.
                    If Item.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then tipoNota = FunzioniCommenti.TipoNota.Commerciale

                    'Riporto le note commerciali se previsto dai parametri e le note dello stesso tipo del documento.
                    If (tipoNota = FunzioniCommenti.TipoNota.Commerciale AndAlso PersDizionarioPathParameter.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(PersDizionarioPathParameter("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(PersDizionarioPathParameter("RIPORTONOTECOMMERCIALI"))) OrElse ((Item.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Item.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf(Chiavemastercode) <> -1) Then

                        ' A note reaches this point in one of two ways. Either it is commercial
                        ' and RIPORTONOTECOMMERCIALI is present, non-blank and parses as True, or
                        ' its TIPIDOCUMENTO contains ORDINECONTOLAVORO. AndAlso keeps
                        ' Boolean.Parse away from a missing or blank value, but other non-boolean
                        ' text makes Parse throw and the method return -1. For example,
                        ' TIPIDOCUMENTO "ORDINECONTOLAVORO,DDTFORNITORE" is copied with
                        ' RiportaNotaSuDDT True and RiportaNotaSuFatture False.
                        Dim RiportaNotaSuDDT As Boolean = False
                        ' The substring search is case-sensitive and matches anywhere in the list,
                        ' so each flag follows only whether its document code appears in
                        ' TIPIDOCUMENTO.
                        If (Item.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Item.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTFORNITORE") <> -1 Then RiportaNotaSuDDT = True
                        Dim RiportaNotaSuFatture As Boolean = False
                        If (Item.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Item.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAFORNITORE") <> -1 Then RiportaNotaSuFatture = True

                        ' The copy keeps the note's topic, expiry date and source key, which
                        ' leaves it linked to the supplier note. A failed insert aborts the whole
                        ' creation with -1.
                        If InserisciNotaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineContoLavoro, Item.pa, "FONDO", True, Item.CampiCodice("ARGOMENTONOTA"), Item.CampiCodice("DATASCADENZA"), tipoNota, False, Item.Chiave, RiportaNotaSuFatture, RiportaNotaSuDDT) = False Then
                            Throw New Exception("er_InserisciNotaTestataOrdineContoLavoro")
                        End If
                    End If

                Next
            End If

            ' The key is returned only after the causal note and every qualifying supplier note
            ' have been written.
            Return ChiaveOrdineContoLavoro

        Catch ex As Exception
            ' Logs the error and returns -1 without touching the transaction, leaving the rollback
            ' to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try


    End Function

#End Region

End Class
