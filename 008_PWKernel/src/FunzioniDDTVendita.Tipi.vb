' Nested types of the partial class FunzioniDDTVendita that hold DDT data and the search criteria
' for it, with no behaviour of their own. FiltriTestata and FiltriRighe are data contracts, so
' they can be serialized to carry header and row filters. The structures group related fields:
' headers, rows, transit rows, references, costs, packaging, POD headers, weekday time slots and
' ADR totals. The structures are linked to one another only by integer key fields such as Chiave,
' ChiaveDDT and ChiaveRigaDDT, not by object references. The enums give the states that those
' fields store as integers.
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWConstant
Imports System.Runtime.Serialization
Imports Ionic.Zip
Imports System.Web.HttpUtility


Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Header search criteria. Every member is a string, including the date bounds, so parsing and
    ''' validating each value is left to whatever code reads the filter. The members have no Name or
    ''' Order set, so the serializer uses the field names as element names and orders the elements
    ''' alphabetically. Renaming a field therefore changes the serialized contract.
    ''' </summary>
    <DataContract()> _
    Public Class FiltriTestata

        ''' <summary>
        ''' With EmitDefaultValue False, a field left as Nothing is left out of the serialized
        ''' output. On deserialization that member stays Nothing, so readers must treat Nothing as
        ''' "no filter on this field" rather than as an empty value.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        Public FindNumeroDDT As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindCausale As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindIntestatario As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindClienteFatturazione As String

        ''' <summary>
        ''' The Da/A suffixes pair up as the lower and upper bound of a range. The same pattern
        ''' holds for DataConsegna and DataSped. Either bound can be Nothing on its own.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataDDTDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataDDTA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataConsegnaDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataConsegnaA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindFatturazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataCreazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindUtenteCreazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindMagazzino As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindUtentePreparazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindLocaleEstero As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindNazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindStatoCons As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindVettore As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataSpedDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataSpedA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAgente As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindCapozona As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAreamanager As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAssociazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindConsorzio As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindInvioMail As String

        ''' <summary>
        ''' This is the only member of FiltriTestata that is not a string. Because EmitDefaultValue
        ''' is False, it is omitted from the output whenever it holds its type's default value.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        Public NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare

    End Class

    ''' <summary>
    ''' Row search criteria. FiltriRighe has no base type in common with FiltriTestata: it repeats
    ''' many of the same field names and adds product, order key and sort fields. It lacks the user,
    ''' nation, delivery state, mail and notes filters. A change to a shared field name must be made
    ''' in both classes separately.
    ''' </summary>
    <DataContract()> _
    Public Class FiltriRighe

        <DataMember(EmitDefaultValue:=False)> _
        Public FindNumeroDDT As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindCausale As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindIntestatario As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindClienteFatturazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataDDTDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataDDTA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataConsegnaDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataConsegnaA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindFatturazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataCreazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataSpedDa As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindDataSpedA As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAgente As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindCapozona As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAreamanager As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindAssociazione As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindConsorzio As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindVettore As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindMagazzino As String

        ''' <summary>
        ''' FindProdotto and FindKOrdine exist only in the row filter, not in the header filter.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        Public FindProdotto As String

        <DataMember(EmitDefaultValue:=False)> _
        Public FindKOrdine As String

        ''' <summary>
        ''' OrdineDettaglio and OrdineVerso are sort settings carried as plain strings. Nothing here
        ''' limits which values they may hold.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        Public OrdineDettaglio As String

        <DataMember(EmitDefaultValue:=False)> _
        Public OrdineVerso As String

    End Class

    ''' <summary>
    ''' The address data has three parallel blocks, with suffixes _Int, _Fatt and _Sped. Each block
    ''' has the same eight fields, a KInd key through Naz, so a change to one block normally needs
    ''' the same change in the other two.
    ''' </summary>
    Public Structure IndizzoDDTVendita
        Dim ChiaveDDT As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim CodIntestatario As String
        Dim RagioneIntestatario As String
        Dim KInd_Int As Integer
        Dim Desc_Int As String
        Dim Indi_Int As String
        Dim Civ_Int As String
        Dim Loc_Int As String
        Dim Prov_Int As String
        Dim Cap_Int As String
        ''' <summary>
        ''' Naz_* is an Integer, while every other address part is a String. A default-initialized
        ''' structure therefore has 0 here and Nothing in the text fields.
        ''' </summary>
        Dim Naz_Int As Integer
        Dim KInd_Fatt As Integer
        Dim Desc_Fatt As String
        Dim Indi_Fatt As String
        Dim Civ_Fatt As String
        Dim Loc_Fatt As String
        Dim Prov_Fatt As String
        Dim Cap_Fatt As String
        Dim Naz_Fatt As Integer
        Dim KInd_Sped As Integer
        Dim Desc_Sped As String
        Dim Indi_Sped As String
        Dim Civ_Sped As String
        Dim Loc_Sped As String
        Dim Prov_Sped As String
        Dim Cap_Sped As String
        Dim Naz_Sped As Integer
    End Structure

    ''' <summary>
    ''' A new variable of this enum, or an uninitialized field of this type, starts as Transito
    ''' because Transito has the value 0.
    ''' </summary>
    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' As a Structure, every Dim field is public, and assigning the structure copies all of its
    ''' fields. Numeric fields start at 0, Boolean fields at False and enum fields at their 0
    ''' member. For example, AvanzamentoFatturazione starts as NonIniziata and NonFattForzato starts
    ''' as ControllaCausale.
    ''' </summary>
    Public Structure TestataDDTVendita
        Dim Chiave As Integer
        Dim NumeroDDT As String
        ''' <summary>
        ''' DataDDT, DataConsegna, DataFatturazione and PreparatoData hold dates as Integer.
        ''' DataOraSpedizione, DataCreazione and DataConsegnaReale use Date. The two representations
        ''' cannot be assigned to each other without conversion.
        ''' </summary>
        Dim DataDDT As Integer
        Dim IntestatarioOriginale As String
        Dim ClienteFatturazione As String
        Dim IndirizzoAlternativo As String
        Dim Valuta As String
        Dim Stampato As Boolean
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim Descrizione As String
        Dim Causale As String
        Dim ModalitaPagamento As String
        Dim ModalitaConsegna As String
        Dim ModalitaSpedizione As String
        Dim DataConsegna As Integer
        Dim PesoDerivato As Decimal
        Dim PesoNetto As Decimal
        Dim PesoLordo As Decimal
        Dim TotaleColli As Decimal
        Dim Pallet As Decimal
        Dim PesoPallet As Decimal
        Dim AspettoEsterioreDeiBeni1 As String
        Dim AspettoEsterioreDeiBeni2 As String
        Dim AvanzamentoFatturazione As Avanzamento
        Dim ValoreFatturazione As Decimal
        Dim DataFatturazione As Integer
        Dim Magazzino As String
        Dim DataOraSpedizione As Date
        Dim Vettore As String
        Dim Vettore2 As String
        Dim NonFattForzato As ForzaturaFatturabile
        Dim ContattoRifFatturazione As Integer
        Dim ContattoRiFSpedizione As Integer
        Dim BancaAppoggio As String
        Dim OrigineMerce As String
        Dim DettagliRitiro As String
        Dim ScontoPagamento As Decimal
        Dim BancaCliente As String
        Dim TipoSped As String
        Dim PreparatoUSer As String
        Dim PreparatoData As Integer
        Dim UserCreazione As String
        Dim DataCreazione As Date
        Dim TotaleVolume As Decimal
        Dim InviatoDocVettore As Boolean
        Dim ColliSfusi As Integer
        Dim InviatoFlusso As Integer
        Dim Anno As Integer
        Dim CodContatore As String
        Dim VettCalc As VettoreCalcolato
        Dim DataConsegnaReale As Date
        Dim TotaleVolumeTeorico As Decimal
        Dim Rotta As String
        Dim BlkDDTInFat As TipoBloccoMov
    End Structure

    ''' <summary>
    ''' A stored DDT row carries its header's number, date and customer codes alongside the row's
    ''' own product, pricing, discount and commission fields. Sconto1 through Sconto9 and ScontoNC
    ''' are separate Decimal fields, not an array.
    ''' </summary>
    Public Structure RigaDDT
        Dim Chiave As Integer
        Dim ChiaveDDT As String
        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim TipoProdotto As String
        Dim CodiceIntestatario As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TipoRigaCicloAttivo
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
        Dim SaldaRigaOrdine As Boolean
        Dim Peso As Decimal
        Dim Colli As Decimal
        Dim AvanzamentoFatturazione As Avanzamento
        Dim ValoreFatturazione As Decimal
        Dim QuantitaFatturazione As Decimal
        Dim DataFatturazione As Decimal
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As Integer
        Dim DistintaBase As String
        Dim Coupon As Integer
        Dim Ordinamento As Integer
        Dim Omaggio As Boolean
        ''' <summary>
        ''' ListaNote is a reference type inside a value type. Copying a RigaDDT copies only the
        ''' reference, so both copies share one ArrayList. The field is Nothing until a list is
        ''' assigned.
        ''' </summary>
        Dim ListaNote As ArrayList
        Dim Consorzio As String
        Dim Associazione As String
        Dim AreaManager As String
        Dim VaTot As Decimal
        Dim Cambio As Decimal
        Dim VaTotVa As Decimal
        Dim Kkit As Integer
        Dim MegaCons As String
        Dim Commessa As String
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
        Dim MegaAssociazione As String
    End Structure

    ''' <summary>
    ''' Several names share values here. Niente and NoFatturate equal NonIniziata (0), and
    ''' NoFatturabili equals Parziale (1). A stored value cannot show which name was used to set it.
    ''' Enum.ToString or GetName on 1 may return either Parziale or NoFatturabili.
    ''' </summary>
    Public Enum Avanzamento
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        Niente = NonIniziata
        NoFatturate = NonIniziata
        NoFatturabili = Parziale
    End Enum

    ''' <summary>
    ''' ChiaveDDT and ChiaveRigaDDT tie each reference to a header and a row by integer key.
    ''' </summary>
    Public Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveDDT As Integer
        Dim ChiaveRigaDDT As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

    ''' <summary>
    ''' A transit row has IndirizzoAlternativo and the Allestimento keys, which RigaDDT lacks. It
    ''' has no DDT number or date, no Ordinamento, and no invoicing progress fields. When such a row
    ''' is copied field by field into a RigaDDT, the fields with no source keep their defaults.
    ''' </summary>
    Public Structure RigaDDTInTransito
        Dim Chiave As Integer
        Dim TipoProdotto As String
        Dim CodiceIntestatario As String
        Dim ClienteFatturazione As String
        Dim IndirizzoAlternativo As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TipoRigaCicloAttivo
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
        ''' <summary>
        ''' ChiaveAllestimento and ChiaveRigaAllestimento appear only in the transit row, not in
        ''' RigaDDT.
        ''' </summary>
        Dim ChiaveAllestimento As Integer
        Dim ChiaveRigaAllestimento As Integer
        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazione As Integer
        Dim SaldaRigaOrdine As Boolean
        Dim Peso As Decimal
        Dim Colli As Decimal
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As Integer
        Dim DistintaBase As String
        Dim Coupon As Integer
        Dim Omaggio As Boolean
        Dim ListaNote As ArrayList
        Dim Commessa As String
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
    End Structure

    ''' <summary>
    ''' Cost values, with the Co prefix, and Ri values for one DDT row, identified by ChiaveRigaDDT
    ''' and ChiaveDDT. CoTot is a stored field, so nothing in this structure keeps it in step with
    ''' the other Co fields.
    ''' </summary>
    Public Structure costiDDTVenRow
        Dim ChiaveRigaDDT As Integer
        Dim ChiaveDDT As Integer
        Dim CoArticolo As Decimal
        Dim CoTrasporto As Decimal
        Dim CoServizi As Decimal
        Dim CoAdditivi As Decimal
        Dim CoAgg1 As Decimal
        Dim CoAgg2 As Decimal
        Dim CoAgg3 As Decimal
        Dim CoTot As Decimal
        Dim RiTrasporto As Decimal
        Dim RiServizi As Decimal
        Dim RiAgg1 As Decimal
        Dim RiAgg2 As Decimal
        Dim RiAgg3 As Decimal
        Dim Forzature As ProfittiForzati
    End Structure

    ''' <summary>
    ''' A packaging line attached to a DDT row. QuantitaImballi, CapacitaImballo and
    ''' QuantitaAssegnata are kept as separate Decimal fields. MultiploArrotondamento is an Integer.
    ''' </summary>
    Public Structure ImballoRigaDDT
        Dim Chiave As Integer
        Dim ChiaveRigaDDT As Integer
        Dim ChiaveDDT As Integer
        Dim ChiaveImballo As Integer
        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim Magazzino As String
        Dim UM As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal
        Dim QuantitaAssegnata As Decimal
        Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
        ''' <summary>
        ''' Only the stored packaging line carries ChiaveMovimentoCollegato. The transit form below
        ''' has no field for it and no ChiaveDDT.
        ''' </summary>
        Dim ChiaveMovimentoCollegato As Integer
    End Structure

    ''' <summary>
    ''' This form mirrors ImballoRigaDDT without the DDT key and the linked-movement key. Converting
    ''' a transit packaging line into the stored form leaves those two keys at 0 unless they are set
    ''' explicitly.
    ''' </summary>
    Public Structure ImballoRigaDDTInTransito
        Dim Chiave As Integer
        Dim ChiaveRigaDDT As Integer
        Dim ChiaveImballo As Integer
        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim Magazzino As String
        Dim UM As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal
        Dim QuantitaAssegnata As Decimal
        Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' The default value, ControllaCausale, is 0. A header whose NonFattForzato was never assigned
    ''' therefore reads as ControllaCausale rather than as an explicit choice of NonFatturabile or
    ''' Fatturabile.
    ''' </summary>
    Public Enum ForzaturaFatturabile
        ControllaCausale = 0
        NonFatturabile = 1
        Fatturabile = 2
    End Enum

    ''' <summary>
    ''' POD header. DataDa and DataA are Integer range bounds, like DataPOD and DataArch. Inviato
    ''' reuses the same send-state enum as TestataDDTVendita.
    ''' </summary>
    Public Structure TestataPOD
        Dim Chiave As Integer
        Dim NumeroPOD As String
        Dim DataPOD As Integer
        Dim ClieFatt As String
        Dim DataDa As Integer
        Dim DataA As Integer
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim KDocInviato As Integer
        Dim KDocArch As Integer
        Dim DataArch As Integer
    End Structure


    ''' <summary>
    ''' Holds one free-text String per weekday for the DDT given by ChiaveDDT. A day left unset is
    ''' Nothing, which is different from an empty string.
    ''' </summary>
    Public Structure FasciaOrariaRitiro
        Dim Chiave As Integer
        Dim ChiaveDDT As Integer
        Dim Lunedi As String
        Dim Martedi As String
        Dim Mercoledi As String
        Dim Giovedi As String
        Dim Venerdi As String
        Dim Sabato As String
        Dim Domenica As String
    End Structure

    ''' <summary>
    ''' One ADR summary line per KDDT and CodONU. QtaTot and RiskTot are stored totals. UMTecnica
    ''' and QtaTecnica hold a second unit and quantity alongside them.
    ''' </summary>
    Public Structure RigaAdr
        Dim KDDT As Integer
        Dim CodONU As String
        Dim CategAdr As String
        Dim QtaTot As Decimal
        Dim RiskTot As Decimal
        Dim UtilizzoADR As FunzioniProdotti.UtilizzareAdr
        Dim UMTecnica As String
        Dim QtaTecnica As Decimal
    End Structure
End Class
