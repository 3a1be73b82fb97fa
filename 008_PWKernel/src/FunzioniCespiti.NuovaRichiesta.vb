Option Strict Off
Option Explicit On

Partial Public Class FunzioniCespiti

#Region "Pratiche Struttura"


    ''' <summary>
    ''' Elimina pratica
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione Ms SqlServer</param>
    ''' <param name="DBArchivio">Connessione al database Archivio</param>
    ''' <param name="DBArchivioTran">Transazione Ms Sql Server sul database Archivio</param>
    ''' <param name="Chiave">chiave della pratica da eliminare</param>
    ''' <param name="UsaDitta">Se impostato a true viene usato il codice ditta Login.Azienda</param>
    ''' <param name="ListaParametriCespiti">Lista parametri per la gestione cespiti</param>
    ''' <returns>True se ok, false in caso di errore</returns>
    ''' <remarks>Cancella la pratica e gli eventuali allegati associati,
    ''' cancella le attività,
    ''' e cancella le note associate</remarks>
    Public Function EliminaPratica(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, ByRef Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Generic.Dictionary(Of String, String)) As Boolean
        Try
            Dim Pratica As Pratica
            Dim ListaNoteAssociate As ArrayList
            Dim ListaAllegatiAssociati As ArrayList
            Dim ListaAttivitaAssociate As ArrayList
            Dim NoteAssociate As FunzioniCommenti.Nota
            Dim AllegatiAssociati As AllegatoPratica
            Dim AttivitaAssociate As Attivita
            Dim ListaCampi As Collections.Specialized.StringCollection
            Dim CreazioneTicket As Generic.Dictionary(Of String, String)
            Dim FunzioniTK As FunzioniTicket
            Dim TK As FunzioniTicket.Ticket
            Dim AttCreazioneTK As FunzioniTicket.AttivitaTicket
            Dim CodiceLingua As String
            Dim Dictionary As Generic.Dictionary(Of String, String)
            Dim DictionaryPratiche As Generic.Dictionary(Of String, String)
            Dim CommentoAttivitaTK As String
            Dim UsaDittaTK As Boolean
            Dim RicTK As Boolean
            Dim FunzioniEL As FunzioniElementi
            Dim AnagFornitore As FunzioniElementi.AnagraficaElementi
            Dim FunzioniPR As FunzioniProdotti
            Dim DatiProdotto As FunzioniProdotti.Prodotto
            Dim NuovaRichiesta As NuovaRichiesta

            'Recupero la pratica
            Pratica = Me.RecuperaPratica(DBdata, DBdataTran, Chiave, UsaDitta)
            ' A key of 0 or less means the case was not found. Every Throw in this method ends in
            ' the Catch, which logs and returns False. This method never commits or rolls back, so
            ' steps already run stay pending in DBdataTran, and the caller decides what happens to
            ' them.
            If Pratica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPratica")
            End If

            'Se la nuova richiesta è valorizzata la rimetto al suo stato iniziale: Non approvata
            If Pratica.ChiaveRichiesta > 0 Then
                'Recupero la nuova richiesta
                NuovaRichiesta = Me.RecuperaNuovaRichiesta(DBdata, DBdataTran, Pratica.ChiaveRichiesta, UsaDitta)
                If NuovaRichiesta.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaNuovaRichiesta")
                End If

                'Modifico la nuova richiesta HD
                If Me.ModificaNuovaRichiesta(DBdata, DBdataTran, NuovaRichiesta.Chiave, NuovaRichiesta.Oggetto, NuovaRichiesta.Descrizione, FunzioniCespiti.StatoRichiesta.NonApprovata, _
                                                NuovaRichiesta.UtenteAssegnato, NuovaRichiesta.DataAssegnazione, NuovaRichiesta.DataRilascio, NuovaRichiesta.UtenteRilascio, NuovaRichiesta.UtenteImmissione, UsaDitta) = False Then
                    Throw New Exception("er_ModificaNuovaRichiesta_" & CStr(NuovaRichiesta.Chiave))
                End If
            End If

            'Recupero le note associate alla pratica
            ListaNoteAssociate = Me.RecuperaNoteTestataPratica(DBdata, DBdataTran, Chiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            'Elimino le note associate
            For Each NoteAssociate In ListaNoteAssociate
                'Eliminazione dell'associazione delle note
                If Me.EliminaNotaTestataPratica(DBdata, DBdataTran, CInt(NoteAssociate.Chiave), UsaDitta) = False Then
                    Throw New Exception("er_EliminaNotaAssociata")
                End If
            Next

            'Recupero gli allegati associati alla pratica
            ListaAllegatiAssociati = Me.RecuperaAllegatiPratica(DBdata, DBdataTran, Chiave, UsaDitta, Nothing)

            'Elimino gli allegati associati
            For Each AllegatiAssociati In ListaAllegatiAssociati
                ' Attachment deletion also works through DBArchivio and DBArchivioTran. The caller
                ' has to commit or roll back both transactions together.
                If Me.EliminaAllegatoPratica(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CStr(AllegatiAssociati.Chiave), UsaDitta) = False Then
                    Throw New Exception("er_EliminaAllegatoAssociato")
                End If
            Next

            ' eliminazione delle attività associate
            '-------------------------------------------------------------
            ListaAttivitaAssociate = Me.RecuperaListaAttivitaPratica(DBdata, DBdataTran, Chiave, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            For Each AttivitaAssociate In ListaAttivitaAssociate
                If Me.EliminaAttivitaPratica(DBdata, DBdataTran, AttivitaAssociate.Chiave, UsaDitta, ListaParametriCespiti) = False Then
                    Throw New Exception("er_EliminaAttivitaAssociata")
                End If
            Next

            'Devo effettuare delle modifiche sul ticket associato alla pratica (e alla nuova richiesta) ?
            If Pratica.ChiaveTicket > 0 Then
                ' Ticket functions use the company code by default. A non-empty USADITTA parameter
                ' overrides this. Boolean.Parse accepts only "True" or "False", ignoring case and
                ' surrounding spaces. Any other value throws and fails the whole deletion.
                UsaDittaTK = True
                ' GetParameters reads the GestioneTicket section. Its USADITTA and
                ' CODLINGUAATTIVITALINK keys are optional here.
                CreazioneTicket = Me.Utility.GetParameters("GestioneTicket", "", True)
                RicTK = If(CreazioneTicket.ContainsKey("USADITTA"), CreazioneTicket("USADITTA") <> "", False)
                If RicTK Then UsaDittaTK = Boolean.Parse(CreazioneTicket("USADITTA"))
                FunzioniTK = New FunzioniTicket(Login, UsaDittaTK)

                ' A missing ticket fails the deletion, even though the case itself exists.
                TK = FunzioniTK.RecuperaTicket(DBdata, DBdataTran, Pratica.ChiaveTicket)
                If TK.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & CStr(Pratica.ChiaveTicket))
                End If

                'Recupero l'attività di creazione del ticket associata alla connessione
                AttCreazioneTK = FunzioniTK.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, Pratica.Chiave, FunzioniTicket.TipoRiferimentoAttivita.Pratica, FunzioniTicket.TipoAttivita.Pratica, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                'ATTENZIONE
                'Elimino tutte le connessioni dell'attività di creazione ticket costruita con la nuova richiesta che ho eliminato
                If CDbl(AttCreazioneTK.Chiave) > 0 Then
                    If FunzioniTK.EliminaRiferimentiAttivitaTicket(DBdata, DBdataTran, AttCreazioneTK.Chiave) = False Then
                        Throw New Exception("er_EliminaRiferimentiAttivitaTicket")
                    End If
                End If

                CodiceLingua = Login.Lingua
                ' The parameter language replaces the login language only when it is non-blank
                ' after trimming.
                If CreazioneTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(CreazioneTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                    CodiceLingua = CreazioneTicket("CODLINGUAATTIVITALINK")
                End If
                ' The ticket dictionary supplies the sentence words, and the GestioneCespiti
                ' dictionary supplies the field labels.
                Dictionary = Me.Utility.GetDictionary(CodiceLingua, Login.RootPath + "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                DictionaryPratiche = Me.Utility.GetDictionary(CodiceLingua, Login.RootPath + "\PWNET\Applications\GestioneCespiti\Dictionary", "application")

                'Inserisco un'attività nel ticket associato 
                CommentoAttivitaTK = ""
                ' A missing dictionary key falls back to the key text itself, so the summary is
                ' never empty. The first line reads "<eliminatapratica> <indata> dd/MM/yyyy".
                If Dictionary.ContainsKey("eliminatapratica") Then
                    CommentoAttivitaTK = Dictionary("eliminatapratica")
                Else
                    CommentoAttivitaTK = "eliminatapratica"
                End If
                CommentoAttivitaTK = CommentoAttivitaTK & " "
                If Dictionary.ContainsKey("indata") Then
                    CommentoAttivitaTK = CommentoAttivitaTK & Dictionary("indata")
                Else
                    CommentoAttivitaTK = CommentoAttivitaTK & "indata"
                End If
                ' The date here comes from the application's clock, formatted independently of
                ' culture.
                CommentoAttivitaTK = CommentoAttivitaTK & " " & System.DateTime.Now.ToString("dd/MM/yyyy")

                ' The activity list was read before the activities were deleted above. The summary
                ' is built from that in-memory list, so it must keep its contents after the
                ' deletion loop.
                If ListaAttivitaAssociate.Count > 0 Then
                    CommentoAttivitaTK = CommentoAttivitaTK & Environment.NewLine
                    If Dictionary.ContainsKey("quotazioni") Then
                        CommentoAttivitaTK = CommentoAttivitaTK & Dictionary("quotazioni")
                    Else
                        CommentoAttivitaTK = CommentoAttivitaTK & "quotazioni"
                    End If
                    CommentoAttivitaTK = CommentoAttivitaTK & ":" & Environment.NewLine

                    FunzioniEL = New FunzioniElementi(Login)
                    FunzioniPR = New FunzioniProdotti(Login)
                    DatiProdotto = Nothing
                    For Each AttivitaAssociate In ListaAttivitaAssociate
                        ' Each activity starts after a blank line. Empty fields add nothing, and a
                        ' field's " - " prefix appears only when that field has a value.
                        CommentoAttivitaTK = CommentoAttivitaTK & Environment.NewLine & Environment.NewLine
                        ' The supplier is looked up by code first, then by trimmed company name
                        ' among "FORNITORE" records. If both lookups fail, only the trimmed
                        ' description is written.
                        If AttivitaAssociate.Fornitore <> "" Then
                            AnagFornitore = FunzioniEL.PrelevaAnagraficaElementi(DBdata, DBdataTran, AttivitaAssociate.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If AnagFornitore.Codice = "" Then
                                AnagFornitore = FunzioniEL.PrelevaAnagraficaElementiDaRagioneSociale(DBdata, DBdataTran, If(AttivitaAssociate.DescFornitore, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, "FORNITORE", False)
                            End If
                            If AnagFornitore.Codice <> "" Then
                                ' Shown as "company name (code) ".
                                CommentoAttivitaTK = CommentoAttivitaTK & AnagFornitore.RagioneSociale & " (" & AnagFornitore.Codice & ") "
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & If(AttivitaAssociate.DescFornitore, "").Trim
                            End If
                        End If
                        If AttivitaAssociate.Prodotto <> "" Then
                            ' Labels come from the GestioneCespiti dictionary. A missing key
                            ' prints the key itself, so the summary keeps its layout.
                            If DictionaryPratiche.ContainsKey("prodotto") Then
                                CommentoAttivitaTK = CommentoAttivitaTK & DictionaryPratiche("prodotto")
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & "prodotto"
                            End If
                            CommentoAttivitaTK = CommentoAttivitaTK & " : " & AttivitaAssociate.Prodotto & " "
                        End If

                        ' A unit cost of 0 or less is left out.
                        If AttivitaAssociate.CUPrevisto > 0 Then
                            CommentoAttivitaTK = CommentoAttivitaTK & " - "
                            If DictionaryPratiche.ContainsKey("cuprevisto") Then
                                CommentoAttivitaTK = CommentoAttivitaTK & DictionaryPratiche("cuprevisto")
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & "cuprevisto"
                            End If
                            ' N2 uses the current culture. For example, 1234.5 prints as
                            ' "1,234.50" under en-US and as "1.234,50" under it-IT.
                            CommentoAttivitaTK = CommentoAttivitaTK & " : " & AttivitaAssociate.CUPrevisto.ToString("N2")
                        End If

                        ' A quantity of 0 or less is left out of the summary.
                        If AttivitaAssociate.QTANecessaria > 0 Then
                            CommentoAttivitaTK = CommentoAttivitaTK & " - "
                            If DictionaryPratiche.ContainsKey("qtanecessaria") Then
                                CommentoAttivitaTK = CommentoAttivitaTK & DictionaryPratiche("qtanecessaria")
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & "qtanecessaria"
                            End If
                            CommentoAttivitaTK = CommentoAttivitaTK & " : " & AttivitaAssociate.QTANecessaria
                        End If

                        ' DataConsPrevista is an eight-digit yyyyMMdd number, rewritten here as
                        ' dd/MM/yyyy. A value that does not parse throws and fails the whole
                        ' deletion. The delivery period text is used only when no date is set.
                        If AttivitaAssociate.DataConsPrevista > 0 Then
                            CommentoAttivitaTK = CommentoAttivitaTK & " - "
                            If DictionaryPratiche.ContainsKey("dataconsprevista") Then
                                CommentoAttivitaTK = CommentoAttivitaTK & DictionaryPratiche("dataconsprevista")
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & "dataconsprevista"
                            End If
                            ' DateTimeFormatInfo supplies the invariant calendar for parsing.
                            CommentoAttivitaTK = CommentoAttivitaTK & " : " & System.DateTime.ParseExact(CStr(AttivitaAssociate.DataConsPrevista), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        ElseIf AttivitaAssociate.PeriodoConsPrevisto <> "" Then
                            CommentoAttivitaTK = CommentoAttivitaTK & " - "
                            If DictionaryPratiche.ContainsKey("periodoconsprevisto") Then
                                CommentoAttivitaTK = CommentoAttivitaTK & DictionaryPratiche("periodoconsprevisto")
                            Else
                                CommentoAttivitaTK = CommentoAttivitaTK & "periodoconsprevisto"
                            End If
                            CommentoAttivitaTK = CommentoAttivitaTK & " : " & AttivitaAssociate.PeriodoConsPrevisto
                        End If
                    Next
                End If

                ' The same assignee, status and priority are passed as both old and new values, so
                ' the summary activity leaves the ticket's state unchanged. A result of 0 or less
                ' counts as failure.
                If FunzioniTK.InserisciAttivitaTicket(DBdata, DBdataTran, Pratica.ChiaveTicket, Login.Utente, System.DateTime.Now, CommentoAttivitaTK, FunzioniTicket.TipoAttivita.Pratica,
                                                            TK.UtenteAssegnato, TK.UtenteAssegnato, TK.GruppoAssegnato, TK.StatoTicket, TK.StatoTicket, TK.Avanzamento, FunzioniTicket.Esito.Normale,
                                                            Dictionary, FunzioniTicket.TipoRiferimentoAttivita.Ticket, 0, 0, 0, TK.Priorita, TK.Priorita, FunzioniTicket.approvazioneProject.nessuna, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivita_" & CStr(Pratica.ChiaveTicket))
                End If
            End If

            'Elimino la pratica selezionata.
            ListaCampi = New Collections.Specialized.StringCollection
            ListaCampi.Add("CHIAVE=" & CStr(Chiave))
            ' With UsaDitta, rows with an empty or null DITTA match as well as rows of the current
            ' company.
            If UsaDitta Then
                ListaCampi.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If
            ' The case row is deleted last. The steps above look up notes, attachments, activities
            ' and ticket references by its key.
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_prat", ListaCampi, True) <> TelnoVan.TelnoVan.DBOperationResult.DBOK Then
                Throw New Exception("ErrDelete")
            End If

            Return True
        Catch ex As Exception
            'salvataggio log
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Nuove richieste"

    ''' <summary>
    ''' Inserisce una nuova pratica a partire da una nuova richiesta
    ''' </summary>
    ''' <param name="NuovaRichiesta">Nuova richiesta</param>
    ''' <param name="UtenteAssegnato">Utente assegnato</param>
    ''' <param name="Contatore">Contatore da utilizzare per il numero della pratica</param>
    ''' <param name="UsaDitta">Se impostato a True viene usato il codice ditta Login.Azienda</param>
    ''' <returns>Restituisce il risultato dell'inserimento,
    ''' valore maggiore di zero se tutto ok (codice identificativo del record inserito),
    ''' minore di zero in caso di errore </returns>
    ''' <remarks>Inserisce e restituisce il codice della pratica inserita </remarks>
    Public Function InserisciPraticaDaNuovaRichiesta(ByVal NuovaRichiesta As FunzioniCespiti.NuovaRichiesta, ByVal UtenteAssegnato As String, ByVal Contatore As String, ByVal UsaDitta As Boolean) As Integer
        ' This overload owns its connection and transaction. It commits only when a positive key
        ' comes back, and it returns -1 after rolling back on any error.
        Dim conn As New System.Data.Odbc.OdbcConnection
        Dim oTransaction As System.Data.Odbc.OdbcTransaction = Nothing
        Dim ChiavePraticaInserita As Integer

        Try
            'Apro la connessione
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            'Creo la transazione
            oTransaction = conn.BeginTransaction()

            'Inserisco la pratica
            ChiavePraticaInserita = InserisciPraticaDaNuovaRichiesta(conn, oTransaction, NuovaRichiesta, UtenteAssegnato, Contatore, UsaDitta)
            If ChiavePraticaInserita <= 0 Then
                Throw New Exception("Er_Insert")
            End If

            'Confermo le transazioni
            oTransaction.Commit()

            'Chiudo la connessione
            conn.Close()

            'Restituisce la chiave della pratica inserita
            InserisciPraticaDaNuovaRichiesta = ChiavePraticaInserita

        Catch ex As Exception
            If oTransaction IsNot Nothing Then
                oTransaction.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the only failure value. Callers test for 0 or less.
            InserisciPraticaDaNuovaRichiesta = -1
        Finally
            ' Closes the connection on every path, including after a failed Open or Rollback.
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Routine overloaded
    ''' </summary>
    Public Function InserisciPraticaDaNuovaRichiesta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal NuovaRichiesta As FunzioniCespiti.NuovaRichiesta, ByVal UtenteAssegnato As String, ByVal Contatore As String, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim StrCampi As String
            Dim StrSql As String
            Dim xcm As System.Data.Odbc.OdbcCommand
            Dim ValoriParametri As New Generic.List(Of String)

            'Preparo il comando SQL (senza dati binari)
            StrCampi = "INSERT INTO dt_cespiti_prat (" _
                & "INUSE," _
                & "USERINUSE," _
                & "PRGINUSE," _
                & "PWDATA," _
                & "PWUTENTE," _
                & "PWPROGRAMMA," _
                & "DITTA," _
                & "STATO," _
                & "DATAIMMISSIONE," _
                & "UTENTEIMMISSIONE," _
                & "OGGETTO," _
                & "DESCRIZIONE," _
                & "STATOPRATICA," _
                & "UTENTEASSEGNATO," _
                & "DATAASSEGNAZIONE," _
                & "DATACHIUSURA," _
                & "UTENTECHIUSURA," _
                & "UNITAPRODUTTIVA," _
                & "TIPOPROGETTO," _
                & "TIPOCOSTO," _
                & "CESPITI," _
                & "CHIAVERICHIESTA," _
                & "NUMERO," _
                & "CHIAVETICKET" _
                & ")"

            ' INUSE 0 with empty USERINUSE and PRGINUSE makes the new case start unlocked. PWDATA
            ' takes the database server's clock.
            StrSql = StrCampi _
                & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            ValoriParametri.Add(Login.Utente & "")
            ValoriParametri.Add(Login.ApplicazioneDelTab & "")
            If UsaDitta Then
                StrSql = StrSql & "?,"
                ValoriParametri.Add(Login.Azienda & "")
            Else
                StrSql = StrSql & "'',"
            End If
            ' DATAIMMISSIONE comes from the application's clock as text to the minute.
            ' DATAASSEGNAZIONE on the next lines is a yyyyMMdd number, and DATACHIUSURA is 0.
            StrSql = StrSql _
                & "'','" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',?,"
            ValoriParametri.Add(Login.Utente & "")
            StrSql = StrSql _
                & "'" & Utility.ValidateString((If(NuovaRichiesta.Oggetto, "")), TelnoVan.TelnoVan.MatchType.Text) & "',"
            StrSql = StrSql _
                & "'" & Utility.ValidateString((If(NuovaRichiesta.Descrizione, "")), TelnoVan.TelnoVan.MatchType.RTFText) & "',"
            StrSql = StrSql _
                & "'" & CStr(StatoPratica.InsertaMod) & "',"
            StrSql = StrSql _
                & "?,"
            ValoriParametri.Add(UtenteAssegnato & "")
            StrSql = StrSql _
                & DateTime.Now.ToString("yyyyMMdd") & ","
            StrSql = StrSql _
                & "0,"
            StrSql = StrSql _
                & "'',"
            StrSql = StrSql _
                 & "'',"
            StrSql = StrSql _
                & "'',"
            StrSql = StrSql _
               & "'',"
            StrSql = StrSql _
               & "'',"
            ' CHIAVERICHIESTA links the case to its request. EliminaPratica uses it to reset that
            ' request to NonApprovata.
            StrSql = StrSql _
                & CStr(NuovaRichiesta.Chiave) & ","
            StrSql = StrSql _
                & "?,"
            ValoriParametri.Add(Contatore & "")
            ' CHIAVETICKET is 0, so the ticket step of EliminaPratica is skipped for this case
            ' while it stays 0.
            StrSql = StrSql _
                & "0"
            StrSql = StrSql & ")"
            xcm = Nothing
            ' The command joins the transaction only when one is given.
            If DBdataTran Is Nothing Then
                xcm = New System.Data.Odbc.OdbcCommand(StrSql, DBdata)
            Else
                xcm = New System.Data.Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional. Values must be added in the same order as the ?
            ' marks appear in StrSql. Adding a ? without a matching Add shifts every later value
            ' into the wrong column.
            For Each Valore As String In ValoriParametri
                xcm.Parameters.AddWithValue("?", Valore)
            Next
            ' Exactly one inserted row is required; any other count is logged and returns -1.
            If xcm.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            'Prelevo la chiave inserita.
            xcm = New System.Data.Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_cespiti_prat WHERE CHIAVERICHIESTA=? AND NUMERO=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            xcm.Parameters.AddWithValue("?", NuovaRichiesta.Chiave)
            xcm.Parameters.AddWithValue("?", Contatore & "")
            xcm.Parameters.AddWithValue("?", Login.Utente & "")
            ' CInt converts the scalar. A DBNull result throws and is returned as -1.
            Dim ChiavePraticaInserita As Integer = CInt(xcm.ExecuteScalar)
            Return ChiavePraticaInserita

        Catch ex As Exception
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


#End Region

#Region "Gestione Lock Record Nuova richiesta"

    ''' <summary>
    ''' Blocco la scheda della Nuova Richiesta
    ''' </summary>
    ''' <param name="ChiaveNuovaRichiesta">Codice della nuova richiesta da bloccare</param>
    ''' <param name="UsaDitta">True se filtro anche per ditta in lavorazione, false per non filtrare la query per ditta in lavorazione.</param>
    ''' <returns>True: se il blocco va a buon fine 
    ''' False: In caso di errore </returns>
    ''' <remarks>ATTENZIONE : La necessità nasce dal fatto che il blocco record è stato spostato
    ''' fuori dalla transazione di creazione di una pratica da una richiesta o da nuova richiesta
    ''' e questo può causare problemi in caso di blocco delle risorse</remarks>
    Public Function BloccaRecordNuovaRichiesta(ByVal ChiaveNuovaRichiesta As Integer, ByVal UsaDitta As Boolean) As Boolean
        ' The lock is taken and committed on its own connection, independently of any
        ' case-creation transaction.
        Dim conn As New System.Data.Odbc.OdbcConnection
        Dim oTransaction As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            'Creo la transazione
            oTransaction = conn.BeginTransaction()

            'Blocco il record della nuova richiesta 
            If BloccaRecordNuovaRichiesta(conn, oTransaction, ChiaveNuovaRichiesta, UsaDitta) = False Then
                Throw New Exception("er_BloccaRecordSchedaNuovaRichiesta")
            End If

            'Confermo la transazione
            oTransaction.Commit()

            'Chiudo la connessione
            conn.Close()

            ' True means the lock exists, including when another session already held it.
            Return True

        Catch ex As Exception
            'Annullamento della transazione in caso di errore
            If oTransaction IsNot Nothing Then
                oTransaction.Rollback()
            End If
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Routine overloaded
    ''' </summary>
    Public Function BloccaRecordNuovaRichiesta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveNuovaRichiesta As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim ListaCampiChiaveNuovaRichiesta As New Collections.Specialized.StringCollection

            'Setto la collection per la lettura e il blocco del record della nuova richiesta HD
            ListaCampiChiaveNuovaRichiesta.Add("CHIAVE=" & CStr(ChiaveNuovaRichiesta))
            'Controllo se il record è bloccato
            If Utility.IsDBRecordLock(DBdata, DBdataTran, ListaCampiChiaveNuovaRichiesta, "dt_cespiti_ric", True).isLock = False Then
                ' The lock is tagged with program "GestioneCespiti", which is the value
                ' SbloccaRecordNuovaRichiesta filters on.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_ric", ListaCampiChiaveNuovaRichiesta, True, "SessionID", "GestioneCespiti", UsaDitta) = False Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            ' The inner overload never commits, so the caller's transaction decides whether the
            ' lock persists.
            Return True
        Catch ex As Exception
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sblocca le Nuove Richieste precedentemente bloccate (Codice: "GestioneCespiti") in una modifica.
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">True: indica che tutte le righe bloccate da questo login (anche in instanze diverse) saranno sbloccate, 
    ''' False: indica che solo le righe bloccate in questa instance saranno sbloccate </param>
    ''' <param name="UsaDitta">true se filtro anche per ditta in lavorazione, false per non filtrare la query per ditta in lavorazione.</param>
    ''' <param name="SessionID">Nome della variabile di sessione del lock da cancellare</param>
    ''' <returns>True: se lo sblocco ha buon fine, False: Se ci sono stati errori</returns>
    ''' <remarks>ATTENZIONE : Le Nuove Richieste possono essere bloccate dall'utilizzo della Gestione
    ''' Hard Disk e dall'utilizzo della Gestione cespiti. Questa routine avrà effetto soltanto sulle richieste
    ''' bloccate nella Gestione Cespiti. Per svuotare l'intera tabella di blocco utilizzare il metodo dall'oggetto Login.</remarks>
    Public Function SbloccaRecordNuovaRichiesta(ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim conn As New System.Data.Odbc.OdbcConnection
        Dim oTransaction As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            'Creo la transazione
            oTransaction = conn.BeginTransaction()


            'Effettuo lo Sblocco all'interno della transazione
            If SbloccaRecordNuovaRichiesta(conn, oTransaction, SbloccaInteroLogin, UsaDitta, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordNuovaRichiesta")
            End If

            'Confermo le modifiche nella transazione
            oTransaction.Commit()

            'Chiudo la connessione
            conn.Close()

            'Restituisco valore positivo
            Return True

        Catch ex As Exception
            If oTransaction IsNot Nothing Then
                oTransaction.Rollback()
            End If
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)

            'restituisco valore negativo (fallito)
            Return False
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Routine overloaded
    ''' </summary>
    Public Function SbloccaRecordNuovaRichiesta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ListaCampi As New Collections.Specialized.StringCollection

            If SbloccaInteroLogin Then
                'Svuoto tutti i lock in precedenza inseriti dallo stesso Login.ID
                ListaCampi.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                'Svuoto solo i lock in precedenza inseriti con la medesima sessione.
                If SessionID = "SessionID" Then
                    'Non specificato SessionID svuoto il lock di questa sessione
                    ListaCampi.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    'Svuoto qualsiasi lock con il SessionID specificato
                    ListaCampi.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Only locks written by GestioneCespiti are released. Locks written under other
            ' program codes stay in place.
            ListaCampi.Add("PRGINUSE='GestioneCespiti'")

            ' False asks DBRecordLock to remove the matching locks rather than create one.
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_ric", ListaCampi, False, "SessionID", "GestioneCespiti", UsaDitta) = False Then
                Throw New Exception("er_DBRecordLock")
            End If

            ' Returning True does not mean any row was unlocked. An empty match also counts as
            ' success.
            Return True

        Catch ex As Exception
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)

            'restituisco valore negativo (fallito)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imposta la Modalita Visualizza se il blocco record non è possibile. Imposta la Modalita Modifica e 
    ''' effettua il Lock del Record del pratiche Tecniche se il blocco è possibile.
    ''' </summary>
    ''' <param name="ChiaveNuovaRichiesta">Chiave del record inserita, -1 in caso di errore nella funzione</param>
    ''' <param name="RecordLock">Dettaglio dello stato del lock in caso di modalita Visualizza</param>
    ''' <param name="UsaDitta">Se impostato a True viene usato per effettuare il lock record il codice 
    ''' ditta Login.Azienda</param>
    ''' <param name="ModalitaDaImpostare">Se impostato a Modifica indica l'operazione di modifica 
    ''' da eseguire sulla pratica</param>
    ''' <returns>Restituisce la modalità impostata : Nuovo, Modifica, o Visualizza</returns>
    ''' <remarks>Ritorna Modalita Visualizza se il record è gia in uso (RecordLock e IDLock).
    ''' ATTENZIONE : Il blocco record non viene effettuato al caricamento della scheda in quanto il Record
    ''' verrà creato soltanto alla conferma dell'inserimento</remarks>
    Public Function ImpostaModalitaSchedaNuovaRichiesta(ByVal ChiaveNuovaRichiesta As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, ByVal UsaDitta As Boolean, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim conn As New System.Data.Odbc.OdbcConnection
        Dim oTransaction As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            'Creo la transazione
            oTransaction = conn.BeginTransaction()

            'Effettuo la imposta modalità all'interno della transazione
            ImpostaModalitaSchedaNuovaRichiesta = ImpostaModalitaSchedaNuovaRichiesta(conn, oTransaction, ChiaveNuovaRichiesta, RecordLock, UsaDitta, ModalitaDaImpostare)

            'Confermo le modifiche nella transazione
            oTransaction.Commit()

            'Chiudo la connessione
            conn.Close()

        Catch ex As Exception
            'Annullo la transazione
            If oTransaction IsNot Nothing Then
                oTransaction.Rollback()
            End If
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)

            ' Nothing converts to the enum's zero value, which is what callers receive on error.
            Return Nothing
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Routine overloaded
    ''' </summary>
    Public Function ImpostaModalitaSchedaNuovaRichiesta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveNuovaRichiesta As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, ByVal UsaDitta As Boolean, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        ' The return value starts as Nothing, so an unexpected path yields the enum's zero value.
        Try
            ImpostaModalitaSchedaNuovaRichiesta = Nothing
            Dim ListaCampiChiaveNuovaRichiesta As New Collections.Specialized.StringCollection

            'Setto la collection per la lettura e il blocco del record della pratica 
            ListaCampiChiaveNuovaRichiesta.Add("CHIAVE=" & CStr(ChiaveNuovaRichiesta))

            'Gestione del caso pratica = Archivio (Utilizzo per la procedura).
            If UsaDitta = True Then
                'Aggiungo la condizione per verificare l'utilizzo della ditta.
                ListaCampiChiaveNuovaRichiesta.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            End If

            'Controllo se il record è bloccato
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ListaCampiChiaveNuovaRichiesta, "dt_cespiti_ric", True)
            ' A lock held by this session gives Modifica, unless "visualizza" is requested. In
            ' that case the lock is released and Visualizza is returned, or Modifica if the
            ' release fails. A lock held by anyone else always gives Visualizza.
            If RecordLock.isLock Then
                'Record bloccato, Lo sblocco se ero io a bloccarlo sino a qualche momento prima:
                If RecordLock.UserCode = Login.SessionID Then
                    'Stavo già bloccando il record (anche in questa sessione)
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'Sblocco il record se modalita Visualizza in quanto io avevo già bloccato il record. solo visualizzazione dati.
                        ListaCampiChiaveNuovaRichiesta.Add("USERINUSE='" & Login.SessionID & "'")
                        ListaCampiChiaveNuovaRichiesta.Add("PRGINUSE='GestioneCespiti'")
                        If Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_ric", ListaCampiChiaveNuovaRichiesta, False, "SessionID", "GestioneCespiti", UsaDitta) = True Then
                            ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                ' An unlocked record is locked only when "modifica" is requested, compared
                ' case-insensitively. The default "" gives Visualizza with no lock taken. A
                ' Nothing mode makes ToLower throw, and the catch returns Nothing.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'Il record non è bloccato provo a bloccarlo:
                    If BloccaRecordNuovaRichiesta(DBdata, DBdataTran, ChiaveNuovaRichiesta, UsaDitta) Then
                        ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    ImpostaModalitaSchedaNuovaRichiesta = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
        Catch ex As Exception
            'salvataggio log
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

#End Region

End Class
