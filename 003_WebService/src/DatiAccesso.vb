''' <summary>
''' Holds the stored records of the access flow: a user, a device and an access request, each built
''' from the current DataRow of an enumerator. Only Current is read, so the caller must already have
''' moved the enumerator onto a row. Date columns that may be NULL fall back to the default Date
''' value, while every other column is converted directly, so a NULL there throws. CheckAggiorna
''' compares the stored user or device with the names, or the model and brand, of an incoming
''' AccessRequest.
''' </summary>
Public Class MobileUser
    Public email As String
    Public nome As String
    Public cognome As String
    Public dataRichiesta As Date
    Public token As String
    Public salt As Integer
    Public verificato As Boolean
    Public dataVerifica As Date
    Public tentativi As Integer
    Public bloccato As Boolean
    Public dataCreazione As Date

    Public Sub New()

    End Sub

    Public Sub New(RigheDati As IEnumerator(Of DataRow))
        email = RigheDati.Current("EMAIL")
        nome = RigheDati.Current("NOME")
        cognome = RigheDati.Current("COGNOME")
        ' Reset to the default Date first, so a NULL DATARICHIESTA leaves it there instead of
        ' failing the conversion.
        dataRichiesta = Nothing
        If Not RigheDati.Current("DATARICHIESTA") Is DBNull.Value Then dataRichiesta = RigheDati.Current("DATARICHIESTA")
        token = RigheDati.Current("TOKEN")
        salt = RigheDati.Current("SALT")
        verificato = RigheDati.Current("VERIFICATO")
        dataVerifica = Nothing
        If Not RigheDati.Current("DATAVERIFICA") Is DBNull.Value Then dataVerifica = RigheDati.Current("DATAVERIFICA")
        tentativi = RigheDati.Current("TENTATIVI")
        bloccato = RigheDati.Current("BLOCCATO")
        dataCreazione = Nothing
        If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then dataCreazione = RigheDati.Current("DATACREAZIONE")
    End Sub

    ''' <summary>
    ''' Returns True only when both nome and cognome differ from the request, ignoring case; if
    ''' either one matches, it returns False.
    ''' </summary>
    Public Function CheckAggiorna(accessData As AccessRequest) As Boolean
        Return Not (nome.Equals(accessData.name, StringComparison.InvariantCultureIgnoreCase) OrElse cognome.Equals(accessData.surname, StringComparison.InvariantCultureIgnoreCase))
    End Function
End Class

Public Class MobileDevice
    Public id As String
    Public modello As String
    Public brand As String
    Public tentativi As Integer
    Public bloccato As Boolean
    Public dataCreazione As Date

    Public Sub New()

    End Sub

    Public Sub New(RigheDati As IEnumerator(Of DataRow))
        id = RigheDati.Current("ID")
        modello = RigheDati.Current("MODELLO")
        brand = RigheDati.Current("BRAND")
        tentativi = RigheDati.Current("TENTATIVI")
        bloccato = RigheDati.Current("BLOCCATO")
        dataCreazione = Nothing
        If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then dataCreazione = RigheDati.Current("DATACREAZIONE")
    End Sub

    ''' <summary>
    ''' Same rule for the device: True only when both modello and brand differ from the request's
    ''' model and brand.
    ''' </summary>
    Public Function CheckAggiorna(accessData As AccessRequest) As Boolean
        Return Not (modello.Equals(accessData.model, StringComparison.InvariantCultureIgnoreCase) OrElse brand.Equals(accessData.brand, StringComparison.InvariantCultureIgnoreCase))
    End Function
End Class

''' <summary>
''' Access request row linking a user email and device id to the manager asked to approve, with the
''' request, manager-request and approval dates.
''' </summary>
Public Class MobileRequest
    Public emailUtente As String
    Public deviceId As String
    Public emailResponsabile As String
    Public dataRichiesta As Date
    Public dataRichiestaResponsabile As Date
    Public statoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc
    Public dataApprovazione As Date
    Public utenteApprovazione As DestinatarioApprovazione
    Public tentativi As Integer
    Public dataCreazione As Date
    Public Enum DestinatarioApprovazione
        Manager
        Utente
    End Enum
    Public Sub New()

    End Sub

    Public Sub New(RigheDati As IEnumerator(Of DataRow))
        emailUtente = RigheDati.Current("EMAILUTENTE")
        deviceId = RigheDati.Current("IDDISPOSITIVO")
        emailResponsabile = RigheDati.Current("EMAILRESPONSABILE")

        dataRichiesta = Nothing
        If Not RigheDati.Current("DATARICHIESTA") Is DBNull.Value Then dataRichiesta = RigheDati.Current("DATARICHIESTA")
        dataRichiestaResponsabile = Nothing
        If Not RigheDati.Current("DATARICHIESTARESPONSABILE") Is DBNull.Value Then dataRichiestaResponsabile = RigheDati.Current("DATARICHIESTARESPONSABILE")
        statoApprovazione = RigheDati.Current("STATOAPPROVAZIONE")

        dataApprovazione = Nothing
        If Not RigheDati.Current("DATAAPPROVAZIONE") Is DBNull.Value Then dataApprovazione = RigheDati.Current("DATAAPPROVAZIONE")
        ' The column value converts to the enum by number, so 0 becomes Manager and 1 becomes
        ' Utente.
        utenteApprovazione = RigheDati.Current("UTENTEAPPROVAZIONE")
        tentativi = RigheDati.Current("TENTATIVI")
        dataCreazione = Nothing
        If Not RigheDati.Current("DATACREAZIONE") Is DBNull.Value Then dataCreazione = RigheDati.Current("DATACREAZIONE")
    End Sub

End Class
