' Defines the serializable shapes for project data and for the mobile operations that act on a
' project. Progetto nests further Progetto objects through tasks, so a project arrives as a tree.
' Each Operazione structure is a request payload naming its target by key plus the fields one
' operation needs.
Imports System.Runtime.Serialization

<DataContract()>
Public Class Progetto
    <DataMember()> Public key As Integer
    <DataMember()> Public parentKey As Integer
    <DataMember()> Public parentObject As String
    <DataMember()> Public number As String
    ''' <summary>
    ''' Brackets escape the reserved word Object, so both the member and its serialized name are
    ''' object.
    ''' </summary>
    <DataMember()> Public [object] As String
    <DataMember()> Public description As String
    <DataMember()> Public argument As Argomento
    <DataMember()> Public type As Tipologia
    <DataMember()> Public priority As Integer
    <DataMember()> Public assignedUser As Utente
    <DataMember()> Public assignedGroup As Gruppo
    <DataMember()> Public involvedUsers As List(Of Utente)
    <DataMember()> Public state As Stato
    <DataMember()> Public creationUser As Utente
    ''' <summary>
    ''' Dates are mixed: creationDate, openedSince and workedHours travel as strings, while expected
    ''' and actual start and end are integers.
    ''' </summary>
    <DataMember()> Public creationDate As String
    <DataMember()> Public expectedStart As Integer
    <DataMember()> Public expectedEnd As Integer
    <DataMember()> Public actualStart As Integer
    <DataMember()> Public actualEnd As Integer
    <DataMember()> Public isClosed As Boolean
    <DataMember()> Public closingUser As Utente
    <DataMember()> Public openedSince As String
    <DataMember()> Public workedHours As String
    <DataMember()> Public activities As List(Of Attivita)
    ''' <summary>
    ''' nrOfTasks is a separate member from tasks and nothing here keeps it equal to the list's
    ''' length.
    ''' </summary>
    <DataMember()> Public nrOfTasks As Integer
    <DataMember()> Public tasks As List(Of Progetto)
    <DataMember()> Public approvalState As PWKernel.FunzioniTicket.approvazioneProject
    <DataMember()> Public nrOfAttachments As Integer
End Class


<DataContract()>
Public Structure OperazioneToken
    <DataMember()> Public token As String
End Structure

<DataContract()>
Public Structure OperazioneCommenta
    <DataMember()> Public key As Integer
    <DataMember()> Public comment As String
End Structure

<DataContract()>
Public Structure OperazioneAssegna
    <DataMember()> Public key As Integer
    ''' <summary>
    ''' Users travel as strings in these payloads, unlike the Utente objects inside Progetto.
    ''' </summary>
    <DataMember()> Public assignedUser As String
End Structure
<DataContract()>
Public Structure OperazioneCoinvolgi
    <DataMember()> Public key As Integer
    <DataMember()> Public involvedUser As String
End Structure
<DataContract()>
Public Structure OperazioneCambiaApprovazione
    <DataMember()> Public key As Integer
    <DataMember()> Public approved As Boolean
    <DataMember()> Public comment As String
End Structure
<DataContract()>
Public Structure OperazioneCambiaDatePrevista
    <DataMember()> Public key As Integer
    <DataMember()> Public startDate As String
    <DataMember()> Public endDate As String
End Structure
<DataContract()>
Public Structure OperazioneCambiaStato
    <DataMember()> Public key As Integer
    <DataMember()> Public statusCode As String
    <DataMember()> Public comment As String
End Structure
<DataContract()>
Public Structure OperazioneNotifica
    <DataMember()> Public key As Integer
    <DataMember()> Public originProgram As String
    <DataMember()> Public keys As List(Of Integer)
End Structure

''' <summary>
''' Friend and without DataContract, so it stays out of the service contract; values run 0 to 5 in
''' declaration order, so reordering members renumbers them.
''' </summary>
Friend Enum OperazioniMobile As Integer
    Commenta
    Assegna
    CambiaStato
    Coinvolgi
    Approvazione
    CambioDate
End Enum
