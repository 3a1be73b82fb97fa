' Declares the record types used for sales offers: enums for row position, rejection reason,
' extra-cost kind and recurrence, and structures for the offer header, its rows, rows in transit,
' foreign project details, row references, temporary import rows and net-price recalculation
' snapshots. The types hold data only and carry no behaviour. Every structure is a value type, so
' assigning one copies its fields, but a reference field such as ListaNote still points at the
' same list after the copy. Apart from DataCreazione and PWData, every date field is an Integer,
' so an unset date reads as zero.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "Strutture"
    ''' <summary>
    ''' Transito has the zero value, so a PosizioneRiga that is never assigned means Transito, not
    ''' Testata.
    ''' </summary>
    Public Enum PosizioneRiga As Integer
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' NonClassificato is 0, which is the value a Dordavio_InfoEstero holds when MotivoRifiuto is
    ''' not set.
    ''' </summary>
    Public Enum MotivoRifiuto As Integer
        NonClassificato = 0
        Prezzo = 1
    End Enum

    ''' <summary>
    ''' Nessuno is -1, so the zero default of a field of this type is CostoAggMLineare, not "no
    ''' cost". A new JALNENEX_RigaOffertaTmp therefore starts with all four categories set to
    ''' CostoAggMLineare unless each one is set to Nessuno.
    ''' </summary>
    Public Enum JALNENEX_CostoAggiuntivo As Integer
        Nessuno = -1
        CostoAggMLineare = 0
        CostoAggM2 = 1
        CostoAggNR = 2
    End Enum

    ''' <summary>
    ''' Nessuna is zero, so a header whose Ricorsiva field is never set is non-recurring; the other
    ''' values run from one week to one year in increasing order.
    ''' </summary>
    Public Enum Ricorsiva As Integer
        Nessuna = 0
        UnaSettimana = 1
        UnMese = 2
        TreMesi = 3
        SeiMesi = 4
        UnAnno = 5
    End Enum

    ''' <summary>
    ''' Offer header. TotaleOfferta, TotaleOffertaVA and the TotaleOffertaForzato flag are three
    ''' separate fields that nothing here keeps in step, so code that changes one of them must
    ''' update the others itself.
    ''' </summary>
    Public Structure TestataOffertaVendita
        Dim Chiave As Integer
        Dim NumeroProgetto As String
        Dim NumeroOfferta As String
        ''' <summary>
        ''' RevisioneOfferta is an Integer here but Revisione in RigaOfferta is a String, so the
        ''' value changes type when it is copied between header and row.
        ''' </summary>
        Dim RevisioneOfferta As Integer
        Dim DataOfferta As Integer
        Dim IntestatarioOriginale As String
        Dim ClienteFatturazione As String
        Dim IndirizzoAlternativo As String
        Dim Valuta As String
        Dim Stampato As Boolean
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim TotaleOfferta As Decimal
        Dim TotaleOffertaVA As Decimal
        Dim Descrizione As String
        Dim Causale As String
        Dim ModalitaPagamento As String
        Dim Magazzino As String
        Dim ModalitaConsegna As String
        Dim ModalitaSpedizione As String
        Dim TempiConsegna As String
        Dim Imballo As String
        ''' <summary>
        ''' PercentualeScarto is a String, unlike the Decimal amounts around it, so it defaults to
        ''' Nothing and must be parsed before any arithmetic.
        ''' </summary>
        Dim PercentualeScarto As String
        Dim Vettore As String
        Dim Vettore2 As String
        Dim Esito As EsitoOffertaVendita
        Dim TotaleOffertaForzato As Boolean
        Dim ContattoRifFatturazione As Integer
        Dim ContattoRiFSpedizione As Integer
        Dim BancaAppoggio As String
        Dim OrigineMerce As String
        Dim Consorzio As String
        Dim Associazione As String
        Dim Capozona As String
        Dim Agente As String
        Dim Negozio As String
        Dim AspettoEsterioreBeni As String
        Dim PesoNetto As Decimal
        Dim PesoLordo As Decimal
        Dim Colli As Decimal
        Dim Pallet As Decimal
        Dim PesoPallet As Decimal
        Dim DataEsito As Integer
        Dim Ricorsiva As Ricorsiva
        Dim PreparatoUser As String
        Dim PreparatoData As Integer
        Dim ApprovatoUser As String
        Dim ApprovatoData As Integer
        Dim Validita As Integer
        Dim ScontoPagamento As Decimal
        Dim Caparra As Decimal
        Dim UserCreazione As String
        ''' <summary>
        ''' DataCreazione is a Date, so its default is Date.MinValue rather than the zero of the
        ''' Integer date fields.
        ''' </summary>
        Dim DataCreazione As Date
        Dim Contratto As Integer
        Dim ChiaveListino As Integer
        Dim PercorsoSharepoint As String
    End Structure

    ''' <summary>
    ''' Saved offer row. It repeats header data such as NumeroOfferta, DataOfferta, Valuta,
    ''' Magazzino and ClienteFatturazione, and nothing ties these copies to TestataOffertaVendita,
    ''' so they can drift if only one side is updated.
    ''' </summary>
    Public Structure RigaOfferta
        Dim Chiave, ChiaveOfferta As Integer
        Dim NumeroOfferta As String
        Dim DataOfferta As Integer
        Dim Revisione As String
        Dim TipoProdotto As String
        Dim CodiceCliente As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TipoRigaCicloAttivo
        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazioneRiga As Integer
        Dim Prodotto As String
        Dim DescrizioneProdotto As String
        Dim UnitaMisura As String
        Dim Quantita As Decimal
        Dim Prezzo As Decimal
        ''' <summary>
        ''' Nine numbered discounts plus ScontoNC. The same ten fields recur in
        ''' RigaOffertaInTransito and RicalcoloPrzNetto, so adding a discount means changing all
        ''' three structures.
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
        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim EsenteIva As Boolean
        Dim CodiceIva As String
        Dim Ordinamento As Integer
        ''' <summary>
        ''' ArrayList is a reference type, so this field defaults to Nothing and a list must be
        ''' created before notes are added; copying the structure leaves both copies sharing one
        ''' list.
        ''' </summary>
        Dim ListaNote As ArrayList
        Dim Avanzamento As Avanzamento
        Dim SaldaRigaOfferta As Boolean
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As Integer
        Dim DistintaBase As String
        Dim Omaggio As Boolean
        ''' <summary>
        ''' A Boolean that shares its name with the RicalcoloPrzNetto structure; it is a separate
        ''' member and holds none of that structure's data.
        ''' </summary>
        Dim RicalcoloPrzNetto As Boolean
        Dim Consorzio As String
        Dim Associazione As String
        Dim AreaManager As String
        Dim VaTot As Decimal
        Dim cambio As Decimal
        Dim VaTotVA As Decimal
        ''' <summary>
        ''' Length, width, height, a free-text dimensioni and a volume are all stored separately;
        ''' volume is not computed from the three sides, so it matches them only if whoever writes
        ''' the row keeps it so.
        ''' </summary>
        Dim dimensLun As Decimal
        Dim dimensLar As Decimal
        Dim dimensAlt As Decimal
        Dim dimensioni As String
        Dim volume As Decimal
        Dim KKit As Integer
        ''' <summary>
        ''' UMVendita, QuantitaVendita and PrezzoVendita form a second unit, quantity and price set
        ''' beside UnitaMisura, Quantita and Prezzo, and each set is stored independently.
        ''' </summary>
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
        Dim Commessa As String
        Dim DataConsegnaPrevista As Integer
        Dim ProporzionaValoreSuFatt As Decimal
        Dim PrezzoNettoListino As Decimal
    End Structure

    ''' <summary>
    ''' Row in transit. Unlike RigaOfferta it has no ChiaveOfferta, NumeroOfferta, Ordinamento,
    ''' Avanzamento or SaldaRigaOfferta, among others, so it carries no offer key; it adds
    ''' ChiaveListino, which RigaOfferta lacks.
    ''' </summary>
    Public Structure RigaOffertaInTransito
        Dim Chiave As Integer
        Dim TipoProdotto As String
        Dim CodiceCliente As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TipoRigaCicloAttivo
        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazioneRiga As Integer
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
        Dim EsenteIva As Boolean
        Dim CodiceIva As String
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As Integer
        Dim DistintaBase As String
        Dim Omaggio As Boolean
        Dim ListaNote As ArrayList
        Dim dimensLun As Decimal
        Dim dimensLar As Decimal
        Dim dimensAlt As Decimal
        Dim dimensioni As String
        Dim volume As Decimal
        Dim KKit As Integer
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
        Dim Commessa As String
        Dim DataConsegnaPrevista As Integer
        Dim ChiaveListino As Integer
        Dim PrezzoNettoListino As Decimal
    End Structure

    ''' <summary>
    ''' Extra project details linked by ChiaveOfferta. OpeningDate and ClosingDate are Integers and
    ''' default to zero, and MotivoRifiuto defaults to zero as well.
    ''' </summary>
    Public Structure Dordavio_InfoEstero
        Dim Chiave As Integer
        Dim ChiaveOfferta As Integer
        Dim ProjectName As String
        Dim ProjectNumber As String
        Dim OpeningDate As Integer
        Dim ClosingDate As Integer
        Dim FinalCustomer As String
        Dim Contractor As String
        Dim Architect As String
        Dim LightDesigner As String
        Dim Installer As String
        Dim PPFNumber As String
        Dim NazioneCliente As String
        Dim NazioneProgetto As String
        Dim MotivoRifiuto As MotivoRifiuto
    End Structure

    ''' <summary>
    ''' Reference text for an offer row, carrying both ChiaveOfferta and ChiaveRigaOfferta.
    ''' </summary>
    Public Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveOfferta As Integer
        Dim ChiaveRigaOfferta As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' Has the same fields as ReferenzaRiga minus ChiaveOfferta, in line with
    ''' RigaOffertaInTransito, which also has no offer key.
    ''' </summary>
    Public Structure ReferenzaRigaTransito
        Dim Chiave As Integer
        Dim ChiaveRigaOfferta As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' Temporary import row. Prodotto is held beside prodPart1 to prodPart4, and nothing here
    ''' combines the parts into the code or keeps the two in agreement. Esito is a free String
    ''' rather than an enum.
    ''' </summary>
    Public Structure RigaOffertaTmp
        Dim Chiave As Integer
        Dim KOfferta As Integer
        Dim KImport As Integer
        Dim Prodotto As String
        Dim prodPart1 As String
        Dim prodPart2 As String
        Dim prodPart3 As String
        Dim prodPart4 As String
        Dim DescrizioneProdotto As String
        Dim DescProdAgg As String
        Dim Quantita As Decimal
        Dim soggListino As Boolean
        Dim Prezzo As Decimal
        ''' <summary>
        ''' Only three discounts are kept here, against ten in RigaOfferta, so copying this row into
        ''' one leaves Sconto4 onward and ScontoNC at zero.
        ''' </summary>
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Omaggio As Boolean
        Dim DataConsegnaRichiesta As Integer
        Dim Note As String
        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim dimensLun As Decimal
        Dim dimensLar As Decimal
        Dim dimensAlt As Decimal
        Dim dimensioni As String
        Dim volume As Decimal
        Dim Esito As String
        Dim UM As String
    End Structure

    ''' <summary>
    ''' Variant of RigaOffertaTmp without DescProdAgg, DataConsegnaRichiesta, DataRiferimenti or UM,
    ''' and with Reparto, Soggetto and four additional-cost categories added.
    ''' </summary>
    Public Structure JALNENEX_RigaOffertaTmp
        Dim Chiave As Integer
        Dim KOfferta As Integer
        Dim KImport As Integer
        Dim Prodotto As String
        Dim prodPart1 As String
        Dim prodPart2 As String
        Dim prodPart3 As String
        Dim prodPart4 As String
        Dim DescrizioneProdotto As String
        Dim Quantita As Decimal
        Dim soggListino As Boolean
        Dim Prezzo As Decimal
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Omaggio As Boolean
        Dim Note As String
        Dim Riferimenti As String
        Dim dimensLun As Decimal
        Dim dimensLar As Decimal
        Dim dimensAlt As Decimal
        Dim dimensioni As String
        Dim volume As Decimal
        Dim Reparto As String
        Dim Soggetto As String
        ''' <summary>
        ''' Each category N is a triple of CostoAggCateN for the kind, ValAggCateN for the amount
        ''' and DescAggCateN for the text, and the four triples are laid out identically.
        ''' </summary>
        Dim CostoAggCate1 As JALNENEX_CostoAggiuntivo
        Dim ValAggCate1 As Decimal
        Dim DescAggCate1 As String
        Dim CostoAggCate2 As JALNENEX_CostoAggiuntivo
        Dim ValAggCate2 As Decimal
        Dim DescAggCate2 As String
        Dim CostoAggCate3 As JALNENEX_CostoAggiuntivo
        Dim ValAggCate3 As Decimal
        Dim DescAggCate3 As String
        Dim CostoAggCate4 As JALNENEX_CostoAggiuntivo
        Dim ValAggCate4 As Decimal
        Dim DescAggCate4 As String
        Dim Esito As String
    End Structure

    ''' <summary>
    ''' Snapshot of a row's pricing inputs, stamped with PWData as a Date plus PWUtente and
    ''' PWProgramma. It holds Chiave and ChiaveRiga as two distinct fields, so its own key is
    ''' separate from the row key. Its unit, quantity, price and discount fields mirror those in
    ''' RigaOfferta.
    ''' </summary>
    Public Structure RicalcoloPrzNetto
        Dim PWData As Date
        Dim PWUtente As String
        Dim PWProgramma As String
        Dim Chiave As Integer
        Dim ChiaveRiga As Integer
        Dim ChiaveOfferta As Integer
        Dim Promozione As Integer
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
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
    End Structure
#End Region

End Class
