Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Modifica la nota collegata alla riga ordine specificata
    ''' </summary>
    ''' <param name="DBdata"> Connessione al database </param>
    ''' <param name="DBdataTran"> Transaction context </param>
    ''' <param name="ChiaveNota">Contiene la chiave della nota da modificare</param>
    ''' <param name="Nota"> Commento da inserire</param>
    ''' <param name="TipoNota">Utente | Automatica1 | Automatica2 | Automatica3 | RiportataDalProdotto</param>
    ''' <param name="RiportaNotaSuOrdine">Stato della commutazione sulla nota.</param>
    ''' <param name="ifAggiornaTestataOrdineAcquisto">Indica se occorre aggiornare la testata dell'ordine</param>
    ''' <returns>Esito dell'operazione.</returns>
    Public Function ModificaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean
        Try
            Dim FunComm As New FunzioniCommenti(Login)
            'Prima di eseguire la modifica vado a recuperare la chiave della riga d'ordine della nota
            Dim NotaAttuale As FunzioniCommenti.Nota
            ' The note is read before editing so its order key (CHIAVEORDINE) is available for the
            ' header refresh below.
            NotaAttuale = RecuperaNotaRigaOrdine(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the note was not found. Nothing is modified in that
            ' case.
            If CDbl(NotaAttuale.Chiave) <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")
            Dim CampiSize As New System.Collections.Specialized.StringCollection
            'TipoNota ha senso sono in testo libero o automatico di un tipo particolare
            If TipoNota = TipoNotaRigaOrdineAcquisto.Utente Then
                CampiSize.Add("TIPONOTA=" & 1)
            ElseIf TipoNota = TipoNotaRigaOrdineAcquisto.Automatica1 Then
                CampiSize.Add("TIPONOTA=" & 2)
            ElseIf TipoNota = TipoNotaRigaOrdineAcquisto.Automatica2 Then
                CampiSize.Add("TIPONOTA=" & 3)
            ElseIf TipoNota = TipoNotaRigaOrdineAcquisto.Automatica3 Then
                CampiSize.Add("TIPONOTA=" & 4)
            ElseIf TipoNota = TipoNotaRigaOrdineAcquisto.RiportataDalProdotto Then
                CampiSize.Add("TIPONOTA=" & 5)
            End If
            ' Boolean.ToString yields "True" or "False". It is lowercased and quoted, so the
            ' column stores 'true' or 'false'.
            CampiSize.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
            Dim status As Boolean
            status = FunComm.ModificaCommento(DBdata, DBdataTran, "dt_ordacq_rows_note", CStr(ChiaveNota), Nota, CampiSize, False, True)
            If status = False Then Throw New Exception("er_ModificaCommento")

            If ifAggiornaTestataOrdineAcquisto Then
                ' The header is refreshed with the order key read before the edit. This step runs
                ' only after the note update has succeeded.
                status = AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, CInt(NotaAttuale.CampiCodice("CHIAVEORDINE")), False, False)
                If status = False Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If

            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False, never rethrown. The caller decides whether
            ' to roll back its transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa d'eliminare in blocco le note di una riga d'ordine.
    ''' </summary>
    ''' <param name="ifAggiornaTestataOrdineAcquisto">Indica se occorre aggiornare la testata dell'ordine al 1' livello</param>
    Public Function EliminaNotaRigaOrdine(ByVal ChiaveNota As Integer, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' This overload owns its connection and transaction. It commits only when the
            ' deletion, including any header refresh, succeeds, and otherwise rolls back.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim status As Boolean
            status = EliminaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, ifAggiornaTestataOrdineAcquisto)
            If status = False Then Throw New Exception("er_EliminaNotaRigaOrdine")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection failed, so there is then
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed on every path, including after a failed commit or rollback.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa d'eliminare in blocco le note di una riga d'ordine.
    ''' </summary>
    ''' <param name="ifAggiornaTestataOrdineAcquisto">Indica se occorre aggiornare la testata dell'ordine al 1' livello</param>
    Public Function EliminaNotaRigaOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean
        Try
            Dim FunComm As New FunzioniCommenti(Login)
            'Prima di eseguire l'eliminazione vado a recuperare la chiave della riga d'ordine della nota
            Dim NotaOrigine As FunzioniCommenti.Nota
            ' The note is read first so the deletion can use its key and its order key. A key of
            ' zero or less means the note was not found.
            NotaOrigine = RecuperaNotaRigaOrdine(DBData, DBDataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If CDbl(NotaOrigine.Chiave) <= 0 Then Throw New Exception("er_RecuperaNotaRigaOrdine")
            Dim status As Boolean
            status = EliminaNotaRigaOrdine(DBData, DBDataTran, NotaOrigine, ifAggiornaTestataOrdineAcquisto)
            If status = False Then Throw New Exception("er_EliminaNotaRigaOrdine")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaNotaRigaOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota, Optional ByVal ifAggiornaTestataOrdineAcquisto As Boolean = False) As Boolean
        Try
            Dim FunComm As New FunzioniCommenti(Login)
            'Cancello le noteOrigine
            Dim SelAnagDocNoteAnagDoc As New System.Collections.Specialized.StringCollection
            ' The deletion filter is the note's own key, so only that single note row is removed.
            SelAnagDocNoteAnagDoc.Add("CHIAVE=" & NotaOrigine.Chiave)
            Dim status As Boolean
            status = FunComm.EliminaCommento(DBData, DBDataTran, "dt_ordacq_rows_note", SelAnagDocNoteAnagDoc)
            If status = False Then Throw New Exception("er_EliminaCommento")
            'Aggiorno la testata dell'ordine al 1' livello
            If ifAggiornaTestataOrdineAcquisto Then
                ' The header refresh uses the order key captured before the deletion, since the
                ' note row no longer exists at this point.
                status = AggiornaTestataOrdineAcquisto(DBData, DBDataTran, CInt(NotaOrigine.CampiCodice("CHIAVEORDINE")), False, False)
                If status = False Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di riordinare spostando verso l'alto, la riga di ordine selezionata.
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga d'ordine da spostare.</param>
    ''' <returns>Esito dell'operazione</returns>
    Public Function OrdinaRigheSpostaInAlto(ByVal ChiaveRiga As Integer)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' This overload owns its connection and transaction around the swap of line numbers.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim status As Boolean
            status = OrdinaRigheSpostaInAlto(DBData, DBDataTran, ChiaveRiga)
            If Not status Then Throw New Exception("er_OrdinaRigheSpostaInAlto")
            DBDataTran.Commit()
            DBData.Close()
            Return status
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di riordinare spostando verso l'alto, la riga di ordine selezionata. 
    '''   In particolare ogni righa d'ordine ha un numero riga che determina l'effettivo ordinamento li righe,
    '''   pertanto spostare una riga verso l'alto significa decrementare di un unita tale numero.
    ''' </summary>
    ''' <param name="DBdata">Connessione col database aperta</param>
    ''' <param name="DBdataTran">Puntatore all'eventuale transazione aperta.</param>
    ''' <param name="ChiaveRiga">Chiave della riga d'ordine da spostare.</param>
    ''' <returns>Esito dell'operazione</returns>
    Public Function OrdinaRigheSpostaInAlto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try
            Dim RigaOrdine As RigaOrdineAcquisto

            'Vado ricercare le info relative alla riga
            RigaOrdine = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Dim RigaScambio As Integer = 0

            'Determino riga precedente da scambiare.
            Dim sSql As String = "SELECT CHIAVE from dt_ordacq_rows WHERE RIGAORDINE=" & CStr(RigaOrdine.RigaOrdine - 1) & " and CHIAVEORDINE=" & RigaOrdine.ChiaveOrdine
            Dim Cmd As New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
            ' Concatenating with "" turns a null or missing scalar into an empty string, so when
            ' no row holds the previous number RigaScambio stays 0 instead of Integer.Parse
            ' failing.
            Dim Chiave As String = CStr(Cmd.ExecuteScalar & "")
            If Chiave.Trim <> "" Then
                RigaScambio = Integer.Parse(Chiave)
            End If

            'Scrivo il nuovo numero d'ordine della riga
            Dim Parametri As New System.Collections.Specialized.StringCollection
            ' Moving up is a swap of line numbers: if row 5 moves up, it gets 4 and the row found
            ' at 4 takes 5, so the numbering keeps no gaps and no duplicates.
            Dim NewRigaOrdine As Integer = RigaOrdine.RigaOrdine - 1
            Parametri.Add("CHIAVE=" & RigaOrdine.Chiave)
            ' Exactly one updated row is expected, because CHIAVE selects a single line. Any other
            ' count raises an error.
            Dim status As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", NewRigaOrdine, "RIGAORDINE", Parametri)
            If status <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

            Parametri = New System.Collections.Specialized.StringCollection
            Parametri.Add("CHIAVE=" & RigaScambio)
            ' The neighbour takes the moved row's old number. Both updates run on the same
            ' transaction, so a rollback leaves the order unchanged.
            status = Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", RigaOrdine.RigaOrdine, "RIGAORDINE", Parametri)
            If status <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di riordinare spostando verso il basso, la riga di ordine selezionata.
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga d'ordine da spostare.</param>
    ''' <returns>Esito dell'operazione</returns>
    Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Integer)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim status As Boolean
            status = OrdinaRigheSpostaInBasso(DBData, DBDataTran, ChiaveRiga)
            If Not status Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
            DBDataTran.Commit()
            DBData.Close()
            Return status
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di riordinare spostando verso il basso, la riga di ordine selezionata. 
    '''   In particolare ogni righa d'ordine ha un numero riga che determina l'effettivo ordinamento li righe,
    '''   pertanto spostare una riga verso il basso significa incrementare di un unita tale numero.
    ''' </summary>
    ''' <param name="DBdata">Connessione col database aperta</param>
    ''' <param name="DBdataTran">Puntatore all'eventuale transazione aperta.</param>
    ''' <param name="ChiaveRiga">Chiave della riga d'ordine da spostare.</param>
    ''' <returns>Esito dell'operazione</returns>
    Public Function OrdinaRigheSpostaInBasso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try
            Dim RigaOrdine As RigaOrdineAcquisto

            'Vado ricercare le info relative alla riga
            RigaOrdine = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Dim RigaScambio As Integer = 0

            'Determino riga successiva da scambiare.
            Dim sSql As String = "SELECT CHIAVE from dt_ordacq_rows WHERE RIGAORDINE=" & CStr(RigaOrdine.RigaOrdine + 1) & " and CHIAVEORDINE=" & RigaOrdine.ChiaveOrdine
            Dim Cmd As New Odbc.OdbcCommand(sSql, DBdata, DBdataTran)
            ' A null or missing scalar becomes an empty string here, so RigaScambio stays 0 when
            ' no following line exists.
            Dim Chiave As String = CStr(Cmd.ExecuteScalar & "")
            If Chiave.Trim <> "" Then
                RigaScambio = Integer.Parse(Chiave)
            End If

            'Scrivo il nuovo numero d'ordine della riga attuale
            Dim Parametri As New System.Collections.Specialized.StringCollection
            ' If row 5 moves down, it gets 6 and the row found at 6 takes 5.
            Dim NewRigaOrdine As Integer = RigaOrdine.RigaOrdine + 1
            Parametri.Add("CHIAVE=" & RigaOrdine.Chiave)
            ' Anything but exactly one updated row is treated as a failure and raises an error.
            Dim status As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", NewRigaOrdine, "RIGAORDINE", Parametri)
            If status <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            'Scrivo il nuovo numero d'ordine della riga da scambiare
            Parametri = New System.Collections.Specialized.StringCollection
            Parametri.Add("CHIAVE=" & RigaScambio)

            ' The neighbour takes the moved row's old number, on the same transaction as the first
            ' update.
            status = Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", RigaOrdine.RigaOrdine, "RIGAORDINE", Parametri)
            If status <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region " Righe ordine in transito "
    ''' <summary>
    ''' Funzione che si occupa di gestire la riga d'ordine in transito.
    ''' </summary>
    Private Function RiempiStrutturaRigaOrdineAcquistoInTransito(ByVal RigheDati As IEnumerator, ByVal RigaInTransito As Boolean, ByVal ArrayNote As ArrayList) As RigaOrdineInTransito
        Try
            Dim RigaOrdine As New RigaOrdineInTransito
            Dim Stringa As Object

            ' Any CInt or CDec on a null column throws. The catch then returns an empty
            ' RigaOrdineInTransito instead of a partly filled one.
            RigaOrdine.Chiave = CInt(RigheDati.Current("CHIAVE"))
            RigaOrdine.CodiceFornitore = RigheDati.Current("CODICEFORNITORE")
            RigaOrdine.DataConsegnaRichiesta = CInt(RigheDati.Current("DATACONSEGNARICHIESTA"))
            RigaOrdine.DataConsegnaConfermata = CInt(RigheDati.Current("DATACONSEGNACONFERMATA"))
            RigaOrdine.DataCreazioneRiga = CInt(RigheDati.Current("DATACREAZIONERIGA"))

            RigaOrdine.Prodotto = RigheDati.Current("CODICEPRODOTTO")
            RigaOrdine.UnitaMisura = RigheDati.Current("UM")
            RigaOrdine.Quantita = CDec(RigheDati.Current("QUANTITA"))
            RigaOrdine.Prezzo = CDec(RigheDati.Current("PREZZO"))
            RigaOrdine.Sconto1 = CDec(RigheDati.Current("SCONTO1"))
            RigaOrdine.Sconto2 = CDec(RigheDati.Current("SCONTO2"))
            RigaOrdine.Sconto3 = CDec(RigheDati.Current("SCONTO3"))
            RigaOrdine.Sconto4 = CDec(RigheDati.Current("SCONTO4"))
            RigaOrdine.Sconto5 = CDec(RigheDati.Current("SCONTO5"))
            RigaOrdine.Sconto6 = CDec(RigheDati.Current("SCONTO6"))
            RigaOrdine.Sconto7 = CDec(RigheDati.Current("SCONTO7"))
            RigaOrdine.Sconto8 = CDec(RigheDati.Current("SCONTO8"))
            RigaOrdine.Sconto9 = CDec(RigheDati.Current("SCONTO9"))
            RigaOrdine.ConfermaPrz = CInt(RigheDati.Current("PREZZODADEFINIRE"))
            RigaOrdine.Valuta = RigheDati.Current("VALUTA")
            RigaOrdine.Riferimenti = RigheDati.Current("RIFERIMENTI")
            RigaOrdine.DataRiferimenti = CInt(RigheDati.Current("DATARIFERIMENTI"))

            RigaOrdine.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")

            ' A missing value becomes "" and maps to NonCreare. Values other than "", A, B or C
            ' leave the field at its default.
            Stringa = (RigheDati.Current("CREACOMPONENTEINCOMMESSA") & "").trim.ToUpper
            If Stringa = "" Then
                RigaOrdine.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.NonCreare
            ElseIf Stringa = "A" Then
                RigaOrdine.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaAggiuntivo
            ElseIf Stringa = "B" Then
                RigaOrdine.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaAnticipi
            ElseIf Stringa = "C" Then
                RigaOrdine.CreaComponenteInCommessa = TipoCreaComponenteInCommessa.CreaComponente
            End If

            RigaOrdine.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            RigaOrdine.ChiaveStazione = CInt(RigheDati.Current("CHIAVESTAZIONE"))
            RigaOrdine.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")

            ' ArrayList.Clone is shallow: the structure gets its own list, but the note objects
            ' are shared with the caller.
            If ArrayNote IsNot Nothing Then RigaOrdine.ListaNote = ArrayNote.Clone

            RigaOrdine.DescProdotto = RigheDati.Current("DESCPRODOTTO")
            RigaOrdine.TipoRiga = RigheDati.Current("TIPORIGA")

            RigaOrdine.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaOrdine.CodiceIVA = RigheDati.Current("CODICEIVA")
            RigaOrdine.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")

            RigaOrdine.KKit = CInt(RigheDati.Current("KKIT"))


            Return RigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New RigaOrdineInTransito
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di recupera la riga di ordine in transito indicata
    ''' </summary>
    Public Function RecuperaRigaOrdineAcquistoInTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim output As RigaOrdineInTransito
            ' Only a read is performed here, so no transaction is opened and Nothing is passed
            ' instead.
            output = RecuperaRigaOrdineAcquistoInTransito(DBData, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBData.Close()
            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Failures here return Nothing. A failure while filling the row returns an empty
            ' structure instead, so callers must handle both.
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di recupera la riga d'ordine per la riga in transito indicata
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>La struttura dati con le informazioni</returns>
    Public Function RecuperaRigaOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Try
            ' Nothing is passed as the transaction, so the command runs outside any transaction on
            ' the given connection.
            Return RecuperaRigaOrdineAcquistoInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione che si occupa di recupera la riga d'ordine per la riga in transito indicata
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Puntatore alla transazione</param>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>La struttura dati con le informazioni</returns>
    Public Function RecuperaRigaOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Try
            Dim output As New RigaOrdineInTransito
            'Prelevo la riga in transito
            Dim sSQL As String = "SELECT * FROM dt_ordacq_tran WHERE DITTA=? AND CHIAVE=" & Chiave
            Dim Cmd As Odbc.OdbcCommand = Nothing
            ' The transaction is attached only when one is given. The read-only overloads pass
            ' Nothing.
            If DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC matches parameters by position, not by name, so this must stay the only "?" in
            ' the statement.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda)
            Dim DAr As New Odbc.OdbcDataAdapter(Cmd)
            Dim Dtb As New DataTable
            DAr.Fill(Dtb)

            Dim RigaOrdine As RigaOrdineInTransito
            Dim Righe As IEnumerator = Dtb.Rows.GetEnumerator

            'Eseguo un analisi delle singole righe
            While Righe.MoveNext
                Dim ArrayNote As ArrayList = Nothing
                If RecuperaNote Then
                    ' Notes are read for each row on the same connection and transaction before
                    ' the structure is filled, so they see the transaction's uncommitted changes.
                    ArrayNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(Righe.Current("CHIAVE")), ModalitaRecuperaNote)
                End If
                ' The enumerator is passed positioned on the current row. The filler reads every
                ' field through Current.
                RigaOrdine = RiempiStrutturaRigaOrdineAcquistoInTransito(Righe, True, ArrayNote)
                output = RigaOrdine
            End While

            Return output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
