' Declares the structures that FunzioniOrdiniVendita uses for sales-order lines and the data kept
' beside them. These are confirmed lines (RigaOrdine) and their in-transit form
' (RigaOrdineInTransito), line references for both forms, approval steps, net price recalculation
' input, and per-line costs and performance values. The structures are linked by integer keys such
' as ChiaveOrdine and ChiaveRigaOrdine rather than by nesting. Several groups of fields recur
' across types, such as Sconto1 to Sconto9 with ScontoNC, and the UMVendita, QuantitaVendita and
' PrezzoVendita triple. Each type holds these as its own separate fields, so nothing keeps them in
' step between types. All members are public Dim fields with no logic.
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Ties a reference to a confirmed line through both ChiaveOrdine and ChiaveRigaOrdine; the
    ''' transit form below carries only the line key.
    ''' </summary>
    Public Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    Public Structure ReferenzaRigaTransito
        Dim Chiave As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' Repeats header data on each line, such as NumeroOrdine, DataOrdine, CodiceCliente, Valuta
    ''' and Magazzino, next to the line's own values. ListaNote is an ArrayList, so it is Nothing
    ''' until created and is shared between copies of the structure. calcScMag and Priorita use
    ''' types declared elsewhere in FunzioniOrdiniVendita and in PWKernel.FunzioniAnagrafiche.
    ''' </summary>
    Public Structure RigaOrdine
        'txtchiave
        Dim Chiave As Integer
        'TESTATA
        'txtChiaveOrdine
        Dim ChiaveOrdine As Integer
        'txtNumOrdine
        Dim NumeroOrdine As String
        'txtDataOrdine
        Dim DataOrdine As Integer
        'cmbTipoProdotto
        Dim TipoProdotto As String
        'txtCodCliente
        Dim CodiceCliente As String
        'txtCodCliFatturazione
        Dim ClienteFatturazione As String
        'txtDescrizione1
        Dim Valuta As String
        'txtDescrizione2
        Dim CausaleVendita As String
        'txtDescrizione3
        Dim Magazzino As String
        'RIGA ORDINE
        'cmbTipoRiga
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        'Data consegna richiesta
        Dim DataConsegnaRichiesta As Integer
        'Data consegna confermata
        Dim DataConsegnaConfermata As Integer
        Dim PrimaDataConsegnaConfermata As Integer
        'DataCreazioneRiga
        Dim DataCreazioneRiga As Integer
        'txtCodProd
        Dim Prodotto As String
        'txtDesProd
        Dim DescrizioneProdotto As String
        'txtUM
        Dim UnitaMisura As String
        'txtQuantita Ordinata
        Dim Quantita As Decimal
        'txtprezzo
        Dim Prezzo As Decimal
        ''' <summary>
        ''' Nine numbered discounts plus ScontoNC, all Decimal and 0 when unset. The same ten fields
        ''' appear in RigaOrdineInTransito and RicalcoloPrzNetto.
        ''' </summary>
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ScontoNC As Decimal
        'Riferimenti
        Dim Riferimenti As String
        'Data Riferimenti
        Dim DataRiferimenti As Integer
        'Codice iva
        Dim CodiceIva As String
        'campo di interpretazione interna usato come ordinamento questo è riferito all'ordinamento fisico ossia dove viene inserita la riga
        Dim Ordinamento As Integer
        'Chiave ordine di Provenienza
        Dim ChiaveOfferta As Integer
        'ChiaveRigaOrdine di provenienza
        Dim ChiaveRigaOfferta As Integer
        'PROGRAMMAZIONE
        'txtUtenteCreazione
        Dim UtenteProprietario As String
        'txt Quantita allestita
        Dim QuantitaAllestimento As Decimal
        'Avanzamento allestimento
        Dim AvanzamentoAllestimento As FunzioniOrdiniVendita.Avanzamento
        'Data allestimento
        Dim DataAllestimento As Integer
        'Bll Quantita Bollettata
        Dim QuantitaBollettazione As Decimal
        'Avanzamento bolletazione
        Dim AvanzamentoBollettazione As FunzioniOrdiniVendita.Avanzamento
        'Data bolletazione
        Dim DataBollettazione As Integer
        'Quantita fatturata
        Dim QuantitaFatturazione As Decimal
        'Avanzamento fatturazione
        Dim AvanzamentoFatturazione As FunzioniOrdiniVendita.Avanzamento
        'Data fatturazione
        Dim DataFatturazione As Integer
        'Ragruppamenti delle righe
        'capozona
        Dim Capozona As String
        'provvigioni cz
        Dim ProvvigioneCapozona As Decimal
        'agente
        Dim Agente As String
        'provvigione ag
        Dim ProvvigioneAgente As Decimal
        'negozio
        Dim Negozio As String
        'provvigione nz
        Dim ProvvigioneNegozio As Decimal
        'Promozione
        Dim Promozione As Integer
        'Avanzamento procurato
        Dim QuantitaApprovigionamento As Decimal
        ''' <summary>
        ''' Approvigionamento follows the same quantity, Avanzamento and date pattern as
        ''' allestimento, bollettazione and fatturazione above, with QuantitaApprovigionamento just
        ''' before it.
        ''' </summary>
        Dim AvanzamentoApprovigionamento As FunzioniOrdiniVendita.Avanzamento
        Dim DataApprovigionamento As Integer
        'Distinta Base
        Dim DistintaBase As String
        'Cliente Saldato
        Dim Saldato As Boolean
        'Coupon
        Dim Coupon As Integer
        'Commessa
        Dim Commessa As String
        Dim Sollecito As Integer
        'Riga omaggio
        Dim Omaggio As Boolean
        'Lista note generica Della riga
        Dim ListaNote As ArrayList
        'Collegamento alla riga di provenienza relativo al promemoria
        Dim ChiaveOrdPrgOri As Integer
        ''' <summary>
        ''' Together with ChiaveOrdPrgOri, it points at a line by order key plus line key, the same
        ''' pairing that ReferenzaRiga uses.
        ''' </summary>
        Dim ChiaveRigaPrgOri As Integer
        Dim AvanQtaConfPrg As Decimal

        ''' <summary>
        ''' UtenteImmissione and DataImmissione are separate from UtenteProprietario and
        ''' DataCreazioneRiga, so setting one pair leaves the other pair unchanged.
        ''' </summary>
        Dim UtenteImmissione As String
        Dim DataImmissione As Integer
        Dim DataAcquisizione As Integer
        Dim DataSpedizione As Integer
        Dim DataXAppr As Integer
        Dim Consorzio As String
        Dim Associazione As String
        Dim AreaManager As String

        ''' <summary>
        ''' VaTot and VaTotVA follow the same pairing as TotaleOrdine and TotaleOrdineVA in
        ''' TestataOrdineVendita, with cambio stored per line between them.
        ''' </summary>
        Dim VaTot As Decimal
        Dim cambio As Decimal
        Dim VaTotVA As Decimal
        ''' <summary>
        ''' This is a Decimal field, not the RicalcoloPrzNetto structure declared later in this
        ''' class. Inside RigaOrdine the name resolves to the field.
        ''' </summary>
        Dim RicalcoloPrzNetto As Decimal
        Dim QtaDisp As Decimal
        Dim NotaProposta As String
        Dim DataProposta As Integer
        ''' <summary>
        ''' Priorita is declared in PWKernel.FunzioniAnagrafiche, so it is written with its full
        ''' path here.
        ''' </summary>
        Dim Priorita As PWKernel.FunzioniAnagrafiche.Priorita

        Dim dataDispR As Integer
        Dim dataDispO As Integer
        Dim DataConsegnaStampa As Integer
        Dim NumConsegne As Integer
        Dim calcScMag As FunzioniOrdiniVendita.CalcScorteMagazzino
        Dim KKit As Integer
        Dim MegaCons As String
        ''' <summary>
        ''' A second unit, quantity and price set kept next to UnitaMisura, Quantita and Prezzo.
        ''' Both sets are stored, and this structure does not derive either one from the other.
        ''' </summary>
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal


        'anomalia campagna
        Dim EsenteConai As Boolean

        'variazioni prezzo quantità ordine
        Dim Variazioni As FunzioniOrdiniVendita.VariazioniOrdine
        'Proporzione del valore suddiviso per fattura generata in corso gara
        Dim ProporzionaValoreSuFatt As Decimal

        Dim MegaAssociazione As String
        Dim PrezzoNettoListino As Decimal
        ''' <summary>
        ''' QtaPrimaRichiesta is stored apart from Quantita, so changing Quantita leaves it as it
        ''' was.
        ''' </summary>
        Dim QtaPrimaRichiesta As Decimal

    End Structure

    ''' <summary>
    ''' Each row carries the line keys KOrdine and KRigaOrd together with the readable NumeroOrdine,
    ''' DataOrdine and Intestatario. It also holds the quantity QtaConf, the text Esito, and KNewOrd
    ''' with CausaleNewOrd.
    ''' </summary>
    Public Structure RigaConfProgSosp
        Dim Chiave As Integer
        Dim KDoc As Integer
        Dim DataImport As Integer
        Dim KOrdine As Integer
        Dim KRigaOrd As Integer
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
        Dim Intestatario As String
        Dim CodiceArticolo As String
        Dim NumRigaExcel As Integer

        'dati di riferimento dell'elemento
        Dim ElementoSpedizione As String '-- progressivo scheda collo
        Dim QtaConf As Decimal
        Dim Esito As String
        Dim KNewOrd As Integer
        Dim CausaleNewOrd As String


    End Structure

    'difinzione della riga che compare in transito
    Public Structure RigaOrdineInTransito
        ''' <summary>
        ''' Unlike RigaOrdine, it has no order key, no order number and no progress fields; it
        ''' carries SessionID and Origine instead. It adds GruppoImballi and ChiaveListino, which
        ''' RigaOrdine lacks.
        ''' </summary>
        Dim Chiave As Integer
        Dim Origine As FunzioniOrdiniVendita.Origine
        Dim SessionID As String
        'txtUtenteCreazione
        Dim UtenteProprietario As String
        'cmbTipoProdotto
        Dim TipoProdotto As String
        'txtCodCliente
        Dim CodiceCliente As String
        'txtCodCliFatturazione
        Dim ClienteFatturazione As String
        'txtCodiceValuta
        Dim Valuta As String
        'txtCausaleVendita
        Dim CausaleVendita As String
        'RIGA ORDINE
        'cmbTipoRiga
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        'Data consegna richiesta
        Dim DataConsegnaRichiesta As Integer
        'Data consegna confermata
        Dim DataConsegnaConfermata As Integer
        'DataCreazioneRiga
        Dim DataCreazioneRiga As Integer
        'txtCodProd
        Dim Prodotto As String
        'txtDesProd
        Dim DescrizioneProdotto As String
        'txtUM
        Dim UnitaMisura As String
        'txtQuantita Ordinata
        Dim Quantita As Decimal
        'txtprezzo
        Dim Prezzo As Decimal
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ScontoNC As Decimal
        'Riferimenti
        Dim Riferimenti As String
        'Data Riferimenti
        Dim DataRiferimenti As Integer
        'Codice iva
        Dim CodiceIva As String
        'Chiave ordine di Provenienza
        Dim ChiaveOfferta As Integer
        'ChiaveRigaOrdine di provenienza
        Dim ChiaveRigaOfferta As Integer
        'Ragruppamenti delle righe
        'capozona
        Dim Capozona As String
        'provvigioni cz
        Dim ProvvigioneCapozona As Decimal
        'agente
        Dim Agente As String
        'provvigione ag
        Dim ProvvigioneAgente As Decimal
        'negozio
        Dim Negozio As String
        'provvigione nz
        Dim ProvvigioneNegozio As Decimal
        'Promozione
        Dim Promozione As Integer
        'Distinta Base
        Dim DistintaBase As String
        'Coupon
        Dim Coupon As Integer
        'Commessa
        Dim Commessa As String
        'Gruppo Imballo
        Dim GruppoImballi As String
        'Riga omaggio
        Dim Omaggio As Boolean
        'Lista note specifica della riga temp
        Dim ListaNote As ArrayList

        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal

        Dim ProporzionaValoreSuFatt As Decimal

        ''' <summary>
        ''' ChiaveListino is kept on each transit line, while a confirmed order keeps it on
        ''' TestataOrdineVendita rather than on RigaOrdine.
        ''' </summary>
        Dim ChiaveListino As Integer
        Dim PrezzoNettoListino As Decimal
    End Structure

    ''' <summary>
    ''' Four user and date pairs, for immission, approval request, approval and confirmation. The
    ''' dates are of type Date, so an unset step date reads as Date.MinValue rather than 0.
    ''' </summary>
    Public Structure StatiApprovazioneOrdine
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim UserImmissione As String
        Dim DataImmissione As Date
        Dim UserRichApprovazione As String
        Dim DataRichApprovazione As Date
        Dim UserApprovazione As String
        Dim DataApprovazione As Date
        Dim UserConferma As String
        Dim DataConferma As Date
    End Structure
    ''' <summary>
    ''' Groups a line's price inputs (quantity, price, the ten discounts and the sales unit triple)
    ''' with ChiaveRiga and ChiaveOrdine, plus the PWData, PWUtente and PWProgramma fields. The
    ''' trailing comments name the matching RigaOrdine fields; for example, ChiaveRiga matches
    ''' Chiave.
    ''' </summary>
    Public Structure RicalcoloPrzNetto
        Dim PWData As Date
        Dim PWUtente As String
        Dim PWProgramma As String

        Dim Chiave As Integer
        Dim ChiaveRiga As Integer 'Chiave
        Dim ChiaveOrdine As Integer 'ChiaveOrdine
        Dim Promozione As Integer 'Promozione
        Dim UnitaMisura As String 'UnitaMisura
        Dim Quantita As Decimal 'Quantita 
        Dim Prezzo As Decimal 'Prezzo 
        Dim Sconto1 As Decimal 'Sconto1 
        Dim Sconto2 As Decimal 'Sconto2 
        Dim Sconto3 As Decimal 'Sconto3 
        Dim Sconto4 As Decimal 'Sconto4 
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ScontoNC As Decimal 'ScontoNC 
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
    End Structure

    ''' <summary>
    ''' Cost components for one order line, keyed by ChiaveRigaOrd and ChiaveOrdine. CoTot is a
    ''' stored field that this structure does not compute from the others. Forzature uses the
    ''' ProfittiForzati type from TelnoVan.
    ''' </summary>
    Public Structure costiOrdVenRow
        Dim ChiaveRigaOrd As Integer
        Dim ChiaveOrdine As Integer
        Dim CoArticolo As Decimal
        Dim CoTrasporto As Decimal
        Dim CoServizi As Decimal
        Dim CoAdditivi As Decimal
        Dim CoAgg1 As Decimal
        Dim CoAgg2 As Decimal
        Dim CoAgg3 As Decimal
        Dim CoTot As Decimal
        Dim Forzature As TelnoVan.TelnoVan.ProfittiForzati
    End Structure

    ''' <summary>
    ''' Per-line values keyed by ChiaveRigaOrd and ChiaveOrdine. Fields with the dt, no and DTS1
    ''' prefixes are Integer, and qt fields are Decimal.
    ''' </summary>
    Public Structure performanceOrdVenRow
        Dim ChiaveRigaOrd As Integer
        Dim ChiaveOrdine As Integer
        Dim dtSAro As Integer
        Dim dtSAov As Integer
        Dim qtSAit As Decimal
        Dim qtSAl1 As Decimal
        Dim qtSAl2 As Decimal
        Dim qtRKit As Decimal
        Dim qtRKl1 As Decimal
        Dim qtRKl2 As Decimal
        Dim noRKit As Integer
        Dim noRKl1 As Integer
        Dim noRKl2 As Integer
        Dim qtPKit As Decimal
        Dim qtPKl1 As Decimal
        Dim qtPKl2 As Decimal
        Dim noPKit As Integer
        Dim noPKl1 As Integer
        Dim noPKl2 As Integer
        Dim DTS1RO As Integer
        Dim DTS1SI As Integer
    End Structure

End Class
