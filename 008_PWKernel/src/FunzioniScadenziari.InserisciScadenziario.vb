' Builds and rebuilds the payment schedule rows (scadenze) of sales and supplier invoices inside
' an ODBC transaction, and resolves a recalled schedule entry back to the entry it comes from.
' InserisciScadenziario has two overloads. The self-contained one opens two connections, starts
' the transaction, and commits or rolls back. The worker one deletes the invoice's existing rows
' of the given type and reinserts one row per installment stored on the invoice.
' RicalcolaScadModContabilita instead recomputes the installments from totals handed in by the
' caller, reinserts them and links each new row to a new accounting registration, leaving the
' commit to the caller's transaction. Every failing step is turned into an exception whose message
' names the failing call and key, then logged and reported as False or Nothing.
Partial Public Class FunzioniScadenziari

#Region "Variabili Globali"
#End Region

#Region "Ricava scadenza originale da scadenza richiamata"


    ''' <summary>
    ''' Recupera la scadenza originale di una scadenza richiamata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="KScadRichiamata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaScadenzaOriginaleDaScadenzaRichiamata(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KScadRichiamata As Integer) As Scadenza
        ' Looks up the live row (STATO empty or null) whose CHIAVE is the given key and that
        ' belongs to the current company or to no company. When that row itself points elsewhere
        ' through KSCADRICHIAMATA, the work is handed to
        ' RecuperaScadenzaOriginaleDaScadenzaCollegata; otherwise the row is mapped directly by
        ' RiempiStrutturaScadenza. No matching row leaves the result as Nothing, and any error is
        ' logged and also yields Nothing.
        Try
            Dim TmpScadenza As FunzioniScadenziari.Scadenza
            TmpScadenza = Nothing
            Dim ScadCollegate As String
            Dim Rs As DataTable
            Dim RsFound As Object
            Dim Cmd As Odbc.OdbcCommand
            Dim Da As Odbc.OdbcDataAdapter
            ' The DITTA filter keeps rows shared by all companies (null or empty) as well as the
            ' current company's rows; the single ? is bound by position below.
            ScadCollegate = "SELECT * FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The key is an Integer, so it is appended as a bare numeric literal with no quotes; a
            ' key with no row gives an empty table and a Nothing result.
            ScadCollegate = ScadCollegate & " AND CHIAVE=" & KScadRichiamata
            ' When the caller has an open transaction, the command must be enlisted in it,
            ' otherwise it runs directly on the connection.
            If DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(ScadCollegate, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(ScadCollegate, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, so the name is ignored and this value fills the ?
            ' placeholder. A Nothing company becomes an empty string, which then matches only the
            ' rows whose DITTA is empty or null.
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Da = New Odbc.OdbcDataAdapter(Cmd)
            Rs = New DataTable
            Da.Fill(Rs)
            For Each RsFound In Rs.Rows
                ' A positive KSCADRICHIAMATA means this row is itself a recall of another entry,
                ' so the lookup continues from that key instead of returning this row.
                If RsFound("KSCADRICHIAMATA") > 0 Then
                    TmpScadenza = RecuperaScadenzaOriginaleDaScadenzaCollegata(DBdata, DBdataTran, RsFound("KSCADRICHIAMATA"))
                    ' A result without a positive key means the chain could not be resolved; the
                    ' throw sends control to the handler, which logs the error and returns
                    ' Nothing.
                    If TmpScadenza.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaScadenzaOriginaleDaScadenzaRichiamata_" & RsFound("KSCADRICHIAMATA"))
                    End If
                Else
                    TmpScadenza = RiempiStrutturaScadenza(RsFound)
                End If
                ' Only the first row is used, even if the filter matched more than one.
                Exit For
            Next
            Return TmpScadenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Inserimento dello scadenzario delle righe di una fattura"
    ''' <summary>
    ''' Inserimento dello scadenzario delle righe di una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura"></param>
    ''' <param name="TipoScadenziario"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciScadenziario(ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario) As Boolean
        ' Two connections to the same company database are opened, and the transaction is started
        ' on DBdataRead; all the work of the worker overload must run inside it.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataRead As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            DBdataTran = DBdataRead.BeginTransaction()

            ' Arguments are positional, so this DBdata arrives as the overload's DBdataRead, and
            ' this DBdataRead, which owns the transaction, arrives as its DBdata. The writes made
            ' there through DBdata and DBdataTran therefore use the connection the transaction
            ' belongs to. A False result is turned into an exception so that the handler rolls
            ' back.
            If InserisciScadenziario(DBdata, DBdataRead, DBdataTran, ChiaveFattura, TipoScadenziario) = False Then
                Throw New Exception("er_InserisciScadenziarioFatturaVendita_" & ChiaveFattura & "_Tipo_" & TipoScadenziario)
            End If

            ' The commit happens only after the deletion and every insertion have succeeded, so
            ' the invoice's schedule is replaced as a whole or not at all.
            DBdataTran.Commit()
            DBdataRead.Close()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' The transaction is still Nothing if opening a connection failed before
            ' BeginTransaction, so a rollback is attempted only when it exists.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            ' These closes cover the failure path, where the Try block never reached its own Close
            ' calls.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
            If Not DBdataRead.State = ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Inserimento dello scadenzario delle righe di una fattura
    ''' </summary>
    ''' <param name="DBdataRead"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFattura"></param>
    ''' <param name="TipoScadenziario"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciScadenziario(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal ChiaveFattura As Integer, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario) As Boolean
        ' Worker overload: it never opens, commits or rolls back anything, so the caller owns the
        ' transaction. Existing rows for this invoice and schedule type are deleted first, so a
        ' repeat call regenerates the schedule instead of duplicating it. Installments come from
        ' the invoice's own stored schedule. A TipoScadenziario other than Cliente or Fornitore
        ' only performs the deletion and returns True.
        Try
            If EliminaScadenzeDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura, TipoScadenziario) = False Then
                Throw New Exception("er_EliminaScadenzeDaChiaveFattura_" & ChiaveFattura & "_" & TipoScadenziario)
            End If
            ' Every helper is built from the same Login, which also supplies the company nation
            ' used below to classify the holder.
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            Dim FunzioniModPag As New FunzioniModalitaPagamento(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniFattureFornitori As New FunzioniFattureFornitore(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim CausaleContabile As String = ""
            Dim NumeroRiga As Integer = 1
            Dim TipoPagamento As New FunzioniModalitaPagamento.TipoPagamento
            Dim StatoFatturaElettronica As Integer = 0
            Dim SegnoImportoScadenza As String = ""
            ' Sales side: the accounting causal written on the rows is derived from the sales
            ' causal, the holder's nationality and whether an electronic invoice applies.
            If TipoScadenziario = TipoScadenziario.Cliente Then
                'Recupero causali contabili previste per le fatture elettroniche
                Dim ListaCausaliFattEle As ArrayList = FunzioniAnagrafiche.RecuperaListaCausaliFattEle(DBdataRead)
                'Recuperiamo i dati relativi alla testata
                Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFatture.RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                End If
                Dim ModPag As FunzioniModalitaPagamento.ModalitaPagamento
                ' The payment mode only has to exist here; a blank code aborts the whole
                ' insertion.
                ModPag = FunzioniModPag.RecuperaModalitaPagamento(DBdataRead, Trim(TestataFattura.ModalitaPagamento), False) 'Recuperiamo i dati della modalita' di pagamento
                If Trim(ModPag.Codice) = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(TestataFattura.ModalitaPagamento))
                End If
                NumeroRiga = 1
                Dim NaturaAnagrafica As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                Dim Stato As New FunzioniAnagrafiche.Nazione
                Dim StatoPresenzaFattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato
                CausaleContabile = ""
                'Recupero su che elemento recuperare la causale
                Dim CausaleVenditaDaUsare As FunzioniAnagrafiche.CausaleVendita
                CausaleVenditaDaUsare = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdataRead, TestataFattura.Causale)
                If Trim(CausaleVenditaDaUsare.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
                End If
                ' An empty TipoCausale is rejected because it drives both the credit-note sign and
                ' the configuration lookup of the accounting causal below.
                If Trim(CausaleVenditaDaUsare.TipoCausale) = "" Then
                    Throw New Exception("er_an_causaliven")
                End If
                'Recuperiamo il soggetto interlocututore della causale di vendita
                Dim CausaleVendita As FunzioniElementi.AnagraficaElementi
                ' CausaleVendita here holds the element record of the invoice's original holder
                ' (IntestatarioOriginale); its nation and financial attributes drive the choices
                ' that follow.
                CausaleVendita = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, Trim(TestataFattura.IntestatarioOriginale), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If Trim(CausaleVendita.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(TestataFattura.IntestatarioOriginale))
                End If
                ' The nature is Locale when the holder's nation equals the company's. Otherwise
                ' the nation record decides: Cee for EU members and ExtraCee for the rest, so a
                ' holder in a non-EU nation gives ExtraCee. An unknown nation aborts the
                ' insertion.
                If CausaleVendita.Nazione = Login.NazioneAzienda Then
                    NaturaAnagrafica = FunzioniAnagrafiche.LocaEst.Locale
                Else
                    Stato = FunzioniAnagrafiche.RecuperaNazione(DBdataRead, CausaleVendita.Nazione)
                    If Stato.Codice <= 0 Then
                        Throw New Exception("er_RecuperaNazione_" & CausaleVendita.Nazione)
                    End If
                    If Stato.UE = True Then
                        NaturaAnagrafica = FunzioniAnagrafiche.LocaEst.Cee
                    Else
                        NaturaAnagrafica = FunzioniAnagrafiche.LocaEst.ExtraCee
                    End If
                End If
                ' Electronic invoice presence is Si only when three things all hold: the sales
                ' causal is in the e-invoice list, the invoice's e-invoice state is neither
                ' NonDefinita nor Esclusa, and the holder's PaPr is not Esonerato. Every other
                ' combination gives No.
                If ListaCausaliFattEle.Contains(Trim(CausaleVenditaDaUsare.Codice)) Then
                    If TestataFattura.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.NonDefinita OrElse _
                        TestataFattura.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa Then
                        StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                    Else
                        If Not CausaleVendita.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.Esonerato Then
                            StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.Si
                        Else
                            StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                        End If
                    End If
                Else
                    StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                End If
                ' A fiscal causal set directly on the sales causal takes priority. Only when it is
                ' blank is the accounting causal looked up from configuration, using the causal
                ' type, the holder code, the nature and the e-invoice presence. An empty result
                ' from either path aborts the insertion.
                If Not Trim(CausaleVenditaDaUsare.CausaleFiscale) = "" Then
                    CausaleContabile = Trim(CausaleVenditaDaUsare.CausaleFiscale)
                Else
                    CausaleContabile = FunzioniAnagrafiche.RecuperaCodiceCausaleContDaConf(DBdataRead, FunzioniAnagrafiche.TipoCausale.Vendita, Trim(CausaleVenditaDaUsare.TipoCausale), Trim(CausaleVendita.Codice), NaturaAnagrafica, StatoPresenzaFattEle, False)  'Recupero la causale contabile dalla configurazione
                End If
                If Trim(CausaleContabile) = "" Then
                    Throw New Exception("er_causalecontabileCausVen_" & CausaleVenditaDaUsare.Codice)
                End If
                Dim ListaScadenze As ArrayList

                Dim RiferimentoScadInserita As Decimal = 0 'Aggiunto per la fatturazione elettronica
                ' The installments are read through the transaction, so they reflect any
                ' uncommitted changes the caller made to the invoice.
                ListaScadenze = FunzioniFatture.RecuperaListaScadenzeFattura(DBdata, DBdataTran, TestataFattura.Chiave)
                ' Each installment stored on the invoice becomes one schedule row; an empty list
                ' inserts nothing and still succeeds.
                For Each ScadIntera As FunzioniFattureVendita.ScadenzaFatturaVendita In ListaScadenze
                    Dim ScadenzaFiscale As FunzioniFattureVendita.ScadenzaFatturaVendita = ScadIntera
                    Dim NumeroRigaScad As Integer = 0
                    TipoPagamento = FunzioniModPag.RecuperaTipoPagamento(DBdataRead, ScadenzaFiscale.Tipopagamento)
                    ' An unknown payment type on any installment aborts the whole insertion,
                    ' including rows already inserted earlier in this loop.
                    If Trim(TipoPagamento.Codice) = "" Then
                        Throw New Exception("er_recuperaTipoPagamento_" & ScadenzaFiscale.Tipopagamento)
                    End If
                    ' Credit notes get the '-' sign while the stored installment amount is passed
                    ' unchanged; every other sales causal type gets '+'.
                    SegnoImportoScadenza = ""
                    If CausaleVenditaDaUsare.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        SegnoImportoScadenza = "-"
                    Else
                        SegnoImportoScadenza = "+"
                    End If
                    ' The sales branch passes False for the forced bank flag and NONDEFINITO for
                    ' the approval state, and uses the installment due date for both date
                    ' arguments. A non-positive return is treated as a failed insert.
                    NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, TipoPagamento.Codice, TestataFattura.Valuta, ScadenzaFiscale.Importo, ScadenzaFiscale.DataScadenza, ScadenzaFiscale.TipoRata, TestataFattura.IntestatarioOriginale, TestataFattura.NumeroFattura, CStr(TestataFattura.DataFattura), NumeroRiga, TestataFattura.Causale, SegnoImportoScadenza, "", TestataFattura.BancaAppoggio, TestataFattura.BancaCliente, CausaleContabile, TipoScadenziario, TestataFattura.Cambio, False, 0, TelnoVan.TelnoVan.StatoApprovazioneDoc.NONDEFINITO, ScadenzaFiscale.DataScadenza)
                    If NumeroRigaScad <= 0 Then
                        Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ChiaveFattura)
                    End If
                    ' Row numbers follow list order starting at 1, so three installments produce
                    ' rows 1, 2 and 3.
                    NumeroRiga = NumeroRiga + 1
                Next
            ElseIf TipoScadenziario = TipoScadenziario.Fornitore Then
                'Recuperiamo i dati relativi alla testata
                Dim TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFattureFornitori.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
                End If
                Dim ModPag As FunzioniModalitaPagamento.ModalitaPagamento
                ModPag = FunzioniModPag.RecuperaModalitaPagamento(DBdataRead, Trim(TestataFattura.ModalitaPagamento), False) 'Recuperiamo i dati della modalita' di pagamento
                If Trim(ModPag.Codice) = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(TestataFattura.ModalitaPagamento))
                End If
                Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto
                ' The purchase causal must exist and have a type, because its type alone decides
                ' the sign of every row.
                CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, TestataFattura.Causale)
                If Trim(CausaleAcquisto.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataFattura.Causale)
                End If
                If Trim(CausaleAcquisto.TipoCausale) = "" Then
                    Throw New Exception("er_TipoCausaleVuoto_Causale_" & Trim(CausaleAcquisto.Codice))
                End If

                NumeroRiga = 1
                TipoPagamento = Nothing
                Dim ImportoTotaleScadenza As Decimal = 0
                Dim ListaScadenze As ArrayList
                ListaScadenze = FunzioniFattureFornitori.RecuperaListaScadenzeFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave)
                ' As on the sales side, each stored installment gives one row, and an empty list
                ' still succeeds.
                For Each ScadenzaIntera As FunzioniFattureFornitore.ScadenzaFatturaFornitore In ListaScadenze
                    Dim ScadenzaFiscale As FunzioniFattureFornitore.ScadenzaFatturaFornitore = ScadenzaIntera
                    Dim NumeroRigaScad As Integer = 0
                    TipoPagamento = FunzioniModPag.RecuperaTipoPagamento(DBdataRead, ScadenzaFiscale.Tipopagamento)
                    If Trim(TipoPagamento.Codice) = "" Then
                        Throw New Exception("er_recuperaTipoPagamento_" & ScadenzaFiscale.Tipopagamento)
                    End If
                    SegnoImportoScadenza = ""
                    ' Both supplier credit-note types, for goods and for services, give '-'; the
                    ' amount is still passed as stored.
                    If CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse _
                        CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                        SegnoImportoScadenza = "-"
                    Else
                        SegnoImportoScadenza = "+"
                    End If
                    'Aggiunto il parametro BancaAppoggioForzata per la fatturazione elettronica
                    NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, TipoPagamento.Codice, TestataFattura.Valuta, ScadenzaFiscale.Importo, ScadenzaFiscale.DataScadenza, ScadenzaFiscale.TipoRata, TestataFattura.CodiceElemento, TestataFattura.Numero, CStr(TestataFattura.Data), NumeroRiga, TestataFattura.Causale, SegnoImportoScadenza, "", TestataFattura.BancaAppPag, TestataFattura.BancaFornitore, TestataFattura.CausCont, TipoScadenziario, CDec(TestataFattura.Cambio), TestataFattura.BancaAppForz, 0, TestataFattura.StatoApprovazione, ScadenzaFiscale.DataScadenza)
                    ' Unlike the sales branch, this call takes the forced bank flag, the approval
                    ' state and the exchange rate (converted with CDec) from the supplier header.
                    ' A non-positive row number aborts the insertion.
                    If NumeroRigaScad <= 0 Then
                        Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ChiaveFattura)
                    End If
                    NumeroRiga = NumeroRiga + 1
                Next
            End If
            ' The rows inserted here stay pending in the caller's transaction until the caller
            ' commits.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Ricalcola le scadenze e le modifica"
    ''' <summary>
    ''' Ricalcola le scadenze e le modifica in funzione della primanota assegnata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveFattura"></param>
    ''' <param name="KRegContOld"></param>
    ''' <param name="KRegContNew"></param>
    ''' <param name="TotImponibile"></param>
    ''' <param name="TotImposte"></param>
    ''' <param name="ObjCausCont"></param>
    ''' <param name="Cambio"></param>
    ''' <returns></returns>
    Public Function RicalcolaScadModContabilita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, _
                                                ByVal KRegContOld As Integer, ByVal KRegContNew As Integer, _
                                                ByVal TotImponibile As Decimal, ByVal TotImposte As Decimal, _
                                                ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal Cambio As Decimal) As Boolean
        ' Recomputes an invoice's schedule after its accounting entry changes. The caller supplies
        ' the write connection and transaction and does the commit; this method opens only its own
        ' read connection for master data and closes it on every path. Installments are calculated
        ' from TotImponibile and TotImposte through the payment mode, not read from the invoice.
        ' Each one is inserted and linked to KRegContNew.
        Dim DBdataRead As New Odbc.OdbcConnection
        Try
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()
            Dim FunzioniModPag As New FunzioniModalitaPagamento(Login)
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniFattureFornitori As New FunzioniFattureFornitore(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniContabilita As New FunzioniContabilita(Login)

            Dim ModPag As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim ElementoPF As New FunzioniElementi.ParametriFinanziari
            Dim TipoPagamento As New FunzioniModalitaPagamento.TipoPagamento
            'Aggiunto per FattEle
            Dim TipoScadenziario As FunzioniScadenziari.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente
            '*******************
            Dim NumeroRigaScad As Integer = 0
            Dim Scadenza As New FunzioniScadenziari.Scadenza

            ' Rows linked to the old registration are searched first. Only when there are none
            ' does the method fall back to the invoice's rows of the type implied by the
            ' accounting causal.
            Dim ListaScadenze As ArrayList = PrelevaListaScadenzeDaKRegContabile(DBdata, DBdataTran, KRegContOld)
            If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                'Is altready with key !!! Dont need to recover
            Else
                'Recuperiamo la tipologia di scadenziario supportato recuperandolo dalla causale contabile
                If ObjCausCont.TipoCausale = FunzioniAnagrafiche.TipoCausaleContabile.FattVendita Then
                    ListaScadenze = PrelevaScadenzeFattura(DBdata, DBdataTran, ChiaveFattura, FunzioniScadenziari.TipoScadenziario.Cliente)
                ElseIf ObjCausCont.TipoCausale = FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto Then
                    ListaScadenze = PrelevaScadenzeFattura(DBdata, DBdataTran, ChiaveFattura, FunzioniScadenziari.TipoScadenziario.Fornitore)
                End If
                'Devo recuperare ed eliminare le scadenze in base al tipo di scadenza (FV o FA)
            End If
            If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                ' Only the first row's type is read, and all of the invoice's rows of that type
                ' are deleted before the reinsertion; the property is read late-bound from the
                ' ArrayList item.
                TipoScadenziario = ListaScadenze.Item(0).TipoScadenziario
                If EliminaScadenzeDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura, TipoScadenziario) = False Then
                    Throw New Exception("er_EliminaScadenzeDaChiaveFattura_" & ChiaveFattura & "_" & TipoScadenziario)
                End If
            Else
                'Devo impostare io il tipo scad. in base alla causale
                If ObjCausCont.TipoCausale = FunzioniAnagrafiche.TipoCausaleContabile.FattVendita Then
                    ' With no existing rows nothing is deleted and the type follows the causal. A
                    ' causal that is neither a sales nor a purchase invoice leaves the initial
                    ' Cliente value in place.
                    TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente
                ElseIf ObjCausCont.TipoCausale = FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto Then
                    TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore
                End If
            End If
            If TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                'Recuperiamo i dati relativi alla testata
                Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFatture.RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                End If
                'Recuperiamo i dati della modalita' di pagamento
                ModPag = FunzioniModPag.RecuperaModalitaPagamento(DBdataRead, TestataFattura.ModalitaPagamento, False)
                If Trim(ModPag.Codice) = "" Then
                    Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
                End If

                'Dobbiamo caricare i parametri finanziari di un elemento intestatario della fattura.
                ElementoPF = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataRead, TestataFattura.IntestatarioOriginale)
                ' The holder's financial parameters must exist because CalcoloScadenze uses them
                ' to split the totals.
                If Trim(ElementoPF.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaParametriFinanziari" & TestataFattura.IntestatarioOriginale)
                End If
                ''***************************************

                Dim DataApplicPag As Integer = TestataFattura.DataFattura
                ' The start date is the invoice date, replaced by the competence date when the
                ' payment mode asks for it. A non-zero DataDecorrenzaPag is checked last, so it
                ' overrides both.
                If ModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then
                    DataApplicPag = TestataFattura.DataCompetenza
                End If
                If TestataFattura.DataDecorrenzaPag <> 0 Then
                    DataApplicPag = TestataFattura.DataDecorrenzaPag
                End If
                Dim LisScad As ArrayList = Nothing
                ' The installments are computed from the totals passed in by the caller, so the
                ' invoice's stored schedule plays no part in this method.
                LisScad = FunzioniModPag.CalcoloScadenze(DBdataRead, DataApplicPag, ModPag, TotImponibile, TotImposte, ElementoPF, 0, 0)
                Dim NumeroRiga As Integer = 1
                Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita
                CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdataRead, TestataFattura.Causale)
                If Trim(CausaleVendita.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
                End If
                If Trim(CausaleVendita.TipoCausale) = "" Then
                    Throw New Exception("er_TipoCausaleVuota")
                End If
                For Each ScadIntera As FunzioniModalitaPagamento.Scadenza In LisScad
                    Dim Scadenza1 As FunzioniModalitaPagamento.Scadenza = ScadIntera
                    NumeroRigaScad = 0
                    ' Each row's amount is the rata plus its VAT. For a credit note the amount
                    ' itself is negated and the sign is '-': for example, rata 100 and VAT 22 give
                    ' 122, or -122 with '-'. The causal code comes from ObjCausCont and the
                    ' exchange rate from the Cambio argument.
                    If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, Scadenza1.TipologiaPagamento, TestataFattura.Valuta, -(Scadenza1.ValoreRata + Scadenza1.ValoreIva), Scadenza1.DataScadenza, Scadenza1.Descrizione, TestataFattura.IntestatarioOriginale, TestataFattura.NumeroFattura, CStr(TestataFattura.DataFattura), NumeroRiga, TestataFattura.Causale, "-", "", TestataFattura.BancaAppoggio, TestataFattura.BancaCliente, ObjCausCont.Codice, TipoScadenziario, Cambio, False, 0, TelnoVan.TelnoVan.StatoApprovazioneDoc.NONDEFINITO, Scadenza1.DataScadenza)
                    Else
                        NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, Scadenza1.TipologiaPagamento, TestataFattura.Valuta, Scadenza1.ValoreRata + Scadenza1.ValoreIva, Scadenza1.DataScadenza, Scadenza1.Descrizione, TestataFattura.IntestatarioOriginale, TestataFattura.NumeroFattura, CStr(TestataFattura.DataFattura), NumeroRiga, TestataFattura.Causale, "+", "", TestataFattura.BancaAppoggio, TestataFattura.BancaCliente, ObjCausCont.Codice, TipoScadenziario, Cambio, False, 0, TelnoVan.TelnoVan.StatoApprovazioneDoc.NONDEFINITO, Scadenza1.DataScadenza)
                    End If
                    ' The returned row identifier must be positive because it is what links the
                    ' row to the new registration; a failed link also aborts the whole
                    ' recalculation.
                    If NumeroRigaScad <= 0 Then
                        Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ChiaveFattura)
                    End If
                    'Vado ad agganciare le scadenze alla primanota
                    If LegaScadenzaAKRegContabile(DBdata, DBdataTran, NumeroRigaScad, KRegContNew) = False Then
                        Throw New Exception("er_LegaScadenzaAKRegContabile_SCad_" & NumeroRigaScad)
                    End If
                    NumeroRiga = NumeroRiga + 1
                Next
            ElseIf TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then
                'Vado a recuperare i dati della fattura
                Dim TestataFattFornitore As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFattureFornitori.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
                If TestataFattFornitore.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
                End If
                'Recupero la modalita' di pagamento
                ModPag = FunzioniModPag.RecuperaModalitaPagamento(DBdataRead, TestataFattFornitore.ModalitaPagamento, False)
                If Trim(ModPag.Codice) = "" Then
                    Throw New Exception("er_ModalitaPagamento_" & TestataFattFornitore.ModalitaPagamento)
                End If
                'Dobbiamo caricare i parametri finanziari di un elemento intestatario della fattura.
                ElementoPF = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataRead, TestataFattFornitore.CodiceElemento)
                If Trim(ElementoPF.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaParametriFinanziari" & TestataFattFornitore.CodiceElemento)
                End If
                ''***************************************
                Dim CausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto
                CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, TestataFattFornitore.Causale)
                If Trim(CausaleAcquisto.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataFattFornitore.Causale)
                End If
                If Trim(CausaleAcquisto.TipoCausale) = "" Then
                    Throw New Exception("er_TipoCausaleVuoto_Causale_" & Trim(CausaleAcquisto.Codice))
                End If

                ' The supplier start date is the invoice date or, when the payment mode asks for
                ' it, the competence date; there is no decorrenza override on this side.
                Dim DataApplicPag As Integer = TestataFattFornitore.Data
                If ModPag.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then
                    DataApplicPag = TestataFattFornitore.DataCompetenza
                End If
                Dim LisScad As ArrayList = Nothing
                LisScad = FunzioniModPag.CalcoloScadenze(DBdataRead, DataApplicPag, ModPag, TotImponibile, TotImposte, ElementoPF, 0, 0)
                Dim NumeroRiga As Integer = 1
                For Each ScadIntera As FunzioniModalitaPagamento.Scadenza In LisScad
                    Dim Scadenza1 As FunzioniModalitaPagamento.Scadenza = ScadIntera
                    NumeroRigaScad = 0
                    'Aggiunto il parametro BancaAppoggioForzata per la fatturazione elettronica
                    If CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse _
                        CausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                        ' The same credit-note rule as the sales side, applied to both supplier
                        ' credit-note types; the forced bank flag and the approval state come from
                        ' the supplier header.
                        NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, Scadenza1.TipologiaPagamento, TestataFattFornitore.Valuta, -(Scadenza1.ValoreRata + Scadenza1.ValoreIva), Scadenza1.DataScadenza, Scadenza1.Descrizione, TestataFattFornitore.CodiceElemento, TestataFattFornitore.Numero, CStr(TestataFattFornitore.Data), NumeroRiga, TestataFattFornitore.Causale, "-", "", TestataFattFornitore.BancaAppPag, TestataFattFornitore.BancaFornitore, ObjCausCont.Codice, TipoScadenziario, Cambio, TestataFattFornitore.BancaAppForz, 0, TestataFattFornitore.StatoApprovazione, Scadenza1.DataScadenza)
                    Else
                        NumeroRigaScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, ChiaveFattura, Scadenza1.TipologiaPagamento, TestataFattFornitore.Valuta, Scadenza1.ValoreRata + Scadenza1.ValoreIva, Scadenza1.DataScadenza, Scadenza1.Descrizione, TestataFattFornitore.CodiceElemento, TestataFattFornitore.Numero, CStr(TestataFattFornitore.Data), NumeroRiga, TestataFattFornitore.Causale, "+", "", TestataFattFornitore.BancaAppPag, TestataFattFornitore.BancaFornitore, ObjCausCont.Codice, TipoScadenziario, Cambio, TestataFattFornitore.BancaAppForz, 0, TestataFattFornitore.StatoApprovazione, Scadenza1.DataScadenza)
                    End If
                    If NumeroRigaScad <= 0 Then
                        Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ChiaveFattura)
                    End If
                    'Vado ad agganciare le scadenze alla primanota
                    If LegaScadenzaAKRegContabile(DBdata, DBdataTran, NumeroRigaScad, KRegContNew) = False Then
                        Throw New Exception("er_LegaScadenzaAKRegContabile_SCad_" & NumeroRigaScad)
                    End If
                    ' Row numbers restart at 1 on every call and increase once per computed
                    ' installment.
                    NumeroRiga = NumeroRiga + 1
                Next
            End If
            ' Closing the read connection does not touch the caller's transaction; the inserted
            ' and linked rows stay uncommitted until the caller commits.
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning False leaves the rollback to the caller, since some rows may already have
            ' been inserted and linked.
            Return False
        Finally
            If Not DBdataRead.State = ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try
    End Function
#End Region

End Class
