' Declares the value types the web service exchanges, each marked for DataContractSerializer so
' only members tagged DataMember cross the wire. Orders, serial numbers and products are flat
' records. Search bundles lookup keys with an optional ScrewInfo tightening record, and Result
' wraps a success flag, text and code/value pairs for replies. ScrewInfo exposes its two DateTime
' fields only through string properties, so the wire carries round-trip text rather than the
' serializer's own date encoding. Being structures, all of these are copied on assignment, so
' changing a copy leaves the caller's value as it was.
Imports System.Runtime.Serialization
Imports PWKernel

#Region "Data Structures"

<DataContract()>
Public Structure [Order]
    <DataMember()> Public Property Key As Integer
    <DataMember()> Public Property Number As String
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property ProductDescription As String
    <DataMember()> Public Property ProductionLine As String
    <DataMember()> Public Property ProductionLineDescription As String
    <DataMember()> Public Property ProductionPhase As String
    <DataMember()> Public Property ProductionPhaseDescription As String
    <DataMember()> Public Property OrderDate As Integer
    <DataMember()> Public Property WarehouseCode As String
    <DataMember()> Public Property WarehouseDescription As String
    <DataMember()> Public Property Quantity As Decimal
    <DataMember()> Public Property QuantityProduced As Decimal
    <DataMember()> Public Property Program As Integer
    <DataMember()> Public Property ProgramOK As Integer
    <DataMember()> Public Property ProgramKO As Integer
End Structure
<DataContract()>
Public Structure SerialNumber
    <DataMember()> Public Property Key As Integer
    <DataMember()> Public Property DetectionKey As Integer
    <DataMember()> Public Property ProgramKey As Integer
    <DataMember()> Public Property PhaseKey As Integer
    <DataMember()> Public Property ProductionOrderKey As Integer
    <DataMember()> Public Property SerialNumber As String
    ''' <summary>
    ''' Typed with an enum from PWKernel, so the values sent follow that enum's members and both
    ''' sides must agree on them.
    ''' </summary>
    <DataMember()> Public Property SerialState As FunzioniOrdiniProduzione.StatoSerialiRilevazione
    <DataMember()> Public Property ErrorMessage As String
End Structure
<DataContract()>
Public Structure SerialNumberInformation
    <DataMember()> Public Property SerialNumber As String
    <DataMember()> Public Property SerialState As FunzioniControlloQualita.StatoSeriale
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property InternalLotCode As String
    <DataMember()> Public Property ExternalLotCode As String
End Structure
<DataContract()>
Public Structure Search
    <DataMember()> Public Property OrderKey As Integer
    <DataMember()> Public Property ProductionPhase As String
    <DataMember()> Public Property SerialNumber As String
    <DataMember()> Public Property DetectionKey As Integer
    <DataMember()> Public Property DiscardProduct As Boolean
    <DataMember()> Public Property DiscardNote As String
    ''' <summary>
    ''' Nullable because ScrewInfo is a structure; when a message omits it, HasValue is False
    ''' instead of holding a default-filled record.
    ''' </summary>
    <DataMember()> Public Property ScrewInfo As ScrewInfo?
End Structure
<DataContract()>
Public Structure MESConfig
    <DataMember()> Public Property TaskCode As String
    <DataMember()> Public Property IP As String
    <DataMember()> Public Property IP2 As String
    <DataMember()> Public Property Port As Integer
    <DataMember()> Public Property Port2 As Integer
    <DataMember()> Public Property ManualPassword As String
End Structure

