' Turns sales-order lines into purchase requests on a purchase order, and reads or creates the
' packaging rows stored for purchase-order lines in table dt_ordacq_rows_imb. Most operations come
' as overload families. The outermost overload opens an ODBC connection from
' Login.DBAziendaString, may begin a transaction, calls the overload that takes connection and
' transaction, then commits or rolls back and closes the connection in Finally. Inner overloads
' work inside the caller's transaction and report failure by logging through Utility.LogRecord and
' returning False, Nothing or -1 instead of throwing, so each outer layer turns that return into
' an exception to reach its rollback. Read methods map each fetched row through
' RiempiStrutturaImballoRigaOrdine.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Partial Public Class FunzioniOrdiniAcquisto
#Region " Metodi Public "


    ''' <summary>
    ''' Inserisce le Richieste di Acquisto in Gestione Commesse a partire dalla Ordini di Vendita in Gestione Commesse nella Modalità Automatica.
    ''' Si definicono in questa metodo tutti gli Oggetti e la Conessione al database, gestendo cosi la Transazione che poi e'passata alle Funzioni
    ''' della libreria.
    ''' </summary>
    ''' <param name="ChiaveOrdine">Testata Ordine di Acquisto In Gestione Commesse</param>
    ''' <param name="ListaChiaviRigheOrdineDiVendita">Righe Ordine di Vendita In Gestione Commesse</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DaRigheVenditaARigheAcquisto(ByVal ChiaveOrdine As Integer, ByVal ListaChiaviRigheOrdineDiVendita As String, ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean
        ' The transaction is declared outside the Try so the Catch can roll back only when
        ' BeginTransaction was actually reached.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload logs and returns False rather than throwing, so converting False
            ' into an exception here is what sends control to the rollback in Catch.
            If Not Me.DaRigheVenditaARigheAcquisto(DBdata, DBdataTran, ChiaveOrdine, ListaChiaviRigheOrdineDiVendita, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) Then _
                Throw New Exception("er_DaRigheInTranstitoARigheOrdine")
            ' Commit runs only after every request row and the optional header update succeeded,
            ' so a failure on any sales line leaves none of the inserted rows.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when the Close on the success path was skipped, for example
            ' after an exception from Open, BeginTransaction or Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the purchase-order header by key inside the caller's transaction and passes the header
    ''' object to the core overload; it never commits or rolls back, leaving that to whoever owns
    ''' the transaction.
    ''' </summary>
    Public Function DaRigheVenditaARigheAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ListaChiaviRigheOrdineDiVendita As String, ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean
        Try
            Dim TestataOrdine As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' A header whose Chiave is zero or negative counts as not found, and processing stops
            ' before any sales line is read.
            If Not TestataOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")
            If Not DaRigheVenditaARigheAcquisto(DBdata, DBdataTran, TestataOrdine, ListaChiaviRigheOrdineDiVendita, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) Then _
                Throw New Exception("er_DaRigheInTranstitoARigheOrdine")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Core overload: for each selected sales line it works out the quantity not yet covered by
    ''' existing purchase requests and asks FunzioniRichieste to create the request lines on this
    ''' purchase order, all inside the caller's transaction.
    ''' </summary>
    Public Function DaRigheVenditaARigheAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Ordine As TestataOrdineAcquisto, ByVal ListaChiaviRigheOrdineDiVendita As String, ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean
        Try
            Dim FunzioniOrdiniVen As New FunzioniOrdiniVendita(Login)
            Dim FunzioniListini As New FunzioniListini(Login)

            ' ListaChiaviRigheOrdineDiVendita is passed through unchanged, so its format is
            ' whatever RecuperaRigheOrdineVenditaDaChiaviRighe expects.
            Dim RigheOrdine As ArrayList = FunzioniOrdiniVen.RecuperaRigheOrdineVenditaDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineDiVendita, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            Dim FunzioniRichieste As New FunzioniRichieste(Login)
            'Inserisco delle Righe per soddisfare le Richieste di Vendita
            For Each RigaOrdineSelezionata As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine
                ' Reset for each sales line so the covered quantity of one line never carries over
                ' to the next.
                Dim QtaCompetenzaRichieste As Decimal = 0
                'calcolo la la quantità richiesta ma non imputata alle varie richieste di vendita
                Dim RichiesteCommessa As ArrayList = FunzioniRichieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBdata, DBdataTran, TipoOrdine.OrdineVendita, RigaOrdineSelezionata.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' A Nothing or empty list means no existing requests, and the covered quantity
                ' stays 0.
                If RichiesteCommessa IsNot Nothing AndAlso RichiesteCommessa.Count > 0 Then
                    For Each Richiesta As FunzioniRichieste.Richiesta In RichiesteCommessa
                        Dim RigheRichiesteCommessa As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, DBdataTran, Richiesta.Chiave)
                        For Each RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In RigheRichiesteCommessa
                            ' The Competenza of every link of every request on this sales line is
                            ' summed, giving the quantity already assigned to requests.
                            QtaCompetenzaRichieste = QtaCompetenzaRichieste + RichiestaRigaOrdineLegame.Competenza
                        Next
                    Next
                End If
                ' Worked example: Quantita 100, QuantitaAllestimento 10, QuantitaBollettazione 20
                ' and existing Competenza 30 give 100 - 10 - 20 - 30 = 40 still to assign.
                Dim QtaDaImputare As Decimal = RigaOrdineSelezionata.Quantita - RigaOrdineSelezionata.QuantitaAllestimento - RigaOrdineSelezionata.QuantitaBollettazione - QtaCompetenzaRichieste

                'Gestione Richieste e Commessa
                Dim ChiaviRigheCommessa As New Hashtable
                ' Only a positive remainder is recorded. When the line is already fully covered (0
                ' or negative) the table stays empty, but the insertion call below is still made
                ' with that empty table for the line's product and unit.
                If QtaDaImputare > 0 Then ChiaviRigheCommessa.Add(RigaOrdineSelezionata.Chiave, QtaDaImputare)
                ' A False return aborts the whole loop. Rows written for earlier sales lines are
                ' undone only when the owner of the shared transaction rolls back.
                If Not FunzioniRichieste.InserimentoAutomaticoRichiestaRigaOrdineAcquistoDaVendita(DBdata, DBdataTran, Ordine.Chiave, RigaOrdineSelezionata.Prodotto, RigaOrdineSelezionata.UnitaMisura, ChiaviRigheCommessa, False) Then
                    Throw New Exception("er_InserimentoAutomaticoRichiestaRigaOrdineAcquistoDaVendita")
                End If
            Next

            'aggiorno la testata ordine ed avanzamento riga
            If AggiornaTestataOrdine Then
                ' The header update runs once, after all sales lines, so it works on the complete
                ' set of inserted rows.
                If Not Me.AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, Ordine.Chiave, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Imballi su Righe Ordine "

    ''' <summary>
    ''' Builds one ImballoRigaOrdine from the row the enumerator currently points to, so the caller
    ''' must have called MoveNext first. Columns are assigned directly; if a conversion fails, the
    ''' method logs and returns Nothing, and callers add that result as it is.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaOrdine(ByVal RigheDati As IEnumerator) As ImballoRigaOrdine
        Try
            Dim RigaOrdineImballo As New ImballoRigaOrdine
            RigaOrdineImballo.Chiave = RigheDati.Current("CHIAVE")
            RigaOrdineImballo.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            RigaOrdineImballo.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaOrdineImballo.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            RigaOrdineImballo.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            RigaOrdineImballo.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            RigaOrdineImballo.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            RigaOrdineImballo.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            RigaOrdineImballo.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")
            ' Concatenating with "" lets a null column reach Trim as an empty string. Any code
            ' other than V, S or N, blank included, maps to NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").Trim
                Case "V"
                    RigaOrdineImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    RigaOrdineImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    RigaOrdineImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    RigaOrdineImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            RigaOrdineImballo.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").Trim
                Case "E"
                    RigaOrdineImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    RigaOrdineImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    RigaOrdineImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    RigaOrdineImballo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            Return RigaOrdineImballo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone read without a transaction. It returns an empty list when the line has no
    ''' packaging rows and Nothing when an error was logged.
    ''' </summary>
    Public Function RecuperaImballiRigaOrdine(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Passing a Nothing transaction makes the full overload build its command without
            ' enlisting it in a transaction.
            Ritorno = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's already open connection and neither opens nor closes it.
    ''' </summary>
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim Ritorno As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            Ritorno = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one entry per packaging row of the given purchase line, in the order the query
    ''' returns them. The list is empty when there are none and Nothing on failure.
    ''' </summary>
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim Ritorno As New ArrayList
            Dim SQL As String = "SELECT * FROM dt_ordacq_rows_imb WHERE CHIAVERIGAORDINE=" & ChiaveRiga
            Dim oCmd As OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with an active local transaction to be
            ' enlisted in it, so the transaction is attached whenever one is supplied.
            If DBdataTran Is Nothing Then
                oCmd = New OdbcCommand(SQL, DBdata)
            Else
                oCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim RigheDati As IEnumerator
            Dim obj As New OdbcDataAdapter(oCmd)
            Dim ds As New DataTable
            ' Fill loads all matching rows into memory before the rows are enumerated, so no data
            ' reader stays open on the connection.
            obj.Fill(ds)
            RigheDati = ds.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ritorno.Add(RiempiStrutturaImballoRigaOrdine(RigheDati))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera una singola posizione ristretta degli Imballi in Righe Ordine
    ''' </summary>
    ''' <param name="ChiaveImballo">Chiave Precedentemente Inserita ed Univoca per questa Posizione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        ' Standalone single-row read on its own connection, with no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RitornoImballoOrdine As ImballoRigaOrdine
            Dim DBdataTran As OdbcTransaction = Nothing
            ' A Nothing transaction makes the full overload run the query outside any transaction.
            RitornoImballoOrdine = RecuperaImballoRigaOrdine(DBdata, DBdataTran, ChiaveImballo)
            DBdata.Close()
            Return RitornoImballoOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera una singola posizione ristretta degli Imballi in Righe Ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione Database Remoto</param>
    ''' <param name="ChiaveImballo">Chiave Precedentemente Inserita ed Univoca per questa Posizione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try
            Dim RitornoImballoOrdine As ImballoRigaOrdine
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Reuses the caller's open connection without a transaction and leaves the connection
            ' open.
            RitornoImballoOrdine = RecuperaImballoRigaOrdine(DBdata, DBdataTran, ChiaveImballo)
            Return RitornoImballoOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera una singola posizione ristretta degli Imballi in Righe Ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione Database Remoto</param>
    ''' <param name="DBdataTran">Transazione a cui appartiene Query da eseguire</param>
    ''' <param name="ChiaveImballo">Chiave Precedentemente Inserita ed Univoca per questa Posizione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try
            ' Starting from an empty instance means a missing key returns an object with default
            ' fields instead of Nothing. Callers can tell "not found" by its Chiave, while Nothing
            ' signals a logged error.
            Dim RitornoImballoOrdine As New ImballoRigaOrdine
            Dim SQL As String = "SELECT * FROM dt_ordacq_rows_imb WHERE CHIAVE=" & ChiaveImballo
            Dim oCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oCmd = New OdbcCommand(SQL, DBdata)
            Else
                oCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim RigheDati As IEnumerator
            Dim obj As New OdbcDataAdapter(oCmd)
            Dim ds As New DataTable
            obj.Fill(ds)
            RigheDati = ds.Rows.GetEnumerator
            ' If several rows matched, the last one read is the one returned.
            While RigheDati.MoveNext
                RitornoImballoOrdine = RiempiStrutturaImballoRigaOrdine(RigheDati)
            End While
            Return RitornoImballoOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione di Inserimento Automatico degli Imballi su Riga Ordine a partire dagli Imballi del Prodotto
    ''' Apre e chiude in proprio la Connessione e la Transazione
    ''' </summary>
    ''' <param name="ChiaveRigaOrdine">Chiave della Riga Ordine su cui inserire gli imballi</param>
    ''' <returns>> 0 Imballo inserito Correttamente, se Minore di Zero Errore e Rollback</returns>
    ''' <remarks></remarks>
    Public Function InserisciImballoAutoRigaOrdine(ByVal ChiaveRigaOrdine As Integer) As Integer
        ' Owns both the connection and the transaction, so every row inserted for the line commits
        ' or rolls back together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim RitornoInserimento As Integer = Me.InserisciImballoAutoRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine)
            ' Only a positive result commits. A 0 result (no packaging inserted), which the inner
            ' overload does not treat as an error, is rolled back here and reported as -1.
            If Not RitornoInserimento > 0 Then Throw New Exception("er_InserisciImballoAutoRigaOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return RitornoInserimento
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione di Inserimento Automatico degli Imballi su Riga Ordine a partire dagli Imballi del Prodotto
    ''' Eseguito in una Transazione già aperta e chiusa fuori
    ''' </summary>
    ''' <param name="DBdata">Connessione Database Remoto</param>
    ''' <param name="DBdataTran">Transazione a cui appartiene Query da eseguire</param>
    ''' <param name="ChiaveRigaOrdine">Chiave della Riga Ordine su cui inserire gli imballi</param>
    ''' <returns>> 0 Imballo inserito Correttamente, se 0 nessun Imballo inserito e se Minore di Zero Errore e Rollback Globale</returns>
    ''' <remarks></remarks>
    Public Function InserisciImballoAutoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Integer
        Try
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RigaOrdineAcquisto As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = Me.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")


            ' The full line quantity drives both the number of group packages and each component
            ' quantity below.
            Dim QuantitaRigaOrdine As Decimal = RigaOrdineAcquisto.Quantita

            ' Stays 0 when no packaging entry qualifies, which the inner overload reports as
            ' "nothing inserted".
            Dim RitornoInserimento As Integer = 0
            ' The product's packaging list is fetched for the line's product and supplier.
            Dim ImballiPerProdotto As ArrayList = FunzioniProdotti.RecuperaImballiProdotto(DBdata, DBdataTran, RigaOrdineAcquisto.Prodotto, RigaOrdineAcquisto.Fornitore, False)
            For Each Imballo As FunzioniProdotti.ImballoProdotto In ImballiPerProdotto
                ' Only entries whose usage mode is PerFornitura or PerAll are considered; other
                ' entries are skipped.
                If Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura OrElse Imballo.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then
                    ' Entries without a packaging group code are skipped, and the search moves on
                    ' to the next entry.
                    If (Imballo.GruppoImballo & "").Trim <> "" Then
                        Dim GruppoImballo As FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, DBdataTran, Imballo.GruppoImballo)
                        ' A group that cannot be loaded (empty Codice) aborts the insertion and
                        ' makes the method return -1.
                        If (GruppoImballo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")
                        ' Worked example: line quantity 250 with group capacity 100 gives
                        ' Ceiling(2.5) = 3 packages.
                        Dim QuantitaGruppoInCalcolo As Decimal = Math.Ceiling(QuantitaRigaOrdine / GruppoImballo.Capacita)
                        ' The group row is written with an empty component code, multiple 0 and
                        ' NonGestito modes. Its capacity is the group capacity, and its assigned
                        ' quantity is the whole line quantity.
                        RitornoInserimento = Me.InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, RigaOrdineAcquisto.Chiave, RigaOrdineAcquisto.ChiaveOrdine, Imballo.Chiave, Imballo.GruppoImballo, "", QuantitaGruppoInCalcolo, GruppoImballo.Capacita, QuantitaRigaOrdine, FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito, 0, FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito)
                        If RitornoInserimento <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine_Dati")

                        'inserimento componenti
                        Dim Componenti As ArrayList = FunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, GruppoImballo.Codice)
                        For Each Componente As FunzioniAnagrafiche.ComponenteGruppoImballi In Componenti
                            ' A component's quantity is its per-unit capacity times the line
                            ' quantity.
                            Dim QuantitaComponente As Decimal = Componente.CapacitaComponente * QuantitaRigaOrdine
                            ' Worked example: capacity 0.5 on 250 units gives 125; with multiple
                            ' 50 this becomes Ceiling(2.5) × 50 = 150, rounded to 6 decimals. A
                            ' multiple of 0 disables rounding, and a quantity exactly equal to the
                            ' multiple is kept.
                            If Componente.MultiploArrotondamento > 0 AndAlso QuantitaComponente <> Componente.MultiploArrotondamento Then
                                QuantitaComponente = Math.Round(Math.Ceiling(QuantitaComponente / Componente.MultiploArrotondamento) * Componente.MultiploArrotondamento, 6)
                            End If

                            RitornoInserimento = Me.InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, RigaOrdineAcquisto.Chiave, RigaOrdineAcquisto.ChiaveOrdine, Imballo.Chiave, Componente.CodiceGruppoImballi, Componente.Componente, QuantitaComponente, Componente.CapacitaComponente, QuantitaRigaOrdine, Componente.ScaricoComponente, Componente.MultiploArrotondamento, Componente.TipoComponente)
                            ' Any failed component insert aborts the whole insertion, leaving the
                            ' rollback to the transaction owner.
                            If RitornoInserimento <= 0 Then Throw New Exception("er_InserisciImballoRigaOrdine_Dati")
                        Next
                        ' Only the first qualifying entry with a group is used; any later
                        ' qualifying entries are ignored.
                        Exit For
                    End If
                End If
            Next

            ' Returns the key result of the last insert, the last component row or the group row
            ' if there are no components, or 0 if nothing was inserted.
            Return RitornoInserimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning -1 lets the self-contained overload detect the failure and roll back every
            ' row written so far.
            Return -1
        End Try
    End Function
#End Region

End Class
