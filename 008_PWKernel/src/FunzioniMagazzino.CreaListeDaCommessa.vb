' Builds warehouse movement lists from job order rows, using the caller's ODBC connection and
' transaction. Both functions load each requested job row and keep only rows with a positive
' quantity. They group those rows by product, so each product becomes one list row whose quantity
' is the sum and whose origin field holds the comma-joined row keys. The load function writes a
' single list from a configured default and then generates its derived lists. The unload function
' first skips rows already on an open unload list, then builds one list per configuration inferred
' from each product's suggested receiving location. Errors are thrown internally, logged, and
' reported only through the return value.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

#Region " Creazione Lista di Caricamento su Commessa "

    ''' <summary>
    ''' Returns the new list header key, 0 when no requested row has a reserved quantity, or -1 on
    ''' any failure. Reads and writes go through DBdata and DBdataTran, so committing or rolling
    ''' back is left to the caller; nothing here undoes rows already inserted when a later step
    ''' fails.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaPrenotazioniCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCommessa As FunzioniCommessa.TestataCommessa, ByVal ListaChiaviDettagli As List(Of Integer)) As Integer
        ' The separate company-database connection is closed in the Finally block, so it is
        ' released on the early Return 0 and on failure too.
        Dim DBAzienda As New OdbcConnection
        Try
            'Apertura DB aziendale
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            'Apertura funzioni di gestione delle commesse
            Dim dbCommessa As New FunzioniCommessa(Login)
            ' Keyed by product code; each entry holds the unit of measure of its first row, the
            ' summed reserved quantity and the keys of the contributing job rows.
            Dim ListaDettagli As New Dictionary(Of String, DettaglioPrenotazioneCommessa)

            Dim Dettaglio As New DettaglioPrenotazioneCommessa
            Dim RigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa

            For Each chiaveDettaglio As Integer In ListaChiaviDettagli

                'Se la riga ha quantità prenotata, la inserisco nella pre-lista di caricamento
                RigaCommessa = dbCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, chiaveDettaglio)
                ' A non-positive key means the row could not be read; the throw sends control to
                ' the Catch, and the function returns -1.
                If RigaCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & chiaveDettaglio)

                ' Rows with zero or negative reserved quantity are ignored. Example: rows 7
                ' (product A, 2), 9 (product A, 3) and 12 (product B, 0) give one entry A with
                ' quantity 5 and keys 7 and 9; B is dropped.
                If RigaCommessa.QtaPrenotata > 0 Then
                    If ListaDettagli.ContainsKey(RigaCommessa.Prodotto) Then
                        Dettaglio = ListaDettagli(RigaCommessa.Prodotto)
                        Dettaglio.Quantita += RigaCommessa.QtaPrenotata
                        Dettaglio.ListaDettagli.Add(RigaCommessa.Chiave)
                        ' Writing the entry back keeps the stored total current even if the detail
                        ' type is held by value.
                        ListaDettagli(RigaCommessa.Prodotto) = Dettaglio
                    Else
                        ' The first row seen for a product sets the unit of measure; later rows
                        ' for that product only add quantity, and their unit is not compared.
                        ListaDettagli.Add(RigaCommessa.Prodotto, New DettaglioPrenotazioneCommessa With {.UM = RigaCommessa.UnitaMisura, .Quantita = RigaCommessa.QtaPrenotata, .ListaDettagli = New List(Of Integer) From {RigaCommessa.Chiave}})
                    End If
                End If
            Next

            'Se la pre-lista è vuota esco
            If ListaDettagli.Count = 0 Then
                ' An empty pre-list is not an error: 0 keeps it apart from the -1 failure result
                ' and from a real header key.
                Return 0
            End If

            'Recupero delle configurazioni di default per il magazzino e della lista di movimentazione
            Dim ParametriMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            ' If CONFLISTAPRENOTAZIONECOMMESSA is missing or blank, the freshly constructed
            ' configuration is used as is for counter, description, warehouses and locations.
            Dim ConfigurazioneListaDefault As New ListaMagazzinoDefault
            If ParametriMagazzino.ContainsKey("CONFLISTAPRENOTAZIONECOMMESSA") AndAlso (ParametriMagazzino("CONFLISTAPRENOTAZIONECOMMESSA") & "").Trim <> "" Then
                ConfigurazioneListaDefault = RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, ParametriMagazzino("CONFLISTAPRENOTAZIONECOMMESSA"))
                ' A configured code that resolves to no record counts as a failure rather than
                ' falling back to the empty default.
                If (ConfigurazioneListaDefault.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ParametriMagazzino("CONFLISTAPRENOTAZIONECOMMESSA"))
            End If

            'Recupero il prossimo numero di lista
            Dim CodiceLista As String = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfigurazioneListaDefault.CodiceContatore & "").Trim, True)
            ' The next list number is drawn through the caller's transaction; a blank number
            ' aborts the whole operation.
            If (CodiceLista & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfigurazioneListaDefault.CodiceContatore & "").Trim)

            'Creo la lista di movimentazione di tipo carico di caricamento su commessa
            Dim DescrizioneLista As String = ConfigurazioneListaDefault.DescrizioneLista
            ' The configuration's description template is handed to CreaDescrizioneLista with the
            ' job code, and the resulting DescrizioneLista is what the header stores.
            If Not (Me.CreaDescrizioneLista(DescrizioneLista, "", "", "", "", ObjCommessa.Codice, "", "", "")) Then Throw New Exception("er_CreaDescrizioneLista_PrenotazioneCommessa")

            Dim TipoListaMovimentazione As TipoListaMovimentazione = TipoListaMovimentazione.CaricoSuCommessa
            ' The header carries today's date as yyyyMMdd and the job code, starts open, and is
            ' marked with the job origin type.
            Dim ChiaveTestata As Integer = Me.InserisciListaMovimentazione(DBdata, DBdataTran, CodiceLista, Now.ToString("yyyyMMdd"), DescrizioneLista, TipoListaMovimentazione, ConfigurazioneListaDefault.MagazzinoOrigine & "", ConfigurazioneListaDefault.MagazzinoDestinazione & "", "", ObjCommessa.Codice, "", (ConfigurazioneListaDefault.Codice & "").Trim, 0, TipoListaChiaviOrigine.Commessa, ConfigurazioneListaDefault.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)

            If ChiaveTestata <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            For Each Chiave As KeyValuePair(Of String, DettaglioPrenotazioneCommessa) In ListaDettagli
                ' One row per product. Its origin field joins the job row keys with commas, so
                ' keys 7 and 9 become "7,9". This is the same format the unload function's LIKE
                ' filter matches.
                Dim ChiaveDettaglio As Integer = Me.InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveTestata, Chiave.Key, Chiave.Value.UM, Chiave.Value.Quantita, TipoListaMovimentazione, 0, String.Join(",", Chiave.Value.ListaDettagli.ToArray), 0, 0, False, ConfigurazioneListaDefault.UbicazioneOrigine, ConfigurazioneListaDefault.UbicazioneDestinazione, ConfigurazioneListaDefault.MagazzinoOrigine, TipoListaChiaviOrigine.Commessa)
                If ChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & Chiave.Key)
            Next

            ' The header is re-read after its rows are inserted, so GeneraListeDerivate receives
            ' the list as stored.
            Dim DatiLista As ListaMovimentazione = Me.RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveTestata)
            If DatiLista.Chiave = 0 Then Throw New Exception("er_RecuperaListaMovimentazione_NuovaListaPrenotazioneCommessa")

            ' Derived lists are generated from the same configuration with an empty Hashtable. A
            ' failure here fails the whole call, even though the header and rows are already
            ' written in the transaction.
            If Not (Me.GeneraListeDerivate(DBdata, DBdataTran, DatiLista, ConfigurazioneListaDefault, New Hashtable())) Then Throw New Exception("er_GeneraListeDerivate_" & DatiLista.Chiave)

            DBAzienda.Close()
            Return ChiaveTestata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every exception is logged with the current user and becomes -1, so callers must test
            ' the result rather than catch.
            Return -1
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    'Creazione di liste di movimentazione di scarico su commessa
    Public Function CreaListeMovimentazioneDaScarichiCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCommessa As FunzioniCommessa.TestataCommessa, ByVal ListaChiaviDettagli As List(Of Integer), ByRef ListaDettagliNonScaricati As List(Of FunzioniCommessa.DettaglioRigaCommessa)) As Boolean
        Dim DBAzienda As New OdbcConnection
        Try
            'Apertura DB aziendale
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            'Apertura funzioni di gestione delle commesse e dei prodotti
            Dim dbCommessa As New FunzioniCommessa(Login)
            Dim dbProdotti As New FunzioniProdotti(Login)

            ' Reset before any row is read. It collects rows skipped because an open unload list
            ' already covers them. True means success, including when no list was created.
            ListaDettagliNonScaricati = New List(Of FunzioniCommessa.DettaglioRigaCommessa)
            'Potrebbe essere che tutte le righe siano già scaricate
            If ListaChiaviDettagli.Count = 0 Then Return True

            Dim TipoListaMovimentazione As TipoListaMovimentazione = TipoListaMovimentazione.PrelievoDaCommessa

            'Recupero input per verificare se non sia stato già scaricato qualcosa dalla commessa
            Dim Inputs As New StringCollection
            ' Matches open rows of unload type whose origin-key list contains the job row key.
            ' Wrapping the stored list in commas makes the match exact: "5,12,40" becomes
            ' ",5,12,40,", so key 12 matches ",12," while key 1 or 2 does not.
            Dim InputFormat As String = "TIPO = " & TipoListaMovimentazione & " AND TIPOLISTACHIAVIORIGINE=" & 11 & " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE '%,{0},%'"

            Dim lstListe As ArrayList = Nothing
            ' These caches live for one call and are shared by all rows: products by code here,
            ' and locations, shelves and areas handed to the configuration lookup below.
            Dim ListaCacheProdotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)

            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' The outer key is the trimmed list configuration code, which may be empty; the inner
            ' key is the product code. Each outer entry becomes one list.
            Dim ListeDaCreare As New Dictionary(Of String, Dictionary(Of String, DettaglioPrenotazioneCommessa))
            Dim DettagliLista As Dictionary(Of String, DettaglioPrenotazioneCommessa) = Nothing
            Dim DettaglioPrenotazione As New DettaglioPrenotazioneCommessa

            Dim CacheUbicazioni As New Dictionary(Of String, Ubicazione)
            Dim CacheScaffali As New Dictionary(Of String, Scaffale)
            Dim CacheAree As New Dictionary(Of String, Area)

            Dim MagazzinoDefaultRicezione As Magazzino = RecuperaInformazioniMazzinoDefault(DBAzienda)
            ' The receiving warehouse is the default one. If that has no code, the company
            ' parameter MAGAZZINOPRINCIPALE is tried. A code there that resolves to nothing, or no
            ' warehouse at all, aborts the call.
            If (MagazzinoDefaultRicezione.Codice & "").Trim = "" AndAlso Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                MagazzinoDefaultRicezione = RecuperaInformazioniMazzino(DBAzienda, (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim)
                If (MagazzinoDefaultRicezione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").Trim)
            End If

            If (MagazzinoDefaultRicezione.Codice & "").Trim = "" Then Throw New Exception("er_MAGAZZINOPRINCIPALE")

            Dim RigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa
            For Each chiaveDettaglio As Integer In ListaChiaviDettagli

                RigaCommessa = dbCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, chiaveDettaglio)
                If RigaCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & chiaveDettaglio)

                ' Only rows with a positive quantity in the job are unloaded; the others are
                ' neither listed nor reported as skipped.
                If RigaCommessa.QuantitaInCommessa > 0 Then

                    'Se la riga ha quantità in commessa, verifico se non sia già presente in una lista di scarico da commessa
                    Inputs.Clear()
                    Inputs.Add(String.Format(InputFormat, RigaCommessa.Chiave))
                    lstListe = Me.RecuperaRigheListeMovimentazioneAperte(DBdata, DBdataTran, False, "CHIAVE", Inputs)
                    ' Nothing, unlike an empty list, signals a failed lookup.
                    If lstListe Is Nothing Then Throw New Exception("er_RecuperaRigheListeMovimentazioneAperte_" & RigaCommessa.Chiave)

                    'Non devo creare lista ma lo segnalo all'utente
                    If lstListe.Count > 0 Then
                        ' A row already on an open unload list is reported to the caller and not
                        ' added again, so repeated calls do not duplicate unload rows.
                        ListaDettagliNonScaricati.Add(RigaCommessa)
                        Continue For
                    End If

                    ' Each product is read from the company database at most once per call; a
                    ' blank code aborts.
                    If ListaCacheProdotti.ContainsKey(RigaCommessa.Prodotto) Then
                        Prodotto = ListaCacheProdotti(RigaCommessa.Prodotto)
                    Else
                        Prodotto = dbProdotti.PrelevaProdotto(DBAzienda, RigaCommessa.Prodotto, False, False)
                        If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaCommessa.Prodotto)
                        ListaCacheProdotti.Add(RigaCommessa.Prodotto, Prodotto)
                    End If

                    'Calcolo dell'ubicazione in carico, se è prevista
                    Dim CodiceUbicazioneSuggerita As String = Me.CalcoloUbiRicezioneDefault(DBAzienda, MagazzinoDefaultRicezione.Codice, Prodotto.Codice, MagazzinoDefaultRicezione.UbicazioneDefaultRicezione)
                    ' The product's suggested receiving location decides which list configuration
                    ' the row goes to.
                    Dim ConfigurazioneDefaultCarico As String = CalcolaConfigurazioneListaCaricoDaUbicazioneSuggerita(DBAzienda, Prodotto, MagazzinoDefaultRicezione.Codice, CodiceUbicazioneSuggerita, CacheUbicazioni, CacheScaffali, CacheAree)

                    If Not ListeDaCreare.ContainsKey((ConfigurazioneDefaultCarico & "").Trim) Then ListeDaCreare.Add((ConfigurazioneDefaultCarico & "").Trim, New Dictionary(Of String, DettaglioPrenotazioneCommessa))
                    DettagliLista = ListeDaCreare((ConfigurazioneDefaultCarico & "").Trim)

                    ' Same accumulation as the load function, but summing QuantitaInCommessa
                    ' within the chosen configuration's group.
                    If DettagliLista.ContainsKey(RigaCommessa.Prodotto) Then
                        DettaglioPrenotazione = DettagliLista(RigaCommessa.Prodotto)
                        DettaglioPrenotazione.Quantita += RigaCommessa.QuantitaInCommessa
                        DettaglioPrenotazione.ListaDettagli.Add(RigaCommessa.Chiave)
                        DettagliLista(RigaCommessa.Prodotto) = DettaglioPrenotazione
                    Else
                        DettagliLista.Add(RigaCommessa.Prodotto, New DettaglioPrenotazioneCommessa With {.UM = RigaCommessa.UnitaMisura, .Quantita = RigaCommessa.QuantitaInCommessa, .ListaDettagli = New List(Of Integer) From {RigaCommessa.Chiave}})
                    End If

                    ' Writing the inner dictionary back is redundant for a reference type but
                    ' keeps the grouping explicit.
                    ListeDaCreare((ConfigurazioneDefaultCarico & "").Trim) = DettagliLista
                End If
            Next

            'Potrebbe essere che tutte le righe siano già scaricate
            If ListeDaCreare.Count = 0 Then Return True

            Dim ConfListaScaricoCommessa As String = ""

            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' Used only for the group whose inferred configuration code is empty.
            If parametri.ContainsKey("CONFLISTASCARICOCOMMESSA") AndAlso (parametri("CONFLISTASCARICOCOMMESSA") & "").Trim <> "" Then
                ConfListaScaricoCommessa = parametri("CONFLISTASCARICOCOMMESSA")
            End If

            Dim ConfigurazioneListaDefault As ListaMagazzinoDefault
            Dim ConfigurazioneLista As String = ""
            For Each ListaPrenotazioni As KeyValuePair(Of String, Dictionary(Of String, DettaglioPrenotazioneCommessa)) In ListeDaCreare
                ConfigurazioneLista = (ListaPrenotazioni.Key & "").Trim
                If ConfigurazioneLista = "" Then ConfigurazioneLista = (ConfListaScaricoCommessa & "").Trim

                ' Unlike the load function, the configuration is read through the company
                ' connection, outside the transaction; counters and inserts still go through the
                ' transaction.
                ConfigurazioneListaDefault = RecuperaConfigurazioneListaDefault(DBAzienda, ConfigurazioneLista)
                If (ConfigurazioneListaDefault.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ConfigurazioneLista)

                Dim CodiceLista As String = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfigurazioneListaDefault.CodiceContatore & "").Trim, True)
                If (CodiceLista & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfigurazioneListaDefault.CodiceContatore & "").Trim)

                'Creo la lista di movimentazione di tipo scarico da commessa
                Dim DescrizioneLista As String = ConfigurazioneListaDefault.DescrizioneLista
                If Not (Me.CreaDescrizioneLista(DescrizioneLista, "", "", "", "", ObjCommessa.Codice, "", "", "")) Then Throw New Exception("er_CreaDescrizioneLista_PrenotazioneCommessa")

                ' Each configuration group gets its own number, description and header, all tied
                ' to the same job. Lists created before a later failure remain in the caller's
                ' transaction.
                Dim ChiaveTestata As Integer = Me.InserisciListaMovimentazione(DBdata, DBdataTran, CodiceLista, Now.ToString("yyyyMMdd"), DescrizioneLista, TipoListaMovimentazione, ConfigurazioneListaDefault.MagazzinoOrigine & "", ConfigurazioneListaDefault.MagazzinoDestinazione & "", "", ObjCommessa.Codice, "", (ConfigurazioneListaDefault.Codice & "").Trim, 0, TipoListaChiaviOrigine.Commessa, ConfigurazioneListaDefault.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)

                If ChiaveTestata <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

                For Each Chiave As KeyValuePair(Of String, DettaglioPrenotazioneCommessa) In ListaPrenotazioni.Value
                    ' Origin keys are joined with commas here, which is what the filter above
                    ' matches on a later call for the same job rows.
                    Dim ChiaveDettaglio As Integer = Me.InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveTestata, Chiave.Key, Chiave.Value.UM, Chiave.Value.Quantita, TipoListaMovimentazione, 0, String.Join(",", Chiave.Value.ListaDettagli.ToArray), 0, 0, False, ConfigurazioneListaDefault.UbicazioneOrigine, ConfigurazioneListaDefault.UbicazioneDestinazione, ConfigurazioneListaDefault.MagazzinoOrigine, TipoListaChiaviOrigine.Commessa)
                    If ChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & Chiave.Key)
                Next

            Next

            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure is logged and returned as False; ListaDettagliNonScaricati then holds
            ' only the rows checked before the failure.
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#End Region

End Class
