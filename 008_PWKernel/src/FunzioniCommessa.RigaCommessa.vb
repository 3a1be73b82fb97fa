Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' This is a value type. A row taken from a collection is a copy, so changed fields must be
    ''' stored back into the collection.
    ''' </summary>
    Public Structure RigaCommessa
        Public PWData As DateTime
        Public PWUtente As String
        Public PWProgramma As String

        ''' <summary>
        ''' Chiave is 0 in a new value, so this field alone cannot tell key 0 apart from an unset
        ''' key.
        ''' </summary>
        Public Chiave As Integer
        Public CodiceCommessa As String
        Public CodiceProdotto As String
        Public Quantita As Double
        Public DescrizioneProdotto As String
        Public UnitaMisura As String
        Public Materiale As String
        Public Marca As String
        Public Dimensioni As String
        Public CodiceCommerciale As String
        Public Obsoleto As Boolean
        Public NecessariaEliminazione As Boolean
        Public Stampato As Boolean
        Public FigliStampati As Boolean
        Public PresenzaFigli As Boolean
        Public Livello As Integer
        Public CodiceCompleto As String

        ''' <summary>
        ''' Quantità in commessa.
        ''' </summary>
        Public QuantitaInCommessa As Double

        ''' <summary>
        ''' Quantità in ordine di acquisto.
        ''' </summary>
        Public QuantitaInOrdineAcquisto As Double

        ''' <summary>
        ''' Quantità in ordine di conto lavoro.
        ''' </summary>
        Public QuantitaInOrdineContoLavoro As Double

        ''' <summary>
        ''' Quantità in allestimento.
        ''' </summary>
        Public QuantitaInAllestimento

        ''' <summary>
        ''' Quantità in lavorazione.
        ''' </summary>
        Public QuantitaInLavorazione As Double

        ''' <summary>
        ''' Quantità impegnata per conto lavoro.
        ''' </summary>
        Public QuantitaImpegnataPerContoLavoro As Double

        ''' <summary>
        ''' Quantità impegnata per produzione.
        ''' </summary>
        Public QuantitaImpegnataPerProduzione As Double

        ''' <summary>
        ''' Quantità in corso d'ordine d'acquisto.
        ''' </summary>
        Public QuantitaInOrdineAcquistoInTransito As Double

        ''' <summary>
        ''' Quantità in corso d'ordine di conto lavoro.
        ''' </summary>
        Public QuantitaInOrdineContoLavoroInTransito As Double

        ''' <summary>
        ''' Quantità utilizzata.
        ''' </summary>
        Public QuantitaUtilizzata As Double

        ''' <summary>
        ''' Data di consegna
        ''' </summary>
        Public DataConsegna As Integer

        ''' <summary>
        ''' Chiave dell'ordine.
        ''' </summary>
        Public ChiaveOrdine As Integer

        ''' <summary>
        ''' Tipo dell'ordine
        ''' </summary>
        Public TipoOrdine As TelnoVan.TelnoVan.TipoOrdine

        ''' <summary>
        ''' Numero dell'ordine
        ''' </summary>
        Public NumeroOrdine As String

        ''' <summary>
        ''' Data dell'ordine.
        ''' </summary>
        Public DataOrdine As Integer

        ''' <summary>
        ''' Codice Fornitore
        ''' </summary>
        Public CodiceFornitore As String

        ''' <summary>
        ''' Descrizione Fornitore
        ''' </summary>
        Public DescrizioneFornitore As String


        ''' <summary>
        ''' All costs here are Double, while the same-named fields in TestataCommessa and
        ''' DettaglioRigaCommessa are Decimal. Converting with CDec throws OverflowException for
        ''' values beyond the Decimal range or for NaN and infinity. Converting Decimal to Double
        ''' can lose digits beyond about 15 significant figures.
        ''' </summary>
        Public CostoAcquisti As Double
        Public CostoContoLavoro As Double
        Public CostoProduzione As Double
        Public CostoMateriale As Double
        Public TotaleCostoProprio As Double
        Public CostoDerivatoAcquisti As Double
        Public CostoDerivatoContoLavoro As Double
        Public CostoDerivatoProduzione As Double
        Public CostoDerivatoMateriale As Double
        Public TotaleCostoDerivato As Double
        Public CostoAcquistiDaConfermare As Double
        Public CostoContoLavoroDaConfermare As Double
        Public TotaleCostoProprioDaConfermare As Double
        Public CostoDerivatoAcquistiDaConfermare As Double
        Public CostoDerivatoContoLavoroDaConfermare As Double
        Public TotaleCostoDerivatoDaConfermare As Double
    End Structure

End Class
