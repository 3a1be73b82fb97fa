' Declares the plain value structures for proforma invoices: header, row, row packaging component,
' payment due entry, row reference, attachment and customs tariff summary. They hold data only and
' have no methods. Child records point to their parent through integer keys such as ChiaveFattura
' and ChiaveRigaFattura. The delete functions read ImballoRigaFattura to find the linked warehouse
' movement, the row key and the invoice key.
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Invoice header; Chiave is the record key the child structures refer to as ChiaveFattura.
    ''' </summary>
    Public Structure TestataFatturaProforma

        Dim Chiave As Integer
        Dim NumeroFattura As String
        ''' <summary>
        ''' Dates in these structures, such as DataFattura, DataConsegna and PreparatoData, are
        ''' Integer fields, not DateTime.
        ''' </summary>
        Dim DataFattura As Integer
        Dim IntestatarioOriginale As String
        Dim ClienteFatturazione As String
        Dim IndirizzoAlternativo As String
        Dim Valuta As String
        Dim Stampato As Boolean
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim Causale As String
        Dim ModalitaPagamento As String
        Dim DataConsegna As Integer
        Dim PesoDerivato As Decimal
        Dim PesoNetto As Decimal
        Dim PesoLordo As Decimal
        Dim Colli As Decimal
        Dim Pallet As Decimal
        Dim PesoPallet As Decimal
        Dim AspettoEsterioreDeiBeni1 As String
        Dim AspettoEsterioreDeiBeni2 As String
        Dim Totale As Decimal
        Dim ModalitaConsegna As String
        Dim ModalitaSpedizione As String
        Dim Vettore As String
        Dim Vettore2 As String
        Dim ContattoRifFatturazione As Integer
        Dim ContattoRiFSpedizione As Integer
        Dim EsenzioneIVA As Integer
        Dim BancaAppoggio As String
        Dim OrigineMerce As String
        Dim TotaleImposte As Decimal
        Dim Cambio As Decimal
        Dim TotaleValAzienda As Decimal
        Dim TotaleImpSplit As Decimal
        Dim ScontoPagamento As Decimal
        Dim BancaCliente As String
        Dim PreparatoUser As String
        Dim PreparatoData As Integer
        Dim ApprovatoUser As String
        Dim ApprovatoData As Integer
        Dim TempiConsegna As String
        Dim Revisione As Integer
        Dim DataDecorrenzaPag As Integer
        Dim Anno As Integer
        Dim CodContatore As String
        Dim VaScontoPag As Decimal
        Dim TipoDDT As TelnoVan.TelnoVan.TipoDDT
        Dim ChiaveDDT As Integer

    End Structure

    ''' <summary>
    ''' One invoice row with its product, price, nine discount levels plus ScontoNC, and links to
    ''' its order and offer rows.
    ''' </summary>
    Public Structure RigaFatturaProforma

        Dim Chiave As Integer
        ''' <summary>
        ''' Unlike the other structures, which hold ChiaveFattura as Integer, this one declares it
        ''' as String.
        ''' </summary>
        Dim ChiaveFattura As String
        Dim NumeroFattura As String
        Dim DataFattura As Integer
        Dim TipoProdotto As String
        Dim CodiceIntestatario As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        'Dettaglio
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim Prodotto As String
        Dim DescrizioneProdotto As String
        Dim UnitaMisura As String
        Dim Quantita As Decimal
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
        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim CodiceIva As String
        Dim ValoreTotale As Decimal
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer

        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazione As Integer
        Dim Peso As Decimal
        Dim Colli As Decimal
        Dim Ordinamento As Integer
        Dim Omaggio As Boolean

        ''' <summary>
        ''' ArrayList is a reference type: it stays Nothing until assigned, and copying the
        ''' structure copies only the reference, so both copies share one list.
        ''' </summary>
        Dim ListaNote As ArrayList

        Dim Cambio As Decimal
        Dim PrezzoValAzienda As Decimal
        Dim TariffaDoganale As String
        Dim Consorzio As String
        Dim Associazione As String
        Dim AreaManager As String

        Dim VaTot As Decimal
        Dim VaTotVa As Decimal
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
        Dim ChiaveOfferta As Integer
        Dim ChiaveRigaOfferta As Integer
        Dim VaScontoPag As Decimal
        Dim VaScontoPagVa As Decimal
        Dim MadeIn As String
        Dim OriPrefEu As FunzioniProdotti.OriginePreferenziale

    End Structure

    ''' <summary>
    ''' One packaging component of a row's packaging group, as loaded and deleted from
    ''' dt_fatpro_rows_imb; a blank CodiceComponente marks the group's main component.
    ''' </summary>
    Public Structure ImballoRigaFattura
        Dim Chiave As Integer
        Dim ChiaveRigaFattura As Integer
        Dim ChiaveFattura As Integer
        Dim ChiaveImballo As Integer
        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim Magazzino As String
        Dim UM As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal
        Dim QuantitaAssegnata As Decimal
        ''' <summary>
        ''' Written to the database as N, V or S by the update function.
        ''' </summary>
        Dim ScaricoComponente As ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As TipoComponenteGruppoImballi
        ''' <summary>
        ''' When greater than zero, deleting this component first deletes this warehouse movement.
        ''' </summary>
        Dim ChiaveMovimentoCollegato As Integer
    End Structure

    ''' <summary>
    ''' One payment due entry of the invoice, with its amount, date, instalment type and ordering.
    ''' </summary>
    Public Structure ScadenzaFatturaProforma
        Dim Chiave As Integer
        Dim ChiaveFattura As Integer
        Dim Tipopagamento As String
        Dim Importo As Decimal
        Dim CodiceComponente As String
        Dim DataScadenza As Integer
        Dim TipoRata As String
        Dim Ordine As Integer
        Dim Nota As String
        Dim Segno As String
    End Structure

    ''' <summary>
    ''' Reference data attached to one invoice row, linked both to the invoice and to the row.
    ''' </summary>
    Public Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveFattura As Integer
        Dim ChiaveRigaFattura As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' A document attached to the invoice, identified by CodiceDocumento.
    ''' </summary>
    Public Structure AllegatoFatturaProforma
        Dim Chiave As Integer
        Dim ChiaveFattura As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Per-tariff totals for the invoice; the VA-suffixed fields sit alongside Valuta and Cambio.
    ''' </summary>
    Public Structure TariffaDoganaleFtPro
        Dim Chiave As Integer
        Dim ChiaveFattura As Integer
        Dim CodiceTariffa As String
        Dim Qta As Decimal
        Dim PesoNetto As Decimal
        Dim PesoLordo As Decimal
        Dim ValoreMerc As Decimal
        Dim ValoreAgg As Decimal
        Dim VaTot As Decimal
        Dim Valuta As String
        Dim Cambio As Decimal
        Dim ValoreMercVA As Decimal
        Dim ValoreAggVa As Decimal
        Dim VaTotVA As Decimal
        Dim MadeIn As String
    End Structure

End Class
