' Edits an existing purchase-order line inside one database transaction and carries the change to
' the records that depend on it. Each public operation has two overloads: one opens its own ODBC
' connection and transaction, calls the overload that takes an open connection and transaction,
' and commits or rolls back according to its Boolean result. The other overload does the work and
' reports failure only by logging and returning False. The price-list variant first runs the line
' edit and then, for lines whose stored price is fixed-confirmed, makes sure a price-list row
' exists. The line edit rewrites the stored row and then adjusts job requests and notes, on-order
' stock, packaging, programme quantities, asset costs, delivery-note prices and, if asked, the
' order header, all on the same transaction.
Imports PWKernel.FunzioniGenerali
Imports PWKernel.FunzioniListini
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports TelnoVan.PWMsgAlert

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Self-contained entry point: it owns the connection and the transaction, so every write made
    ''' by the inner overload is committed together or rolled back together.
    ''' </summary>
    Public Function ModificaRigaOrdineAcquistoEdEventualeModificaListino(ByVal ChiaveRiga As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                                                                         ByVal Magazzino As String, ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                                         ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                                         ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal AggiornaTestataOrdine As Boolean, ByVal HashNuoveRichieste As Hashtable, _
                                                                         ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean

        ' The connection is created outside the Try so that the Finally block can still check and
        ' close it when Open or BeginTransaction fails.
        Dim DBdata As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether a transaction was begun before
        ' rolling back; if Open fails, there is nothing to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload never throws; it returns False. Turning False into an exception
            ' routes it to the Catch block, so a partial update is rolled back rather than
            ' committed.
            If Not ModificaRigaOrdineAcquistoEdEventualeModificaListino(DBdata, DBdataTran, ChiaveRiga, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                                        Magazzino, Quantita, UnitaMisura, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                                        ConfermaPrz, Riferimenti, DataRiferimenti, AggiornaTestataOrdine, HashNuoveRichieste, DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto, TipoDataValiditaListino) Then Throw New Exception("er_ModificaRigaOrdineAcquistoEdEventualeModificaListino")

            ' Commit is reached only when the inner overload returned True.
            DBdataTran.Commit()
            DBdata.Close()

            ModificaRigaOrdineAcquistoEdEventualeModificaListino = True

        Catch ex As Exception

            ' Rolls back everything written so far by the inner overload, including writes made
            ' before the step that failed.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            ' The exception is logged with the current user, and the caller sees only False.
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaOrdineAcquistoEdEventualeModificaListino = False

        Finally

            ' Closes the connection on every path where it is still open: after a failure, or when
            ' Open succeeded but a later step threw.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Works on a connection and transaction supplied by the caller and never commits or rolls
    ''' back. A caller that receives False must roll back itself, because the row update made by
    ''' ModificaRigaOrdineAcquisto may already be written.
    ''' </summary>
    Public Function ModificaRigaOrdineAcquistoEdEventualeModificaListino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, _
                                                                         ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Magazzino As String, _
                                                                         ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, _
                                                                         ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, _
                                                                         ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                                         ByVal AggiornaTestataOrdine As Boolean, ByVal HashNuoveRichieste As Hashtable, _
                                                                         ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, _
                                                                         ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean

        ' All failures below are thrown as exceptions with an error-code message and end in the
        ' single Catch, which logs them and returns False.
        Try
            ' Reads the line as stored before the edit. Its ConfermaPrz, Prodotto, UnitaMisura,
            ' DataOrdine and KKit drive the steps below, not the values passed in.
            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key that is not positive means the line was not found, so nothing is modified.
            If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")

            ' The line edit itself is delegated. The stored KKit is passed through so the kit
            ' reference of the line is kept unchanged.
            If Not ModificaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, DataConsegnaRichiesta, DataConsegnaConfermata, Magazzino, Quantita, UnitaMisura, _
                                              Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, _
                                              Riferimenti, DataRiferimenti, AggiornaTestataOrdine, HashNuoveRichieste, DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto, RigaOrdine.KKit) Then Throw New Exception("er_ModificaRigaOrdineAcquisto")

            ' These are used only when the price-list row has to be created.
            Dim FunzListini As FunzioniListini
            Dim Cmd As OdbcCommand
            Dim SQLString As String

            'Se il prezzo non è confermato, assicuriamoci che il prezzo/sconti eventualmente modificati
            'vengano riflessi a livello di listino (creando se necessario una nuova riga di listino associata).
            Dim DataValiditaListino As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, RigaOrdine.DataOrdine, CStr(DataConsegnaRichiesta))

            ' The price-list check runs only when the stored line, read before the edit, is
            ' fixed-confirmed. Every other state skips straight to success.
            If RigaOrdine.ConfermaPrz = Utility.StatoConfermaPrezzo.ConfermatoFisso Then

                'Recuperiamo l'ordine
                Dim TestOrdine As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine)

                ' The order header supplies the currency and the supplier for the price-list
                ' lookup.
                FunzListini = New FunzioniListini(Login)

                Dim DatiValiditaListino As FunzioniListini.Scaglione

                'Si controlla se esiste un prezzo di listino in vigore alla data di validita calcolata.
                DatiValiditaListino = FunzListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, RigaOrdine.Prodotto, DataValiditaListino, _
                                                                              Quantita, TestOrdine.Valuta, "FORNITORE", Utility.TipoOrdine.ORDINE_DI_ACQUISTO, _
                                                                              TestOrdine.Fornitore, "", False, Magazzino, RigaOrdine.UnitaMisura, 0)


                ' A non-positive key means no valid scale exists, so a new price-list row is
                ' created from the edited price. An existing scale is left untouched.
                If Not DatiValiditaListino.Chiave > 0 Then

                    ' Finds the price-list header by currency only. ExecuteScalar returns the
                    ' first column of the first row, so if several headers share the currency,
                    ' only one of them is used.
                    SQLString = "SELECT CHIAVE FROM dt_listin_head WHERE VALUTA=?"

                    Cmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("@VALUTA", TestOrdine.Valuta)

                    ' If no header matches, ExecuteScalar returns Nothing, and CInt turns that
                    ' into 0.
                    Dim ChiaveListino As Integer = CInt(Cmd.ExecuteScalar)

                    ' The new row starts today, as an integer in yyyyMMdd form, with a fixed upper
                    ' bound. Only Prezzo and Sconto1 to Sconto3 are carried over; the next three
                    ' discount slots are passed as 0, and Sconto4 to Sconto9 are not stored.
                    If Not FunzListini.InserisciRiga(DBdata, DBdataTran, ChiaveListino, RigaOrdine.Prodotto, CInt(Date.Now.ToString("yyyyMMdd")), CInt("99999999"), Prezzo, Sconto1, Sconto2, Sconto3, 0, 0, 0, "Creato Automaticamente", False, "", False, RigaOrdine.UnitaMisura) Then Throw New Exception("er_InserisciRiga")

                End If


            End If

            ' Success is reported even when the price is not fixed-confirmed or a scale already
            ' existed, because in those cases there is nothing to do.
            ModificaRigaOrdineAcquistoEdEventualeModificaListino = True

        Catch ex As Exception
            ' The caller's transaction is left open, whatever was written before the failure
            ' included.
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaOrdineAcquistoEdEventualeModificaListino = False
        End Try


    End Function


    ''' <summary>
    ''' Self-contained version of the line edit. It has the same connection, transaction and
    ''' rollback pattern as the price-list wrapper above, with Kkit supplied by the caller instead
    ''' of read from the stored line.
    ''' </summary>
    Public Function ModificaRigaOrdineAcquisto(ByVal ChiaveRiga As Integer, _
                                            ByVal DataConsegnaRichiesta As Integer, _
                                            ByVal DataConsegnaConfermata As Integer, _
                                            ByVal Magazzino As String, _
                                            ByVal Quantita As Decimal, _
                                            ByVal UnitaMisura As String, _
                                            ByVal Prezzo As Decimal, _
                                            ByVal Sconto1 As Decimal, _
                                            ByVal Sconto2 As Decimal, _
                                            ByVal Sconto3 As Decimal, _
                                            ByVal Sconto4 As Decimal, _
                                            ByVal Sconto5 As Decimal, _
                                            ByVal Sconto6 As Decimal, _
                                            ByVal Sconto7 As Decimal, _
                                            ByVal Sconto8 As Decimal, _
                                            ByVal Sconto9 As Decimal, _
                                            ByVal ConfermaPrz As StatoConfermaPrezzo, _
                                            ByVal Riferimenti As String, _
                                            ByVal DataRiferimenti As Integer, _
                                            ByVal AggiornaTestataOrdine As Boolean, _
                                            ByVal HashNuoveRichieste As Hashtable, _
                                            ByVal DescProdotto As String, _
                                            ByVal VoceDiCosto As String, _
                                            ByVal CodiceIVA As String, _
                                            ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        ' Any exception from opening, beginning the transaction, the inner call or the commit ends
        ' in the Catch, which returns False.
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False result from the inner overload is turned into an exception so that the
            ' transaction is rolled back.
            If Not ModificaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                              Magazzino, Quantita, UnitaMisura, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                              ConfermaPrz, Riferimenti, DataRiferimenti, AggiornaTestataOrdine, HashNuoveRichieste, DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto, Kkit) Then Throw New Exception("er_ModificaRigaOrdineAcquisto")

            DBdataTran.Commit()

            DBdata.Close()

            ModificaRigaOrdineAcquisto = True

        Catch ex As Exception

            ' Here the exception is logged before the rollback. If Rollback itself throws, the log
            ' entry already exists.
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            ModificaRigaOrdineAcquisto = False

        Finally
            ' Closes the connection on failure paths and when an exception was raised after Open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Core of the line edit. The stored row is read first, because its old values (quantity,
    ''' warehouse, discounted price, received quantity) are needed later to reverse and reapply
    ''' dependent figures. Every dependent update uses the caller's transaction. Any failure stops
    ''' the sequence, logs, and returns False without rolling back.
    ''' </summary>
    Public Function ModificaRigaOrdineAcquisto(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveRiga As Integer, _
                                            ByVal DataConsegnaRichiesta As Integer, _
                                            ByVal DataConsegnaConfermata As Integer, _
                                            ByVal Magazzino As String, _
                                            ByVal Quantita As Decimal, _
                                            ByVal UnitaMisura As String, _
                                            ByVal Prezzo As Decimal, _
                                            ByVal Sconto1 As Decimal, _
                                            ByVal Sconto2 As Decimal, _
                                            ByVal Sconto3 As Decimal, _
                                            ByVal Sconto4 As Decimal, _
                                            ByVal Sconto5 As Decimal, _
                                            ByVal Sconto6 As Decimal, _
                                            ByVal Sconto7 As Decimal, _
                                            ByVal Sconto8 As Decimal, _
                                            ByVal Sconto9 As Decimal, _
                                            ByVal ConfermaPrz As StatoConfermaPrezzo, _
                                            ByVal Riferimenti As String, _
                                            ByVal DataRiferimenti As Integer, _
                                            ByVal AggiornaTestataOrdine As Boolean, _
                                            ByVal HashNuoveRichieste As Hashtable, _
                                            ByVal DescProdotto As String, _
                                            ByVal VoceDiCosto As String, _
                                            ByVal CodiceIVA As String, _
                                            ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Boolean

        Try

            ' Snapshot taken before the update. Every "old" value below (Quantita, Magazzino,
            ' PrezzoScontato, TipoRiga, AvanzamentoBollettazione) comes from this object.
            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")

            ' The discounted unit price is computed from the incoming price and the nine
            ' discounts, before the write, so that it can be stored with the row and compared with
            ' the old value.
            Dim PrezzoScontatoNuovo As Decimal = CalcolaPrezzoScontatoRigaOrdine(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            ' The line type is taken from the stored row, so an edit never changes it.
            If Not ModificaRigaOrdineAcquisto_Dati(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.TipoRiga, DataConsegnaRichiesta, DataConsegnaConfermata, Magazzino, _
                                                   Quantita, UnitaMisura, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                   ConfermaPrz, Riferimenti, DataRiferimenti, DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto, Kkit, PrezzoScontatoNuovo) Then Throw New Exception("er_ModificaRigaOrdineAcquisto_Dati")

            'Ricalcolo l'equivalente in valuta azienda (costo attuale) della riga ordine. Il valore potrebbe
            'cambiare a causa della modifica al prezzo della riga
            If RigaOrdine.PrezzoScontato <> PrezzoScontatoNuovo Then RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

            ' The old discounted price is computed from the snapshot, that is from the values
            ' before the update.
            Dim PrezzoScontatoOld As Double = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

            ' The new discounted price is read back from the database, so it must stay after the
            ' update and the recalculation above; moved earlier, it would return the old price.
            Dim PrezzoScontatoNew As Double = CalcolaPrezzoScontatoRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

            'Gestisco il fatto che la riga sia stata già trasformata in montante. Le azioni da svolgere in tal caso sono
            ' - aggiornamento magazzino (impegnato)
            ' - eliminazione delle note automatiche di riga  (visto che dovranno essere nuovamente ricalcolate al cambiamento di stato da impegnato a magazzino)
            ' - cancellazione di eventuali richieste di acquisto che potrebbero essere legate alla riga di ordine
            If RigaOrdine.TipoRiga = Utility.TipoRigaCicloAttivo.RigaOrdineAcquisto Then

                'Procedure eseguite solo su Ordini di Acquisto... con commessa associata
                If RigaOrdine.CodiceCommessa <> "" Then

                    ' Notes are read with HTML rendering; only their CampiCodice are used here.
                    Dim NoteRigaOrdine As ArrayList = RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRiga, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Dim NotaRigaOrdine As FunzioniCommenti.Nota

                    ' Only notes whose TIPONOTA field is 2 or 3 are removed; any other note on the
                    ' line stays.
                    If NoteRigaOrdine.Count > 0 Then
                        For Each NotaRigaOrdine In NoteRigaOrdine
                            If NotaRigaOrdine.CampiCodice.Item("TIPONOTA") = 2 OrElse NotaRigaOrdine.CampiCodice.Item("TIPONOTA") = 3 Then
                                If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, NotaRigaOrdine.Chiave) Then Throw New Exception("er_EliminaNotaRigaOrdine")
                            End If
                        Next
                    End If

                    ' Both helpers share the current user's Login, and every call below passes the
                    ' caller's connection and transaction.
                    Dim FunzCommessa As New FunzioniCommessa(Login)
                    Dim FunzRichieste As New FunzioniRichieste(Login)

                    'Gestione delle richieste prodotto dovute a delta quantità
                    Dim ArRichiesteGiaLegate As ArrayList = FunzRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, _
                                                                                                                              ChiaveRiga, RigaOrdine.ChiaveOrdine, _
                                                                                                                              Utility.TipoOrdine.ORDINE_DI_ACQUISTO)

                    ' All requests already linked to this line are discarded before new ones are
                    ' created from HashNuoveRichieste, so a repeated edit replaces the earlier
                    ' requests instead of adding to them.
                    If ArRichiesteGiaLegate.Count > 0 Then

                        Dim RichiestaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame
                        Dim Richiesta As FunzioniRichieste.Richiesta

                        For Each RichiestaLegame In ArRichiesteGiaLegate

                            'Recupero la richiesta legata
                            Richiesta = FunzRichieste.RecuperaRichiesta(DBdata, DBdataTran, RichiestaLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                            'Elimino il legame con l'ordine e la richiesta stessa
                            If Not FunzRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichiestaLegame.ChiaveRichiesta, RichiestaLegame.ChiaveRigaOrdine, _
                                                                                  RichiestaLegame.ChiaveOrdine, RichiestaLegame.TipoOrdine, RichiestaLegame.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                            ' The request is read before its link is deleted, so its key is still
                            ' available; the link is removed first and then the request itself.
                            If Not FunzRichieste.EliminaRichiesta(DBdata, DBdataTran, Richiesta.Chiave, True) Then Throw New Exception("er_EliminaRichiesta")

                        Next

                    End If

                    'Inserimento delle richieste prodotto legate alle eventuali eccedenze sulla commessa                                                               
                    If HashNuoveRichieste IsNot Nothing Then

                        ' Each entry's key is passed on as the job-row reference, and its value is
                        ' the requested quantity, kept as text.
                        For Each hashRow As DictionaryEntry In HashNuoveRichieste

                            ' Appending "" turns a Nothing value into an empty string, so empty
                            ' entries are skipped. Zero or negative quantities are skipped too. A
                            ' value that Decimal.Parse cannot read throws, and the whole edit
                            ' returns False.
                            If hashRow.value & "" <> "" AndAlso Decimal.Parse(hashRow.value) > 0 Then
                                'Creiamo la richiesta
                                Dim ChiaveRichiesta As Integer = FunzRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, RigaOrdine.Prodotto, _
                                                                                                            RigaOrdine.UnitaMisura, Decimal.Parse(hashRow.value), hashRow.key, RigaOrdine.CodiceCommessa)

                                ' A non-positive key means the request was not created.
                                If Not ChiaveRichiesta > 0 Then Throw New Exception("er_InserisciRichiestaDaCommessa")

                                'Creiamo il legame richiesta-ordine
                                If Not FunzRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, RigaOrdine.ChiaveOrdine, Utility.TipoOrdine.ORDINE_DI_ACQUISTO, _
                                                                                         ChiaveRiga, Decimal.Parse(hashRow.value), RigaOrdine.LineaProduzione, DataConsegnaRichiesta, 0, TipoDDT.NONE, 0, 0, TipoFattura.NONE, 0) Then _
                                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")

                                ' The job-row details supply CodiceCompleto, which is used as the
                                ' text of the first note and inside the second.
                                Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, hashRow.key)

                                ' The first note holds only the component's full code.
                                Dim NotaRiga As String = DettaglioRigaCommessa.CodiceCompleto

                                'Inseriamo la nota che lega la riga ordine con la commessa di produzione 
                                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.ChiaveOrdine, NotaRiga, _
                                                               TipoNotaRigaOrdineAcquisto.Automatica1, False, False) Then Throw New Exception("er_InserisciNotaRigaInTransito")


                                ' The quantity is formatted with two decimals and the date as
                                ' dd/MM/yyyy, both using the current culture's separators.
                                NotaRiga = "Richiesta di " & Decimal.Parse(hashRow.value).ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per il componente " & DettaglioRigaCommessa.CodiceCompleto

                                'Inseriamo la nota che lega la riga ordine con la nuova richiesta
                                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.ChiaveOrdine, NotaRiga, _
                                                               TipoNotaRigaOrdineAcquisto.Automatica2, False, False) Then Throw New Exception("er_InserisciNotaRigaInTransito")

                            End If

                        Next

                    End If

                End If

                'Aggiornamento magazzino generale per quanto riguarda i montanti, se prodotto esterno
                If RigaOrdine.Prodotto <> "" Then

                    ' On-order stock is moved as a reversal followed by a reapplication, which
                    ' covers a change of quantity, a change of warehouse, or both.
                    Dim FunzMagazzino As New FunzioniMagazzino(Login)

                    ' The old open quantity is the ordered amount minus the amount already
                    ' received. For example, ordered 10 and received 4 gives 4 taken away below.
                    Dim QtaMontanti As Decimal = RigaOrdine.Quantita - RigaOrdine.QuantitaRicevuta

                    ' Over-received lines count as zero open quantity, so the reversal never adds
                    ' stock.
                    If QtaMontanti < 0 Then QtaMontanti = 0

                    'Sottraiamo al magazzino di partenza il montante
                    If Not FunzMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrdine.Magazzino, RigaOrdine.Prodotto, -QtaMontanti, FunzioniMagazzino.TipologiaGiacenza.InOrdineAcquisto, False) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    ' The new open quantity uses the new Quantita with the same received amount.
                    ' For example, new quantity 8 and received 4 adds 4 to the new warehouse; new
                    ' quantity 3 is clamped to 0.
                    QtaMontanti = Quantita - RigaOrdine.QuantitaRicevuta

                    If QtaMontanti < 0 Then QtaMontanti = 0

                    'Aumentiamo di montante nel magazzino che è stato modificato
                    If Not FunzMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, RigaOrdine.Prodotto, QtaMontanti, FunzioniMagazzino.TipologiaGiacenza.InOrdineAcquisto, False) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                End If

                'Solo se cambia la quantita' vanno eliminati tutti gli imballi associati alla riga ordine e 
                'vanno reinseriti ricaricando poco dopo le informazioni appropriate (pz x carico, ecc...)
                If RigaOrdine.Quantita <> Quantita Then

                    'Dall'ordine si recuperano i suoi imballi
                    Dim Ar As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

                    'Bisogna eliminare tutti gli imballi
                    For Each ImballoRiga As ImballoRigaOrdine In Ar

                        ' Every packaging record of the line is deleted before a fresh one is
                        ' inserted, so none of the old per-load figures survive.
                        If Not EliminaImballoRigaOrdine(DBdata, DBdataTran, ImballoRiga.Chiave) Then Throw New Exception("er_EliminaImballoRigaOrdine")

                    Next

                    Dim ChiaveImballoRigaOrdine As Integer

                    'Re-inserimento imballo con i nuovi valori
                    ChiaveImballoRigaOrdine = InserisciImballoAutoRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

                    ' Only a negative key is treated as failure; 0 is accepted.
                    If ChiaveImballoRigaOrdine < 0 Then Throw New Exception("er_InserisciImballoAutoRigaOrdine")

                End If

                'Aggiornamento OF
                If RigaOrdine.ChiaveRigaPrgOri > 0 Then
                    ' When the line came from a programme row, that row's quantities are
                    ' recomputed from the order.
                    If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, RigaOrdine.ChiaveRigaPrgOri) Then Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If

            End If

            'Registrazione costo su cespiti in caso di ordine di acquisto aziendale
            'in modalita impianto in corso.
            If RigaOrdine.TipoRiga = Utility.TipoRigaCicloAttivo.RigaOrdineAcquisto OrElse RigaOrdine.TipoRiga = Utility.TipoRigaCicloAttivo.RigaOrdineAcquistoNonAtteso Then

                ' Asset-cost handling applies to both ordinary and non-expected order lines.
                Dim FunzCespiti As New FunzioniCespiti(Login)
                ' Defaults to True when the GestioneCespiti parameter has no USADITTA entry or it
                ' is empty. Any text other than True or False makes Boolean.Parse throw, and the
                ' edit fails.
                Dim UsaDitta As Boolean = True
                Dim Param As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                If Param.ContainsKey("USADITTA") AndAlso Param("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(Param("USADITTA"))
                End If

                Dim AttivitaOrdine As FunzioniCespiti.AttivitaOrdine
                ' Looks for the asset activity linked to this order and line for the purchase cost
                ' type. A non-positive key means none exists, and nothing is changed.
                AttivitaOrdine = FunzCespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, RigaOrdine.ChiaveOrdine, CStr(ChiaveRiga), UsaDitta)

                If AttivitaOrdine.Chiave > 0 Then

                    ' A comma-separated ChiaveRigaOrdine with more than one key means the activity
                    ' totals several lines. Only this line's share is swapped: for example, with a
                    ' total of 1000, an old line of 10 × 20 and a new one of 12 × 25, the total
                    ' becomes 1000 − 200 + 300 = 1100.
                    If AttivitaOrdine.ChiaveRigaOrdine.Split(",").Count > 1 Then
                        'Ordine Quadro aziendale, o percorso NAS, la registrazione ordine gestisce la somma del valore di tutti gli ordini

                        'portiamo la quantita a 1
                        AttivitaOrdine.Quantita = 1

                        'togliamo il valore della singola riga
                        AttivitaOrdine.ValoreInValuta -= (PrezzoScontatoOld * RigaOrdine.Quantita)

                        'Aggiungiamo il valore con la nuova percentuale di sconto
                        AttivitaOrdine.ValoreInValuta += (PrezzoScontatoNew * Quantita)
                        ' The converted total is recomputed from the adjusted in-currency value at
                        ' the order date's rate.
                        AttivitaOrdine.Valore = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, AttivitaOrdine.Valuta, RigaOrdine.DataOrdine, AttivitaOrdine.ValoreInValuta, AttivitaOrdine.Cambio)
                        ' For a company-currency activity the stored rate is forced to 1.
                        If AttivitaOrdine.Valuta = Login.ValutaAzienda Then
                            AttivitaOrdine.Cambio = 1
                        End If

                        ' All other activity fields are written back unchanged; only the values,
                        ' rate and quantity set above differ.
                        If Not FunzCespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, AttivitaOrdine.Chiave, AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, _
                                                                  AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica, AttivitaOrdine.NumeroPratica, _
                                                                  AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica, AttivitaOrdine.ChiaveOrdine, _
                                                                  AttivitaOrdine.ChiaveRigaOrdine, AttivitaOrdine.NumeroOrdine, AttivitaOrdine.DataOrdine, AttivitaOrdine.Fornitore, _
                                                                  AttivitaOrdine.Valore, AttivitaOrdine.Valuta, AttivitaOrdine.Cambio, AttivitaOrdine.ValoreInValuta, AttivitaOrdine.UM, _
                                                                  AttivitaOrdine.Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, _
                                                                  UsaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)

                    Else
                        'Ordine aziendale o di commessa

                        Dim ValoreInValutaAzienda As Decimal = PrezzoScontatoNew
                        ' The rate starts at 1 and is passed to the conversion together with the
                        ' new discounted unit price.
                        Dim Cambio As Decimal = 1
                        ' Converts from company currency to the order currency at the order date.
                        Dim ValoreInValuta As Decimal = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOrdine.Valuta, RigaOrdine.DataOrdine, ValoreInValutaAzienda, Cambio)

                        ' Single-line activity: order, line, supplier, unit of measure and
                        ' quantity are all refreshed from the edited line, with the new unit
                        ' discounted price as the company-currency value.
                        If Not FunzCespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, AttivitaOrdine.Chiave, AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, _
                                                                  AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica, AttivitaOrdine.NumeroPratica, _
                                                                  AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica, RigaOrdine.ChiaveOrdine, _
                                                                  CStr(ChiaveRiga), RigaOrdine.NumeroOrdine, RigaOrdine.DataOrdine, RigaOrdine.Fornitore, _
                                                                  ValoreInValuta, RigaOrdine.Valuta, Cambio, ValoreInValutaAzienda, RigaOrdine.UnitaMisura, Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, UsaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)

                    End If

                End If

                'Solo se l'ordine era scalato dai doc di trasporto va rimodificato anche il DdT
                If RigaOrdine.AvanzamentoBollettazione AndAlso RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata Then

                    ' Delivery-note rows are repriced only when the line is already being tracked
                    ' on delivery notes and invoicing has not started.
                    Dim FunzDDTFornitore As New FunzioniDDTFornitore(Login)
                    ' Every supplier delivery-note row drawn from this order line is fetched.
                    Dim ArRigheDDT As ArrayList = FunzDDTFornitore.RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, Utility.TipoOrdine.ORDINE_DI_ACQUISTO, _
                                                                                                                   RigaOrdine.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

                    ' Each row receives the same new discounted price and rate.
                    For Each RigaDDT As FunzioniDDTFornitore.RigaDDT In ArRigheDDT

                        ' When the order is in company currency, the rate stays 1 and the price
                        ' needs no conversion.
                        Dim Cambio As Decimal = 1
                        Dim PrezzoInValuta As Decimal = PrezzoScontatoNew

                        ' Conversion is needed only when the order currency differs from the
                        ' company currency.
                        If Not Login.ValutaAzienda = RigaOrdine.Valuta Then

                            ' After the conversion, a rate of 0 is treated as an unavailable rate,
                            ' and the edit stops before any row is repriced with it.
                            PrezzoInValuta = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOrdine.Valuta, RigaOrdine.DataOrdine, PrezzoScontatoNew, Cambio)

                            'Se il cambio non è disponibile si interrompe l'operazione
                            If Cambio = 0 Then Throw New Exception("er_CambioUtilizzato")

                        End If

                        ' Both the company-currency price and the order-currency price are written
                        ' to the delivery-note row.
                        If Not FunzDDTFornitore.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, RigaDDT.Chiave, RigaOrdine.Valuta, Cambio, PrezzoScontatoNew, PrezzoInValuta, True, True) Then Throw New Exception("er_ModificaPrezzoRigaDDTFornitore")

                    Next

                    ' Delivery progress depends on the ordered quantity, so it is recomputed only
                    ' when the quantity changed, and only for this order line.
                    If RigaOrdine.Quantita <> Quantita Then

                        '20120706
                        'La modifica della quantita di uno degli ordini coinvolti nella commessa comporta 
                        'la modifica sull'avanzamento bollettazione sulla rigaOrdine stessa e solo su Essa.
                        If Not aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, RigaOrdine.Chiave, True) Then Throw New Exception("er_AggAvanzBolleRigaOrdAcq_" & RigaOrdine.Chiave)

                    End If

                End If

            End If

            'Se richiesto, aggiorniamo l'avanzamento dell'ordine
            If AggiornaTestataOrdine Then
                ' The header's progress is refreshed only if the caller asks for it. Callers that
                ' edit many lines can pass False and update the header once at the end.
                If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If

            ' Reached only if every step above succeeded; the caller still has to commit.
            ModificaRigaOrdineAcquisto = True

        Catch ex As Exception
            ' Failures are logged and reported as False. The caller's transaction may already hold
            ' some of this method's writes and must be rolled back by the caller.
            Utility.LogRecord(ex, Login.Utente)
            ' No exception leaves this overload; False is the only failure signal.
            ModificaRigaOrdineAcquisto = False
        End Try

    End Function


End Class
