' Data contracts for generic portal operations. Most structures carry the integer key of the
' target record plus the arguments of one action: assign, involve, comment, change state, change
' approval or change planned dates. Notification also carries a list of keys. ArgumentCount
' returns per-argument totals and OperazioneToken carries only a token.
Imports Newtonsoft.Json
Imports TelnoVan.SelnovanPortals
Imports System.Runtime.Caching
Imports PWKernel

Namespace SelnovanPortals

#Region "Operazioni Generiche"

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure ArgumentCount
        <System.Runtime.Serialization.DataMember()> Public argument As PegasoPortals.Argomento
        <System.Runtime.Serialization.DataMember()> Public count As Integer
        ''' <summary>
        ''' count and assignedToYou are separate integers; both read as 0 when absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public assignedToYou As Integer
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneAssegna
        ''' <summary>
        ''' key is an Integer, so a request that omits it deserializes as 0 rather than failing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        <System.Runtime.Serialization.DataMember()> Public assignedUser As String
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneNotifica
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        <System.Runtime.Serialization.DataMember()> Public originProgram As String
        ''' <summary>
        ''' keys is a reference type inside a structure, so copying the structure shares the list,
        ''' and an unset value is Nothing rather than an empty list.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public keys As List(Of Integer)
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneCoinvolgi
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        <System.Runtime.Serialization.DataMember()> Public involvedUser As String
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneCommenta
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        <System.Runtime.Serialization.DataMember()> Public comment As String
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneToken
        <System.Runtime.Serialization.DataMember()> Public token As String
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneCambiaStato
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        ''' <summary>
        ''' statusCode is passed as a string code, not as a number.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public statusCode As String
        <System.Runtime.Serialization.DataMember()> Public comment As String
    End Structure

    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneCambiaApprovazione
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        ''' <summary>
        ''' approved is a Boolean, so this contract can express only approved or not approved; the
        ''' Pending value of ApprovedState has no representation here.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public approved As Boolean
        <System.Runtime.Serialization.DataMember()> Public comment As String
    End Structure
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Structure OperazioneCambiaDatePrevista
        <System.Runtime.Serialization.DataMember()> Public key As Integer
        ''' <summary>
        ''' startDate and endDate travel as strings, so their format and parsing are up to the
        ''' receiving code, and nothing in this structure checks that start precedes end.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public startDate As String
        <System.Runtime.Serialization.DataMember()> Public endDate As String
    End Structure

#End Region

End Namespace