<DataContract()>
Public Structure ScrewInfo
    ''' <summary>
    ''' Key Rilevazione
    ''' </summary>
    <DataMember()> Public Property DetectionKey As Integer
    ''' <summary>
    ''' DataMember applies to public fields as well as properties, so each of these fields is
    ''' serialized and its name is its wire name; renaming one changes the contract.
    ''' </summary>
    <DataMember()> Public revision As Integer
    <DataMember()> Public cellID As Integer
    <DataMember()> Public channelID As Integer
    <DataMember()> Public controllerName As String
    <DataMember()> Public iDCode As String
    <DataMember()> Public jobNumber As Integer
    <DataMember()> Public tighteningProgramNumber As Integer
    <DataMember()> Public oKCounterLimit As Integer
    <DataMember()> Public oKCounterValue As Integer
    <DataMember()> Public tighteningStatus As TighteningStatus
    <DataMember()> Public torqueStatus As TorqueStatus
    <DataMember()> Public angleStatus As AngleStatus
    <DataMember()> Public minTorqueLimit As Decimal
    <DataMember()> Public maxTorqueLimit As Decimal
    <DataMember()> Public targetTorque As Decimal
    <DataMember()> Public torque As Decimal
    <DataMember()> Public minAngleLimit As Decimal
    <DataMember()> Public maxAngleLimit As Decimal
    <DataMember()> Public targetAngle As Decimal
    <DataMember()> Public angle As Decimal
    ''' <summary>
    ''' Sent under the name timeStamp, so the wire name matches the plain field below. The getter
    ''' formats with "o", the round-trip pattern, which keeps all seven fractional digits and
    ''' appends Z for a UTC value, an offset for a local one and nothing for an unspecified one. A
    ''' field never set goes out as DateTime.MinValue.
    ''' </summary>
    <DataMember(Name:="timeStamp")> Public Property JSONtimeStamp As String
        Get
            Return timeStamp.ToString("o")
        End Get
        Set(ByVal value As String)
            ' DateTime.Parse throws on Nothing or unreadable text, which fails deserialization of
            ' the whole message. A string ending in Z is converted to local time, so a UTC value
            ' sent and read back arrives with Kind Local.
            timeStamp = DateTime.Parse(value)
        End Set
    End Property
    ''' <summary>
    ''' Holds the real value; it is not a DataMember, so it crosses the wire only through
    ''' JSONtimeStamp.
    ''' </summary>
    Public timeStamp As DateTime

    ''' <summary>
    ''' Same string wrapping as JSONtimeStamp, applied to lastChange, with the same parse rules on
    ''' input.
    ''' </summary>
    <DataMember(Name:="lastChange")> Public Property JSONlastChange As String
        Get
            Return lastChange.ToString("o")
        End Get
        Set(ByVal value As String)
            lastChange = DateTime.Parse(value)
        End Set
    End Property
    Public lastChange As DateTime

    <DataMember()> Public counterStatus As CounterStatus
    <DataMember()> Public tighteningID As Long
    <DataMember()> Public totalAngleStatus As AngleStatus
    <DataMember()> Public powerRedundancyStatus As PowerStatus
    <DataMember()> Public tighteningError As Long
    <DataMember()> Public minTotalAngleLimit As Decimal
    <DataMember()> Public maxTotalAngleLimit As Decimal
    <DataMember()> Public totalAngle As Decimal
    <DataMember()> Public minPowerRedundancy As Decimal
    <DataMember()> Public maxPowerRedundancy As Decimal
    <DataMember()> Public powerRedundancy As Decimal
    <DataMember()> Public syncID As Integer
    <DataMember()> Public serialNumber As String
    <DataMember()> Public tighteningProgramName As String
    <DataMember()> Public torqueUnit As TorqueUM
    <DataMember()> Public resultType As Integer
    <DataMember()> Public iDCode2 As String
    <DataMember()> Public iDCode3 As String
    <DataMember()> Public productCode As String
End Structure

<DataContract()>
Public Structure Temp
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property SerialNumber As String
    <DataMember()> Public Property PhaseCode As String
End Structure

<DataContract()>
Public Structure Result
    <DataMember()> Public Property Success As Boolean
    <DataMember()> Public Property StrResult As String
    <DataMember()> Public Property StrError As String
    ''' <summary>
    ''' In a new Result this list is Nothing, so code building a reply must create it before adding
    ''' pairs.
    ''' </summary>
    <DataMember()> Public Property ResultList As List(Of CodeValue)
End Structure

Public Structure CodeValue
    <DataMember()> Public Property Code As String
    <DataMember()> Public Property Value As String
End Structure

<DataContract()>
Public Structure Product
    <DataMember()> Public Property Code As String
    <DataMember()> Public Property Description As String
End Structure

#End Region
