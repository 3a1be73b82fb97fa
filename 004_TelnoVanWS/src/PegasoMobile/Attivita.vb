' Converts ticket activities into a serializable structure for the mobile client. User and group
' codes are resolved through the caller's dictionaries. An assignee is filled only for assignment
' activities, a new state only for the listed state-change types, and a new priority only for
' priority activities. CreaListaAttivita maps a whole list with the same dictionaries.
Imports System.Runtime.Serialization

Namespace PegasoMobile
<DataContract>
Public Structure Attivita
    <DataMember> Dim user As Utente
    <DataMember> Dim [date] As String
    <DataMember> Dim note As String
    <DataMember> Dim type As Integer
    <DataMember> Dim hasAttachment As Boolean
    <DataMember> Dim assignedUser As Utente
    <DataMember> Dim assignedGroup As Gruppo
    <DataMember> Dim newState As Stato
    <DataMember> Dim newPriority As Integer?
    ''' <summary>The activity types that carry a new ticket state.</summary>
    Public Shared ReadOnly TipiAttivitaCambioStato As New List(Of PWKernel.FunzioniTicket.TipoAttivita) From {
        PWKernel.FunzioniTicket.TipoAttivita.TicketChiusura, PWKernel.FunzioniTicket.TipoAttivita.TicketCambioStato, PWKernel.FunzioniTicket.TipoAttivita.TicketChiusuraVisionata}

    Sub New(ObjAttivita As PWKernel.FunzioniTicket.AttivitaTicket, DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente), DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo))
        ' A blank code or one missing from DizUtenti gives a null user instead of a
        ' KeyNotFoundException. DizUtenti must not be Nothing when the code is non-blank, since
        ' ContainsKey is called on it.
        user = If(ObjAttivita.Utente <> "" AndAlso DizUtenti.ContainsKey(ObjAttivita.Utente), New Utente(DizUtenti(ObjAttivita.Utente)), Nothing)
        ' Invariant culture keeps the text format independent of the server's culture.
        [date] = ObjAttivita.Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        note = ObjAttivita.Nota
        ' The client receives the enum's numeric value.
        type = CType(ObjAttivita.Tipo, Integer)
        ' An attachment key of zero or less means no attachment.
        hasAttachment = (ObjAttivita.ChiaveAllegato > 0)
        assignedUser = Nothing
        ' An assigned user or group is read only for assignment activities; for any other type
        ' both stay null even if the codes are set.
        If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.Assegnamento AndAlso ObjAttivita.UtenteAssegnato <> "" AndAlso DizUtenti.ContainsKey(ObjAttivita.UtenteAssegnato) Then
            assignedUser = New Utente(DizUtenti(ObjAttivita.UtenteAssegnato))
        End If
        assignedGroup = Nothing
        If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.Assegnamento AndAlso ObjAttivita.GruppoAssegnato <> "" AndAlso DizGruppi.ContainsKey(ObjAttivita.GruppoAssegnato) Then
            assignedGroup = New Gruppo(DizGruppi(ObjAttivita.GruppoAssegnato))
        End If
        newState = Nothing
        ' A new state is sent only for activity types listed in
        ' TipiAttivitaCambioStato, and only when the ticket state has a code.
        If ObjAttivita.StatoTicket.Codice <> "" AndAlso TipiAttivitaCambioStato.Contains(ObjAttivita.Tipo) Then
            newState = New Stato(ObjAttivita.StatoTicket)
        End If
        newPriority = Nothing
        ' Any activity type other than a priority change sends newPriority as null.
        If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.Priorità Then
            newPriority = ObjAttivita.Priorita
        End If
    End Sub

    Public Shared Function CreaListaAttivita(ListaAttivita As List(Of PWKernel.FunzioniTicket.AttivitaTicket), DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente), DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)) As List(Of Attivita)
        ' A null or empty input returns Nothing, not an empty list, so the client receives null.
        Dim resultAttivita As List(Of Attivita) = Nothing
        If ListaAttivita IsNot Nothing AndAlso ListaAttivita.Count > 0 Then
            resultAttivita = New List(Of Attivita)
            For Each objAttivita In ListaAttivita
                resultAttivita.Add(New Attivita(objAttivita, DizUtenti, DizGruppi))
            Next
        End If
        Return resultAttivita
    End Function

End Structure
End Namespace
