Namespace PegasoMobile

#Region "OPERAZIONI"

    ''' <summary>
    ''' OPERAZIONE PER LA NOTIFICA DI UN ARGOMENTO FLUSSO
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneNotifica

        ''' <summary>
        ''' CHIAVE DEL PRIMO PROGRAMMA A CUI SI VUOLE INVIARE UNA NOTIFICA
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' ORIGINE PER LE CHIAVI DELLE RELAZIONI
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public originProgram As String

        ''' <summary>
        ''' CHIAVI DELLE DI PROGRAMMI A CUI SI VUOLE INVIARE UNA NOTIFICA
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public keys As List(Of Integer)

    End Structure

    ''' <summary>
    ''' OPERAZIONE PER LA MODIFICA DELLO STATO DELL'APPROVAZIONE
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneCambiaApprovazione

        ''' <summary>
        '''  CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' NUOVO VALORE DELL'APPROVAZIONE
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public approved As Boolean

        ''' <summary>
        ''' COMMENTO CHE VIENE ALLEGATO ALLA MODIFICA DELL'APPROVAZIONE
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public comment As String

    End Structure

    ''' <summary>
    ''' OPERAZIONE PER LA MODIFICA DELLE DATE PREVISTE
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneCambiaDatePrevista

        ''' <summary>
        '''  CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' NUOVA DATA DI INIZIO PREVISTA DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public startDate As String

        ''' <summary>
        ''' NUOVA DATA DI FINE PREVISTA DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public endDate As String

    End Structure

    ''' <summary>
    ''' OPERAZIONE PER IL COINVOLGIMENTO DI UN UTENTE
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneCoinvolgi

        ''' <summary>
        ''' CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' UTENTE CHE SI DESIDERA COINVOLGERE
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public involvedUser As String

    End Structure

    ''' <summary>
    ''' OPERAZIONE PER L'ASSEGNAZIONE AD UN'UTENTE
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneAssegna

        ''' <summary>
        ''' CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' UTENTE AL QUALE SI VUOLE ASSEGNARE 
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public assignedUser As String

    End Structure

    ''' <summary>
    ''' OPERAZIONE PER L'AGGIUNTA DI UN COMMENTO
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneCommenta

        ''' <summary>
        ''' CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' COMMENTO CHE VIENE ALLEGATO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public comment As String

    End Structure


    ''' <summary>
    ''' OPERAZIONE PER IL CAMBIO DELLO STATO
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneCambiaStato

        ''' <summary>
        ''' CHIAVE DELL'ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public key As Integer

        ''' <summary>
        ''' STATO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public statusCode As String

        ''' <summary>
        ''' COMMENTO CHE VIENE ALLEGATO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public comment As String

    End Structure


    ''' <summary>
    ''' OPERAZIONE PER LA MODIFICA DEL TOKEN
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure OperazioneToken

        ''' <summary>
        ''' Token
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public token As String


    End Structure

#End Region

    ''' <summary>
    ''' INFORMAZIONI SULLE ARGOMENTO FLUSSI ASSEGNATI A UN UTENTE
    ''' </summary>
    <Runtime.Serialization.DataContract()> _
    Public Structure ArgumentCount

        ''' <summary>
        ''' ARGOMENTO FLUSSO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public argument As Argomento

        ''' <summary>
        ''' NUMERO DI ARGOMENTO FLUSSI COINVOLTI
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public count As Integer

        ''' <summary>
        ''' NUMERO DI ARGOMENTO FLUSSI ASSEGNATO
        ''' </summary>
        <Runtime.Serialization.DataMember()> _
        Public assignedToYou As Integer

    End Structure

    ''' <summary>
    ''' TIPO DI VISUALIZZAZIONE DI UN FILTRO
    ''' </summary>
    Public Enum FilterType

        ''' <summary>
        ''' STRINGA
        ''' </summary>
        [String] = 1

        ''' <summary>
        ''' POPUP
        ''' </summary>
        PopUp = 2

        ''' <summary>
        ''' POPUP MULTIPLO
        ''' </summary>
        PopUpMulti = 3

        ''' <summary>
        ''' DATA NUMERICA
        ''' </summary>
        IntegerDate = 4

        ''' <summary>
        ''' DATA AAAAMMGG
        ''' </summary>
        [Date] = 5

        ''' <summary>
        ''' DATE NUMERICA RANGE
        ''' </summary>
        IntegerDateRange = 6

        ''' <summary>
        ''' DATA RANGE
        ''' </summary>
        DateRange = 7

        ''' <summary>
        ''' NUMERICO
        ''' </summary>
        [Integer] = 8

        ''' <summary>
        ''' DECIMALE
        ''' </summary>
        [Decimal] = 9

        ''' <summary>
        ''' DROP DOW
        ''' </summary>
        DropDown = 10

        ''' <summary>
        ''' DROP DOW MULTI
        ''' </summary>
        MultiDropDown = 11

        ''' <summary>
        ''' INTERI
        ''' </summary>
        Numeric = 12

        ''' <summary>
        ''' SI\NO
        ''' </summary>
        [Boolean] = 13

    End Enum
End Namespace
