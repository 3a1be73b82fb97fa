' Manages sales-invoice headers for the OperazioniFatture user control: it creates an
' advance-invoice header from a sales order, edits an existing header, applies a VAT exemption
' declaration or the virtual stamp, and deletes invoices. Each action reads its inputs from the
' Request collection and opens ODBC connections with Login.DBAziendaString. The four transactional
' actions commit only after every FunzioniFattureVendita call they make reports success. On any
' exception they log through Utility.LogRecord, roll back the transaction if it was started, and
' return to the order or invoice sheet with an er_ code; on success they return an ok_ code or
' open a follow-up window. Deletion happens in two steps: GeneraWindowEliminaFattura only asks for
' confirmation, posting the action back with a confermato flag, and EliminaFattura performs the
' deletion.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System
Imports System.Web.HttpUtility
Imports WebWindow
Imports PWReport


Partial Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Generazione della fattura da ordine a vendita"

    ''' <summary>
    ''' Builds a new invoice header from the order data posted in the form. It advances the document
    ''' counter and links the invoice to the order given by chiaveordine, all in one transaction.
    ''' DBAzienda carries the transaction for writes, while DBAziendaRicerca is a second connection
    ''' used for lookups outside it.
    ''' </summary>
    Private Sub TrasformaOrdinevenditaInFattuaAcconto()
        Dim DBAzienda As New OdbcConnection
        Dim TransAzienda As OdbcTransaction = Nothing
        Dim DBAziendaRicerca As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TransAzienda = DBAzienda.BeginTransaction

            DBAziendaRicerca.ConnectionString = Login.DBAziendaString
            DBAziendaRicerca.Open()

            Dim ChiaveFattura As Integer = 0
            Dim EsportaDatiBaseEloS As Boolean = False
            ' Boolean.Parse accepts only "True" or "False" in any letter case. Any other value in
            ' the company parameter throws, and the whole creation ends in the er_creafattura
            ' redirect.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) = True Then EsportaDatiBaseEloS = True


            Dim IndirizzoClienteFatturazione As Integer = 0
            ' Each optional numeric field follows the same pattern: a blank or missing value
            ' (Nothing & "" gives "") keeps the default 0. Any non-blank value must convert with
            ' CInt, or the exception aborts the creation.
            If (Request("indirizzocliefatt") & "").Trim() <> "" Then
                IndirizzoClienteFatturazione = CInt(Request("indirizzocliefatt"))
            End If
            Dim ClienteSpedizione As String = Request("rifcliesped") & ""
            Dim IndirizzoClienteSpedizione As Integer = 0
            If (Request("indirizzocliesped") & "").Trim() <> "" Then
                IndirizzoClienteSpedizione = CInt(Request("indirizzocliesped"))
            End If
            Dim RegimeIVA As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then RegimeIVA = Integer.Parse(Request("esenzioneiva") & "")
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then
                ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            End If
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then
                ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            End If
            Dim ScontoPagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim() <> "" Then
                ' Replacing the comma before parsing means a value typed as "12,50" reaches
                ' Decimal.Parse as "12.50". Both decimal separators are therefore read the same
                ' way through FormatoDecimali.
                ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If
            Dim TipoScontoPagamento As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = 0
            If (Request("tiposcontopagamento") & "").Trim() <> "" Then
                TipoScontoPagamento = CInt(Request("tiposcontopagamento"))
            End If
            Dim ContattoRifIntestatario As Integer = 0
            If (Request("contattorifintestatario") & "").Trim() <> "" Then
                ContattoRifIntestatario = CInt(Request("contattorifintestatario"))
            End If
            Dim IndirizzoIntestatario As Integer = 0
            If (Request("indirizzointestatario") & "").Trim() <> "" Then
                IndirizzoIntestatario = CInt(Request("indirizzointestatario"))
            End If
            Dim CodiceCausale As String
            CodiceCausale = (Request("causale") & "")

            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita
            Causale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBAziendaRicerca, CodiceCausale)
            ' An unknown or blank causale code yields a causale with an empty Codice. The creation
            ' is stopped here, before any write, because the counter lookup below depends on the
            ' causale.
            If (Causale.Codice Is Nothing OrElse Causale.Codice.Trim() = "") Then Throw New Exception("er_RecuperaCausaleVendita")

            Dim CausaleRecupero As String
            CausaleRecupero = CodiceCausale
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then CausaleRecupero = ""

            Dim PreFattura As Boolean = False
            If (Request("prefattura") & "").Trim() <> "" Then
                PreFattura = Boolean.Parse(Request("prefattura"))
            End If
            Dim Applicazione As String
            Applicazione = "FATVEN"
            ' The application code selects which numbering configuration is read for the causale.
            ' A pre-invoice draws from the PREFAT counters and a normal invoice from FATVEN. The
            ' same code also becomes the suffix of the error text when no counter is found.
            If PreFattura = True Then Applicazione = "PREFAT"
            'Recupero i contatori da utilizzare associati alla causale
            Dim ContatoreDaUtilizzare As ArrayList
            ' Values(0) takes the first entry of the returned collection as the list of counters
            ' to use. An empty list throws on the next line, so the header is never created
            ' without a counter to advance.
            ContatoreDaUtilizzare = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBAziendaRicerca, Applicazione, PWKernel.FunzioniAnagrafiche.TipoCausale.NotaCreditoVendita, Causale.TipoCausale, Causale.Codice).Values(0)
            If ContatoreDaUtilizzare.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & Applicazione)
            Dim NumeroFattura As String
            NumeroFattura = Request("numerofattura")
            Dim RaggruppaRighe As PWKernel.FunzioniFattureVendita.RaggrupaRighe = 0

            Dim ContoContropartita As Integer = 0
            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim() <> "" Then
                Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            End If
            Dim FatturaDaEmettere As Boolean
            FatturaDaEmettere = False
            If (Request("ftdaemettere") & "").Trim() <> "" Then
                FatturaDaEmettere = Boolean.Parse(Request("ftdaemettere"))
            End If
            Dim DataFattDaEmettere As Integer = 0
            ' The to-be-issued date stays 0 unless Utility.IsDate accepts the trimmed text. Once
            ' accepted, the text is converted with CInt, so the date travels as an integer.
            If Utility.IsDate((Request("dtfattdaemettere") & "").Trim()) Then DataFattDaEmettere = CInt((Request("dtfattdaemettere") & "").Trim())

            ' The arguments are positional and must keep the order CreaTestataFatturaVendita
            ' expects. The datadecorrenza field must hold an integer, because CInt on an empty
            ' string throws. The function returns the new header key, and a value of 0 or below is
            ' treated as failure.
            ChiaveFattura = FunzioniFattureVendita.CreaTestataFatturaVendita(DBAzienda, TransAzienda, DBAziendaRicerca, NumeroFattura, _
                                                                    Request("datafattura"), Request("intestatario"), Request("cliefatt"), _
                                                                    IndirizzoClienteFatturazione, ClienteSpedizione, IndirizzoClienteSpedizione, _
                                                                    CodiceCausale, Request("modalitapagamento") & "", Request("valuta") & "", _
                                                                    Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", _
                                                                    Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", _
                                                                    Request("vettore") & "", Request("vettore2") & "", RegimeIVA, _
                                                                    ContattoRifFatturazione, ContattoRifSpedizione, _
                                                                    Request("bancaappoggio") & "", Request("originemerce") & "", _
                                                                    ScontoPagamento, TipoScontoPagamento, ContattoRifIntestatario, IndirizzoIntestatario, _
                                                                    (Request("bancacliente") & "").Trim(), True, False, _
                                                                    CInt((Request("datadecorrenza") & "").Trim()), PreFattura, RaggruppaRighe, "", _
                                                                     (Request("riferimentifatture") & "").Trim, (Request("riferimentiddt") & "").Trim, ContoContropartita, (Request("motivazionedoc") & "").Trim(), Cambio, False, (Request("riffattele") & "").Trim(), FatturaDaEmettere, DataFattDaEmettere)


            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaVendita")

            ' The counter is advanced only after the header exists, and inside the same
            ' transaction, so any later failure rolls back both. The year key is the first four
            ' characters of the datafattura value, and a value shorter than four characters
            ' throws.
            If FunzioniFattureVendita.SettaContatoreNumeroFatturaVendita(DBAzienda, TransAzienda, NumeroFattura, Request("datafattura").ToString.Substring(0, 4), ContatoreDaUtilizzare) = False Then Throw New Exception("ER_SettaContatoreNumeroFatturaVendita")
            'INSERISCO LEGAME FATTURA - ORDINE
            If FunzioniFattureVendita.InserisciLegameOrdine(DBAzienda, TransAzienda, ChiaveFattura, CInt(Request("chiaveordine"))) = False Then Throw New Exception("er_InserisciLegameOrdine_" & ChiaveFattura & "_" & Request("chiaveordine"))

            ' The commit comes before the connections close and before the follow-up window is
            ' built. That window therefore opens only for an invoice that is already stored.
            TransAzienda.Commit()
            DBAzienda.Close()
            DBAziendaRicerca.Close()

            GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' TransAzienda is still Nothing if the failure happened while opening the connection,
            ' so there is nothing to roll back in that case.
            If Not TransAzienda Is Nothing Then TransAzienda.Rollback()

            VaiSchedaOrdine("er_creafattura")
        Finally
            ' On success both connections were already closed above. These checks close only the
            ' connections the error path left open.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBAziendaRicerca.State <> ConnectionState.Closed Then DBAziendaRicerca.Close()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Updates an existing header with the values posted in the form. ConfermatoBollo decides
    ''' whether the posted virtual-stamp flag may be kept; when it is False the stamp is always
    ''' saved as off.
    ''' </summary>
    Private Sub ModificaTestata(ByVal ConfermatoBollo As Boolean)
        Dim DBAzienda As New OdbcConnection
        Dim TransAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()


            Dim Colli As Integer = 0
            If (Request("colli") & "").Trim() <> "" Then Colli = Integer.Parse(Request("colli"))
            Dim Pallet As Integer = 0
            If (Request("pallet") & "").Trim() <> "" Then Pallet = Integer.Parse(Request("pallet"))
            Dim PesoNetto As Decimal = 0
            If (Request("pesonetto") & "").Trim() <> "" Then
                PesoNetto = Decimal.Parse(Request("pesonetto").Replace(",", "."), FormatoDecimali)
            End If
            Dim PesoLordo As Decimal = 0
            If (Request("pesolordo") & "").Trim() <> "" Then
                PesoLordo = Decimal.Parse(Request("pesolordo").Replace(",", "."), FormatoDecimali)
            End If
            Dim PesoPallet As Decimal = 0
            If (Request("pesopallet") & "").Trim() <> "" Then
                PesoPallet = Decimal.Parse(Request("pesopallet").Replace(",", "."), FormatoDecimali)
            End If
            Dim RegimeIVA As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then RegimeIVA = Integer.Parse(Request("esenzioneiva") & "")
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then
                ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            End If
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then
                ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            End If
            Dim IndirizzoClienteFatturazione As Integer = 0
            If (Request("indirizzocliefatt") & "").Trim() <> "" Then
                IndirizzoClienteFatturazione = CInt(Request("indirizzocliefatt"))
            End If
            Dim ClienteSpedizione As String = Request("rifcliesped") & ""
            Dim IndirizzoClienteSpedizione As Integer = 0
            If (Request("indirizzocliesped") & "").Trim() <> "" Then
                IndirizzoClienteSpedizione = CInt(Request("indirizzocliesped"))
            End If
            Dim ScontoPagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim() <> "" Then
                ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If
            ' The transaction starts only after all form values are parsed. A parse error
            ' therefore reaches the Catch with TransAzienda still Nothing, and no rollback is
            ' attempted.
            TransAzienda = DBAzienda.BeginTransaction

            Dim Testata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' The current header is read inside the same transaction that will update it. Its
            ' stored values supply the defaults used below, such as vaScontoPag.
            Testata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, TransAzienda, CInt(Request("chiavefattura")))

            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

            Dim TipoScontoPagamento As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = 0
            If (Request("tiposcontopagamento") & "").Trim() <> "" Then
                TipoScontoPagamento = CInt(Request("tiposcontopagamento"))
            End If
            Dim TotaleScontoPagamento As Decimal = 0
            ' A total payment discount is taken from the form only when the discount type is
            ' TotaleSconto and the field is filled in. In every other case the amount already
            ' stored on the header is kept unchanged.
            If TipoScontoPagamento = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.TotaleSconto AndAlso (Request("totalescontopagamento") & "").Trim() <> "" Then
                TotaleScontoPagamento = Decimal.Parse(Request("totalescontopagamento").Replace(",", "."), FormatoDecimali)
            Else
                TotaleScontoPagamento = Testata.vaScontoPag
            End If
            Dim ContattoRifIntestatario As Integer = 0
            If (Request("contattorifintestatario") & "").Trim() <> "" Then
                ContattoRifIntestatario = CInt(Request("contattorifintestatario"))
            End If
            Dim IndirizzoIntestatario As Integer = 0
            If (Request("indirizzointestatario") & "").Trim() <> "" Then
                IndirizzoIntestatario = CInt(Request("indirizzointestatario"))
            End If
            Dim RaggruppaRighe As PWKernel.FunzioniFattureVendita.RaggrupaRighe = 0
            ' Row grouping is read from the form only when the company parameter DDTASSOCIATE is
            ' true. Otherwise 0 is passed whatever the form holds.
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                If (Request("raggrupparighe") & "").Trim() <> "" Then
                    RaggruppaRighe = Integer.Parse((Request("raggrupparighe") & "").Trim)
                End If
            End If
            Dim DataDDTRiferimento As Integer = 0
            If (Request("dataddtriferimento") & "").Trim() <> "" Then
                DataDDTRiferimento = Integer.Parse(Request("dataddtriferimento"))
            End If

            Dim BolloVirtuale As Boolean = False
            If (Request("bollovirtuale") & "").Trim() <> "" Then
                BolloVirtuale = Boolean.Parse(Request("bollovirtuale"))
            End If
            ' The posted stamp flag is overridden here, so a stamp is applied only on a call that
            ' passes ConfermatoBollo = True.
            If ConfermatoBollo = False Then BolloVirtuale = False

            Dim FatturaDaEmettere As Boolean
            FatturaDaEmettere = False
            If (Request("ftdaemettere") & "").Trim() <> "" Then
                FatturaDaEmettere = Boolean.Parse(Request("ftdaemettere"))
            End If
            Dim DataFattDaEmettere As Integer = 0
            If Utility.IsDate((Request("dtfattdaemettere") & "").Trim()) Then DataFattDaEmettere = CInt((Request("dtfattdaemettere") & "").Trim())

            ' The arguments are positional and must match ModificaTestataFatturaVendita's order.
            ' Both datadecorrenza and datacompetenza must hold integers, because CInt on an empty
            ' string throws. A False result raises an error so that the transaction is rolled back
            ' rather than committed.
            If Not FunzioniFattureVendita.ModificaTestataFatturaVendita(DBAzienda, TransAzienda, Testata, _
                                                                     Request("numerofattura"), Request("datafattura"), _
                                                                    IndirizzoClienteFatturazione, ClienteSpedizione, _
                                                                    IndirizzoClienteSpedizione, Request("causale"), _
                                                                    Request("valuta"), Request("modalitapagamento"), _
                                                                    Request("aspettoesterioredeibeni1") & "", _
                                                                    Request("aspettoesterioredeibeni2") & "", _
                                                                    Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", _
                                                                    Request("vettore") & "", Request("vettore2") & "", Colli, _
                                                                    Pallet, PesoNetto, _
                                                                    PesoLordo, PesoPallet, Request("riferimentifatture") & "", RegimeIVA, _
                                                                    ContattoRifFatturazione, ContattoRifSpedizione, Request("bancaappoggio") & "", _
                                                                    Request("originemerce") & "", ScontoPagamento, TipoScontoPagamento, TotaleScontoPagamento, True, _
                                                                    ContattoRifIntestatario, IndirizzoIntestatario, _
                                                                    (Request("bancacliente") & "").Trim(), CInt((Request("datadecorrenza") & "").Trim()), _
                                                                    Request("cambio"), RaggruppaRighe, (Request("riferimentiddt") & "").Trim, DataDDTRiferimento, (Request("motivazionedoc") & "").Trim(), _
                                                                    CInt((Request("datacompetenza") & "").Trim()), BolloVirtuale, (Request("riffattele") & "").Trim(), FatturaDaEmettere, DataFattDaEmettere) Then Throw New Exception("er_ModificaTestataFatturaVendita")
            TransAzienda.Commit()
            DBAzienda.Close()

            VaiSchedaFattura("ok_modificatestata")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not TransAzienda Is Nothing Then TransAzienda.Rollback()
            VaiSchedaFattura("er_modificatestata")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Re-saves the invoice header with the first available VAT exemption declaration and a stamp
    ''' flag derived from the invoice total. Every other header field is copied back from the stored
    ''' header.
    ''' </summary>
    Private Sub ApplicaEsenzioneAFattura()
        Dim DBAziendaRicerca As New OdbcConnection
        Dim DBAzienda As New OdbcConnection
        Dim TransAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaRicerca.ConnectionString = Login.DBAziendaString
            DBAziendaRicerca.Open()
            ' The transaction is opened on DBAziendaRicerca, the connection used for the update
            ' below. The header and the exemption declarations are read on DBAzienda, outside that
            ' transaction.
            TransAzienda = DBAziendaRicerca.BeginTransaction

            Dim Testata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Testata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, CInt(Request("chiavefattura")))

            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

            Dim RaggruppaRighe As PWKernel.FunzioniFattureVendita.RaggrupaRighe = 0
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                If (Request("raggrupparighe") & "").Trim() <> "" Then
                    RaggruppaRighe = Integer.Parse((Request("raggrupparighe") & "").Trim)
                End If
            End If
            Dim ChiaveDichiarazioneEsenzione As Integer = 0
            Dim DichiarazioniEsenzioniDisponibili As ArrayList
            ' Available declarations are looked up for the billing client, the invoice date, the
            ' total in company currency and the causale, passing the NotaCreditoVendita causale
            ' type.
            DichiarazioniEsenzioniDisponibili = FunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBAzienda, Testata.ClienteFatturazione, Testata.DataFattura, Testata.TotaleValAzienda, Testata.Causale, PWKernel.FunzioniAnagrafiche.TipoCausale.NotaCreditoVendita)
            'recupero la prima dichiarazione disponibile
            If Not (DichiarazioniEsenzioniDisponibili Is Nothing OrElse DichiarazioniEsenzioniDisponibili Is DBNull.Value OrElse DichiarazioniEsenzioniDisponibili.Count <= 0) OrElse Not Testata.EsenzioneIva > 0 Then
                ' Only the first declaration's Codice is used, and the loop exits right after.
                ' When none is taken, ChiaveDichiarazioneEsenzione stays 0 and that value is
                ' written as the exemption regime.
                For Each oDichiarazioneEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione In DichiarazioniEsenzioniDisponibili
                    ChiaveDichiarazioneEsenzione = oDichiarazioneEsenzione.Codice
                    Exit For
                Next
            End If
            Dim Bollo As Boolean = False
            ' The comparison uses >=, so a total exactly equal to ImportoFatturaMinBollo already
            ' turns the stamp flag on.
            If Testata.TotaleValAzienda >= ImportoFatturaMinBollo Then
                Bollo = True
            Else
                Bollo = False
            End If
            ' The exemption code is passed in the position of the VAT regime and Bollo in the
            ' position of the stamp flag. RaggruppaRighe comes from the request, while every other
            ' argument repeats the stored Testata value, so only these three can change.
            If Not FunzioniFattureVendita.ModificaTestataFatturaVendita(DBAziendaRicerca, TransAzienda, Testata, Testata.NumeroFattura, Testata.DataFattura, _
                                                                    Testata.IndirizzoClieFatt, Testata.RifClieSped, Testata.IndirizzoClieSped, _
                                                                    Testata.Causale, Testata.Valuta, Testata.ModalitaPagamento, _
                                                                    Testata.AspettoEsterioreDeiBeni1, Testata.AspettoEsterioreDeiBeni2, _
                                                                    Testata.ModalitaConsegna, Testata.ModalitaSpedizione, _
                                                                    Testata.Vettore, Testata.Vettore2, Testata.Colli, _
                                                                    Testata.Pallet, Testata.PesoNetto, _
                                                                    Testata.PesoLordo, Testata.PesoPallet, Testata.RiferimentiFatture, _
                                                                    ChiaveDichiarazioneEsenzione, _
                                                                    Testata.ContattoRifFatturazione, _
                                                                    Testata.ContattoRiFSpedizione, _
                                                                    Testata.BancaAppoggio, Testata.OrigineMerce, Testata.ScontoPagamento, Testata.tipoScontoPag, Testata.vaScontoPag, True, Testata.ContattoRifIntestatario, Testata.IndirizzoIntestatario, Testata.BancaCliente, Testata.DataDecorrenzaPag, Testata.Cambio, RaggruppaRighe, Testata.NumeroDDTRiferimento, Testata.DataDDTRiferimento, Testata.MotivazioneDoc, Testata.DataCompetenza, Bollo, Testata.RifFattEle, Testata.FattDaEmettere, Testata.DataFattDaEmettere) Then Throw New Exception("er_ModificaTestataFatturaVendita_" & Testata.Chiave)

            TransAzienda.Commit()
            DBAziendaRicerca.Close()
            DBAzienda.Close()

            VaiSchedaFattura("ok_modificatestata")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not TransAzienda Is Nothing Then TransAzienda.Rollback()
            VaiSchedaFattura("er_modificatestata")
        Finally
            If DBAziendaRicerca.State <> ConnectionState.Closed Then DBAziendaRicerca.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Turns on the virtual stamp for the invoice in chiavefattura through ApplicaBolloVirtuale in
    ''' its own transaction. A False result rolls back and redirects with er_modificatestata.
    ''' </summary>
    Private Sub ApplicaBolloAFattura()
        Dim DBAzienda As New OdbcConnection
        Dim TransAzienda As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TransAzienda = DBAzienda.BeginTransaction

            If Not FunzioniFattureVendita.ApplicaBolloVirtuale(DBAzienda, TransAzienda, CInt(Request("chiavefattura")), True) Then Throw New Exception("er_ApplicaBolloVirtuale_" & Request("chiavefattura"))

            TransAzienda.Commit()
            DBAzienda.Close()

            VaiSchedaFattura("ok_modificatestata")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not TransAzienda Is Nothing Then TransAzienda.Rollback()
            VaiSchedaFattura("er_modificatestata")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

