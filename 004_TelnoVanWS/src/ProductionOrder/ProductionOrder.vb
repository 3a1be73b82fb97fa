' Defines the data contracts for production orders. These are an order with its product, line,
' phase, warehouse and quantities; a serial number recorded against an order, program and phase;
' and the quality-control view of a serial with its lots. The types only hold values and do not
' refer to one another.
Namespace ProductionOrder

    <Runtime.Serialization.DataContract>
    Public Structure Order

#Region "Properties"

        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property Number As String
        <Runtime.Serialization.DataMember> Public Property ProductCode As String
        <Runtime.Serialization.DataMember> Public Property ProductDescription As String
        <Runtime.Serialization.DataMember> Public Property ProductionLine As String
        <Runtime.Serialization.DataMember> Public Property ProductionLineDescription As String
        <Runtime.Serialization.DataMember> Public Property ProductionPhase As String
        <Runtime.Serialization.DataMember> Public Property ProductionPhaseDescription As String
        ''' <summary>
        ''' Held as an Integer rather than a Date, so any conversion to a calendar date is left to
        ''' the code that fills or reads it.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property OrderDate As Integer
        <Runtime.Serialization.DataMember> Public Property WarehouseCode As String
        <Runtime.Serialization.DataMember> Public Property WarehouseDescription As String
        ''' <summary>
        ''' Both quantities are Decimal so fractional amounts pass without rounding; nothing here
        ''' keeps QuantityProduced within Quantity.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property Quantity As Decimal
        <Runtime.Serialization.DataMember> Public Property QuantityProduced As Decimal
        <Runtime.Serialization.DataMember> Public Property Program As Integer
        <Runtime.Serialization.DataMember> Public Property ProgramOK As Integer
        <Runtime.Serialization.DataMember> Public Property ProgramKO As Integer

#End Region

    End Structure

    <Runtime.Serialization.DataContract>
    Public Structure SerialNumber

#Region "Properties"

        ''' <summary>
        ''' As a structure, a SerialNumber received without some of these members gets 0 for the
        ''' missing keys and Nothing for the missing strings.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property DetectionKey As Integer
        <Runtime.Serialization.DataMember> Public Property ProgramKey As Integer
        <Runtime.Serialization.DataMember> Public Property PhaseKey As Integer
        <Runtime.Serialization.DataMember> Public Property ProductionOrderKey As Integer
        <Runtime.Serialization.DataMember> Public Property SerialNumber As String
        ''' <summary>
        ''' This state uses the production-order enum. It is a different type from the
        ''' quality-control StatoSeriale used by SerialNumberInformation, so the two cannot be
        ''' assigned to each other without a mapping.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property SerialState As PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione
        <Runtime.Serialization.DataMember> Public Property ErrorMessage As String

#End Region

    End Structure

    <Runtime.Serialization.DataContract>
    Public Structure SerialNumberInformation

        <Runtime.Serialization.DataMember> Public Property SerialNumber As String
        ''' <summary>
        ''' Quality-control state of the serial, typed separately from SerialNumber.SerialState
        ''' above.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property SerialState As PWKernel.FunzioniControlloQualita.StatoSeriale
        <Runtime.Serialization.DataMember> Public Property ProductCode As String
        <Runtime.Serialization.DataMember> Public Property InternalLotCode As String
        <Runtime.Serialization.DataMember> Public Property ExternalLotCode As String

    End Structure

End Namespace
