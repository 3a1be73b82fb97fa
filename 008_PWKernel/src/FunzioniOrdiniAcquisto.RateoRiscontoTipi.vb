' Declares the purchase-order data shapes used across the class: attachments, order lines,
' in-transit lines, headers, packaging, line references and the progress, position and note-type
' enums. It also provides read, check, insert, replace and delete operations for the
' accrual/deferral (rateo/risconto) records in table dt_ordacq_ratris, keyed either by their own
' CHIAVE or by the order key KORDINE. Each operation comes as up to three overloads: one opens its
' own connection from Login.DBAziendaString (plus a transaction for writes), one takes an open
' connection and passes a Nothing transaction, and one takes both and does the SQL work. Only the
' outermost write overloads commit or roll back; inner ones report failure as -1 or False and
' leave rollback to the owner of the transaction. Exceptions are logged through Utility.LogRecord
' and turned into these sentinel returns instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniAcquisto

#Region "Variabili private"
#End Region

#Region "Strutture ed enumerazioni degli Ordini di Acquisto"
    ''' <summary>
    ''' Describes a document attached to a purchase order; ChiaveOridne holds the order key the
    ''' attachment belongs to, alongside its own Chiave.
    ''' </summary>
    Public Structure AllegatoOrdine
        Public Chiave As Integer
        Public ChiaveOridne As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Progress state shared by RigaOrdineAcquisto and TestataOrdineAcquisto, used separately for
    ''' delivery-note progress (AvanzamentoBollettazione) and invoicing progress
    ''' (AvanzamentoFatturazione); the default value of a new structure is NonIniziata (0).
    ''' </summary>
    Public Enum AvanzamentoOrdineAcquisto As Integer
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        RigheInTransito = 3
    End Enum

    ''' <summary>
    ''' Links a packaging entry to a specific order line through both ChiaveRigaOrdine and
    ''' ChiaveOrdine, so both keys must be filled for the entry to be tied to the right line of the
    ''' right order.
    ''' </summary>
    Public Structure ImballoRigaOrdine
        Public Chiave As Integer
        Public ChiaveRigaOrdine As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveImballo As Integer
        Public CodiceGruppoImballi As String
        Public CodiceComponente As String
        Public QuantitaImballi As Decimal
        Public CapacitaImballo As Decimal
        Public QuantitaAssegnata As Decimal
        Public ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Public MultiploArrotondamento As Integer
        Public TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' Where a line sits: 0 for in-transit, 1 for attached to an order header; a freshly declared
    ''' value defaults to Transito.
    ''' </summary>
    Public Enum PosizioneRiga As Integer
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' Reference code attached to an order line; RapportoUM carries a Decimal ratio that goes with
    ''' the UM unit of measure.
    ''' </summary>
    Public Structure ReferenzaRiga
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveRigaOrdine As Integer
        Public CodiceReferenza As String
        Public DescrizioneReferenza As String
        Public UM As String
        Public RapportoUM As Decimal
        Public Etichette As String
        Public DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' One line of a purchase order together with copies of header data (number, date, supplier,
    ''' causal), so a single structure carries what is needed to show or process the line without
    ''' reading the header.
    ''' </summary>
    Public Structure RigaOrdineAcquisto
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public NumeroOrdine As String
        ''' <summary>
        ''' Dates in these structures are Integer values rather than DateTime, so they compare and
        ''' default numerically; an unset date is 0.
        ''' </summary>
        Public DataOrdine As Integer
        Public RigaOrdine As Integer
        Public Fornitore As String
        Public Causale As String
        Public DataConsegnaRichiesta As Integer
        Public DataConsegnaConfermata As Integer
        Public DataCreazioneRiga As Integer
        Public TipoRiga As TipoRigaCicloAttivo
        Public Prodotto As String
        Public Magazzino As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public Valuta As String
        Public Prezzo As Decimal
        ''' <summary>
        ''' Nine separate discount fields; none are combined inside this structure, and
        ''' PrezzoScontato and PrezzoScontatoVa below are stored values, not computed here.
        ''' </summary>
        Public Sconto1 As Decimal
        Public Sconto2 As Decimal
        Public Sconto3 As Decimal
        Public Sconto4 As Decimal
        Public Sconto5 As Decimal
        Public Sconto6 As Decimal
        Public Sconto7 As Decimal
        Public Sconto8 As Decimal
        Public Sconto9 As Decimal
        Public ConfermaPrz As StatoConfermaPrezzo
        Public Riferimenti As String
        Public DataRiferimenti As Integer
        Public AvanzamentoBollettazione As AvanzamentoOrdineAcquisto
        ''' <summary>
        ''' Progress amounts and quantities here are Double while price, quantity and discount
        ''' fields are Decimal; in Visual Basic mixing the two in arithmetic yields a Double result.
        ''' </summary>
        Public ValoreBollettato As Double
        Public DataArrivoEffettivo As Integer
        Public QuantitaRicevuta As Double
        Public AvanzamentoFatturazione As AvanzamentoOrdineAcquisto
        Public ValoreFatturato As Double
        Public QuantitaEvasa As Double
        Public CodiceCommessa As String
        Public CreaComponenteInCommessa As TipoCreaComponenteInCommessa
        Public VoceDiCosto As String
        Public LineaProduzione As String
        Public SaldaRigaOrdine As Boolean
        ''' <summary>
        ''' ArrayList is a reference type, so copying a RigaOrdineAcquisto value copies only the
        ''' reference and both copies share and modify the same note list.
        ''' </summary>
        Public ListaNote As ArrayList
        Public ChiaveOrdPrgOri As Integer
        Public ChiaveRigaPrgOri As Integer
        Public AvanQtaConfPrg As Decimal
        Public DataAppr As Integer
        Public DescProdotto As String
        Public CodiceIVA As String
        Public Priorita As FunzioniAnagrafiche.Priorita
        Public KKit As Integer
        Public CentroDiCosto As String
        Public EtichetteStampate As Boolean
        Public PrezzoScontato As Decimal
        Public PrezzoScontatoVa As Decimal
    End Structure

    ''' <summary>
    ''' In-transit line not yet bound to an order: it has no order key or number and identifies the
    ''' supplier through CodiceFornitore, while ChiaveStazione is a field the full order line does
    ''' not have.
    ''' </summary>
    Public Structure RigaOrdineInTransito
        Public Chiave As Integer
        Public CodiceFornitore As String
        Public DataConsegnaRichiesta As Integer
        Public DataConsegnaConfermata As Integer
        Public DataCreazioneRiga As Integer
        Public Prodotto As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public Prezzo As Decimal
        Public Sconto1 As Decimal
        Public Sconto2 As Decimal
        Public Sconto3 As Decimal
        Public Sconto4 As Decimal
        Public Sconto5 As Decimal
        Public Sconto6 As Decimal
        Public Sconto7 As Decimal
        Public Sconto8 As Decimal
        Public Sconto9 As Decimal
        Public ConfermaPrz As StatoConfermaPrezzo
        Public Valuta As String
        Public Riferimenti As String
        Public DataRiferimenti As Integer
        Public CodiceCommessa As String
        Public CreaComponenteInCommessa As TipoCreaComponenteInCommessa
        Public VoceDiCosto As String
        Public ChiaveStazione As Integer
        Public LineaProduzione As String
        Public ListaNote As ArrayList
        Public DescProdotto As String
        Public TipoRiga As TipoRigaCicloAttivo
        Public Magazzino As String
        Public CodiceIVA As String
        Public CentroDiCosto As String
        Public KKit As Integer
    End Structure

    ''' <summary>
    ''' Purchase order header; its progress and totals fields sit alongside the per-line progress
    ''' kept in RigaOrdineAcquisto.
    ''' </summary>
    Public Structure TestataOrdineAcquisto
        Public Chiave As Integer
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public Fornitore As String
        Public Causale As String
        Public Valuta As String
        Public ModalitaConsegna As String
        Public ModalitaSpedizione As String
        Public ModalitaPagamento As String
        Public Vettore As String
        Public Vettore2 As String
        Public IndirizzoPartenza As String
        Public IndirizzoAltElementoAssociato As String
        Public IndirizzoAltIndirizzoAssociato As Integer
        Public DataCreazione As Integer
        Public Riferimenti As String
        Public OpzioneIBAN As Boolean
        Public Banca As String
        Public Magazzino As String
        Public AvanzamentoBollettazione As AvanzamentoOrdineAcquisto
        Public AvanzamentoFatturazione As AvanzamentoOrdineAcquisto
        ''' <summary>
        ''' Print and send status use enums from FunzioniDocumentale, so their values follow that
        ''' class's definitions.
        ''' </summary>
        Public Stampato As FunzioniDocumentale.StatoStampaDocumento
        Public Inviato As FunzioniDocumentale.StatoInvioDocumento
        Public DataConsegnaRichiesta As Integer
        Public DataConsegnaConfermata As Integer
        Public DataConsegnaReale As Integer
        Public TotaleOrdine As Double
        Public TotaleFatturato As Double
        Public TotaleBollettato As Double
        Public TotaleAcconto As Double
        Public TotaleAMagazzino As Double
        Public ContattoRifFornitore As Integer
        Public ContattoRiFSpedizione As Integer
        Public Imballi As String
        Public Revisione As Integer
        Public PreparatoUser As String
        Public PreparatoData As Integer
        Public ApprovatoUser As String
        Public ApprovatoData As Integer
        Public EsenzioneIVA As Integer
        Public UserCreazione As String
        Public Ricorsivo As Periodo
        Public ContrattoRiferimento As Integer
        Public StatoApprovazione As StatoApprovazioneDoc
        Public DataDecorrenzaPagamento As Integer
    End Structure

    ''' <summary>
    ''' Used by both line structures to choose what, if anything, to create in the job (commessa);
    ''' the default 0 is NonCreare.
    ''' </summary>
    Public Enum TipoCreaComponenteInCommessa As Integer
        NonCreare = 0
        CreaAggiuntivo = 1
        CreaAnticipi = 2
        CreaComponente = 3
    End Enum

    ''' <summary>
    ''' Values start at 1, so a zero-initialised variable of this type holds no named member.
    ''' </summary>
    Public Enum TipoNotaRigaOrdineAcquisto As Integer
        Utente = 1
        Automatica1 = 2
        Automatica2 = 3
        Automatica3 = 4
        RiportataDalProdotto = 5
        RiportataDalElemento = 6
    End Enum
#End Region

#Region "Rateo Risconto degli Ordini di Acquisto"
    ''' <summary>
    ''' Strutture associata al rateo/risconto collegato alle righe degli ordini di acquisto 
    ''' </summary>
    Public Structure RateoRiscontoOrdAcq
        ''' <summary>
        ''' Chiave del rateo/risconto
        ''' </summary>
        Public Chiave As Integer
        ''' <summary>
        ''' Chiave dell'ordine di acquisto a cui si riferisce l'elemento di rateo/risconto
        ''' </summary>
        Public KOrdine As Integer
        ''' <summary>
        ''' Tipo del rateo/risconto collegato all'elemento
        ''' </summary>
        Public Tipo As FunzioniContabilita.TipoRateoRisconto
        ''' <summary>
        ''' Data inizio competenza del rateo/risconto
        ''' </summary>
        Public DataIniComp As Integer
        ''' <summary>
        ''' Data fine competenza del rateo/risconto
        ''' </summary>
        Public DataFineComp As Integer
        ''' <summary>
        ''' Valuta associata al rateo/risconto
        ''' </summary>
        Public Valuta As String
        ''' <summary>
        ''' Importo in valuta del rateo/rsconto 
        ''' </summary>
        Public Importo As Decimal
        ''' <summary>
        ''' Descrizione del rateo/risconto
        ''' </summary>
        Public Descrizione As String
    End Structure

	''' <summary>
	''' Ricerca il rateo risconto collegato alla riga di un ordine di acquisto, restituisce una struttura RateoRiscontoOrdAcq
	''' </summary>
	''' <param name="Chiave">Chiave del rateo/risconto</param>
	Public Function RecuperaRateoRisconto(ByVal Chiave As Integer) As RateoRiscontoOrdAcq
		' Self-contained overload: opens its own connection, delegates, closes it; Finally closes
		' it again if an exception left it open.
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			' The read happens with no transaction, so it sees only committed data.
			Dim rv As RateoRiscontoOrdAcq = RecuperaRateoRisconto(DBdata, Chiave)
			DBdata.Close()
			Return rv
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' In a function returning a Structure, Nothing yields a default instance with Chiave
			' 0, which is indistinguishable from a not-found result.
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Ricerca il rateo risconto collegato alla riga di un ordine di acquisto, restituisce una struttura RateoRiscontoOrdAcq
	''' </summary>
	''' <param name="Chiave">Chiave del rateo/risconto</param>
	''' <remarks>Il database deve essere open</remarks>
	Public Function RecuperaRateoRisconto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RateoRiscontoOrdAcq
		' Delegates with a Nothing transaction so the three-argument overload builds a command
		' without one.
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			Return RecuperaRateoRisconto(DBdata, DBdataTran, Chiave)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Ricerca il rateo risconto collegato alla riga di un ordine di acquisto, restituisce una struttura RateoRiscontoOrdAcq
	''' </summary>
	''' <param name="Chiave">Chiave del rateo/risconto</param>
	''' <remarks>Il database deve essere open</remarks>
	Public Function RecuperaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RateoRiscontoOrdAcq
		Try
			Dim rv As New RateoRiscontoOrdAcq
			' Rows whose DITTA is NULL or empty are treated as shared by all companies and match
			' together with the current company's rows; the key is concatenated as an Integer, the
			' company is bound through the ? placeholder.
			Dim strSQL As String = "SELECT * FROM dt_ordacq_ratris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
			Dim cmdLeggi As OdbcCommand = Nothing
			' A command run on a connection with a pending transaction must carry that
			' transaction, hence the two constructor forms.
			If DBdataTran Is Nothing Then
				cmdLeggi = New OdbcCommand(strSQL, DBdata)
			Else
				cmdLeggi = New OdbcCommand(strSQL, DBdata, DBdataTran)
			End If
			' ODBC binds ? placeholders by position, not by name; If(...,"") turns a Nothing
			' company into an empty string so the parameter is never null.
			cmdLeggi.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
			Dim adpLeggi As New OdbcDataAdapter(cmdLeggi)
			Dim dttLeggi As New DataTable
			adpLeggi.Fill(dttLeggi)
			' Each matching row overwrites rv, so with several rows the last one returned wins;
			' with none rv stays a default structure whose Chiave is 0.
			For Each drwLeggi As DataRow In dttLeggi.Rows
				rv = RiempiStrutturaRateoRiscontoOrdAcq(drwLeggi)
			Next
			Return rv
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns a default structure on error, same as the connection-less overload.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Torna la lista dei ratei e risconti riferiti ad un ordine di acquisto.<br/>
	''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKOrdine(ByVal KOrdine As Integer) As ArrayList
        ' Opens a connection only for the duration of the read; the Finally block is the only
        ' place it is closed, including on the normal return path.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaRateiRiscontiDaKOrdine(DBData, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A Nothing list means an error, while an empty ArrayList means the order has no
            ' records; callers must tell these apart.
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Torna la lista dei ratei e risconti riferiti ad un ordine di acquisto.<br/>
	''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKOrdine(ByRef DBData As OdbcConnection, ByVal KOrdine As Integer) As ArrayList
        ' Delegates with a Nothing transaction, so the list is read outside any transaction.
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Return RecuperaListaRateiRiscontiDaKOrdine(DBData, DBDataTran, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Torna la lista dei ratei e risconti riferiti ad un ordine di acquisto.<br/>
	''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As ArrayList
        Try
            Dim Rateizzazioni As New ArrayList
            ' The company/state condition comes from Utility.SQL_DittaStato and the order filter
            ' is appended with AND, so the helper's output must be a complete WHERE condition.
            Dim StrSQL As String = "SELECT * FROM dt_ordacq_ratris WHERE " & _
                Utility.SQL_DittaStato(True, True, "DITTA", "")
            StrSQL &= " AND KORDINE=" & KOrdine
            Dim CmdLeggi As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CmdLeggi = New OdbcCommand(StrSQL, DBData)
            Else
                CmdLeggi = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            Dim AdpLeggi As New OdbcDataAdapter(CmdLeggi)
            Dim DtaLeggi As New DataTable
            AdpLeggi.Fill(DtaLeggi)
            ' Every row becomes one RateoRiscontoOrdAcq boxed into the ArrayList; callers iterate
            ' with For Each ... As RateoRiscontoOrdAcq to unbox them.
            For Each RowDaLeggi As DataRow In DtaLeggi.Rows
                Rateizzazioni.Add(RiempiStrutturaRateoRiscontoOrdAcq(RowDaLeggi))
            Next
            Return Rateizzazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing on error, as opposed to an empty list when no rows match.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di ratei e risconti collegati alla riga dell'ordine di acquisto.<br/>
    ''' </summary>
    Public Function VerificaPresenzaRateiRiscontiDaKOrdine(ByVal KOrdine As Integer) As stResult
        ' Uses stResult as a three-way answer: OK when nothing is linked, warning when records
        ' exist, errore on failure.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The Finally below closes the connection after this Return has produced its value.
            Return VerificaPresenzaRateiRiscontiDaKOrdine(DBData, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di ratei e risconti collegati alla riga dell'ordine di acquisto.<br/>
    ''' </summary>
    Public Function VerificaPresenzaRateiRiscontiDaKOrdine(ByRef DBData As OdbcConnection, ByVal KOrdine As Integer) As stResult
        ' Passes a Nothing transaction; the three-argument overload hands it straight to the
        ' OdbcCommand constructor.
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Return VerificaPresenzaRateiRiscontiDaKOrdine(DBData, DBDataTran, KOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di ratei e risconti collegati alla riga dell'ordine di acquisto.<br/>
    ''' </summary>
    Public Function VerificaPresenzaRateiRiscontiDaKOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As stResult
        Try
            ' Counts rows with the same company/state filter used by
            ' RecuperaListaRateiRiscontiDaKOrdine, so the count matches what that list would
            ' return.
            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_ordacq_ratris WHERE " & _
                Utility.SQL_DittaStato(True, True, "DITTA", "")
            StrSQL &= " AND KORDINE=" & KOrdine
            Dim CmdRateiRisconti As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' The scalar is compared to 0 through late binding; for example a count of 0 gives OK
            ' and a count of 3 gives warning, so warning here signals that records exist.
            If CmdRateiRisconti.ExecuteScalar <= 0 Then
                Return stResult.OK
            Else
                Return stResult.warning
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function InserisciRateoRiscontoOrdAcq(ByVal KOrdine As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, _
                                                 ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, _
                                                 ByVal Importo As Decimal, ByVal Descrizione As String) As Integer
        ' Owns both the connection and the transaction: the record is written inside it and
        ' committed only if the inner overload returns a positive key.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Starting the transaction here makes the INSERT and the follow-up key lookup run
            ' inside one unit of work.
            DBDataTran = DBData.BeginTransaction
            Dim Chiave As Integer = InserisciRateoRiscontoOrdAcq(DBData, DBDataTran, KOrdine, Tipo, DataIniComp, DataFineComp, Valuta, Importo, Descrizione)
            ' A key of 0 (lookup found nothing) or -1 (inner failure) both cause a rollback.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRateoRiscontoOrdAcq_" & KOrdine)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only when a transaction exists.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            ' -1 is the failure sentinel; successful keys are always at least 1 because of the
            ' COALESCE in the INSERT.
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function InserisciRateoRiscontoOrdAcq(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, _
                                                 ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, _
                                                 ByVal Importo As Decimal, ByVal Descrizione As String) As Integer
        Try
            ' The license check runs before any SQL, so an invalid license produces -1 without
            ' touching the table.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim PWParameters As String = "INSERT INTO dt_ordacq_ratris (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KORDINE,TIPO,DATAINICOMP,DATAFINECOMP,VALUTA,IMPORTO,DESCRIZIONE)"
            ' Column order matters: INUSE 0, then three ? placeholders for USERINUSE, PWUTENTE and
            ' PWPROGRAMMA, an empty PRGINUSE, a database timestamp for PWDATA, the company as a
            ' literal and an empty STATO.
            PWParameters &= " VALUES(0,?,''," _
                & "CURRENT_TIMESTAMP," _
                & "?," _
                & "?," _
                & "'" & Utility.ValidateString(Login.Azienda) & "'," _
                & "'',"
            ' The new key is computed inside the INSERT as one more than the current maximum over
            ' the whole table, not per company: with a maximum of 41 the record gets 42, with an
            ' empty table COALESCE gives 1.
            PWParameters &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordacq_ratris AS NEWK),"
            PWParameters &= KOrdine & ","
            PWParameters &= CInt(Tipo) & ","
            PWParameters &= DataIniComp & ","
            PWParameters &= DataFineComp & ","
            PWParameters &= "'" & Utility.ValidateString(Valuta) & "',"
            ' Decimal Math.Round defaults to round-half-to-even, and the comma is swapped for a
            ' dot so a culture-formatted value is a valid SQL literal; for example 12.345 becomes
            ' 12.34, printed "12,34" under an Italian culture, sent as 12.34.
            PWParameters &= Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            PWParameters &= "'" & Utility.ValidateString(Descrizione) & "'"
            PWParameters &= ")"

            Dim adpInserisci As New OdbcCommand(PWParameters, DBData, DBDataTran)
            ' These three values must be added in exactly this order because ODBC matches them to
            ' the ? placeholders positionally; the names are ignored.
            adpInserisci.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            adpInserisci.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            adpInserisci.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Any affected-row count other than exactly 1 is treated as a failure.
            If adpInserisci.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRateoRiscontoOrdAcq_" & KOrdine)
            End If
            Dim key As Integer = 0
            ' The key just written is recovered as the highest CHIAVE carrying the current session
            ' in USERINUSE, the value set by the INSERT above within the same transaction.
            PWParameters = "SELECT MAX(CHIAVE) FROM dt_ordacq_ratris WHERE USERINUSE=?"
            adpInserisci = New OdbcCommand(PWParameters, DBData, DBDataTran)
            adpInserisci.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            ' Concatenating with "" turns a DBNull or Nothing scalar into an empty string, so a
            ' missing result leaves key at 0 instead of throwing.
            Dim myKey As String = adpInserisci.ExecuteScalar & ""
            If myKey <> "" Then key = Integer.Parse(myKey)
            Return key
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns -1 without rolling back; the transaction's owner must undo any partial work.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica un rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function ModificaRateoRiscontoOrdAcq(ByVal Kordine As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, _
                                                 ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, _
                                                 ByVal Importo As Decimal, ByVal Descrizione As String) As Boolean
        ' Kordine is the order key: the replacement acts on all records of that order, not on a
        ' single record key.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' Any failure inside the inner overload rolls back the whole transaction, so the
            ' deletion of the old records is undone too.
            If Not ModificaRateoRiscontoOrdAcq(DBData, DBDataTran, Kordine, Tipo, DataIniComp, DataFineComp, Valuta, Importo, Descrizione) Then
                Throw New Exception("er_ModificaRateoRiscontoOrdAcq_" & Kordine)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Modifica un rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function ModificaRateoRiscontoOrdAcq(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Kordine As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, _
                                                 ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, _
                                                 ByVal Importo As Decimal, ByVal Descrizione As String) As Boolean
        ' Replaces rather than edits: all existing records of the order are deleted and exactly
        ' one new record is inserted with the given values.
        Try
            Dim Chiave As Integer
            'Prima recupera le chiavi dei ratei/risconti
            Dim ListaRateiRisconti As ArrayList = RecuperaListaRateiRiscontiDaKOrdine(DBData, DBDataTran, Kordine)
            'Poi elimina i ratei/risconti
            If Not EliminaRateoRiscontroDaKOrdAcq(DBData, DBDataTran, Kordine) Then
                ' Stopping here leaves the insert unattempted; the caller's rollback restores the
                ' deleted rows.
                Throw New Exception("er_EliminaRateoRiscontroDaKOrdAcq_" & Kordine)
            End If
            'Infine crea il nuovo rateo/risconto
            Chiave = InserisciRateoRiscontoOrdAcq(DBData, DBDataTran, Kordine, Tipo, DataIniComp, DataFineComp, Valuta, Importo, Descrizione)
            ' A key of 0 or -1 from the insert is turned into an exception so the method returns
            ' False.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRateoRiscontoOrdAcq_" & Kordine)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByVal Chiave As Integer) As Boolean
        ' Deletes a single record by its own key inside a dedicated transaction, committing only
        ' if the inner overload succeeds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload returns False rather than throwing, so the failure is rethrown
            ' here to reach the rollback.
            If Not EliminaRateoRiscontro(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaRateoRiscontro_" & Chiave)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina un rateo/risconto per una riga di un ordine di acquisto.<br/>
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim RetVal As Integer = 0
            Dim KeyCollection As New System.Collections.Specialized.StringCollection
            ' Each entry in the collection is a ready-made "COLUMN=value" condition passed to
            ' Utility.DeleteRecord.
            KeyCollection.Add("CHIAVE=" & Chiave)
            RetVal = Utility.DeleteRecord(DBData, DBDataTran, "dt_ordacq_ratris", KeyCollection, True)
            ' Only a negative result counts as failure; a result of 0 still returns True.
            If RetVal < 0 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina i ratei/risconti collegati ad un ordine di acquisto.<br/>
    ''' </summary>
    Public Function EliminaRateoRiscontroDaKOrdAcq(ByVal KOrdine As Integer) As Boolean
        ' Removes every record of an order within one transaction, so either all are deleted or,
        ' on failure, none are.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' Error text differs from the inner overload's message name, so log entries show which
            ' level failed.
            If Not EliminaRateoRiscontroDaKOrdAcq(DBData, DBDataTran, KOrdine) Then
                Throw New Exception("er_EliminaRateoRiscontroKOrdAcq_" & KOrdine)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Elimina i ratei/risconti collegati ad un ordine di acquisto.<br/>
    ''' </summary>
    Public Function EliminaRateoRiscontroDaKOrdAcq(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As Boolean
        Try
            ' Reads the records through the caller's transaction so rows inserted earlier in the
            ' same transaction are included.
            Dim ListRateiDaEliminare As ArrayList = RecuperaListaRateiRiscontiDaKOrdine(DBData, DBDataTran, KOrdine)
            ' A Nothing list (read error) is handled like an empty one, so the method returns True
            ' without deleting anything.
            If ListRateiDaEliminare IsNot Nothing AndAlso ListRateiDaEliminare.Count > 0 Then
                For Each Rateo As RateoRiscontoOrdAcq In ListRateiDaEliminare
                    ' Deletes one record at a time by key; the first failure aborts the loop and
                    ' any earlier deletions rely on the caller's rollback.
                    If Not EliminaRateoRiscontro(DBData, DBDataTran, Rateo.Chiave) Then
                        Throw New Exception("er_EliminaRateoRiscontro_" & Rateo.Chiave)
                    End If
                Next
            End If
            ' True also covers the case of an order with no records.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