#Region "Eliminazione fattura"

    ''' <summary>
    ''' Opens a yes/no window asking to cancel the invoice, after checking the record lock in modify
    ''' mode. If another session holds the lock, the lock information window is shown instead and no
    ''' question is asked.
    ''' </summary>
    Private Sub GeneraWindowEliminaFattura()
        Try
            Dim RecLock As New TelnoVan.TelnoVan.RecordLock
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(CInt(Request("chiavefattura")), RecLock, "modifica")
            ' The lock blocks the request only when its UserCode differs from the current session.
            ' A lock held by this same session lets the confirmation proceed.
            If RecLock.isLock = True AndAlso RecLock.UserCode <> Login.SessionID Then
                GeneraWindowInformazioniRecordLock(RecLock.UserCode)
                Exit Sub
            End If

            Dim Win As New WebWindow.QuestionWindow(Login, "windowconfermaannullafattura")
            Win.Width = 390
            Win.Height = 100
            ' When a translation key is missing, the key text itself is shown, which keeps the
            ' window usable without a Language entry.
            If Language.ContainsKey("annullafattura") Then
                Win.Title = Language("annullafattura")
            Else
                Win.Title = "annullafattura"
            End If

            If Language.ContainsKey("domandaannullafattura") Then
                Win.Message &= Language("domandaannullafattura")
            Else
                Win.Message &= "domandaannullafattura"
            End If

            ' If complaints are linked to this document, a warning is added on a new line of the
            ' question. A Nothing or empty list leaves the message as it is.
            Dim ListaReclami As ArrayList = FunzioniReclami.RecuperaListaReclamiDaKNotaCr(CInt(Request("chiavefattura")))
            If Not ListaReclami Is Nothing AndAlso ListaReclami.Count > 0 Then
                Win.Message &= "<br>"
                If Language.ContainsKey("at_presenzareclamicoll") Then
                    Win.Message &= Language("at_presenzareclamicoll")
                Else
                    Win.Message &= "at_presenzareclamicoll"
                End If
            End If

            Dim Pars As String = "app=" & Request("app")
            Pars &= "&page=" & Request("page")
            Pars &= "&azione=" & Request("azione")
            GeneraUrl(Pars, True, False, True)

            ' The container is JavaScript-encoded; the query goes as it is into the quoted
            ' literal, where its GeneraUrl fragments run.
            Dim ContainerScript As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            ' Both buttons post the same app/page/azione query to the same container. They differ
            ' only in the confermato flag, which the receiving action reads to decide whether to
            ' delete.
            Win.ActionOnYes = "AjaxExecute('" & Pars & "&confermato=true','" & ContainerScript & "','POST');"
            Win.ActionOnNo = "AjaxExecute('" & Pars & "&confermato=false','" & ContainerScript & "','POST');"

            Me.Controls.Add(Win)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the invoice in chiavefattura, then calls ImpostaModalitaFattureVendita in view mode,
    ''' the counterpart of the modify-mode call made when the confirmation window was built. The
    ''' user is sent to the search page with ok_eliminafattura or er_eliminafattura.
    ''' </summary>
    Private Sub EliminaFattura()
        Try

            ' A False result is turned into an exception, so the view-mode call below runs only
            ' after a successful deletion.
            If FunzioniFattureVendita.EliminaFatturaVendita(CInt(Request("chiavefattura"))) = False Then Throw New Exception("er_EliminaFatturaVendita")

            Dim RecLock As New TelnoVan.TelnoVan.RecordLock
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(CInt(Request("chiavefattura")), RecLock, "visualizza")

            VaiRicercaFattura("ok_eliminafattura", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiRicercaFattura("er_eliminafattura", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds the window for deleting several invoices. GeneraWindowEliminaFatture_Tabella fills
    ''' its content, and two KeyboardManager controls supply its action and function key lists.
    ''' </summary>
    Private Sub GeneraWindowEliminaFatture()
        Try
            Dim WinEliminaFatture As New WebWindow.WebWindow(Login, "windoweliminafatture", True, Request("container2"))
            If Language.ContainsKey("eliminafatture") Then
                WinEliminaFatture.Title = Language("eliminafatture")
            Else
                WinEliminaFatture.Title = "eliminafatture"
            End If
            WinEliminaFatture.Width = 500
            WinEliminaFatture.Height = 280
            GeneraWindowEliminaFatture_Tabella(WinEliminaFatture)
            ' The ids deactivated on close, windoweliminafatture and toolwindoweliminafatture,
            ' must match the ids given to the two KeyboardManager controls below, or their keys
            ' stay active after the window closes.
            WinEliminaFatture.OnCloseWindow = "DeActivateActionKeyList('windoweliminafatture');DeActivateFunctionKeyList('toolwindoweliminafatture');"
            Me.Controls.Add(WinEliminaFatture)

            Dim KeyBoardList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windoweliminafatture")
            Me.Controls.Add(KeyBoardList)

            Dim ToolBarList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindoweliminafatture")
            Me.Controls.Add(ToolBarList)

            ' Two empty DIVs with the fixed IDs Container4 and Container5 are added after the
            ' window. The same variable is reused for both, and each is added before it is
            ' replaced.
            Dim ContainerDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            ContainerDiv.ID = "Container4"
            Me.Controls.Add(ContainerDiv)
            ContainerDiv = New HtmlGenericControl("DIV")
            ContainerDiv.ID = "Container5"
            Me.Controls.Add(ContainerDiv)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
