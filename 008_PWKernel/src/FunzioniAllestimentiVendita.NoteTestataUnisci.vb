Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Note Testata Allestimento"

    ''' <summary>
    ''' Recupera una singola nota su testata Allestimento Vendita in base al codice (Chiave)
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione sulla connessione al database</param>
    ''' <param name="ChiaveNota">Chiave dell'allestimento della nota da recuperare</param>
    ''' <param name="ModalitaRestituzione">Specifica come deve essere formattata la nota in uscita: solo testo, solo base64, o in un campo Html</param>
    ''' <returns>Una struttura "Nota" valorizzata se l'operazione ha avuto successo, altrimenti torna una struttura Nota vuota (Chiave 0)</returns>
    Public Function RecuperaNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim FunzioniCommenti = New FunzioniCommenti(Login)
            Dim CondizioniWhere As New Specialized.StringCollection
            Dim CampiRestituiti As New Specialized.StringCollection
            ' CHIAVE is the note's own key, not the preparation's key.
            CondizioniWhere.Add("CHIAVE=" & ChiaveNota)
            ' CHIAVEALLESTIMENTO must stay in this list, because the modify path reads it back
            ' from CampiCodice to find the header.
            CampiRestituiti.Add("CHIAVEALLESTIMENTO")
            CampiRestituiti.Add("POSIZIONE")
            CampiRestituiti.Add("ALLESTIMENTO")
            CampiRestituiti.Add("TIPONOTA")
            CampiRestituiti.Add("ARGOMENTONOTA")
            CampiRestituiti.Add("DATACREAZIONE")
            CampiRestituiti.Add("UTENTECREAZIONE")
            CampiRestituiti.Add("DATASCADENZA")
            CampiRestituiti.Add("KNOTAORIGINE")
            CampiRestituiti.Add("RIPORTADDTVEN")
            CampiRestituiti.Add("RIPORTAPKLIST")
            CampiRestituiti.Add("RIPORTAFATVEN")
            CampiRestituiti.Add("RIPORTADOCTRA")

            ' Callers test Chiave <= 0 on the result to detect a missing note.
            Return FunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_allven_head_note", ModalitaRestituzione, CondizioniWhere, CampiRestituiti, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="ChiaveTestata">Chiave dell'allestimento di testata a cui si riferisce il commento da inserire</param>
    ''' <param name="Nota">Contenuto della nota in formato Html</param>
    ''' <param name="Posizione">Posizione della nota da inserire (TestataIniziale,TestataFinale,RigaAllestimento)</param>
    ''' <param name="RiportaNotaSuAllestimento">Specifica se la nota deve venir inserita anche sull'allestimento al momento del trasferimento su allestimento</param>
    ''' <returns>Torna TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    Public Function InserisciNotaTestataAllestimentoVendita(ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuAllestimento As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal kNotaOrigine As Integer, ByVal RiportaDDTVen As Boolean, ByVal RiportaPkList As Boolean, ByVal RiportaFatVen As Boolean, ByVal RiportaDocTra As Boolean) As Boolean
        ' Each wrapper opens its own connection and transaction from Login.DBAziendaString. It
        ' commits only when the inner call returns True and closes the connection in Finally,
        ' so a failure leaves no partial changes.
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()

            ' Errors are thrown here only to jump into Catch, where the rollback happens.
            ' Callers see only True or False.
            If Not InserisciNotaTestataAllestimentoVendita(DBData, DbDataTran, ChiaveTestata, Nota, Posizione, RiportaNotaSuAllestimento, ArgomentoNota, DataScadenza, TipoNota, kNotaOrigine, RiportaDDTVen, RiportaPkList, RiportaFatVen, RiportaDocTra) Then
                Throw New Exception("er_InserisciNotaTestataAllestimentoVendita")
            End If

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione sulla connessione al database</param>
    ''' <param name="ChiaveTestata">Chiave dell'allestimento di testata a cui si riferisce il commento da inserire</param>
    ''' <param name="Nota">Contenuto della nota in formato Html</param>
    ''' <param name="Posizione">Posizione della nota da inserire (TestataIniziale,TestataFinale,RigaAllestimento)</param>
    ''' <param name="RiportaNotaSuAllestimento">Specifica se la nota deve venir inserita anche sull'allestimento al momento del trasferimento su allestimento</param>
    ''' <returns>Torna TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    Public Function InserisciNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuAllestimento As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal kNotaOrigine As Integer, RiportaDDTVen As Boolean, RiportaPkList As Boolean, RiportaFatVen As Boolean, RiportaDocTra As Boolean) As Boolean
        Try
            Dim FunzioniCommenti = New FunzioniCommenti(Login)
            Dim MyCampiDest As Hashtable
            Dim ValoriVar As New Hashtable()
            ValoriVar.Add("CHIAVEALLESTIMENTO", ChiaveTestata)
            ' ALLESTIMENTO is saved as lowercase text ("true"/"false"), while the RIPORTA
            ' flags go through Convert_BooleanToInt. The modify path writes them the same way.
            ValoriVar.Add("ALLESTIMENTO", RiportaNotaSuAllestimento.ToString.ToLower)
            ValoriVar.Add("POSIZIONE", Posizione)
            ValoriVar.Add("TIPONOTA", Integer.Parse(CInt(TipoNota)))
            ValoriVar.Add("ARGOMENTONOTA", ArgomentoNota)
            ValoriVar.Add("UTENTECREAZIONE", Login.Utente)
            ValoriVar.Add("DATASCADENZA", DataScadenza)
            ' The creation time comes from the local clock, formatted with a 24-hour hour and
            ' seconds.
            ValoriVar.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            ValoriVar.Add("KNOTAORIGINE", kNotaOrigine)
            ValoriVar.Add("RIPORTADDTVEN", Utility.Convert_BooleanToInt(RiportaDDTVen))
            ValoriVar.Add("RIPORTAPKLIST", Utility.Convert_BooleanToInt(RiportaPkList))
            ValoriVar.Add("RIPORTAFATVEN", Utility.Convert_BooleanToInt(RiportaFatVen))
            ValoriVar.Add("RIPORTADOCTRA", Utility.Convert_BooleanToInt(RiportaDocTra))
            MyCampiDest = ValoriVar
            ' The insert returns a number, and zero or less is treated as failure.
            If FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_allven_head_note", MyCampiDest, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' Only a note carried onto the preparation clears the header's printed flag. Other
            ' notes leave the header untouched.
            If RiportaNotaSuAllestimento Then
                ' A failure to reset the flag also fails the insert, so the caller rolls the
                ' note back.
                If Not SettaFlagStampatoTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveTestata, False) Then Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita_" & ChiaveTestata)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave dell'allestimento della nota da modificare</param>
    ''' <param name="Nota">Contenuto della nota in formato Html</param>
    ''' <param name="Posizione">Posizione della nota da modificare (TestataIniziale,TestataFinale,RigaAllestimento)</param>
    ''' <param name="RiportaNotaSuAllestimento">Specifica se la nota deve venir inserita anche sull'allestimento al momento del trasferimento su allestimento</param>
    ''' <returns>Torna TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    Public Function ModificaNotaTestataAllestimentoVendita(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuAllestimento As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal kNotaOrigine As Integer, RiportaDDTVen As Boolean, RiportaPkList As Boolean, RiportaFatVen As Boolean, RiportaDocTra As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()

            ' The note update and the header flag reset commit or roll back together.
            If Not ModificaNotaTestataAllestimentoVendita(DBData, DbDataTran, ChiaveNota, Nota, Posizione, RiportaNotaSuAllestimento, ArgomentoNota, DataScadenza, kNotaOrigine, RiportaDDTVen, RiportaPkList, RiportaFatVen, RiportaDocTra) Then
                Throw New Exception("er_ModificaNotaTestataAllestimentoVendita")
            End If

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave dell'allestimento della nota da modificare</param>
    ''' <param name="Nota">Contenuto della nota in formato Html</param>
    ''' <param name="Posizione">Posizione della nota da modificare (TestataIniziale,TestataFinale,RigaAllestimento)</param>
    ''' <param name="RiportaNotaSuAllestimento">Specifica se la nota deve venir inserita anche sull'allestimento al momento del trasferimento su allestimento</param>
    ''' <returns>Torna TRUE se l'inserimento è andato a buon fine, FALSE in caso di errore</returns>
    Public Function ModificaNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuAllestimento As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal kNotaOrigine As Integer, RiportaDDTVen As Boolean, RiportaPkList As Boolean, RiportaFatVen As Boolean, RiportaDocTra As Boolean) As Boolean
        Try
            Dim FunzioniCommenti = New FunzioniCommenti(Login)

            'Recupero la chiave dell'allestimento per settare il flag STAMPATO a False
            Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveNota)
            ' A key of 0 or less means the note was not found.
            If NotaOrigine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaTestataAllestimentoVendita_" & ChiaveNota)
            End If

            'Preparo la lista dei campi da modificare
            Dim CampiDest As New Specialized.StringCollection
            ' Nothing becomes an empty string, and single quotes are doubled because the value
            ' is embedded in the SQL text.
            CampiDest.Add("POSIZIONE='" & If(Posizione, "").Replace("'", "''") & "'")
            ' ALLESTIMENTO is stored as the text "true" or "false", while the RIPORTA flags
            ' are stored as integers. These conventions must stay the same as in the insert.
            CampiDest.Add("ALLESTIMENTO='" & RiportaNotaSuAllestimento.ToString.ToLower & "'")
            CampiDest.Add("ARGOMENTONOTA='" & If(ArgomentoNota, "").Replace("'", "''") & "'")
            CampiDest.Add("DATASCADENZA=" & DataScadenza)
            CampiDest.Add("KNOTAORIGINE=" & kNotaOrigine)
            CampiDest.Add("RIPORTADDTVEN=" & Utility.Convert_BooleanToInt(RiportaDDTVen))
            CampiDest.Add("RIPORTAPKLIST=" & Utility.Convert_BooleanToInt(RiportaPkList))
            CampiDest.Add("RIPORTAFATVEN=" & Utility.Convert_BooleanToInt(RiportaFatVen))
            CampiDest.Add("RIPORTADOCTRA=" & Utility.Convert_BooleanToInt(RiportaDocTra))

            If Not FunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_allven_head_note", ChiaveNota, Nota, CampiDest, False, True) Then
                Throw New Exception("er_ModificaCommento_" & ChiaveNota)
            End If

            ' The header key comes from the note as read before the update. Modifying a note
            ' does not change TIPONOTA, the creation user or the creation date.
            If RiportaNotaSuAllestimento Then
                If Not SettaFlagStampatoTestataAllestimentoVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEALLESTIMENTO"), False) Then Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita_" & NotaOrigine.CampiCodice("CHIAVEALLESTIMENTO"))
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave dell'allestimento della nota da eliminare</param>
    ''' <returns>Torna TRUE se l'eliminazione è andata a buon fine, FALSE in caso di errore</returns>
    Public Function EliminaNotaTestataAllestimentoVendita(ByVal ChiaveNota As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()

            ' The existence check and the delete share one transaction.
            If Not EliminaNotaTestataAllestimentoVendita(DBData, DbDataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaTestataAllestimentoVendita_" & ChiaveNota)
            End If

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione sulla connessione al database</param>
    ''' <param name="ChiaveNota">Chiave dell'allestimento della nota da eliminare</param>
    ''' <returns>Torna TRUE se l'eliminazione è andata a buon fine, FALSE in caso di errore</returns>
    Public Function EliminaNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            ' Checking that the note exists first makes a missing key fail, rather than run a
            ' delete that matches nothing.
            Dim NotaOrigine As FunzioniCommenti.Nota = RecuperaNotaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveNota)

            'Se esiste la nota di testata
            If NotaOrigine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotaTestataAllestimentoVendita_" & ChiaveNota)
            End If

            ' Only the Chiave field of the structure is used by the overload that deletes.
            If Not EliminaNotaTestataAllestimentoVendita(DBdata, DBdataTran, NotaOrigine) Then Throw New Exception("er_EliminaNotaTestataAllestimentoVendita")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una singola nota su testata Allestimento Vendita
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione sulla connessione al database</param>
    ''' <param name="NotaOrigine">Struttura Nota che specifica la chiave della nota da eliminare</param>
    ''' <returns>Torna TRUE se l'eliminazione è andata a buon fine, FALSE in caso di errore</returns>
    Public Function EliminaNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota) As Boolean
        Try
            Dim FunzioniCommenti = New FunzioniCommenti(Login)
            Dim CondizioniWhere As New Specialized.StringCollection
            ' The delete filters on the note key alone.
            CondizioniWhere.Add("CHIAVE=" & NotaOrigine.Chiave)
            If Not FunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_allven_head_note", CondizioniWhere) Then
                Throw New Exception("er_eliminanota")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Unisce più allestimenti in uno
    ''' </summary>
    ''' <param name="AllestimentoBase">Allestimento di riferimento</param>
    ''' <param name="AllestimentiDaUnire">Lista numerica separata da virgole di allestimenti da unire</param>
    ''' <returns>Torna TRUE se l'operazione è andata a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>Prima di unire gli allestimenti, occorre verificare se gli allestimenti siano o meno prenotati e che siano o meno stati decurtati al magazzino delle quantità (in quanto causerebbero un doppio prelievo)</remarks>
    Public Function UnisciAllestimenti(ByVal AllestimentoBase As String, ByVal AllestimentiDaUnire As String) As Boolean
        Dim DBData As New OdbcConnection
        ' The second connection is opened outside the transaction and is passed on for the
        ' deletion of merged preparations. Both connections are closed in Finally whatever the
        ' outcome.
        Dim dbDataRead As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()


            ' Commit happens only if the whole merge succeeds. Any failure rolls back every
            ' moved row and deleted preparation.
            If Not UnisciAllestimenti(dbDataRead, DBData, DbDataTran, AllestimentoBase, AllestimentiDaUnire) Then Throw New Exception("er_UnisciAllestimenti_" & AllestimentoBase & "_" & AllestimentiDaUnire)

            DbDataTran.Commit()
            DBData.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unisce più allestimenti in uno
    ''' </summary>
    ''' <param name="AllestimentoBase">Allestimento di riferimento</param>
    ''' <param name="AllestimentiDaUnire">Lista numerica separata da virgole di allestimenti da unire</param>
    ''' <returns>Torna TRUE se l'operazione è andata a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>Prima di unire gli allestimenti, occorre verificare se gli allestimenti siano o meno prenotati e che siano o meno stati decurtati al magazzino delle quantità (in quanto causerebbero un doppio prelievo)</remarks>
    Public Function UnisciAllestimenti(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AllestimentoBase As String, ByVal AllestimentiDaUnire As String) As Boolean
        ' All writes go through DBdata and DBdataTran, and nothing is committed here. A False
        ' return leaves the caller to roll back every partial move. Exceptions are logged and
        ' turned into False.
        Try

            ' The base header is read inside the transaction. Its DataAllestimento and
            ' NumeroAllestimento are stamped onto every moved row.
            Dim Allestimento As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, AllestimentoBase)

            Dim FunzioniMagazzino = New FunzioniMagazzino(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Movimentazione As FunzioniMagazzino.ListaMovimentazione
            ' Any picking movement list already built from the base preparation is deleted
            ' first, because the merge changes the rows it was built from. A Chiave of 0 means
            ' no list exists, and the step is skipped.
            Movimentazione = FunzioniMagazzino.RecuperaListaMovimentazioneDaOrigine(DBdata, DBdataTran, FunzioniMagazzino.TipoListaMovimentazione.PrelievoAllVen, Allestimento.Chiave)
            If Movimentazione.Chiave > 0 Then If Not FunzioniMagazzino.EliminaListaMovimentazione(DBdata, DBdataTran, Movimentazione.Chiave) Then Throw New Exception("er_EliminaListaMovimentazione_" & Allestimento.Chiave)

            Dim Query As String
            ' The merge runs only when the list has at least two entries. A single value skips
            ' straight to the header refresh, even if it differs from the base. For example,
            ' "15" moves nothing, while "12,15" with base 12 merges 15 into 12. "15," also
            ' counts as two, and its empty entry is skipped below.
            If AllestimentiDaUnire.Split(","c).Count > 1 Then
                Dim ProgressivoRiga As Integer = 0
                'Eseguo prima un ciclo esterno su tutte le note e le righe che unirò
                Query = "SELECT MAX(ORDINAMENTO) " & _
                        "FROM dt_allven_rows " & _
                        "WHERE CHIAVEALLESTIMENTO=?"
                Dim cmd As New OdbcCommand(Query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("CHIAVEALLESTIMENTO", CInt(AllestimentoBase))
                Dim cmdResult As Object = cmd.ExecuteScalar
                If Not cmdResult Is Nothing AndAlso Not cmdResult Is DBNull.Value Then
                    ProgressivoRiga = Integer.Parse(CStr(cmdResult))
                End If

                For Each AllestimentoDaUnire As String In AllestimentiDaUnire.Split(","c)
                    'Le azioni da compiere sono queste:
                    'Ad ogni riga di allestimento devo cambiare il numero e la data di allestimento
                    'Devo cambiare la chiave dell'allestimento delle note su riga
                    'Devo cambiare ed eliminare gli allestimenti coinvolti nella fusione
                    'Devo cambiare e le note dell'allestimento (considerando o meno il flag)
                    'Devo cambiare i riferimenti a imballo
                    If Not AllestimentoDaUnire.Trim = String.Empty Then

                        'Predispongo i riferimenti
                        If AllestimentoDaUnire.Trim = AllestimentoBase.Trim Then
                            'Non faccio niente
                        Else
                            'Qui eseguo le transazioni da compiere
                            'Aggiorno tutte le righe di allestimento coinvolte, almeno con il numero di allestimento
                            Dim DatiRighe As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, CInt(AllestimentoDaUnire), False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
                            For Each DatoRiga As RigaAllestimento In DatiRighe
                                ProgressivoRiga += 1
                                Query = "UPDATE dt_allven_rows "
                                Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                                Query &= " PWUTENTE=?,"
                                Query &= " PWPROGRAMMA=?,"
                                Query &= " NUMEROALLESTIMENTO=?,"
                                ' DATAALLESTIMENTO, CHIAVEALLESTIMENTO and ORDINAMENTO are
                                ' written inline. Only the user, program and number go through
                                ' parameters, and ODBC binds those by position, so their Add
                                ' order must match the ? order.
                                Query &= " DATAALLESTIMENTO=" & Allestimento.DataAllestimento & ","
                                Query &= " CHIAVEALLESTIMENTO=" & Integer.Parse(AllestimentoBase) & ","
                                Query &= " ORDINAMENTO=" & ProgressivoRiga
                                Query &= " WHERE CHIAVE=" & DatoRiga.Chiave
                                cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                                cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                                cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                                cmd.Parameters.AddWithValue("NUMEROALLESTIMENTO", If(Allestimento.NumeroAllestimento, ""))
                                ' Each row is addressed by its own key, so anything other than
                                ' exactly one updated row aborts the whole merge.
                                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UpdateXUnisci_" & AllestimentoDaUnire & "_r_" & DatoRiga.Chiave)
                            Next

                            'Qui aggiorno le note di riga
                            Query = "UPDATE dt_allven_rows_note "
                            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                            Query &= " PWUTENTE=?,"
                            Query &= " PWPROGRAMMA=?,"
                            Query &= " CHIAVEALLESTIMENTO=" & Integer.Parse(AllestimentoBase)
                            Query &= " WHERE CHIAVEALLESTIMENTO=?"
                            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            cmd.Parameters.AddWithValue("CHIAVEALLESTIMENTO", CInt(AllestimentoDaUnire))
                            ' Zero affected rows is accepted here and for packaging, header
                            ' notes and PEVO, because a preparation may have none of them.
                            ' Only a negative count is treated as failure.
                            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateXUnisci_dt_allven_rows_note_" & AllestimentoDaUnire)

                            'Qui aggiorno gli imballi
                            Query = "UPDATE dt_allven_rows_imb "
                            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                            Query &= " PWUTENTE=?,"
                            Query &= " PWPROGRAMMA=?,"
                            Query &= " CHIAVEALLESTIMENTO=" & Integer.Parse(AllestimentoBase)
                            Query &= " WHERE CHIAVEALLESTIMENTO=?"
                            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            cmd.Parameters.AddWithValue("CHIAVEALLESTIMENTO", CInt(AllestimentoDaUnire))
                            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateXUnisci_dt_allven_rows_imb_" & AllestimentoDaUnire)

                            'Qui aggiorno le note di testata
                            Query = "UPDATE dt_allven_head_note "
                            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                            Query &= " PWUTENTE=?,"
                            Query &= " PWPROGRAMMA=?,"
                            Query &= " CHIAVEALLESTIMENTO=" & Integer.Parse(AllestimentoBase)
                            Query &= " WHERE CHIAVEALLESTIMENTO=?"
                            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            cmd.Parameters.AddWithValue("CHIAVEALLESTIMENTO", CInt(AllestimentoDaUnire))
                            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateXUnisci_dt_allven_head_note_" & AllestimentoDaUnire)

                            'Qui aggiorno PEVO
                            Query = "UPDATE dt_allven_pevo "
                            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                            Query &= " PWUTENTE=?,"
                            Query &= " PWPROGRAMMA=?,"
                            Query &= " CHIAVEDOC=" & Integer.Parse(AllestimentoBase)
                            Query &= " WHERE CHIAVEDOC=?"
                            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            cmd.Parameters.AddWithValue("CHIAVEDOC", CInt(AllestimentoDaUnire))
                            If cmd.ExecuteNonQuery < 0 Then Throw New Exception("er_UpdateXUnisci_dt_allven_pevo_" & AllestimentoDaUnire)

                            'Qui elimino l'allestimento
                            If Not EliminaAllestimentoVendita(dbDataRead, DBdata, DBdataTran, CInt(AllestimentoDaUnire)) Then Throw New Exception("er_EliminaAllestimentoVendita_" & AllestimentoDaUnire)
                        End If
                    End If
                Next
            End If

            'Eseguito il ciclo sull'allestimento principale
            If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(AllestimentoBase), True, True, True) Then Throw New Exception("er_AggiornaTestataAllestimentoVendita_" & AllestimentoBase)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce o modifica il dato della preparazione di un allestimento
    ''' </summary>
    Public Function ModificaPreparazioneAllestimento(ByVal Kallestimento As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()

            ' Commit happens only when the inner update reports True.
            If Not ModificaPreparazioneAllestimento(DBData, DbDataTran, Kallestimento, Utente, Data) Then Throw New Exception("er_ModificaPreparazioneAllestimento")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce o modifica il dato della preparazione di un allestimento
    ''' </summary>
    Public Function ModificaPreparazioneAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kallestimento As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Try
            ' Recording who prepared the shipment also resets STAMPATO to false on the header.
            Dim Query As String = "UPDATE dt_allven_head SET"
            Query &= " PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " STAMPATO='false',"
            Query &= " PREPARATOUSER=?,"
            ' Data is an integer and is written inline. The user name is bound as a parameter,
            ' with Nothing stored as an empty string.
            Query &= " PREPARATODATA=" & Data
            Query &= " WHERE CHIAVE=" & Kallestimento
            Dim cmd As New OdbcCommand(Query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("PREPARATOUSER", If(Utente, ""))
            ' Exactly one header must match. An unknown Kallestimento fails and rolls back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPreparazioneAllestimento_" & Kallestimento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Genera un prelievo automatico, utilizzando un magazzino Fittizio
    ''' </summary>
    ''' <param name="ChiaveRigaAllestimento">Chiave della riga allestimento da prendere in esame</param>
    ''' <returns>Torna TRUE se l'applicazione è andata a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>Occorre verificare che il magazziniere abbia già fatto questo lavoro in precedenza, e controllare se la giacenza sia già disponibile. Ad ogni giacenza sarà abbinato il criterio Last In First Out (LIFO), ovvero caricato per primo, scaricato per ultimo</remarks>
    Public Function CompletaPrelieviRigaAllestimentoConLottoFittizio(ByVal ChiaveRigaAllestimento As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction()
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' Commit happens only if the whole picking completes. Otherwise everything done
            ' for the row is rolled back.
            If Not CompletaPrelieviRigaAllestimentoConLottoFittizio(dbDataRead, DBData, DbDataTran, ChiaveRigaAllestimento) Then Throw New Exception("er_CompletaPrelieviRigaAllestimentoConLottoFittizio_" & ChiaveRigaAllestimento)

            DbDataTran.Commit()
            DBData.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Genera un prelievo automatico, utilizzando un magazzino Fittizio
    ''' </summary>
    ''' <param name="ChiaveRigaAllestimento">Chiave della riga allestimento da prendere in esame</param>
    ''' <returns>Torna TRUE se l'applicazione è andata a buon fine, FALSE in caso di errore</returns>
    ''' <remarks>Occorre verificare che il magazziniere abbia già fatto questo lavoro in precedenza, e controllare se la giacenza sia già disponibile. Ad ogni giacenza sarà abbinato il criterio Last In First Out (LIFO), ovvero caricato per primo, scaricato per ultimo</remarks>
    Public Function CompletaPrelieviRigaAllestimentoConLottoFittizio(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer) As Boolean
        Try
            ' The row is read inside the same transaction that will hold the picking. A key of
            ' 0 or less means the row does not exist.
            Dim DatiRiga As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If DatiRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & ChiaveRigaAllestimento)
            ' The read connection is passed through together with the transaction.
            If Not CompletaPrelieviRigaAllestimentoConLottoFittizio(DBdataRead, DBdata, DBdataTran, DatiRiga) Then Throw New Exception("er_CompletaPrelieviRigaAllestimentoConLottoFittizio_" & ChiaveRigaAllestimento)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
