' Holds the value types for a request row and for its link rows, together with the enums for the
' request kind and for order and delivery progress. Richiesta combines a TipoRichiesta and an
' AvanzamentoOrdine with progress values typed by FunzioniDDTFornitore and
' FunzioniFattureFornitore. RichiestaRigaOrdineLegame ties a request key to order, DDT and invoice
' keys. Because these are structures, a new one starts with zero keys, Nothing strings and each
' enum at its 0 member.
Partial Public Class FunzioniRichieste

    ''' <summary>Stored in dt_rich.TIPORICHIESTA as C, V, T, P; the values match TelnoVan.TipoRichiesta.</summary>
    Public Enum TipoRichiesta
        PerProduzione = 0
        Commessa = 1
        CaricoAnticipo = 2
        Interna = 3
        PerVendita = 4
        PerContoLavoro = 5
        PerCommessa = 6
        ''' <summary>
        ''' PerRigaCommessa shares 6 with PerCommessa, and OrdineVendita and CopertOrdineVendita
        ''' share 4 with PerVendita, so these names cannot be told apart once stored. A Select Case
        ''' matches only its first case for a shared value, and ToString on 4 may return any of the
        ''' three names.
        ''' </summary>
        PerRigaCommessa = PerCommessa
        OrdineVendita = PerVendita
        CopertOrdineVendita = PerVendita
        Richiesta = 7
        Automatica = 8
        Programmata = 9
        ClienteCampione = 10
        RACCORCIATORE = 11
    End Enum

    ''' <summary>Stored in dt_rich.AVANZAMENTOORDINE as N, P, C, T.</summary>
    Public Enum AvanzamentoOrdine
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        RigheInTransito = 3
    End Enum

    ''' <summary>One row of dt_rich.</summary>
    Public Structure Richiesta
        Public Chiave As Integer
        Public Prodotto As String
        Public UnitaMisura As String
        Public Quantita As Double
        Public TipoRichiesta As TipoRichiesta
        Public ChiaveDettaglioRigaCommessa As Integer
        Public CodiceCommessa As String
        Public ProdottoInCommessa As String
        Public ChiaveOrdine As Integer
        Public ChiaveRigaOrdine As Integer
        Public CodiceElemento As String
        Public AvanzamentoOrdine As AvanzamentoOrdine
        Public QuantitaInOrdine As Double
        Public DataArrivoEffettivo As Integer
        Public AvanzamentoBollettazione As FunzioniDDTFornitore.AvanzamentoDDTFornitore
        Public QuantitaRicevuta As Double
        Public UtenteCreazione As String
        Public DataCreazione As Integer
        Public QuantitaInOrdineInTransito As Double
        Public AvanzamentoFatturazione As FunzioniFattureFornitore.AvanzamentoFatturaFornitore
        Public QuantitaEvasa As Double
        Public LineaProduzione As String
        Public DataEvasione As Integer
        Public SettimanaEvasione As Integer
        Public AnnoEvasione As Integer
        ''' <summary>
        ''' ArrayList is a reference type, so copying a Richiesta copies only the reference and both
        ''' copies share one list. The field is Nothing until it is assigned.
        ''' </summary>
        Public ListaNote As ArrayList
    End Structure

    ''' <summary>One row of the link between a request and an order, DDT or invoice row.</summary>
    Public Structure RichiestaRigaOrdineLegame
        Public ChiaveRichiesta As Integer
        Public ChiaveOrdine As Integer
        Public TipoOrdine As TipoOrdine
        Public ChiaveRigaOrdine As Integer
        Public ChiaveDDT As Integer
        Public TipoDDT As TipoDDT
        Public ChiaveRigaDDT As Integer
        Public ChiaveFattura As Integer
        Public TipoFattura As TipoFattura
        Public ChiaveRigaFattura As Integer
        Public Competenza As Double
        ''' <summary>Quantity moved from this link to another request (dt_rich_leg.QUANTITASPOSTAM).</summary>
        Public QuantitaSpostam As Double
    End Structure

    ''' <summary>Delivery (DDT) progress of a request; same values as FunzioniDDTFornitore.AvanzamentoDDTFornitore.</summary>
    Public Enum AvanzamentoBollettazioneRichiesta
        ''' <summary>
        ''' Each member takes its value from FunzioniDDTFornitore.AvanzamentoDDTFornitore, so a
        ''' CType between the two enums keeps the meaning, and any change to those values carries
        ''' over here.
        ''' </summary>
        NonIniziata = FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
        Parziale = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Parziale
        Completata = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Completata
    End Enum

End Class
