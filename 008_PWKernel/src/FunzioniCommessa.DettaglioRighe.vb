' Defines DettaglioRigaCommessa, a plain value record for one detail line of a commessa. It
' carries audit fields, product data and tree position (Livello, CodiceCompleto, PresenzaFigli),
' along with per-stage quantities, order and supplier data, and own and derived costs. It has no
' methods. Because it is a Structure, assigning it copies every field, so editing an element read
' through a List(Of T) indexer changes only the copy.
Partial Public Class FunzioniCommessa

    Public Structure DettaglioRigaCommessa

        Public PWData As DateTime
        Public PWUtente As String
        Public PWProgramma As String
        Public Chiave As Integer
        Public CodiceCommessa As String
        Public ChiaveRigaCommessa As Integer
        ''' <summary>
        ''' ChiavePadre is a String while Chiave and ChiaveRigaCommessa are Integer, so matching one
        ''' against the others needs an explicit conversion.
        ''' </summary>
        Public ChiavePadre As String
        Public Prodotto As String
        Public UnitaMisura As String
        Public Quantita As Double
        Public DescrizioneProdotto As String
        Public Materiale As String
        Public Marca As String
        Public CodiceCommerciale As String
        Public Dimensioni As String
        Public Caratteristiche As String
        Public PresenzaFigli As Boolean
        Public Obsoleto As Boolean

        Public NecessariaElimnazione As Boolean
        Public Stampato As Boolean
        Public FigliStampati As Boolean

        Public Livello As Integer
        Public CodiceCompleto As String

        Public QuantitaInCommessa As Double
        Public QuantitaInOrdineAcquisto As Double
        Public QuantitaInOrdineContoLavoro As Double
        Public QuantitaInAllestimento As Double
        Public QuantitaInLavorazione As Double
        Public QuantitaImpegnataPerContoLavoro As Double
        Public QuantitaImpegnataPerProduzione As Double
        Public QuantitaInOrdineAcquistoInTransito As Double
        Public QuantitaInOrdineContoLavoroInTransito As Double
        Public QuantitaUtilizzata As Double

        ''' <summary>
        ''' DataConsegna and DataOrdine are Integer, not DateTime like PWData, so they must be
        ''' converted before any date arithmetic.
        ''' </summary>
        Public DataConsegna As Integer

        Public ChiaveOrdine As Integer
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public CodiceFornitore As String
        Public DescrizioneFornitore As String
        Public Origine As String
        Public Stazione As Boolean

        ''' <summary>
        ''' From here the quantities are Decimal, while the Quantita fields above are Double.
        ''' </summary>
        Public QtaEreditata As Decimal
        Public QtaEreditataAcq As Decimal
        Public Recupero As Boolean
        Public ImpegnaSotto As Boolean
        Public QtaPrenotata As Decimal
        Public QtaPrenotataEreditata As Decimal
        Public Matricola As String

        Public CostoAcquisti As Decimal
        Public CostoContoLavoro As Decimal
        Public CostoProduzione As Decimal
        Public CostoMateriale As Decimal
        Public TotaleCostoProprio As Decimal
        Public CostoDerivatoAcquisti As Decimal
        Public CostoDerivatoContoLavoro As Decimal
        Public CostoDerivatoProduzione As Decimal
        Public CostoDerivatoMateriale As Decimal
        Public TotaleCostoDerivato As Decimal
        ''' <summary>
        ''' The DaConfermare costs are Double while the costs above are Decimal, and a Decimal plus
        ''' a Double gives a Double in Visual Basic.
        ''' </summary>
        Public CostoAcquistiDaConfermare As Double
        Public CostoContoLavoroDaConfermare As Double
        Public TotaleCostoProprioDaConfermare As Double
        Public CostoDerivatoAcquistiDaConfermare As Double
        Public CostoDerivatoContoLavoroDaConfermare As Double
        Public TotaleCostoDerivatoDaConfermare As Double

    End Structure
End Class
