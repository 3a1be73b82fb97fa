Imports System.Data.SqlClient
Imports System.Net.Http.Formatting
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports TelnoVanWS.ProductionOrder

Namespace ProductionOrder

    ''' <summary>
    ''' A value type, so unset members default to 0, False or Nothing rather than being absent.
    ''' </summary>
    <DataContract>
    Public Structure Search
        <DataMember>
        Public Property OrderKey() As Integer
        <DataMember>
        Public Property ProductionPhase() As String
        <DataMember>
        Public Property SerialNumber() As String
        <DataMember>
        Public Property DetectionKey() As Integer
        <DataMember>
        Public Property DiscardProduct() As Boolean
        <DataMember>
        Public Property DiscardNote() As String
        ''' <summary>
        ''' Nullable so a search can carry no tightening result at all. Check HasValue before using
        ''' Value.
        ''' </summary>
        <DataMember>
        Public Property ScrewInfo() As ScrewInfo?
    End Structure

    ''' <summary>
    ''' Port and Port2 are plain integers, and no range is enforced here.
    ''' </summary>
    <DataContract>
    Public Structure MESConfig
        <DataMember>
        Public Property TaskCode() As String
        <DataMember>
        Public Property IP() As String
        <DataMember>
        Public Property IP2() As String
        <DataMember>
        Public Property Port() As Integer
        <DataMember>
        Public Property Port2() As Integer
        <DataMember>
        Public Property ManualPassword() As String
    End Structure


    ''' <summary>
    ''' A value type, so each assignment or pass copies all tightening data. Unset numeric members
    ''' read as zero, not as missing.
    ''' </summary>
    <DataContract>
    Public Structure ScrewInfo
        <DataMember>
        Public Property DetectionKey() As Integer
        ''' <summary>
        ''' Public fields serialize under their camelCase names, while the properties use
        ''' PascalCase. The names as written are the wire names.
        ''' </summary>
        <DataMember>
        Public revision As Integer ' revision
        <DataMember>
        Public cellID As Integer ' cell id of the workstation
        <DataMember>
        Public channelID As Integer ' channel of the attached tool
        <DataMember>
        Public controllerName As String ' controller name, indicative of the channelID
        <DataMember>
        Public iDCode As String ' code scanned prior to tightening (often the product serial number)
        <DataMember>
        Public jobNumber As Integer ' job number that defines which tightenings to do
        <DataMember>
        Public tighteningProgramNumber As Integer ' the program used in the controller
        <DataMember>
        Public oKCounterLimit As Integer ' the number of times to repeat a program
        <DataMember>
        Public oKCounterValue As Integer ' progress toward completion when repeated tightenings are required
        <DataMember>
        Public tighteningStatus As TighteningStatus ' torque/angle check pass or fail
        <DataMember>
        Public torqueStatus As TorqueStatus ' high, low, or in control
        <DataMember>
        Public angleStatus As AngleStatus ' high, low, or in control
        <DataMember>
        Public minTorqueLimit As Decimal ' lower torque limit parameter value
        <DataMember>
        Public maxTorqueLimit As Decimal ' upper torque limit parameter value
        <DataMember>
        Public targetTorque As Decimal ' desired target value
        <DataMember>
        Public torque As Decimal ' result of tightening
        <DataMember>
        Public minAngleLimit As Decimal ' lower angle limit parameter value
        <DataMember>
        Public maxAngleLimit As Decimal ' upper angle limit parameter value
        <DataMember>
        Public targetAngle As Decimal ' desired target angle
        <DataMember>
        Public angle As Decimal ' result of tightening
        ''' <summary>
        ''' Not serialized directly; JSONtimeStamp reads and writes this field.
        ''' </summary>
        Public timeStamp As DateTime ' time of the tightening result
        Public lastChange As DateTime ' last time any member of this structure changed
        <DataMember>
        Public counterStatus As CounterStatus ' status of the repeated tightening count
        <DataMember>
        Public tighteningID As Int64 ' tightening transaction id
        <DataMember>
        Public totalAngleStatus As AngleStatus ' total angle status
        <DataMember>
        Public powerRedundancyStatus As PowerStatus ' power redundancy status
        <DataMember>
        Public tighteningError As Int64 ' errors reported by the controller
        <DataMember>
        Public minTotalAngleLimit As Decimal ' lower total angle limit
        <DataMember>
        Public maxTotalAngleLimit As Decimal ' upper total angle limit
        <DataMember>
        Public totalAngle As Decimal ' actual total angle
        <DataMember>
        Public minPowerRedundancy As Decimal ' power redundancy lower limit
        <DataMember>
        Public maxPowerRedundancy As Decimal ' power redundancy upper limit
        <DataMember>
        Public powerRedundancy As Decimal ' power redundancy result
        <DataMember>
        Public syncID As Integer ' sync id
        <DataMember>
        Public serialNumber As String ' serial number
        <DataMember>
        Public tighteningProgramName As String ' name of the tightening program
        <DataMember>
        Public torqueUnit As TorqueUM ' torque unit of measure
        <DataMember>
        Public resultType As Integer ' result type
        <DataMember>
        Public iDCode2 As String ' second id code
        <DataMember>
        Public iDCode3 As String ' third id code
        <DataMember>
        Public productCode As String ' product code

        ''' <summary>
        ''' The timeStamp field has no DataMember, so this string property carries it on the wire
        ''' under the same name "timeStamp". Renaming either one changes the contract.
        ''' </summary>
        <DataMember(Name:="timeStamp")>
        Public Property JSONtimeStamp As String
            Get
                ' The "o" round-trip format keeps the fractional seconds and the Kind: Z for Utc,
                ' an offset for Local, nothing for Unspecified. An unset value goes out as
                ' DateTime.MinValue.
                Return timeStamp.ToString("o")
            End Get
            Set(value As String)
                ' Throws on null or unparsable text, and the whole message then fails to
                ' deserialize. A value ending in Z or carrying an offset comes back converted to
                ' local time.
                timeStamp = DateTime.Parse(value)
            End Set
        End Property

        ''' <summary>
        ''' Same scheme as JSONtimeStamp: the field stays unserialized and this property carries it
        ''' as "lastChange".
        ''' </summary>
        <DataMember(Name:="lastChange")>
        Public Property JSONlastChange As String
            Get
                Return lastChange.ToString("o")
            End Get
            Set(value As String)
                lastChange = DateTime.Parse(value)
            End Set
        End Property
    End Structure

    <DataContract>
    Public Structure Temp

        <DataMember>
        Public Property ProductCode() As String

        <DataMember>
        Public Property SerialNumber() As String


        <DataMember>
        Public Property PhaseCode() As String

    End Structure

End Namespace

Namespace Warehouse

    <DataContract()>
    Public Structure Result
        ''' <summary>
        ''' Success : FALSO caso di errore, TRUE caso di successo
        ''' </summary>
        <DataMember()>
        Public Property Success As Boolean
        <DataMember()>
        Public Property StrResult As String
        <DataMember()>
        Public Property StrError As String
        ''' <summary>
        ''' Not initialized here, so a default Result has Nothing for this list.
        ''' </summary>
        <DataMember()>
        Public Property ResultList As List(Of CodeValue)
    End Structure

    Public Structure CodeValue
        <DataMember()>
        Public Property Code As String
        <DataMember()>
        Public Property Value As String
    End Structure

    <DataContract()>
    Public Structure Product
        <DataMember()>
        Public Property Code As String
        <DataMember()>
        Public Property Description As String
    End Structure

    <DataContract()>
    Public Structure Entity
        <DataMember()>
        Public Property Code As String
        <DataMember()>
        Public Property BusinessName As String
        <DataMember()>
        Public Property Type As String
    End Structure

End Namespace
