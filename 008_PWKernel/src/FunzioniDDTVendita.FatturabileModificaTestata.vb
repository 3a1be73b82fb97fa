' Deletes sales delivery notes (DDT) with everything attached to them, and switches a DDT's
' invoicing-progress flag on or off, all through ODBC connections. Each operation comes in two
' forms. One overload takes connections and a transaction owned by the caller and only runs
' statements. The other is a wrapper that opens its own connection on Login.DBAziendaString,
' begins a transaction, calls that overload, commits when it returns True and rolls back
' otherwise. The inner methods never commit or roll back: they log any exception and return False,
' so whoever owns the transaction must undo partial work.
Imports System.Data.Odbc
Imports System.Drawing

Partial Public Class FunzioniDDTVendita

#Region " Eliminazione DDT di Vendita " ' **************************************************************************

    ''' <summary>
    ''' Runs entirely inside the caller's transactions on DBdata and DBArchivio and neither commits
    ''' nor rolls back. Work goes child first: rows, the linked preparation, packing list, notes,
    ''' attachments, documents, labels and pickup bands, then the header, then order progress, extra
    ''' parameters, links, the optional external tables, pallet weights, ADR rows and alternate
    ''' addresses. dbDataRead is passed to the row-deletion and preparation helpers and used for the
    ''' table-existence check.
    ''' </summary>
    Public Function EliminaDDTVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal IfRiapriAllestimento As Boolean) As Boolean
        '----------------------------------------
        ' Data una chiave del DDT di Vendita
        ' elimina un documento di vendita 
        ' cancellando anche:
        '  - Note di testata
        '  - Indirizzi alternativi
        ' 
        ' PARAMETRI
        ' ChiaveDDT          = Chiave del DDT da eliminare
        'IfRiapriAllestimeton=Indica se va riaperto l'allestimento associato al DDT di reso
        ' DBDataRead         = Connessione al database dei dati letti 
        ' DBData             = Connessione al database dei dati
        ' DBDataTran         = Transazione sul database dei dati
        ' DBArchivio         = Connessione al database degli archivi
        ' DBArchivioTRan     = Transazione sul database degli archivi
        '
        ' TORNA TRUE se OK
        '----------------------------------------
        Try
            ' Recupera DDT da eliminare
            ' -------------------------
            Dim objDDTOri As FunzioniDDTVendita.TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' The header is read first because its Causale, DataDDT and NumeroDDT are needed
            ' later. A key of zero or less means no DDT was found, so nothing is touched.
            If objDDTOri.Chiave <= 0 Then
                Throw New Exception("er_objDDTOri_" & ChiaveDDT)
            End If

            'Recupera la causale
            '-------------------
            Dim Cart As FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = Cart.RecuperaCausaleVendita(DBdata, DBdataTran, objDDTOri.Causale)
            ' The & "" turns a Nothing code into an empty string, so a missing or blank causale
            ' both abort before any row is deleted. The causale object is then handed to every row
            ' deletion.
            If (objCausale.Codice & "").Trim = "" Then
                Throw New Exception("er_objCausale_" & objDDTOri.Causale)
            End If

            ' Shared by the in-preparation stock updates in the reopen loop below.
            Dim myFM As FunzioniMagazzino = New FunzioniMagazzino(Login)

            ' Aggiorna gli avanzamenti delle Righe degli Ordini 
            Dim ListaChiaviOrdine As New ArrayList

            ' Elimina le Righe 
            ' ----------------
            For Each Riga As RigaDDT In RecuperaRigheDDTVendita(DBdata, DBdataTran, ChiaveDDT, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", 0, "")
                ' Elimina Riga
                ' ------------
                If Not EliminaRigaDDTVendita(dbDataRead, DBdata, DBdataTran, Riga, False, False, False, False, False, objCausale) Then
                    ' Rows are deleted one by one with all the optional follow-up flags off. The
                    ' first row that fails stops the whole deletion, and rows already removed stay
                    ' pending in the caller's transaction.
                    Throw New Exception("er_EliminaRigaDDTVendita_" & Riga.Chiave)
                End If

                ' Aggiorna la Riga dell'Ordine
                ' ----------------------------
                If Riga.ChiaveOrdine > 0 Then
                    ' ArrayList.Contains compares the boxed Integers by value, so duplicates
                    ' collapse. An order referenced by, say, three rows is recalculated only once,
                    ' after the header is gone.
                    If Not ListaChiaviOrdine.Contains(Riga.ChiaveOrdine) Then
                        ListaChiaviOrdine.Add(Riga.ChiaveOrdine)
                    End If
                End If
            Next

            ' Aggiorna le Righe dell'Allestimento
            ' -----------------------------------
            Dim myFA As FunzioniAllestimentiVendita = New FunzioniAllestimentiVendita(Login)
            ' Created here because it serves both the preparation's order rows and, later, the
            ' order header progress.
            Dim myFOV As New FunzioniOrdiniVendita(Login)
            Dim ChiaveAlle As Integer = 0
            ' Recupera Allestimento
            Dim rec As FunzioniAllestimentiVendita.TestataAllestimentoVendita = myFA.RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBdata, DBdataTran, ChiaveDDT)
            ' Only a DDT linked to a preparation record enters this block. With no match the key
            ' is zero or less and the step is skipped.
            If rec.Chiave > 0 Then
                ' Rendi non Fatturabile l'Allestimento
                If Not myFA.AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, rec, 0, 0, IfRiapriAllestimento) Then
                    ' Called with zero for both numeric progress arguments. The reopen flag is
                    ' forwarded unchanged, so the helper decides whether the preparation is
                    ' reopened.
                    Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita_KALL_" & rec.Chiave & "_KDDT_" & 0)
                End If
                ' Only when reopening: each preparation row recalculates its order row's progress,
                ' and product rows update the in-preparation stock by their quantity, in the
                ' preparation's warehouse and with its date.
                If IfRiapriAllestimento Then
                    '----Scalo le giacenze in allestimento se DdTVendita generato da reso
                    Dim RRAlle As ArrayList = myFA.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, rec.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, "", False)
                    ' A Nothing list counts as a read failure, whereas an empty list simply skips
                    ' the loop.
                    If RRAlle Is Nothing Then
                        Throw New Exception("er_RecuperaRigheAllestimentoVendita_" & rec.Chiave)
                    End If
                    Dim RAlle As FunzioniAllestimentiVendita.RigaAllestimento
                    For Each RAlle In RRAlle
                        ' Rows without an order link (key zero or less) skip the order progress
                        ' update but can still move stock.
                        If RAlle.ChiaveRigaOrdine > 0 Then
                            If Not myFOV.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, RAlle.ChiaveRigaOrdine, False) Then
                                Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & RAlle.ChiaveRigaOrdine)
                            End If
                        End If
                        ' Only product-type rows touch stock; other row types are ignored here.
                        If RAlle.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti Then
                            If Not myFM.AggiornaGiacenzaProdotto(DBdata, DBdataTran, rec.Magazzino, RAlle.Prodotto, RAlle.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, True, rec.DataAllestimento) Then
                                Throw New Exception("er_AggiornaGiacenzaProdotto_dakrowAll_" & RAlle.Chiave)
                            End If
                        End If
                    Next
                End If
            End If

            ' Elimina l'eventuale Packing List
            ' --------------------------------
            Dim myFPL As FunzioniPackingList = New FunzioniPackingList(Login)
            ' The packing list is looked up by DDT key together with the DDTVendita document type.
            ' A missing one returns a key of zero or less and is not an error.
            Dim rec1 As FunzioniPackingList.TestataPackingList = myFPL.RecuperaPackingListDaChiaveDDT(DBdata, DBdataTran, ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DDTVendita)
            If rec1.Chiave > 0 Then
                If Not myFPL.EliminaTestataPackingList(DBdata, DBdataTran, rec1.Chiave) Then
                    Throw New Exception("er_EliminaTestataPackingList")
                End If
            End If

            ' Elimina le Note Singole di Testata del Documento
            ' ------------------------------------------------
            Dim LNotesingole As ArrayList = RecuperaNoteTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A Nothing note list is treated as "no notes", not as a failure. All note kinds are
            ' requested, so every header note is removed.
            If Not LNotesingole Is Nothing Then
                Dim RifNotaS As FunzioniCommenti.Nota
                For Each RifNotaS In LNotesingole
                    If Not EliminaNotaTestataDDTVendita(DBdata, DBdataTran, RifNotaS, False, False) Then
                        Throw New Exception("er_EliminaNotaTestataDDTVendita_" & RifNotaS.Chiave)
                    End If
                Next
            End If

            ' Elimina gli Allegati
            ' --------------------
            Dim ArrAllegatiDDT As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveDDT, Nothing)
            Dim AllegatoDDT As FunzioniDDTVendita.AllegatoDDT
            ' Each attachment is removed through both the data and archive transactions. Its
            ' numeric key is passed as text via & "".
            For Each AllegatoDDT In ArrAllegatiDDT
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoDDT.Chiave &
                                       "") Then
                    Throw New Exception("er_EliminaAllegato")
                End If
            Next

            ' Elimina gli eventuali Documenti Associati
            ' -----------------------------------------
            Dim objFDoc As New FunzioniDocumentale(Login)
            Dim ListaDoc As ArrayList = objFDoc.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveDDT, "DDTVENDITA")
            For Each objDoc As FunzioniDocumentale.DocumentProperty In ListaDoc
                ' A document with a positive Codice and Versione equal to -1 has its file deleted
                ' through both transactions. Every other entry, including one with Codice zero, is
                ' only unlinked from this DDT.
                If objDoc.Codice > 0 AndAlso objDoc.Versione = -1 Then
                    If Not objFDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, objDoc.Codice) Then
                        Throw New Exception("er_EliminaFile")
                    End If
                Else
                    If Not objFDoc.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, objDoc.Codice) Then
                        Throw New Exception("er_SlegaDocumentoDaChiaveDoc")
                    End If
                End If
            Next

            ' Elimina le eventuali etichette stampate (ai fini di ristampare solo quelle ordinerie)
            If Not EliminaLabelToPrintDDTVE(DBdata, DBdataTran, ChiaveDDT) Then
                Throw New Exception("er_EliminaLabelToPrintDDTVE_" & ChiaveDDT)
            End If

            ' Both the printed-label cleanup and EliminaFasciaRitiroDaKDDT must succeed before the
            ' header is removed.
            If Not EliminaFasciaRitiroDaKDDT(DBdata, DBdataTran, ChiaveDDT) Then
                Throw New Exception("er_EliminaFasciaRitiroDaKDDT_" & ChiaveDDT)
            End If

            ' Elimina Testata
            ' ---------------
            Dim ListCampi As New System.Collections.Specialized.StringCollection
            ListCampi.Add("CHIAVE=" & ChiaveDDT)
            ' The header delete must affect exactly one row, so zero or more than one both abort.
            ' The other deletes in this method accept zero rows and fail only on a negative
            ' result.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_head", ListCampi, True) <> 1 Then
                Throw New Exception("er_EliminaDDTVendita")
            End If

            ' Aggiorna gli avanzamenti delle Testate degli Ordini
            ' ---------------------------------------------------
            If ListaChiaviOrdine.Count > 0 Then
                Dim CO As Integer
                For Each CO In ListaChiaviOrdine
                    If Not myFOV.AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, CO) Then
                        Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita")
                    End If
                Next
            End If

            ' Elimina Parametri Aggiuntivi
            ' ----------------------------
            Dim RifFParAgg As New FunzioniParametriAggiuntivi(Login)
            ' Extra parameters live in dt_ddtven_head_pa and are keyed by the DDT key with
            ' keyType.tpTestata.
            If Not RifFParAgg.EliminaParametriAgg(DBdata, DBdataTran, "dt_ddtven_head_pa", FunzioniParametriAggiuntivi.keyType.tpTestata, ChiaveDDT, 1) Then
                Throw New Exception("er_EliminaParamAggDDTVendita")
            End If

            ' Elimina eventuali legami padre o figlio
            ' ---------------------------------------
            Dim objFleg As New FunzioniLegami(Login)
            ' Removes links where this DDT is the parent, matching the key exactly. The code
            ' aborts on any negative return.
            If objFleg.EliminaLegame(DBdata, DBdataTran, "dt_legami", ChiaveDDT, "DDTVENDITA", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then '0 O -1 non sono errori (indicano che non è padre)
                Throw New Exception("er_EliminaLegame_" & ChiaveDDT)
            End If

            ' Elimina collegamenti con analoghi documenti di Bartolini
            ' outbound DDT
            Dim SQL As String
            ' The whole block depends on garrorel_alldati_btsis_head existing, checked on
            ' dbDataRead. When the table is absent, the dt_commes delete is skipped as well.
            If Utility.DoesTableExists(dbDataRead, "garrorel_alldati_btsis_head", False) Then
                ' Picks every head record whose CHIAVEPEGASO equals this DDT key; there may be
                ' none or several.
                SQL = "SELECT CHIAVE FROM garrorel_alldati_btsis_head WHERE CHIAVEPEGASO=" & ChiaveDDT
                Dim cmd As New OdbcCommand(SQL, DBdata, DBdataTran)
                Dim oda As New OdbcDataAdapter(cmd)
                Dim dt As New DataTable
                oda.Fill(dt)
                For Each dr As DataRow In dt.Rows
                    ListCampi = New System.Collections.Specialized.StringCollection
                    ' Each matching head is deleted along with its rows and pagg records, keyed by
                    ' KTESTATA. Zero deleted rows is accepted for each of the three.
                    ListCampi.Add("CHIAVE=" & (dr("CHIAVE") & "").trim)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_alldati_btsis_head", ListCampi, True) < 0 Then
                        Throw New Exception("er_DeleteGarrorel_BTSysHead_" & (dr("CHIAVE") & "").trim)
                    End If
                    ListCampi = New System.Collections.Specialized.StringCollection
                    ListCampi.Add("KTESTATA=" & (dr("CHIAVE") & "").trim)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_alldati_btsis_rows", ListCampi, True) < 0 Then
                        Throw New Exception("er_DeleteGarrorel_BTSysRows_" & (dr("CHIAVE") & "").trim)
                    End If
                    ListCampi = New System.Collections.Specialized.StringCollection
                    ListCampi.Add("KTESTATA=" & (dr("CHIAVE") & "").trim)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_alldati_btsis_pagg", ListCampi, True) < 0 Then
                        Throw New Exception("er_DeleteGarrorel_BTSysPAgg_" & (dr("CHIAVE") & "").trim)
                    End If
                Next
                ListCampi = New System.Collections.Specialized.StringCollection
                ' The code is the first four characters of DataDDT's text, a dash and NumeroDDT,
                ' quoted. A DataDDT whose text starts with 1234 and NumeroDDT 57 gives
                ' CODICE='1234-57'. Text shorter than four characters makes Substring throw, which
                ' ends in False.
                ListCampi.Add("CODICE='" & objDDTOri.DataDDT.ToString.Substring(0, 4) & "-" & objDDTOri.NumeroDDT & "'")
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_commes", ListCampi, True) < 0 Then
                    Throw New Exception("er_EliminaDatoCommessa")
                End If
            End If

            'Elimina eventuale riferimento ai pesi e volumi dei pallet
            If Not myFPL.EliminaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveDDT, FunzioniPackingList.DocPesiVolumiPallet.DDTVendita, False) Then
                ' Pallet weight and volume entries are matched by DDT key and the DDTVendita
                ' document kind.
                Throw New Exception("er_EliminaListaPesiVolumiPallet_" & ChiaveDDT)
            End If

            'Elimino eventuali righe di adr
            If Not EliminaRigheAdr(DBdata, DBdataTran, ChiaveDDT) Then
                Throw New Exception("er_EliminaRigheAdr_" & ChiaveDDT)
            End If

            'Elimino gli indirizzi alternativi
            Dim ListCampi2 As New System.Collections.Specialized.StringCollection
            ' Alternate addresses are keyed by CHIAVEDDT. A DDT with none deletes zero rows, which
            ' is accepted.
            ListCampi2.Add("CHIAVEDDT=" & ChiaveDDT)
            Dim Ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_indi", ListCampi2, True)
            If Ris < 0 Then
                Throw New Exception("er_EliminaIndirizziDDTVendita_" & ChiaveDDT)
            End If

            ' Tutto OK
            ' --------
            Return True

        Catch Ex As Exception
            ' Every failure ends here: it logs with the current user and returns False. There is
            ' no rollback here, since the transactions belong to the caller.
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Modifica DDT di Vendita dal Cliente " ' **********************************************************************

    ''' <summary>
    ''' Standalone form: opens a connection from Login.DBAziendaString, runs the transactional
    ''' overload in a transaction of its own, and commits only if that overload returns True.
    ''' </summary>
    Public Function RendiNonFatturabileDDT(ByVal ChiaveDDT As Integer) As Boolean
        '--------------------------------------
        'Rende non fatturabile un DDT
        'Conferma dello stato 'Stampato Pro-Forma'
        'PARAMETRI
        'ChiaveDDT
        'TORNA TRUE se OK
        '--------------------------------------
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction was ever begun before
        ' rolling back.
        Dim DataTrans As OdbcTransaction = Nothing

        Try
            'Connessione al DB
            '-----------------
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Apre la Transazione
            '-------------------
            DataTrans = DBData.BeginTransaction()

            ' The overload returns False rather than throwing, so this throw is what sends a
            ' failure into the Catch and its rollback.
            If Not RendiNonFatturabileDDT(DBData, DataTrans, ChiaveDDT) Then
                Throw New Exception("er_RendiNonFatturabileDDT")
            End If

            DataTrans.Commit()
            DBData.Close()

            'Tutto OK
            Return True

        Catch Ex As Exception
            ' Rolls back only if BeginTransaction succeeded; a failed Open leaves DataTrans as
            ' Nothing.
            If Not DataTrans Is Nothing Then DataTrans.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on any path where it is still open, including after a failed
            ' transaction or rollback.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Sets AVANZAMENTOFATTURAZIONE to 'C' on the header and all its rows, and NONFATTFORZATO to 1
    ''' on the header. Each update also stamps PWDATA, PWUTENTE and PWPROGRAMMA. It runs in the
    ''' caller's transaction and never commits.
    ''' </summary>
    Public Function RendiNonFatturabileDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        '--------------------------------------
        'Rende non fatturabile un DDT
        'Conferma dello stato 'Stampato Pro-Forma'
        'PARAMETRI
        'ChiaveDDT
        'TORNA TRUE se OK
        '--------------------------------------
        Try
            Dim SQL As String

            'Aggiorna la Testata
            '-------------------
            SQL = "UPDATE dt_ddtven_head"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC ? placeholders are positional: the parameter names are ignored, so the values
            ' must be added in the same order as the placeholders appear.
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " AVANZAMENTOFATTURAZIONE='C',"
            SQL &= " NONFATTFORZATO=" & 1
            ' The key is concatenated into the text, so key 42 yields "... NONFATTFORZATO=1 WHERE
            ' CHIAVE=42".
            SQL &= " WHERE CHIAVE=" & ChiaveDDT

            Dim cmdMySQL As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' & "" turns a Nothing user or program name into an empty string before it is bound.
            cmdMySQL.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdMySQL.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one header row must change. A missing key gives zero and aborts before the
            ' rows are touched.
            If cmdMySQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RendiNonFatturabileDDT")
            End If

            'Aggiorna le Righe
            '-----------------
            SQL = "UPDATE dt_ddtven_rows"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " AVANZAMENTOFATTURAZIONE='C'"
            SQL &= " WHERE CHIAVEDDT=" & ChiaveDDT

            cmdMySQL = New OdbcCommand(SQL, DBdata, DBdataTran)
            cmdMySQL.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdMySQL.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' A DDT without rows updates zero rows, which is accepted; only a negative count
            ' fails.
            If cmdMySQL.ExecuteNonQuery < 0 Then
                Throw New Exception("er_RendiNonFatturabileDDT_rows")
            End If

            'Tutto OK
            Return True

        Catch Ex As Exception
            ' The header update may already have run, so the caller must roll back when False
            ' comes back.
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connection, commit and rollback handling as the non-invoiceable wrapper, but for the
    ''' opposite state.
    ''' </summary>
    Public Function RendiFatturabileDDT(ByVal ChiaveDDT As Integer) As Boolean
        '--------------------------------------
        'Rende fatturabile un DDT
        'Rimuove la conferma dello stato 'Stampato Pro-Forma'
        'PARAMETRI
        'ChiaveDDT
        'TORNA TRUE se OK
        '--------------------------------------
        Dim DBData As New OdbcConnection
        Dim DataTrans As OdbcTransaction = Nothing

        Try
            'Connessione al DB
            '-----------------
            DBData.ConnectionString = Login.DBAziendaString
            ' Opened before BeginTransaction; if Open fails, DataTrans stays Nothing and the Catch
            ' skips the rollback.
            DBData.Open()

            'Apre la Transazione
            '-------------------
            DataTrans = DBData.BeginTransaction()

            ' The overload reports failure by returning False; this throw routes it to the
            ' rollback in the Catch.
            If Not RendiFatturabileDDT(DBData, DataTrans, ChiaveDDT) Then
                Throw New Exception("er_RendiNonFatturabileDDT_" & ChiaveDDT)
            End If

            DataTrans.Commit()
            DBData.Close()

            'Tutto OK
            Return True

        Catch Ex As Exception
            If Not DataTrans Is Nothing Then DataTrans.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reverses RendiNonFatturabileDDT: the header and rows get AVANZAMENTOFATTURAZIONE='N' and the
    ''' header's NONFATTFORZATO goes back to 0. The audit columns and row-count rules are the same.
    ''' </summary>
    Public Function RendiFatturabileDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        '--------------------------------------
        'Rende fatturabile un DDT
        'Rimuove la conferma dello stato 'Stampato Pro-Forma'
        'PARAMETRI
        'ChiaveDDT
        'TORNA TRUE se OK
        '--------------------------------------
        Try
            Dim SQL As String

            'Aggiorna la Testata
            '-------------------
            SQL = "UPDATE dt_ddtven_head"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " AVANZAMENTOFATTURAZIONE='N',"
            SQL &= " NONFATTFORZATO=" & 0
            SQL &= " WHERE CHIAVE=" & ChiaveDDT

            Dim cmdMySQL As New OdbcCommand(SQL, DBdata, DBdataTran)
            cmdMySQL.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdMySQL.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' As in the non-invoiceable path, exactly one header row must change or the method
            ' aborts with the key in the message.
            If cmdMySQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RendiFatturabileDDT_" & ChiaveDDT)
            End If

            'Aggiorna le Righe
            '-----------------
            SQL = "UPDATE dt_ddtven_rows"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " AVANZAMENTOFATTURAZIONE='N'"
            SQL &= " WHERE CHIAVEDDT=" & ChiaveDDT

            cmdMySQL = New OdbcCommand(SQL, DBdata, DBdataTran)
            cmdMySQL.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdMySQL.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Zero updated rows is accepted here too; only a negative count fails.
            If cmdMySQL.ExecuteNonQuery < 0 Then
                Throw New Exception("er_RendiFatturabileDDT_rows_" & ChiaveDDT)
            End If

            'Tutto OK
            Return True

        Catch Ex As Exception
            ' Logs and returns False, leaving rollback of any header change to the transaction
            ' owner.
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for the header edit. It opens a write connection with a transaction and a separate
    ''' read connection, both on Login.DBAziendaString. It forwards every argument unchanged to the
    ''' connection-taking overload and commits only when that overload returns True.
    ''' </summary>
    Public Function ModificaTestataDDTVendita(ByVal ChiaveDDT As Integer, _
                                               ByVal NumeroDDT As String, _
                                               ByVal DataDDT As Integer, _
                                               ByVal Causale As String, _
                                               ByVal IndirizzoAlternativo As String, _
                                               ByVal ModalitaPagamento As String, _
                                               ByVal AspettoEsterioreDeiBeni1 As String, _
                                               ByVal AspettoEsterioreDeiBeni2 As String, _
                                               ByVal ModalitaConsegna As String, _
                                               ByVal ModalitaSpedizione As String, _
                                               ByVal TotaleColli As Integer, _
                                               ByVal DataOraSpedizione As Date, _
                                               ByVal Vettore As String, _
                                               ByVal Vettore2 As String, _
                                               ByVal PesoNetto As Decimal, _
                                               ByVal PesoLordo As Decimal, _
                                               ByVal Pallet As Integer, _
                                               ByVal PesoPallet As Decimal, _
                                               ByVal ContattoRifFatturazione As Integer, _
                                               ByVal ContattoRiFSpedizione As Integer, _
                                               ByVal BancaAppoggio As String, _
                                               ByVal OrigineMerce As String, _
                                               ByVal DettagliRitiro As String, _
                                               ByVal ScontoPagamento As Decimal, _
                                               ByVal BancaCliente As String, _
                                               ByVal aggFlagStampato As Boolean, _
                                               ByVal TipoSped As String, _
                                               ByVal TotaleVolume As Decimal, _
                                               ByVal ColliSfusi As Integer, _
                                               ByVal DataConsegna As Integer, _
                                               ByVal DataConsegnaReale As Date, _
                                               ByVal Rotta As String, _
                                               ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Boolean
        '--------------------------------------------------
        'Modifica la Testata di un DDT di Vendita.
        'Richiama la funzione principale
        'PARAMETRI:
        'ChiaveDDT
        'EVENTUALE aggiornamento flag Stampato
        'TORNA TRUE se OK
        '--------------------------------------------------
        Dim DBData As New OdbcConnection
        Dim DataTrans As OdbcTransaction = Nothing
        ' Second connection with no transaction, passed as the overload's first argument.
        Dim DBDataR As New OdbcConnection

        Try
            'Connessione al DB
            '-----------------
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Apre la Transazione
            '-------------------
            DataTrans = DBData.BeginTransaction()

            'Connessione in Lettura
            '----------------------
            DBDataR.ConnectionString = Login.DBAziendaString
            ' Opened after the transaction has begun. If this Open fails, the Catch still rolls
            ' back the write transaction.
            DBDataR.Open()

            'Modifica DDT
            '------------
            If Not ModificaTestataDDTVendita(DBDataR, DBData, DataTrans, ChiaveDDT, NumeroDDT, DataDDT, Causale, _
                                              IndirizzoAlternativo, ModalitaPagamento, AspettoEsterioreDeiBeni1, _
                                              AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, _
                                              TotaleColli, DataOraSpedizione, Vettore, Vettore2, PesoNetto, _
                                              PesoLordo, Pallet, PesoPallet, ContattoRifFatturazione, _
                                              ContattoRiFSpedizione, BancaAppoggio, OrigineMerce, _
                                              DettagliRitiro, ScontoPagamento, BancaCliente, aggFlagStampato, TipoSped, TotaleVolume, ColliSfusi, DataConsegna, DataConsegnaReale, Rotta, BlkDDTInFat) Then
                ' The overload signals failure with False; this throw turns it into the rollback
                ' path.
                Throw New Exception("er_ModificaTestataDDTVendita")
            End If

            ' Only the write connection has a transaction to commit; the read connection is simply
            ' closed.
            DataTrans.Commit()
            DBData.Close()
            DBDataR.Close()

            'Tutto OK
            Return True

        Catch Ex As Exception
            If Not DataTrans Is Nothing Then DataTrans.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            ' Each connection is checked and closed on its own, so a failure on one still releases
            ' the other.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
            If Not DBDataR.State = ConnectionState.Closed Then
                DBDataR.Close()
            End If
        End Try
    End Function
#End Region

End Class
