' Defines TestataCommessa, a value record for one commessa header. It holds code and revision,
' dates kept as Integer, enabling flags with planned dates, revenue and margin figures, and cost
' totals split into own, derived, additional and to-be-confirmed amounts. Nothing here computes a
' total from its parts, so each holds whatever is assigned.
Partial Public Class FunzioniCommessa
    ''' <summary>
    ''' Contiene le informazioni della commessa.
    ''' </summary>
    Public Structure TestataCommessa
        Public Codice As String
        Public Revisione As Integer
        Public Descrizione As String
        Public TipoElemento As String
        Public CodiceElemento As String
        Public TipoCommessa As String
        ''' <summary>
        ''' Inside this structure, TipoProdotto names this String field, so code here reaches the
        ''' enum of the same name only as FunzioniCommessa.TipoProdotto.
        ''' </summary>
        Public TipoProdotto As String
        Public RiferimentoOrdineCliente As String
        Public GuadagnoPrevisto As Double
        Public DataConsegna As Integer
        Public Avanzamento As AvanzamentoCommessa
        Public DataApertura As Integer
        Public DataChiusura As Integer
        Public AllineamentoDistinta As Boolean
        Public AbilitaMontaggio As Boolean
        Public DataInizioMontaggioPrevista As Integer
        Public DataFineMontaggioPrevista As Integer
        Public AbilitaProgettazione As Boolean
        Public DataInizioProgettazionePrevista As Integer
        Public DataFineProgettazionePrevista As Integer
        Public AbilitaStoccaggio As Boolean
        Public ComponentiDaEliminare As Boolean

        Public RicavoEffettivo As Double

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
        Public TotaleCostiAggiuntivi As Decimal
        ''' <summary>
        ''' These DaConfermare amounts are Double, unlike the Decimal costs above, so a sum of both
        ''' is a Double.
        ''' </summary>
        Public CostoAcquistiDaConfermare As Double
        Public CostoContoLavoroDaConfermare As Double
        Public TotaleCostoProprioDaConfermare As Double
        Public CostoDerivatoAcquistiDaConfermare As Double
        Public CostoDerivatoContoLavoroDaConfermare As Double
        Public TotaleCostoDerivatoDaConfermare As Double
        Public CostiPuntuali As Boolean

        Public PercorsoSharepoint As String
    End Structure
End Class
