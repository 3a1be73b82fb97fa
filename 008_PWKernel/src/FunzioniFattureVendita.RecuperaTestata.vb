' Loads one sales-invoice header from table dt_fatven_head over ODBC and maps the row into a
' TestataFatturaVendita. Headers can be looked up by key or by invoice number with an optional
' date, and each lookup has three overloads. One opens and closes its own connection from
' Login.DBAziendaString. One takes a caller's open connection without a transaction. The last
' takes a connection plus an optional transaction and does the actual work: it builds the query,
' fills a DataTable and passes each row to RiempiStrutturaTestataFatturaVendita. Every method logs
' exceptions through Utility.LogRecord with Login.Utente and returns Nothing instead of
' rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Expects an enumerator already positioned on a DataRow by MoveNext, and reads columns by name
    ''' through late binding on Current. A missing column or a failed conversion is caught below, so
    ''' one bad column makes the whole result Nothing rather than a partly filled header.
    ''' </summary>
    Public Function RiempiStrutturaTestataFatturaVendita(ByVal RigheDati As IEnumerator) As TestataFatturaVendita
        Try
            Dim DatiTestata As New TestataFatturaVendita

#Region " Valori gestiti nella classe "
            DatiTestata.Chiave = RigheDati.Current("CHIAVE")
            DatiTestata.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            DatiTestata.DataFattura = RigheDati.Current("DATAFATTURA")
#End Region

#Region " Valori NON gestiti nella classe "
            DatiTestata.IntestatarioOriginale = RigheDati.Current("INTESTATARIO")
#End Region

            DatiTestata.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            DatiTestata.IndirizzoClieFatt = RigheDati.Current("INDIRIZZOCLIEFATT")
            DatiTestata.RifClieSped = RigheDati.Current("RIFCLIESPED")
            DatiTestata.Valuta = RigheDati.Current("VALUTA")
            DatiTestata.UserCreazione = RigheDati.Current("USERCREAZIONE")
            DatiTestata.DataCreazione = RigheDati.Current("DATACREAZIONE")
            DatiTestata.Stampato = False
            ' Concatenating with "" turns a DBNull column into an empty string, so a null or blank
            ' STAMPATO leaves Stampato False. Any other text must be "True" or "False" in any
            ' letter case, because Boolean.Parse throws on values such as "1".
            If (RigheDati.Current("STAMPATO") & "").Trim <> "" Then DatiTestata.Stampato = Boolean.Parse(RigheDati.Current("STAMPATO") & "")
            ' The raw INVIATO code, made null-tolerant the same way as STAMPATO, is turned into
            ' the send-state enumeration by the shared FunzioniDocumentale converter, which also
            ' receives Login and Utility.
            DatiTestata.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current("INVIATO") & "").ToString)
            DatiTestata.Causale = RigheDati.Current("CAUSALE")
            DatiTestata.IndirizzoClieSped = RigheDati.Current("INDIRIZZOCLIESPED")
            DatiTestata.ModalitaPagamento = RigheDati.Current("MODALITAPAGAMENTO")
            DatiTestata.AspettoEsterioreDeiBeni1 = RigheDati.Current("ASPETTOESTERIOREDEIBENI1")
            DatiTestata.AspettoEsterioreDeiBeni2 = RigheDati.Current("ASPETTOESTERIOREDEIBENI2")
            ' The weight and pallet columns have no null guard. A null or non-numeric value makes
            ' Decimal.Parse throw, and the whole header comes back as Nothing.
            DatiTestata.PesoDerivato = Decimal.Parse(RigheDati.Current("PESODERIVATO"))
            DatiTestata.PesoNetto = Decimal.Parse(RigheDati.Current("PESONETTO"))
            DatiTestata.PesoLordo = Decimal.Parse(RigheDati.Current("PESOLORDO"))
            DatiTestata.Colli = RigheDati.Current("COLLI")
            DatiTestata.Pallet = Decimal.Parse(RigheDati.Current("PALLET"))
            DatiTestata.PesoPallet = Decimal.Parse(RigheDati.Current("PESOPALLET"))
            DatiTestata.DataConsegna = RigheDati.Current("DATACONSEGNA")
            DatiTestata.Totale = RigheDati.Current("TOTALE")
            DatiTestata.ModalitaConsegna = RigheDati.Current("MODALITACONSEGNA")
            DatiTestata.ModalitaSpedizione = RigheDati.Current("MODALITASPEDIZIONE")
            Select Case (RigheDati.Current("AVANZAMENTOPAGAMENTO") & "").ToString.ToUpper
                Case "N"
                    DatiTestata.AvanzamentoPagamento = StatoPagamentoFattura.NonGestita
                Case "I"
                    DatiTestata.AvanzamentoPagamento = StatoPagamentoFattura.EmessaScadenza
            End Select
            ' Unlike STAMPATO, this column is parsed without a blank check, so an empty or null
            ' ALLINEAMENTOSCADENZE throws.
            DatiTestata.AllineamentoScadenze = Boolean.Parse(RigheDati.Current("ALLINEAMENTOSCADENZE"))
            ' "p" becomes "P", which gives EsitoParziale. Unknown or empty codes leave
            ' EsitoPagamento unchanged.
            Select Case (RigheDati.Current("ESITOPAGAMENTO") & "").ToString.ToUpper
                Case "X" : DatiTestata.EsitoPagamento = EsitoPagamentoFattura.SenzaEsito
                Case "P" : DatiTestata.EsitoPagamento = EsitoPagamentoFattura.EsitoParziale
                Case "V" : DatiTestata.EsitoPagamento = EsitoPagamentoFattura.EsitoCompletato
            End Select
            DatiTestata.Vettore = RigheDati.Current("VETTORE")
            DatiTestata.Vettore2 = RigheDati.Current("VETTORE2")
            DatiTestata.RiferimentiFatture = RigheDati.Current("RIFERIMENTIFATTURE")
            DatiTestata.ContoCliente = RigheDati.Current("CONTOCLIENTE")
            DatiTestata.EsenzioneIva = RigheDati.Current("ESENZIONEIVA")
            DatiTestata.RegistroIVA = RigheDati.Current("REGISTROIVA")
            DatiTestata.ContattoRifFatturazione = RigheDati.Current("CONTATTORIFFATTURAZIONE")
            DatiTestata.ContattoRiFSpedizione = RigheDati.Current("CONTATTORIFSPEDIZIONE")
            DatiTestata.BancaAppoggio = RigheDati.Current("BANCAAPPOGGIO")
            DatiTestata.OrigineMerce = RigheDati.Current("ORIGINEMERCE")
            DatiTestata.TotaleAcconti = RigheDati.Current("TOTALEACCONTI")
            DatiTestata.TotaleImposte = RigheDati.Current("TOTALEIMPOSTE")
            DatiTestata.SentContabilita = RigheDati.Current("SENTCONTABILITA")
            DatiTestata.Cambio = RigheDati.Current("CAMBIO")
            DatiTestata.TotaleValAzienda = RigheDati.Current("TOTALEVALAZIENDA")
            DatiTestata.TotaleImpSplit = RigheDati.Current("TOTALEIMPSPLIT")
            DatiTestata.ScontoPagamento = RigheDati.Current("SCONTOPAGAMENTO")

            DatiTestata.tipoScontoPag = RigheDati.Current("TIPOSCONTOPAG")
            DatiTestata.vaScontoPag = RigheDati.Current("VASCONTOPAG")

            DatiTestata.ContattoRifIntestatario = RigheDati.Current("CONTATTORIFINTESTATARIO")
            DatiTestata.IndirizzoIntestatario = RigheDati.Current("INDIRIZZOINTESTATARIO")
            DatiTestata.BancaCliente = RigheDati.Current("BANCACLIENTE")
            DatiTestata.DataDecorrenzaPag = RigheDati.Current("DATADECORRENZAPAG")
            DatiTestata.PreFattura = RigheDati.Current("PREFATTURA")
            DatiTestata.TotaleOmaggi = RigheDati.Current("TOTALEOMAGGI")
            DatiTestata.PIVACodFisc = RigheDati.Current("PIVACODFISC")
            DatiTestata.DataCompetenza = RigheDati.Current("DATACOMPETENZA")
            DatiTestata.StatoFattElettronica = RigheDati.Current("STATOFATTELETTRONICA")
            DatiTestata.RaggruppaRighe = RigheDati.Current("RAGGRUPPARIGHE")
            DatiTestata.Origine = RigheDati.Current("ORIGINE")
            ' Several column names differ from their property names (DDTRIF, DATADDTRIF,
            ' INVIATOFLUSSO, FORNITOREAUTOFATT, TOTALERITENUTA, CHIAVIORDINE), so renaming either
            ' side needs both kept in step.
            DatiTestata.NumeroDDTRiferimento = RigheDati.Current("DDTRIF")
            DatiTestata.DataDDTRiferimento = RigheDati.Current("DATADDTRIF")
            DatiTestata.MotivazioneDoc = RigheDati.Current("MOTIVAZIONEDOC")
            DatiTestata.InviatoFlussoEDI = RigheDati.Current("INVIATOFLUSSO")
            DatiTestata.BolloVirtuale = RigheDati.Current("BOLLOVIRTUALE")
            DatiTestata.ImportoBollo = RigheDati.Current("IMPORTOBOLLO")
            DatiTestata.IdSdi = RigheDati.Current("IDSDI")
            DatiTestata.Anno = RigheDati.Current("ANNO")
            DatiTestata.CodContatore = RigheDati.Current("CODCONTATORE")
            DatiTestata.FornitoreAutofattura = RigheDati.Current("FORNITOREAUTOFATT")
            DatiTestata.TotRitenuta = RigheDati.Current("TOTALERITENUTA")
            DatiTestata.TotEsenzione = RigheDati.Current("TOTESENZIONE")
            DatiTestata.RifFattEle = RigheDati.Current("RIFFATTELE")
            DatiTestata.StrChiaviOrdine = RigheDati.Current("CHIAVIORDINE")
            DatiTestata.EseguitoSuddCoan = RigheDati.Current("ESEGUITOSUDDCOAN")
            DatiTestata.FattDaEmettere = RigheDati.Current("FATTDAEMETTERE")
            DatiTestata.DataFattDaEmettere = RigheDati.Current("DATAFATTDAEMETTERE")
            Return DatiTestata
        Catch ex As Exception
            ' Callers must test for Nothing, which stands for any failure in mapping.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single read by key, with no transaction, and always leaves it
    ''' closed.
    ''' </summary>
    Public Function RecuperaTestataFatturaVendita(ByVal Chiave As Integer) As TestataFatturaVendita
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Righe = RecuperaTestataFatturaVendita(DBdata, Nothing, Chiave)
            ' Closing here covers the success path. The Finally block closes the connection if a
            ' later step throws after Open succeeded. If Open itself fails, State stays Closed and
            ' nothing more is done.
            DBdata.Close()
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection. The connection is passed ByRef but is not
    ''' reassigned, and the caller keeps responsibility for closing it.
    ''' </summary>
    Public Function RecuperaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataFatturaVendita
        Try
            Return RecuperaTestataFatturaVendita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When DBdataTran is set, the command is enlisted in it so the read sees that transaction's
    ''' uncommitted changes.
    ''' </summary>
    Public Function RecuperaTestataFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TestataFatturaVendita
        Try
            Dim Testata As New TestataFatturaVendita
            ' The single ? marker is bound to Login.Azienda. Rows whose DITTA is null or empty
            ' also match, so headers without a company are visible to every company. Chiave is an
            ' Integer, so it goes into the text as a plain number.
            Dim sSQL As String = "SELECT * FROM dt_fatven_head WHERE (DITTA=? OR DITTA IS NULL OR DITTA='')" & _
                                  " AND CHIAVE=" & Chiave
            Dim DBcomm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so the "@DITTA" label is only
            ' descriptive and the order in which parameters are added is what counts.
            DBcomm.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DBdatr As New OdbcDataAdapter(DBcomm)
            Dim DTdati As New DataTable

            DBdatr.Fill(DTdati)

            Dim Righe As IEnumerator = DTdati.Rows.GetEnumerator
            ' Each row overwrites Testata, so when several rows match, the last one returned wins.
            ' When none match, the empty TestataFatturaVendita created above is returned instead
            ' of Nothing. For example, a key that is not found yields a header with default field
            ' values.
            While Righe.MoveNext
                Testata = RiempiStrutturaTestataFatturaVendita(Righe)
            End While
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a header by invoice number, with Data as an integer date, using a connection opened
    ''' and closed here.
    ''' </summary>
    Public Function RecuperaTestataFatturaVenditaDaNumero(ByVal Numero As String, ByVal Data As Integer) As TestataFatturaVendita
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' This overload passes Nothing as the transaction. Like the key lookup, it closes
            ' explicitly on success and relies on Finally after a failure.
            Dim Righe = RecuperaTestataFatturaVenditaDaNumero(DBdata, Nothing, Numero, Data)
            DBdata.Close()
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaTestataFatturaVenditaDaNumero(ByRef DBdata As OdbcConnection, ByVal Numero As String, ByVal Data As Integer) As TestataFatturaVendita
        Try
            Return RecuperaTestataFatturaVenditaDaNumero(DBdata, Nothing, Numero, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataFatturaVenditaDaNumero(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Numero As String, ByVal Data As Integer) As TestataFatturaVendita
        Try
            Dim Testata As New TestataFatturaVendita
            ' The number is passed through Utility.ValidateString with MatchType.FullText before
            ' being put between quotes in the SQL text.
            Dim sSQL As String = "SELECT * FROM dt_fatven_head WHERE (DITTA=? OR DITTA IS NULL OR DITTA='')" & _
                                  " AND NUMEROFATTURA = '" & Utility.ValidateString(Numero, TelnoVan.TelnoVan.MatchType.FullText) & "'"
            ' The date filter is added only when Utility.IsDate accepts Data. Otherwise invoices
            ' with the same number on different dates can all match, and the loop below keeps the
            ' last one.
            If Utility.IsDate(Data) Then sSQL &= " AND DATAFATTURA = " & Data
            Dim DBcomm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' Same positional binding as the key lookup, with the company as the only ? marker.
            DBcomm.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DBdatr As New OdbcDataAdapter(DBcomm)
            Dim DTdati As New DataTable

            DBdatr.Fill(DTdati)

            Dim Righe As IEnumerator = DTdati.Rows.GetEnumerator
            ' As in the key lookup, the last matching row wins and no match returns an empty
            ' header, so callers cannot tell "not found" from Nothing, which here means an error.
            While Righe.MoveNext
                Testata = RiempiStrutturaTestataFatturaVendita(Righe)
            End While
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
