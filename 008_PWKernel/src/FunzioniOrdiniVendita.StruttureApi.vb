' Declares the enumerations and value structures that FunzioniOrdiniVendita uses to carry sales
' orders: the API payload types for payment, order holder, header and lines, and the full internal
' order header TestataOrdineVendita. The types hold data only, with no methods. TestataAPI nests
' IntestatarioAPI and IndirizzoAPI and holds its RigaAPI lines in a list. Because these are
' Structures, assigning one copies its fields, but a List field is a reference, so a copy and its
' source share the same list. Enum members are stored as numbers, so changing their order or
' values changes the meaning of values already stored or compared.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniVendita
    Enum OperazioneApi
        CreazioneOrdine
        ConfermaPagamento
    End Enum
    Enum PosizioneRiga
        Transito
        Testata
    End Enum
    Enum ModalitaOrdineVendita
        Visualizza
        Modifica
    End Enum
    ''' <summary>
    ''' Members without a value count up from 0, so Nessuno=0, Qta=1, Prezzo=2 and QtaPrezzo=3, and
    ''' LineaAggiunta resumes explicitly at 4. Each alias equals its target: SenzaVariazione and
    ''' IsOriginale are 0, and QuantitaModificata and Quantita are 1. A comparison or Select Case
    ''' therefore cannot tell an alias from its target, and turning a shared value into text gives
    ''' only one of its names.
    ''' </summary>
    Enum VariazioniOrdine
        Nessuno
        Qta
        Prezzo
        QtaPrezzo
        SenzaVariazione = Nessuno
        IsOriginale = Nessuno
        QuantitaModificata = Qta
        Quantita = Qta
        ''' <summary>
        ''' A new member added after QtaPrezzo without a value would get 4 and equal LineaAggiunta.
        ''' The fixed values 4 to 7 do not move when the members above them change.
        ''' </summary>
        LineaAggiunta = 4
        LineaCancellata = 5
        DescrizioneProdotto = 6
        Prodotto = 7
    End Enum
    Enum ModalitaOrdineInTransito
        Visualizza
        Modifica
    End Enum
    ''' <summary>
    ''' NonElaborato is 0, the default of an unset field of this type; Elaborato is 1 and
    ''' OrdineConfermatoPW is 2.
    ''' </summary>
    Enum StatoElaborazioneCoda
        NonElaborato
        Elaborato
        OrdineConfermatoPW
    End Enum

    ''' <summary>
    ''' Values start at 1. The default 0 of any unset Origine field, such as TestataAPI.Origine or
    ''' TestataOrdineVendita.Origine, matches no named member, and ToString on it gives the digits.
    ''' </summary>
    Enum Origine
        PegasoWeb = 1
        Web = 2
        Store = 3
        MarketPlace = 4
        BackOffice = 5
        Shopify = 6
        Amazon = 7
    End Enum

    ''' <summary>
    ''' Its Dim fields are Public, because Dim inside a Structure declares public members, so it is
    ''' used the same way as IntestatarioAPI with its explicit Public fields.
    ''' </summary>
    Public Structure PagamentoAPI
        Dim NumeroOrdine As String
        Dim Pagato As Boolean
        Dim PayPalID As String
    End Structure
    Public Structure IntestatarioAPI
        Public Id As Long
        Public Nome As String
        Public Cognome As String
        Public Email As String
        Public Telefono As String
        Public RichiedeFattura As Boolean
        Public Persona As String
        Public Nazione As String
        Public RagioneSociale As String
        Public PartitaIVA As String
        Public CodiceFiscale As String
        Public IdSdi As String
        Public Pec As String
    End Structure

    Public Structure TestataAPI
        Dim Id As String
        Dim NumeroOrdine As String
        ''' <summary>
        ''' DataOrdine and DataReferenza are Integers rather than Date, so an unset one is 0.
        ''' </summary>
        Dim DataOrdine As Integer
        Dim Pagato As Boolean
        Dim ModalitaSpedizione As String
        Dim ModalitaConsegna As String
        Dim ModalitaPagamento As String
        Dim Magazzino As String
        Dim Causale As String
        Dim Referenza As String
        Dim DataReferenza As Integer
        Dim Vettore As String
        Dim Origine As FunzioniOrdiniVendita.Origine
        Dim Cliente As IntestatarioAPI
        Dim IndirizzoFatturazione As IndirizzoAPI
        Dim IndirizzoSpedizione As IndirizzoAPI
        ''' <summary>
        ''' Righe is Nothing until a list is assigned, so lines cannot be added before one is
        ''' created. Copies of a TestataAPI share that same list object.
        ''' </summary>
        Dim Righe As List(Of RigaAPI)
    End Structure

    Public Structure RigaAPI
        Dim Tipo As TipoRigaCicloAttivo
        Dim CodiceProdotto As String
        Dim Descrizione As String
        Dim UM As String
        Dim Quantita As Decimal
        Dim Prezzo As Decimal
        ''' <summary>
        ''' Sconti can hold any number of entries, while RigaOrdine has fixed Sconto1 to Sconto9
        ''' fields, so mapping between the two must handle a count that differs from nine. Sconti is
        ''' also Nothing until assigned.
        ''' </summary>
        Dim Sconti As List(Of Decimal)
        Dim Omaggio As Boolean
        Dim AssoggettamentoIva As String
        Dim PercentualeIva As Decimal
    End Structure

    ''' <summary>
    ''' AttesaConfermaOrdine is 0, so an unset field of this type reads as that state.
    ''' </summary>
    Enum TransazioneAmazon
        AttesaConfermaOrdine
        DaInviare
        InCorso
        Completata
        Errore
    End Enum

    Enum OrigineDatoApi
        WebService
        Shopify
        Amazon
        WooCommerce
    End Enum


    ''' <summary>
    ''' The comment above each field names the form control it maps to. Most dates here are
    ''' Integers, while DataOraSpedizione and DataCreazione are Date and default to Date.MinValue
    ''' instead of 0.
    ''' </summary>
    Public Structure TestataOrdineVendita
        Dim Chiave As Integer

        'txtNumOrdine
        Dim Stato As String
        'txtNumOrdine
        Dim NumeroOrdine As String
        'txtDataOrdine
        Dim DataOrdine As Integer
        'txtNumeroOrdineOriginale
        Dim IntestatarioOriginale As String
        'txtCodCliFatturazione
        Dim ClienteFatturazione As String
        'txtIndirizzoAlternativo
        Dim IndirizzoAlternativo As String
        'txtDescrizione1
        Dim Valuta As String
        'txtStampato
        Dim Stampato As Boolean
        'txtInviato
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        'cmbCreatoInterno
        Dim Origine As FunzioniOrdiniVendita.Origine
        'txtApprovato
        Dim Approvato As Approvazione
        'txtTotaleOrdine
        Dim TotaleOrdine As Decimal
        'txtTotaleOrdineVA
        Dim TotaleOrdineVA As Decimal
        'txtDescrizioneOrdine
        Dim Descrizione As String
        'txtCausaleVendita
        Dim Causale As String
        'txtModalitaPagamentoNome
        Dim ModalitaPagamento As String
        'txtDescrizione3
        Dim Magazzino As String
        'txtPagato
        Dim Pagato As Boolean
        'Avanzamento allestimento
        Dim AvanzamentoAllestimento As Avanzamento
        'Valore Allestimento
        Dim ValoreAllestimento As Decimal
        'Data allestimento
        Dim DataAllestimento As Integer
        'Avanzamento bolletazione
        Dim AvanzamentoBolletazione As Avanzamento
        'Valore Bolletazione
        Dim ValoreBolletazione As Decimal
        'Data bolletazione
        Dim DataBolletazione As Integer
        'Avanzamento fatturazione
        Dim AvanzamentoFatturazione As Avanzamento
        'Valore Fatturazione
        Dim ValoreFatturazione As Decimal
        'Data fatturazione
        Dim DataFatturazione As Integer
        'cmbModalitaConsegna
        Dim ModalitaConsegna As String
        'cmbModalitaSpedizione
        Dim ModalitaSpedizione As String
        'txtIDTransazionePayPal
        Dim IDTransazionePayPal As String
        'txtDataConsegnaRichiesta
        Dim DataConsegnaRichiesta As Integer
        'txtDataConsegnaConfermata
        Dim DataConsegnaConfermata As Integer
        'txtVettore1
        Dim Vettore As String
        'txtVettore2
        Dim Vettore2 As String
        'Avanzamento procurato
        Dim AvanzamentoApprovigionamento As Avanzamento
        'Data procurato
        Dim DataApprovigionamento As Integer
        'txtTotaleOrdineForzato
        Dim TotaleOrdineForzato As Boolean
        'txtContattoRiferimentoFatturazione
        Dim ContattoRifFatturazione As Integer
        'txtContattoRiferimentoSpedizione
        Dim ContattoRiFSpedizione As Integer
        'txtBanca
        Dim BancaAppoggio As String
        'cmbOrigineMerce
        Dim OrigineMerce As String
        'txtRevisione
        Dim Revisione As Integer
        'txtScontoPagamento
        Dim ScontoPagamento As Decimal
        'txtPreparatoUser
        Dim PreparatoUser As String
        'txtPreparatoData
        Dim PreparatoData As Integer
        'txtBancaCliente
        Dim BancaCliente As String
        Dim BlkConsegne As TipoBloccoMov
        Dim NotaBlk As String
        Dim DataOraSpedizione As Date
        Dim DettagliRitiro As String
        Dim AspettoBeni1 As String
        Dim AspettoBeni2 As String

        Dim UserCreazione As String
        Dim DataCreazione As Date
        Dim InviatoFlusso As Integer
        Dim Variazioni As VariazioniOrdine

        Dim Anno As Integer
        Dim CodContatore As String
        Dim IDEsterno As String
        'chiave del listino di vendita associato
        Dim ChiaveListino As Integer

        Dim BlkOrdInDDT As TipoBloccoMov
        Dim BlkDDTInFat As TipoBloccoMov

    End Structure

End Class
