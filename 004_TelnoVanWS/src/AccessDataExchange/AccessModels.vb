' Defines the data-contract structures the service exchanges: access devices, their card and
' access-point configuration, device users with per-user error lists, batches of device log
' events, job and parameter records, push notifications and visitor registrations. The types hold
' no logic and are linked only by nesting. AccessDeviceUser holds an AccessDeviceConf, which holds
' AccessPoint items, and RispostaEvents holds LogEvento items that each carry one LogParam.
' Because every type is a Structure, a nested member read through a property is a copy, and List
' members stay Nothing until they are assigned.
Imports System.Runtime.Serialization
Imports PWKernel

Namespace AccessDataExchange

    ''' <summary>
    ''' Struttura che rappresenta un dispositivo (un varco)
    ''' </summary>
    <DataContract()>
    Public Structure AccessDevice
        ''' <summary>
        ''' No DataMember gives a Name, so each wire name is the property name exactly as written,
        ''' and renaming a property changes the contract clients see.
        ''' </summary>
        <DataMember()>
        Public Property Code As String
        <DataMember()>
        Public Property Description As String
        <DataMember()>
        Public Property IPAddress As String
        <DataMember()>
        Public Property DeviceState As FunzioniGestioneAccessiHR.StatoDispositivo
        <DataMember()>
        Public Property SerialNumber As String
        <DataMember()>
        Public Property MacAddress As String
    End Structure

    ''' <summary>
    ''' The explicit contract name Access identifies this type when it is serialized, so renaming
    ''' the structure leaves that contract name unchanged.
    ''' </summary>
    <DataContract(Name:="Access")>
    Public Structure AccessDeviceConf
        <DataMember()>
        Public Property card As List(Of String)
        <DataMember()>
        Public Property accessPoints As List(Of AccessPoint)
    End Structure

    <DataContract()>
    Public Structure AccessPoint
        <DataMember()>
        Public Property enabled As Boolean
        <DataMember()>
        Public Property profiles As String
    End Structure

    ''' <summary>
    ''' The contract is named User rather than after the structure, so renaming the structure keeps
    ''' the same contract name.
    ''' </summary>
    <DataContract(Name:="User")>
    Public Structure AccessDeviceUser
        <DataMember()>
        Public Property uuid As String
        <DataMember()>
        Public Property name As String
        <DataMember()>
        Public Property email As String
        <DataMember()>
        Public Property access As AccessDeviceConf
        <DataMember()>
        Public Property errors As List(Of [Error])
    End Structure

    ''' <summary>
    ''' The brackets only escape the keyword, so the type is named Error and its members serialize
    ''' as code and description.
    ''' </summary>
    <DataContract()>
    Public Structure [Error]
        <DataMember()>
        Public Property code As String
        <DataMember()>
        Public Property description As String
    End Structure

    <DataContract()>
    Public Structure RispostaEvents
        <DataMember()>
        Public Property events As List(Of LogEvento)
        <DataMember()>
        Public Property deviceCode As String
    End Structure

    <DataContract()>
    Public Structure LogEvento
        <DataMember()>
        Public Property id As Long
        <DataMember()>
        Public Property tzShift As Long
        <DataMember()>
        Public Property utcTime As Long
        <DataMember()>
        Public Property upTime As Long
        <DataMember()>
        Public Property [event] As String
        <DataMember()>
        Public Property params As LogParam
    End Structure

    <DataContract()>
    Public Structure LogParam
        <DataMember()>
        Public Property ap As Long
        <DataMember()>
        Public Property session As Long
        <DataMember()>
        Public Property name As String
        <DataMember()>
        Public Property uuid As String
        <DataMember()>
        Public Property uid As String
    End Structure

    <DataContract()>
    Public Structure PegasoParameters

        ''' <summary>
        ''' Codice parametro Pegaso
        ''' </summary>
        <DataMember()>
        Public Property code As String

        ''' <summary>
        ''' Valore del parametro pegaso
        ''' </summary>
        <DataMember()>
        Public Property value As Object

    End Structure
    ''' <summary>
    ''' Struttura contenente le informazioni relative ad un Job di Pegaso
    ''' </summary>
    <DataContract()>
    Public Structure PegasoJob

        ''' <summary>
        ''' Chiave della tabella clrPegasoTaskList
        ''' </summary>
        <DataMember()>
        Public Property taskKey As String

        ''' <summary>
        ''' Stato del job
        ''' </summary>
        <DataMember()>
        Public Property jobState As FunzioniPegasoWeb.jobsState


    End Structure
    ''' <summary>
    ''' users carries all recipients in a single String, not a list.
    ''' </summary>
    <DataContract()>
    Public Structure Notify

        ''' <summary>
        ''' Titolo della notifica
        ''' </summary>
        <DataMember()>
        Public Property title As String

        ''' <summary>
        ''' Contenuto della Push
        ''' </summary>
        <DataMember()>
        Public Property body As String

        ''' <summary>
        ''' Utenti ai quali inviare la notifica (Solo gli utenti di Pegaso non contatti)
        ''' </summary>
        <DataMember()>
        Public Property users As String

    End Structure

    <DataContract()>
    Public Structure VisitorData
        <DataMember()>
        Public Property Code As String
        <DataMember()>
        Public Property RegisterKey As Integer
        <DataMember()>
        Public Property BadgeCode As String
        <DataMember()>
        Public Property Message As String
        <DataMember()>
        Public Property SecondMessage As String
        <DataMember()>
        Public Property MessageReturnBadge As String
        ''' <summary>
        ''' VisitorEntry is a Structure, so VisitorData always holds one. When it is unset, its
        ''' strings are Nothing and DateFrom and DateTo are 0.
        ''' </summary>
        <DataMember()>
        Public Property VisitorEntry As VisitorEntry
    End Structure

    <DataContract()>
    Public Structure VisitorEntry
        <DataMember()>
        Public Property Name As String
        <DataMember()>
        Public Property Surname As String
        <DataMember()>
        Public Property Company As String
        <DataMember()>
        Public Property DateFrom As Integer
        <DataMember()>
        Public Property DateTo As Integer
        ''' <summary>
        ''' The name is used as spelled here, and that spelling is also the member name clients must
        ''' send.
        ''' </summary>
        <DataMember()>
        Public Property ConctactPerson As String
        <DataMember()>
        Public Property Reason As String
    End Structure
End Namespace
