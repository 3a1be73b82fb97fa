' Reopens job orders and carries out warehouse processing of job details, inside ODBC connections
' and transactions that the caller passes in. RiapriCommessaConVersamentiMagazzino undoes a
' closing in one of two ways, chosen by the closing mode, and then reopens the job. In one way it
' deletes the production order linked to the job row, with its deposits; in the other it deletes
' job-deposit warehouse movements and moves their quantity back onto the detail. The two
' ControllaSeRigaCompletata overloads decide whether a detail's required quantity is covered,
' recursing into sub-details when commitment goes down a level. LavorazioneAMagazzino creates a
' production order for a detail, commits its components, records a time entry and a production
' deposit, and then stamps the order onto the detail. Failures are logged and reported as False or
' Abortita rather than rethrown.
Imports TelnoVan.TelnoVan
Imports System.Web
Imports Ionic.Zip
Imports System.Web.UI.WebControls
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniCommessa

    Public Structure AllegatoCommessa
        Dim Chiave As Integer
        Dim Commessa As String
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Public Enum AvanzamentoCommessa
        NonIniziata = 0
        Parziale = 1
        Completata = 2
    End Enum

    Public Enum AzioneSuiCosti
        Aggiunta = 1
        Sottrazione = 2
    End Enum

    ''' <summary>
    ''' Writes go through DBData/DBDataTran, and the archive connection is used only when deleting
    ''' the production order. On any failure it logs and returns False without rolling back, so the
    ''' caller owns both transactions and must undo them. If ModChiusura matches neither case,
    ''' nothing is deleted and the job is only reopened.
    ''' </summary>
    Public Function RiapriCommessaConVersamentiMagazzino(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal ModChiusura As ModalitaChiusura, Optional ByVal ChiaveMovimento As Integer = 0) As Boolean
        Try
            Dim OPC As New FunzioniOrdiniProduzione(Login)
            Dim FM As New FunzioniMagazzino(Login)
            Dim FA As New FunzioniAnagrafiche(Login)
            Dim FP As New FunzioniProdotti(Login)
            Dim FR As New FunzioniRichieste(Login)

            Select Case ModChiusura
                Case ModalitaChiusura.Commessa

                    'se è presente un ordine allora cancello il versamento..l'ordine e metto a vuoto la riga oridne collegata alla riga commessa
                    Dim ListaRigheCommessa As ArrayList = RecuperaRigheCommessa(DBData, DBDataTran, CodiceCommessa, False)
                    ' A missing or empty row list counts as failure. Only the first returned row
                    ' is examined; any further rows of the job are left untouched here.
                    If ListaRigheCommessa Is Nothing OrElse ListaRigheCommessa.Count = 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)
                    Dim RigaCommessa As RigaCommessa = CType(ListaRigheCommessa(0), RigaCommessa)

                    ' A ChiaveOrdine of 0 means no production order is linked, so there is nothing
                    ' to delete and control goes straight to reopening the job.
                    If RigaCommessa.ChiaveOrdine > 0 Then
                        Dim VersamentiP As ArrayList = OPC.RecuperaVersamentiDaOrdine(DBData, DBDataTran, RigaCommessa.ChiaveOrdine)
                        If VersamentiP Is Nothing Then Throw New Exception("er_RecuperaVersamentiDaOrdine_" & RigaCommessa.ChiaveOrdine)
                        For Each VersamentoP As FunzioniOrdiniProduzione.VersamentoProduzione In VersamentiP
                            ' Each deposit of the order is deleted before the order itself. The
                            ' first failed deletion aborts the whole reopening.
                            If Not OPC.EliminaVersamentoProduzione(DBDataRead, DBData, DBDataTran, VersamentoP.Chiave, False, False, False) Then Throw New Exception("er_EliminaVersamentoProduzione_" & VersamentoP.Chiave)
                        Next
                        If Not OPC.EliminaOrdineProduzione(DBDataRead, DBData, DBDataTran, DBArch, DBArchTran, RigaCommessa.ChiaveOrdine) Then Throw New Exception("er_EliminaOrdineProduzione_" & RigaCommessa.ChiaveOrdine)
                        ' Zeroes and blanks the row's order fields so the row no longer refers to
                        ' the order just deleted.
                        If Not ModificaCampiDescrittiviRigaCommessa(DBData, DBDataTran, RigaCommessa.Chiave, 0, 0, 0, "", 0, "", "") Then Throw New Exception("er_ModificaCampiDescrittiviRigaCommessa_" & RigaCommessa.Chiave)
                    End If
                Case ModalitaChiusura.Stazioni
                    'cancello i movimenti di versamento da commessa
                    Dim MaggioreRO As New FunzioniMagazzino.MovimentoMagazzino
                    Dim CausaleMovVersCommessa As FunzioniMagazzino.CausaliMovimentoMagazzino = FM.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)
                    ' Concatenating with an empty string turns a Nothing code into "", so an
                    ' unconfigured job-deposit cause is detected instead of failing inside Trim.
                    If (CausaleMovVersCommessa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)
                    Dim ListaMovimentoMagazzino As ArrayList = Nothing
                    ' ChiaveMovimento 0 undoes every movement of this job that carries the
                    ' job-deposit cause. A non-zero key undoes only that movement, which is
                    ' wrapped in a one-element list so the same loop handles both cases.
                    If ChiaveMovimento = 0 Then
                        ListaMovimentoMagazzino = FM.RecuperaMovimentiMagazzinoDaCommessaCausale(DBData, DBDataTran, CodiceCommessa, CausaleMovVersCommessa.Codice)
                        If ListaMovimentoMagazzino Is Nothing Then Throw New Exception("er_RecuperaMovimentiMagazzinoDaCommessaCausale_" & CodiceCommessa & "_" & CausaleMovVersCommessa.Codice)
                    Else
                        MaggioreRO = FM.RecuperaMovimentoMagazzino(DBData, DBDataTran, ChiaveMovimento)
                        ' A key that is not positive means the movement was not found.
                        If Not MaggioreRO.Chiave > 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino_" & ChiaveMovimento)
                        ListaMovimentoMagazzino = New ArrayList
                        ListaMovimentoMagazzino.Add(MaggioreRO)
                    End If

                    ' Both branches above either fill the list or throw, so this check always
                    ' passes.
                    If ListaMovimentoMagazzino IsNot Nothing Then
                        For Each MaggioreRO In ListaMovimentoMagazzino
                            'cancello il movimento
                            If Not FM.EliminaMovimentoMagazzino(DBData, DBDataTran, MaggioreRO.Chiave, True, False, "") Then Throw New Exception("er_EliminaMovimentoMagazzino_" & MaggioreRO.Chiave)
                            ' Movements without a detail key are only deleted; no detail
                            ' quantities are touched.
                            If MaggioreRO.ChiaveDettaglioRigaCommessa <> 0 Then
                                'aggiorno la quanittà in commessa del dettaglio di commessa
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, MaggioreRO.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.Ereditata, -MaggioreRO.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & MaggioreRO.ChiaveDettaglioRigaCommessa)
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, MaggioreRO.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.Utilizzata, -MaggioreRO.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & MaggioreRO.ChiaveDettaglioRigaCommessa)
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, MaggioreRO.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.InCommessa, MaggioreRO.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & MaggioreRO.ChiaveDettaglioRigaCommessa)
                            End If
                        Next
                    End If

            End Select

            'ristoro la commessa
            If Not ApriCommessa(DBData, DBDataTran, CodiceCommessa, False) Then Throw New Exception("er_RiapriCommessa_" & CodiceCommessa)
            ' Reached only after ApriCommessa has reopened the job.
            Return True
        Catch ex As Exception
            ' Logging replaces rethrowing; the caller sees only False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the row the caller's enumerator is currently on, so MoveNext must already have
    ''' succeeded. A station row is complete when QUANTITA is no more than in-job + used + reserved
    ''' + inherited-reserved; for example, 10 against 4+3+2+1 is complete. Non-station rows use the
    ''' inherited, purchase-inherited and in-setup quantities in place of used. A DBNull or
    ''' non-numeric column makes Double.Parse throw, which yields Abortita.
    ''' </summary>
    Public Function ControllaSeRigaCompletata(ByRef DBData As Odbc.OdbcConnection, ByVal RigheDati As IEnumerator(Of DataRow)) As stResult
        Try
            ' The default result, kept unless a check below proves coverage.
            ControllaSeRigaCompletata = stResult.NonCompletata
            If CBool(RigheDati.Current("STAZIONE")) Then
                If Double.Parse(RigheDati.Current("QUANTITA")) <= _
                    Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + Double.Parse(RigheDati.Current("QUANTITAUTILIZZATA")) _
                    + Double.Parse(RigheDati.Current("QTAPRENOTATA")) + Double.Parse(RigheDati.Current("QTAPRENOTATAEREDITATA")) Then
                    ControllaSeRigaCompletata = stResult.Completata
                End If
            Else
                If Double.Parse(RigheDati.Current("QUANTITA")) <= _
                    Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + Double.Parse(RigheDati.Current("QTAEREDITATA")) _
                    + Double.Parse(RigheDati.Current("QTAEREDITATAACQ")) + Double.Parse(RigheDati.Current("QUANTITAINALLESTIMENTO")) _
                    + Double.Parse(RigheDati.Current("QTAPRENOTATA")) + Double.Parse(RigheDati.Current("QTAPRENOTATAEREDITATA")) Then
                    ControllaSeRigaCompletata = stResult.Completata
                End If

                'controllo i dettagli in caso di prenderli in giacenza
                If ControllaSeRigaCompletata <> stResult.Completata Then

                    ' When the row itself is not covered and IMPEGNASOTTO is set, its sub-details
                    ' decide the result. The final value is that of the last child checked: the
                    ' first NonCompletata child stops the loop, all-complete children give
                    ' Completata, and no children leave NonCompletata.
                    If CBool(RigheDati.Current("IMPEGNASOTTO")) Then
                        Dim DettagliRiga As ArrayList = RecuperaDettagliRigaCommessa(DBData, RigheDati.Current("CODICECOMMESSA"), RigheDati.Current("CHIAVERIGACOMMESSA"), RigheDati.Current("CHIAVE"), False)
                        For Each DettRiga As DettaglioRigaCommessa In DettagliRiga
                            ' Calls the detail overload, which recurses in the same way through
                            ' deeper levels.
                            ControllaSeRigaCompletata = ControllaSeRigaCompletata(DBData, DettRiga)
                            ' A child's Abortita is turned into an exception so that this call
                            ' also logs and returns Abortita.
                            If ControllaSeRigaCompletata = stResult.Abortita Then Throw New Exception("er_ControllaSeRigaCompletata_" & DettRiga.Chiave)
                            If ControllaSeRigaCompletata = stResult.NonCompletata Then
                                'una  riga non è ancora completata quindi non lo è neppure l'ordine
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any error, including a Nothing sub-detail list hitting For Each, ends as Abortita.
            ControllaSeRigaCompletata = stResult.Abortita
        End Try
    End Function

    ''' <summary>
    ''' Applies the same coverage rules as the DataRow overload but reads the structure's fields, so
    ''' both overloads must be changed together. It recurses through itself for sub-details, and the
    ''' depth depends only on the stored detail tree.
    ''' </summary>
    Public Function ControllaSeRigaCompletata(ByRef DBData As Odbc.OdbcConnection, ByVal ObjDett As FunzioniCommessa.DettaglioRigaCommessa) As stResult
        Try
            ControllaSeRigaCompletata = stResult.NonCompletata
            If ObjDett.Stazione Then
                If ObjDett.Quantita <= ObjDett.QuantitaInCommessa + ObjDett.QuantitaUtilizzata + ObjDett.QtaPrenotata + ObjDett.QtaPrenotataEreditata Then
                    ControllaSeRigaCompletata = stResult.Completata
                End If
            Else
                If ObjDett.Quantita <= ObjDett.QuantitaInCommessa + ObjDett.QtaEreditata + ObjDett.QtaEreditataAcq _
                + ObjDett.QuantitaInAllestimento + ObjDett.QtaPrenotata + ObjDett.QtaPrenotataEreditata Then
                    ControllaSeRigaCompletata = stResult.Completata
                End If

                'controllo i dettagli in caso di prenderli in giacenza
                If ControllaSeRigaCompletata <> stResult.Completata Then
                    If ObjDett.ImpegnaSotto Then
                        ' Reads sub-details through DBData without passing a transaction, unlike
                        ' the lookups in LavorazioneAMagazzino.
                        Dim DettagliRiga As ArrayList = RecuperaDettagliRigaCommessa(DBData, ObjDett.CodiceCommessa, ObjDett.ChiaveRigaCommessa, ObjDett.Chiave, False)
                        For Each DettRiga As DettaglioRigaCommessa In DettagliRiga
                            ControllaSeRigaCompletata = ControllaSeRigaCompletata(DBData, DettRiga)
                            If ControllaSeRigaCompletata = stResult.Abortita Then Throw New Exception("er_ControllaSeRigaCompletata_" & DettRiga.Chiave)
                            If ControllaSeRigaCompletata = stResult.NonCompletata Then
                                'una  riga non è ancora completata quindi non lo è neppure l'ordine
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaSeRigaCompletata = stResult.Abortita
        End Try
    End Function

    ''' <summary>
    ''' quando dico lavorazione a magazzino, intendo nel ciclo produttivo, ho versamento, carico, et cetera..   
    ''' </summary>
    Public Function LavorazioneAMagazzino(ByVal ChiaveDettaglio As Integer, ByVal LineaProduzione As String, ByVal Quantita As Decimal) As Boolean
        ' Standalone entry point that owns its connections and transaction, committing on success
        ' and rolling back on failure.
        Dim DbDataRead As New Odbc.OdbcConnection
        Dim DbData As New Odbc.OdbcConnection
        Dim DBODataTran As Odbc.OdbcTransaction = Nothing

        Try
            DbDataRead.ConnectionString = Login.DBAziendaString
            DbDataRead.Open()
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            ' The transaction is begun on DbDataRead, not DbData.
            DBODataTran = DbDataRead.BeginTransaction

            ' The arguments are crossed on purpose. DbData goes into the inner read slot, and
            ' DbDataRead, which owns the transaction, goes into the write slot, so all inner
            ' writes run inside DBODataTran.
            If Not LavorazioneAMagazzino(DbData, DbDataRead, DBODataTran, ChiaveDettaglio, LineaProduzione, Quantita) Then Throw New Exception("er_ChiudiCommessaConVersamentiMagazzino_" & ChiaveDettaglio & "_" & LineaProduzione & "_" & Quantita)

            'COMMIT TRANSACTION
            DBODataTran.Commit()

            ' Connections are closed only after the commit.
            DbDataRead.Close()
            DbData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBODataTran is Nothing if the failure happened before BeginTransaction, so there is
            ' nothing to roll back then.
            If DBODataTran IsNot Nothing Then DBODataTran.Rollback()
            Return False
        Finally
            ' State 0 is ConnectionState.Closed; this closes whatever the try or catch blocks left
            ' open, and is harmless after the explicit closes.
            If DbDataRead.State <> 0 Then DbDataRead.Close()
            If DbData.State <> 0 Then DbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Must run inside DBDataTran. Master data such as the warehouse, product, line, plant and
    ''' cause is read through DBDataRead, while job and order data go through DBData. Any failed
    ''' step throws, and the method returns False, leaving the partial writes for the caller to roll
    ''' back.
    ''' </summary>
    Public Function LavorazioneAMagazzino(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal LineaProduzione As String, ByVal Quantita As Decimal) As Boolean
        Try
            Dim OPC As New FunzioniOrdiniProduzione(Login)
            Dim FM As New FunzioniMagazzino(Login)
            Dim FA As New FunzioniAnagrafiche(Login)
            Dim FP As New FunzioniProdotti(Login)
            Dim FR As New FunzioniRichieste(Login)

            Dim CodMagFInePer As String = ""
            ' The main-warehouse company parameter is required, and a missing or blank value
            ' aborts the operation.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                CodMagFInePer = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            End If

            If (CodMagFInePer & "").Trim = "" Then Throw New Exception("er_MAGAZZINOPRINCIPALE")

            Dim Magazzino As FunzioniMagazzino.Magazzino = FM.RecuperaInformazioniMazzino(DBDataRead, CodMagFInePer)
            If (Magazzino.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodMagFInePer)
            Dim ParMag As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' Today's date as an eight-digit yyyyMMdd number, obtained through implicit
            ' string-to-integer conversion. It serves both as the plan date and as the order date.
            Dim DataPiano As Integer = DateTime.Today.ToString("yyyyMMdd")

            Dim ObjDettaglio As FunzioniCommessa.DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            ' A non-positive key means the detail was not found; its job header must also exist.
            If Not ObjDettaglio.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            Dim ObjCommessa As FunzioniCommessa.TestataCommessa = RecuperaTestataCommessa(DBData, DBDataTran, (ObjDettaglio.CodiceCommessa & "").Trim, False)
            If (ObjCommessa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTestataCommessa_" & (ObjDettaglio.CodiceCommessa & "").Trim)

            Dim ObjProdotto As FunzioniProdotti.Prodotto = FP.PrelevaProdotto(DBDataRead, ObjDettaglio.Prodotto, False, False)
            If (ObjProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & ObjDettaglio.Prodotto)
            Dim objlinea As FunzioniAnagrafiche.LineaProduzione = FA.RecuperaLineaProduzione(DBDataRead, LineaProduzione)
            If (objlinea.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaLineaProduzione_" & LineaProduzione)


            ' Registers internal production on the chosen line as the product's supply source
            ' before the order is created.
            If Not FP.InserisciApprovvigionamentoProdottoDaCommessa(DBData, DBDataTran, ObjProdotto.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna, "", (objlinea.Codice & "").Trim) Then Throw New Exception("er_InserisciApprovvigionamentoProdottoDaCommessa_" & ObjProdotto.Codice)

            Dim DataInizioPiano As Integer = 0
            Dim DataFinePiano As Integer = 0

            ' Fills DataInizioPiano and DataFinePiano by reference from today's date and the
            ' quantity.
            If Not OPC.CalcolaDataInizioFineApprovvigionamento(DBData, DBDataTran, (ObjProdotto.Codice & "").Trim, DataPiano, Quantita, DataInizioPiano, DataFinePiano, True) Then Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
            ' Creates the production order row for the main warehouse, tied to the job and to this
            ' detail's key. A returned key of 0 or less means insertion failed.
            Dim Chiave As Integer = OPC.InserisciRigaOrdineProduzione(DBDataRead, DBData, DBDataTran, ObjProdotto.Codice, DataPiano, Magazzino.Codice, Quantita,
                             (objlinea.Codice & "").Trim, (objlinea.Reparto & "").Trim, DataPiano, DataInizioPiano, DataFinePiano, ObjCommessa.Codice, "", FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Utente,
                             False, True, True, False, False, ObjDettaglio.Chiave, True)
            If Not Chiave > 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione_" & ObjDettaglio.Chiave)

            Dim RigaOP As FunzioniOrdiniProduzione.OrdineProduzione = OPC.RecuperaRigaOrdineProduzione(DBData, DBDataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not RigaOP.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Chiave)

            Dim Fasi As List(Of FunzioniOrdiniProduzione.FasediProduzione) = OPC.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, DBDataTran, RigaOP.Chiave)
            If Fasi Is Nothing Then Throw New Exception("er_RecuperaFasidiProduzioneDaChiaveOrdine_" & RigaOP.Chiave)
            'la fase è unica
            Dim Fase As FunzioniOrdiniProduzione.FasediProduzione = Fasi.FirstOrDefault
            If Fase.Chiave = 0 Then Throw New Exception("er_FaseDiProduzione_" & RigaOP.Chiave)

            Dim ListaProgrammi As ArrayList = OPC.RecuperaProgrammaProduzioneDaChiaveFase(DBData, DBDataTran, Fase.Chiave)
            If ListaProgrammi Is Nothing Then Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveFase_" & Fase.Chiave)
            Dim Programma As FunzioniOrdiniProduzione.ProgrammaProduzione = Nothing
            ' Only the first program is taken. An empty list leaves Programma as Nothing, so the
            ' check below fails and the method returns False.
            If ListaProgrammi.Count > 0 Then Programma = CType(ListaProgrammi(0), FunzioniOrdiniProduzione.ProgrammaProduzione)
            If Programma.Chiave = 0 Then Throw New Exception("er_ProgrammaProduzione_" & Fase.Chiave)

            Dim Impianto As FunzioniAnagrafiche.ImpiantoProduzione = FA.RecuperaImpiantoProduzione(DBDataRead, Programma.Impianto)
            If (Impianto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & Programma.Impianto)

            ' The job-withdrawal cause must be configured, otherwise the whole operation fails.
            Dim CausaleMov As FunzioniMagazzino.CausaliMovimentoMagazzino = FM.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)
            If (CausaleMov.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)

            'prendo i prodotti per impegnarli in produzione..
            If objlinea.OperazioneLinea <> FunzioniAnagrafiche.TipoOperazione.Rilavorazione Then
                ' Non-rework lines commit the detail's components in proportion to the processed
                ' quantity. For example, a detail of 10, a component of 20 and processing of 3
                ' give a ratio of 2 and a commitment of 6. A zero detail quantity makes the
                ' Decimal division throw.
                Dim ListaDettagli As ArrayList = RecuperaDettagliRigaCommessa(DBDataRead, ObjDettaglio.CodiceCommessa, ObjDettaglio.ChiaveRigaCommessa, ObjDettaglio.Chiave, True)
                If ListaDettagli Is Nothing Then Throw New Exception("er_RecuperaDettagliRigaCommessa_" & ObjDettaglio.Chiave)
                For Each Elemento As DettaglioRigaCommessa In ListaDettagli
                    ' Obsolete components are never committed.
                    If Elemento.Obsoleto Then Continue For
                    Dim QtaRatio As Decimal = Elemento.Quantita / ObjDettaglio.Quantita
                    Dim Qta As Decimal = QtaRatio * Quantita
                    ' Only a positive quantity is committed; zero or negative results are skipped.
                    If Qta > 0 Then If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, Elemento.Chiave, TipoQuantitaInCommessa.ImpegnataPerProduzione, Qta) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & Elemento.Chiave)
                Next
            End If
            Dim DataInizio = DateTime.Now
            ' The end time is the start plus the plant's default minutes, with negatives clamped
            ' to 0. A default of 15 ends the entry 15 minutes after now, while -5 makes it end at
            ' the start.
            Dim DataFine As DateTime = DataInizio.AddMinutes(Math.Max(Impianto.MinRilevazioneDefault, 0))
            ' The time entry ties together the new order, its phase, program, product, plant,
            ' line, department and job, and its key drives the steps below.
            Dim ChiaveRilevazione As Integer = OPC.InserisciRilevazioneOre(DBData, DBDataTran, Chiave, Fase.Chiave, Programma.Chiave, ObjDettaglio.Prodotto, DataInizio, DataFine, "", Impianto.Codice, "",
                                                                                               0, 0, 0, 0,
                                                                                               objlinea.Codice,
                                                                                               objlinea.Reparto,
                                                                                               0, ObjDettaglio.CodiceCommessa, False, False, False)
            If Not ChiaveRilevazione > 0 Then Throw New Exception("er_InserisciRilevazioneOre")
            ' Records the produced quantity on the entry, with a weight of product weight times
            ' quantity; for example, 2.5 × 4 gives 10.
            If Not OPC.ModificaRilevazioneOreConDifettositaEPause(DBDataRead, DBData, DBDataTran, ChiaveRilevazione, DataInizio, DataFine, 0, "", Quantita, 0, 0, "", 0, False, False, False, ObjProdotto.Peso * Quantita) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause_" & ChiaveRilevazione)

            ' Deposits the produced quantity from the time entry. A returned key of 0 or less
            ' counts as failure.
            If Not OPC.InserisciVersamentoProduzione(DBData, DBDataTran, ChiaveRilevazione, Quantita, 0, 0, New Hashtable, New Hashtable, True, True, True, False, True, Nothing) > 0 Then Throw New Exception("er_InserisciVersamentoProduzione_" & ChiaveRilevazione)

            ' Writes the order's key, number, date and requested delivery date onto the detail
            ' with type OrdineProduzione, linking the detail to the order just created.
            If Not ModificaCampiDescrittiviDettaglioRigaCommessa(DBData, DBDataTran, ObjDettaglio.Chiave, RigaOP.DataConsegnaRichiesta, RigaOP.Chiave, TipoOrdine.OrdineProduzione, RigaOP.NumeroOrdine, RigaOP.DataOrdine, "", "") Then Throw New Exception("er_ModificaCampiDescrittiviRigaCommessa_" & ObjDettaglio.Chiave)

            Return True
        Catch ex As Exception
            ' Nothing is rolled back here, since the enclosing transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
