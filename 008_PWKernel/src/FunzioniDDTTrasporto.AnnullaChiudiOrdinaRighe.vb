' Cancels, closes and reorders rows of transport delivery notes (table dt_ddttra_rows), and reads
' the notes attached to those rows. Most operations come as a pair of overloads. The outer
' overload opens its own connection and transaction, then commits or rolls back. The inner
' overload works inside the caller's open connection and transaction. Inner overloads do not
' throw: they log the exception and return False or Nothing. The outer wrappers turn a False back
' into an exception so that the transaction is rolled back. AnnullaRigaDDTTrasporto deletes a row
' and, for product rows, reverses the quality-control samples, stock movements, subcontract order
' quantities and job quantities linked to it, and records ticket activities, all in one
' transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto

#Region "Property"
#End Region

#Region "Functions & Subs"

    ''' <summary>
    ''' Runs entirely inside the caller's transaction and never commits or rolls back. On any
    ''' failure it logs and returns False, and earlier deletes may already be applied, so the caller
    ''' must roll back. dbDataRead is used only to read quality parameters and to pass to
    ''' EliminaPrelievo; every write goes through DBdata/DBdataTran. ListaKTIcketLegatiPernotifiche
    ''' is read and extended here, so passing the same list across several calls gives each ticket
    ''' at most one activity. With AggiornaTestata False, the caller can delete many rows and
    ''' recalculate the header once.
    ''' </summary>
    Public Function AnnullaRigaDDTTrasporto(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean, ByVal ListaKTIcketLegatiPernotifiche As ArrayList) As Boolean
        Try
            Dim FunzP As New FunzioniMagazzino(Login)

            'CARICO IL DETTAGLIO DELLA RIGA RIMUOVO LE NOTE
            Dim RigaTmp As FunzioniDDTTrasporto.RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, Chiave, True,)
            If RigaTmp.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasporto_" & Chiave)

            'ELIMINO LE NOTE
            If RigaTmp.ListaNote IsNot Nothing Then
                For Each nota As FunzioniCommenti.Nota In RigaTmp.ListaNote
                    ' Notes are deleted one by one before the row itself. The first note that
                    ' fails aborts the whole cancellation.
                    If Not EliminaNotaRigaDDT(DBdata, DBdataTran, nota, False) Then Throw New Exception("er_EliminaNotaRigaDDT_" & nota.Chiave)
                Next
            End If

            'ELIMINO LA RIGA
            Dim Chiavi As Specialized.StringCollection = New Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & Chiave)
            ' The delete must affect exactly one record. Any other count is treated as failure, so
            ' a row that vanished or a key that matches several records stops the cancellation
            ' here.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_rows", Chiavi) <> 1 Then Throw New Exception("er_DeleteRecord")

            '==============================================================================================================================
            '==============================================================================================================================
            'EFFETTUO SOLO SE SONO SU UN RIGA DI TIPO PRODOTTO

            If RigaTmp.TipoRiga = TipoRigaCicloAttivo.Prodotto Then

                'PRELEVO I PARAMETRI CONTROLLO QUALITA DEL PRODOTTO DEL PRODOTTO PER VERIFICARE TRACCIABILITA E CICLO ATTIVO
                Dim FunzC As New FunzioniProdotti(Login)
                ' Quality parameters are read through dbDataRead, not inside the transaction.
                ' Their Tracciabilita flag decides whether samples must be reversed.
                Dim campionamento As FunzioniProdotti.ParametriControlloQualita = FunzC.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, RigaTmp.Prodotto)

                'CONTROLLO SE C'è UNA TRACCIABILITà 
                Dim FunzCQ As New FunzioniControlloQualita(Login)
                ' The sample list stays Nothing when the product is not traceable, and the check
                ' below then skips sample removal entirely.
                Dim listaprelievi As ArrayList = Nothing
                If campionamento.Tracciabilita = True Then
                    ' Samples are looked up by destination type "DDT transport row", the row key
                    ' and the row's source warehouse.
                    listaprelievi = FunzCQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, Chiave, RigaTmp.MagazzinoOrigine, 0)
                End If

                If Not listaprelievi Is Nothing AndAlso listaprelievi.Count > 0 Then

                    For Each p As FunzioniControlloQualita.Prelievo In listaprelievi
                        ' Each sample linked to the row is deleted. A single failure aborts the
                        ' cancellation.
                        If FunzCQ.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, p.Chiave, True) = False Then
                            Throw New Exception("er_EliminaPrelievo")
                        End If
                    Next
                End If

                'ELIMINO I MOVIMENTI DI MAGAZZINO LEGATI ALLA RIGA DDT
                If Not FunzP.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, RigaTmp.ChiaveDDT, TipoDDT.DDTTrasporto, RigaTmp.Chiave, False) Then Throw New Exception("er_AnnullaMovimentiMagazzinoDaChiaveRigaDDT")

                'SE DA CONTO LAVORO AGGIORNO L'ORDINE
                If RigaTmp.ChiaveOrdineContoLavoro <> 0 Then

                    ' Only rows generated from a subcontract order reach this block, and the
                    ' order's quantities are rolled back. Example: a row of 5 passes -5 to the
                    ' order's bill-of-materials line, reversing the 5 that were marked as shipped.
                    Dim FunzCL As New FunzioniOrdiniContoLavoro(Login)

                    'SCARICO LA QUANTITA' DELLA DISTINTA DELL'ORDINE CONTO LAVORO EVASA
                    If FunzCL.AggiornaQuantitaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaTmp.ChiaveDistintaRigaOrdineContoLavoro, -RigaTmp.Quantita) = False Then
                        Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro")
                    End If

                    'CARICO LA TESTATA E laRIGA DELL'ORDINE CONTO LAVORO
                    Dim ordinecl As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = FunzCL.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaTmp.ChiaveOrdineContoLavoro)
                    ' The order header is needed for its TipoOrdine, which excludes maintenance
                    ' orders from the job update below.
                    If ordinecl.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RigaTmp.ChiaveOrdineContoLavoro)

                    Dim rigaordine As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunzCL.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaTmp.ChiaveRigaOrdineContoLavoro)
                    ' The order row gives the product to check and the order key used to find the
                    ' asset activities.
                    If rigaordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaTmp.ChiaveRigaOrdineContoLavoro)

                    'CARICO IL PRODOTTO DELLA RIGA ORDINE
                    Dim prodordine As FunzioniProdotti.Prodotto = FunzC.PrelevaProdotto(DBdata, DBdataTran, rigaordine.Prodotto, False, False)
                    ' An empty product code is how PrelevaProdotto signals that the product was
                    ' not found.
                    If prodordine.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & rigaordine.Prodotto)

                    ' Job quantities are adjusted only for a non-service product, a positive
                    ' bill-of-materials key, a non-blank job code and a non-maintenance order.
                    Dim FunzCZ As New FunzioniCommessa(Login)

                    ''==================================================================================
                    'SE C'è LA DISTINTA E LA COMMESSA E L'ORDINE NON è DI MANUTENZIONE
                    If (prodordine.LivelloProd <> FunzioniProdotti.LivelloProdotto.Servizi) AndAlso (RigaTmp.ChiaveDistintaRigaOrdineContoLavoro > 0) AndAlso ((RigaTmp.CodiceCommessa).Trim <> "") AndAlso ordinecl.TipoOrdine <> FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then
                        'IN TEORIA ABBIAMO LETTO LA QUANTITA' DELLA DISTINTA CARICHIAMOLA ORA
                        'CARICO LA DISTINTA PER RECUPERARE IL DETTAGLIO COMMESSA
                        Dim distinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro = FunzCL.RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaTmp.ChiaveDistintaRigaOrdineContoLavoro)
                        ' The bill-of-materials line is reloaded only to get its job detail key.
                        ' The job detail update then moves the row quantity back between two
                        ' buckets. Example: for quantity 5, InAllestimento gets -5 and
                        ' ImpegnataPerContoLavoro gets +5. Either update failing aborts the
                        ' cancellation.
                        If distinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & RigaTmp.ChiaveDistintaRigaOrdineContoLavoro)

                        'DETTAGLIO RIGA COMMESSA
                        If distinta.ChiaveDettaglioRigaCommessa > 0 Then

                            'TOLGO BASSO IMPEGNATA X C/LAVORO o DISPONIBILE IN AARRIVO x C/LAVORO
                            If FunzCZ.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, distinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, -RigaTmp.Quantita) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & distinta.ChiaveDettaglioRigaCommessa)

                            'TOLGO ALTO GENERICO IMPEGNATA O DISPONIBILE
                            If FunzCZ.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, distinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, RigaTmp.Quantita) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_IMPEGNOTER_" & distinta.ChiaveDettaglioRigaCommessa)

                        End If

                    End If

                    '==================================================================================
                    'GESTIONE CESPITI SU  C/L
                    Dim cespiti As New FunzioniCespiti(Login)
                    ' USADITTA defaults to True when the parameter is missing or empty.
                    ' Boolean.Parse throws on any text other than True/False, and that exception
                    ' is caught below, so the method returns False.
                    Dim usaditta As Boolean = True
                    Dim par As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                    If par.ContainsKey("USADITTA") AndAlso par("USADITTA") <> "" Then usaditta = Boolean.Parse(par("USADITTA"))
                    ' Asset activities are searched by the subcontract order header key taken from
                    ' the order row, with cost type ContoLavoro.
                    Dim listaatt As ArrayList = cespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, rigaordine.ChiaveOrdine, "", usaditta)

                    ' A ticket helper is created fresh for each linked ticket, using the ticket
                    ' module's own USADITTA setting.
                    Dim FunzTK As FunzioniTicket = Nothing

                    ' Each asset activity of the order may lead to one ticket activity, but only
                    ' through a practice that has a ticket.
                    For Each attivitaOrdine As FunzioniCespiti.AttivitaOrdine In listaatt

                        Dim dizionario As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)
                        Dim usadittaTK As Boolean = True
                        Dim partk As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                        ' The ticket module's USADITTA follows the same default-True rule as the
                        ' asset module's. These parameters and the dictionary are reloaded on
                        ' every iteration.
                        If partk.ContainsKey("USADITTA") AndAlso partk("USADITTA") <> "" Then usadittaTK = Boolean.Parse(partk("USADITTA"))
                        Dim linguaAttivita As String = Login.Lingua
                        ' The activity text language is taken from CODLINGUAATTIVITALINK when it
                        ' is set and non-blank. Otherwise the user's language is used.
                        If partk.ContainsKey("CODLINGUAATTIVITALINK") AndAlso partk("CODLINGUAATTIVITALINK").Trim <> "" Then linguaAttivita = partk("CODLINGUAATTIVITALINK")
                        ' The dictionary is read from the GestioneTicket application folder under
                        ' Login.RootPath. Missing entries are handled below by falling back to the
                        ' key itself.
                        Dim dizionarioTicket As Dictionary(Of String, String) = Utility.GetDictionary(linguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary")
                        ' recupero la pratica 
                        Dim pratica As FunzioniCespiti.Pratica = cespiti.RecuperaPratica(DBdata, DBdataTran, attivitaOrdine.ChiavePratica, usaditta)
                        ' INSERISCO IL FLAG SULL'UTILIZZO DELLA DITTA
                        If pratica.ChiaveTicket > 0 Then
                            FunzTK = New FunzioniTicket(Login, usadittaTK)
                            Dim ticketT As FunzioniTicket.Ticket = FunzTK.RecuperaTicket(DBdata, DBdataTran, pratica.ChiaveTicket)
                            ' A ticket key of zero or less means the ticket referenced by the
                            ' practice could not be loaded, and the cancellation fails.
                            If ticketT.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & pratica.ChiaveTicket)
                            ' The shared list prevents several activities, or several cancelled
                            ' rows in one batch, from writing duplicate activities on the same
                            ' ticket.
                            If Not ListaKTIcketLegatiPernotifiche.Contains(ticketT.Chiave) Then
                                Dim testoAttivita As String = ""
                                ' Each text fragment uses the translated entry when present and
                                ' the raw key otherwise. The result looks like "<deleted row text>
                                ' <DDT number> <linked to practice text> <on date text>
                                ' dd/MM/yyyy".
                                If dizionarioTicket.ContainsKey("eliminatarigainddttrasporto") Then
                                    testoAttivita &= dizionarioTicket("eliminatarigainddttrasporto")
                                Else
                                    testoAttivita &= "eliminatarigainddttrasporto"
                                End If
                                testoAttivita &= " " & RigaTmp.NumeroDDT & " "

                                If dizionarioTicket.ContainsKey("legataallapratica") Then
                                    testoAttivita &= dizionarioTicket("legataallapratica")
                                Else
                                    testoAttivita &= "legataallapratica"
                                End If
                                testoAttivita &= " "

                                If dizionarioTicket.ContainsKey("indata") Then
                                    testoAttivita &= dizionarioTicket("indata")
                                Else
                                    testoAttivita &= "indata"
                                End If
                                ' The date is formatted explicitly as dd/MM/yyyy, so the text does
                                ' not depend on the server's culture.
                                testoAttivita &= " " & DateTime.Now.ToString("dd/MM/yyyy")
                                ' The activity leaves the ticket's state, progress and priority
                                ' unchanged, because each old and new value passed is the same. It
                                ' references the DDT header and the deleted row key, which still
                                ' identify the row in the activity even though the record is gone.
                                Dim ris As Integer = FunzTK.InserisciAttivitaTicket(DBdata, DBdataTran, ticketT.Chiave, Login.Utente, DateTime.Now, testoAttivita, _
                                                                                    FunzioniTicket.TipoAttivita.VariazioneDDTTrasporto, "", "", "", ticketT.StatoTicket, ticketT.StatoTicket, _
                                                                                    ticketT.Avanzamento, FunzioniTicket.Esito.NessunEsito, dizionarioTicket, FunzioniTicket.TipoRiferimentoAttivita.BollaTrasporto, _
                                                                                    RigaTmp.ChiaveDDT, RigaTmp.Chiave, 0, _
                                                                                    ticketT.Priorita, ticketT.Priorita, FunzioniTicket.approvazioneProject.inAttesa)
                                ' A returned key of zero or less means the insert failed.
                                If ris <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")
                                ' The ticket is recorded only after its activity was written
                                ' successfully, so a failed insert never marks the ticket as
                                ' notified.
                                ListaKTIcketLegatiPernotifiche.Add(ticketT.Chiave)
                            End If
                        End If

                    Next
                End If

                'ELIMINO EVENTUALI RIFERIMENTI
                If Not EliminaReferenzeRiga(DBdata, DBdataTran, RigaTmp.Chiave) Then Throw New Exception("Er_EliminaReferenzeRiga_" & RigaTmp.Chiave)

                '==============================================================================================================================
                '==============================================================================================================================
            End If

            'AGGIORNAMENTO PREZZO TOTALE
            If AggiornaTestata Then
                ' The header recalculates totals after the row is gone. A failure here also makes
                ' the whole cancellation return False.
                If Not AggiornaTestataDDTTrasporto(DBdata, DBdataTran, RigaTmp.ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTTrasporto")
            End If

            ' Reached only when every step above succeeded inside the caller's transaction.
            AnnullaRigaDDTTrasporto = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must treat False as a signal to roll back their transaction.
            AnnullaRigaDDTTrasporto = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that owns its connection and transaction and delegates to the
    ''' overload that takes a row key.
    ''' </summary>
    Public Function ChiusuraRigaDDTTrasporto(ByVal ChiaveRiga As Integer, ByVal Quantita As Double) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdatatran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Every change made by the inner overloads joins this transaction, so it is committed
            ' or rolled back as one unit.
            DBdatatran = DBdata.BeginTransaction()

            ' The inner overload returns False instead of throwing. The throw here converts that
            ' into a rollback in the Catch.
            If ChiusuraRigaDDTTrasporto(DBdata, DBdatatran, ChiaveRiga, Quantita) = False Then Throw New Exception("er_ChiusuraRigaDDTTrasporto")

            ' Commit happens only after the update has affected exactly one row.
            DBdatatran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBdatatran is still Nothing if the connection failed to open, and in that case there
            ' is nothing to roll back.
            If Not DBdatatran Is Nothing Then DBdatatran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Closes the connection on the failure path, since the success path already closed it.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the row inside the caller's transaction and passes it to the overload that does the
    ''' update. A key of zero or less means the row was not found.
    ''' </summary>
    Public Function ChiusuraRigaDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Quantita As Double) As Boolean
        Try

            'Carico il dettaglio della riga
            Dim RigaTmp As FunzioniDDTTrasporto.RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaTmp.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTTrasporto")

            If Not ChiusuraRigaDDTTrasporto(DBdata, DBdataTran, RigaTmp, Quantita) Then Throw New Exception("er_ChiusuraRigaDDTTrasporto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds Quantita to the quantity already closed on this row and sets the row state from the new
    ''' total. A negative Quantita reopens part of the row.
    ''' </summary>
    Public Function ChiusuraRigaDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As FunzioniDDTTrasporto.RigaDDT, ByVal Quantita As Double) As Boolean
        Try

            ' Both sides are rounded to six decimals so that floating-point noise does not break
            ' the equality test below. Example: row quantity 5, already closed 2. Adding 3 gives
            ' 5, so the state becomes C. Adding 1 gives 3, so P. Adding -2 gives 0, so A.
            Dim nuovaQuantita As Double = System.Math.Round(RigaOrigine.QuantitaChiuduraDDT + Quantita, 6)
            Dim Stringa As String

            Stringa = "UPDATE dt_ddttra_rows"
            Stringa += " SET PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE=?,"
            Stringa += " PWPROGRAMMA=?,"
            ' The number goes into the SQL text directly. The comma is replaced with a dot so that
            ' a culture using a decimal comma still produces a valid SQL literal.
            Stringa += " QUANTITACHIUSURADDT=" & System.Math.Round(nuovaQuantita, 6).ToString.Replace(",", ".") & ","
            If nuovaQuantita = System.Math.Round(RigaOrigine.Quantita, 6) Then
                Stringa += " STATODDT='C'"
            ElseIf nuovaQuantita > 0 Then
                Stringa += " STATODDT='P'"
            ElseIf nuovaQuantita = 0 Then
                Stringa += " STATODDT='A'"
            End If
            Stringa += " WHERE CHIAVE=" & RigaOrigine.Chiave

            Dim myCommand As New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' ODBC parameters are positional, matching the ? markers, so the order of these
            ' AddWithValue calls must match PWUTENTE and PWPROGRAMMA in the text. A Nothing user
            ' or program name is sent as an empty string.
            myCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            myCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must be updated. Otherwise the change is reported as failed.
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ChiusuraRigaDDTTrasporto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper that swaps the row with the one above it in its own transaction. It has
    ''' no declared return type, so it returns the Boolean boxed as Object.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ByVal ChiaveRiga As Integer)

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            ' The inner overload returns False instead of throwing, so the throw here turns a
            ' failed swap into a rollback.
            If OrdinaRigheSpostaInAlto(DBData, DBDataTran, ChiaveRiga) = False Then Throw New Exception("er_OrdinaRigheSpostaInAlto_" & ChiaveRiga)

            DBDataTran.Commit()
            DBData.Close()

            OrdinaRigheSpostaInAlto = True

        Catch ex As Exception
            ' DBDataTran is Nothing only if opening or beginning the transaction failed.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            OrdinaRigheSpostaInAlto = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Swaps NUMERORIGA between this row and the row numbered one less in the same DDT. Example:
    ''' the row at 4 takes 3, and the row previously at 3 takes 4. Both updates belong to the
    ''' caller's transaction, so the brief moment when two rows share number 3 is never committed on
    ''' its own.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try
            Dim Stringa As String
            Dim Chiavi As Specialized.StringCollection
            Dim RigaTmp As RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            'RECUPERO LA CHIAVE DELLA RIGA PRECEDENTE
            Dim ChiaveRiga0 As Integer = 0
            Stringa = "SELECT CHIAVE FROM dt_ddttra_rows"
            Stringa += " WHERE CHIAVEDDT=" & RigaTmp.ChiaveDDT
            ' The neighbour is found by position number, not by key, so the method relies on rows
            ' within a DDT being numbered consecutively.
            Stringa += " AND NUMERORIGA=" & RigaTmp.NumeroRiga - 1
            Dim myCommand1 As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Dim Chiave = myCommand1.ExecuteScalar
            ' When no row has the previous number, ChiaveRiga0 stays 0 and the second update
            ' targets CHIAVE=0.
            If Not Chiave Is Nothing AndAlso Chiave IsNot System.DBNull.Value Then ChiaveRiga0 = Integer.Parse(Chiave)

            'SPOSTO LA PRIMA RIGA INFONDO ALLA SECONDA
            Dim NumeroRigaNew As Integer = RigaTmp.NumeroRiga - 1
            Chiavi = New Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & RigaTmp.Chiave)
            ' The moved row is updated first, using the number read before any change, so the
            ' neighbour can then receive the original number.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_rows", NumeroRigaNew, "NUMERORIGA", Chiavi) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

            'SPOSTO LA SECONDA RIGA IN BASSO
            Chiavi = New Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & ChiaveRiga0)
            ' The neighbour receives the moved row's original number, completing the swap. Either
            ' update must affect exactly one record.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_rows", RigaTmp.NumeroRiga, "NUMERORIGA", Chiavi) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone wrapper that swaps the row with the one below it in its own transaction, and
    ''' returns a boxed Boolean like the upward version.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Integer)

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            ' A False from the inner overload is turned into an exception so that the Catch rolls
            ' the swap back.
            If OrdinaRigheSpostaInBasso(DBData, DBDataTran, ChiaveRiga) = False Then Throw New Exception("er_OrdinaRigheSpostaInBasso_" & ChiaveRiga)

            DBDataTran.Commit()
            DBData.Close()

            OrdinaRigheSpostaInBasso = True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            OrdinaRigheSpostaInBasso = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Mirror of the upward swap that uses NUMERORIGA + 1. Example: the row at 4 takes 5, and the
    ''' row previously at 5 takes 4.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try
            Dim Stringa As String
            Dim Chiavi As Specialized.StringCollection
            Dim RigaTmp As RigaDDT = RecuperaRigaDDTTrasporto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            'RECUPERO LA CHIAVE DELLA RIGA SEGUENTE
            Dim ChiaveRiga0 As Integer = 0
            Stringa = "SELECT CHIAVE FROM dt_ddttra_rows"
            Stringa += " WHERE CHIAVEDDT=" & RigaTmp.ChiaveDDT
            Stringa += " AND NUMERORIGA=" & RigaTmp.NumeroRiga + 1
            Dim myCommand1 As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Dim Chiave = myCommand1.ExecuteScalar
            ' When there is no following row, ChiaveRiga0 stays 0 and the second update targets
            ' CHIAVE=0.
            If Not Chiave Is Nothing AndAlso Chiave IsNot System.DBNull.Value Then ChiaveRiga0 = Integer.Parse(Chiave)

            'SPOSTO LA PRIMA RIGA IN BASSO
            Dim NumeroRigaNew As Integer = RigaTmp.NumeroRiga + 1
            Chiavi = New Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & RigaTmp.Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_rows", NumeroRigaNew, "NUMERORIGA", Chiavi) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            'SPOSTO LA SECONDA RIGA IN ALTO
            Chiavi = New Specialized.StringCollection
            Chiavi.Add("CHIAVE=" & ChiaveRiga0)
            ' The neighbour receives the moved row's original number. Both updates must each
            ' affect exactly one record.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_rows", RigaTmp.NumeroRiga, "NUMERORIGA", Chiavi) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    '========================================================================================
    'GESTIONE NOTE DEL DOCUMENTO TRASPORTO 
    '========================================================================================
    Public Function RecuperaNoteRigaDDT(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Opens a connection of its own without a transaction, so it sees only committed notes. It
        ' returns Nothing on failure.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Nothing is passed as the transaction because this connection has none open.
            Dim Result As ArrayList = RecuperaNoteRigaDDT(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Overload for an already-open connection with no transaction. Errors are logged and Nothing
    ''' is returned.
    ''' </summary>
    Public Function RecuperaNoteRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaNoteRigaDDT(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All notes of one row are read from dt_ddttra_rows_note and returned in the requested format
    ''' (for example Html). The list comes from FunzioniCommenti.PrelevaNote.
    ''' </summary>
    Public Function RecuperaNoteRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            'CARICO LE NOTE
            Dim FunzC As New FunzioniCommenti(Login)
            Dim ListaWhere As New Specialized.StringCollection
            ' The filter is on CHIAVERIGA, so every note of the row is returned, not a single one.
            ListaWhere.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim ListaReturn As New Specialized.StringCollection
            ' Row key, DDT key, DDT and note type are also requested along with each note.
            ListaReturn.Add("CHIAVERIGA")
            ListaReturn.Add("CHIAVEDDT")
            ListaReturn.Add("DDT")
            ListaReturn.Add("TIPONOTA")
            Return FunzC.PrelevaNote(DBdata, DBdataTran, "dt_ddttra_rows_note", ModalitaRestituzione, ListaWhere, ListaReturn, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a single note by its own key on a connection opened here. It returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function RecuperaNotaRigaDDT(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As FunzioniCommenti.Nota = RecuperaNotaRigaDDT(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for an open connection without a transaction. It delegates with Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaDDT(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotaRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            'CARICO LE NOTE
            Dim FunzC As New FunzioniCommenti(Login)
            Dim ListaWhere As New Specialized.StringCollection
            ' The filter is on the note's own CHIAVE, unlike the list version, which filters by
            ' row.
            ListaWhere.Add("CHIAVE=" & ChiaveNota)
            Dim ListaReturn As New Specialized.StringCollection
            ListaReturn.Add("CHIAVERIGA")
            ListaReturn.Add("CHIAVEDDT")
            ListaReturn.Add("DDT")
            ListaReturn.Add("TIPONOTA")
            ' Uses PrelevaNota, the single-note counterpart of PrelevaNote, on the same table and
            ' with the same extra columns.
            Return FunzC.PrelevaNota(DBdata, DBdataTran, "dt_ddttra_rows_note", ModalitaRestituzione, ListaWhere, ListaReturn, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
