''' <summary>
''' Rappresenta una struttura di configurazione per poter effettuare le stampe etichette
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure TagConfiguration
    ''' <summary>
    ''' Indica la chiave della configurazione da modificare
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Key As Integer
    ''' <summary>
    ''' Articolo da visualizzare sull'etichetta 
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ProductCode As String
    ''' <summary>
    ''' Nome del file dell'etichetta da utilizzare per la stampa
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Format As String
    ''' <summary>
    ''' Stampante su cui emettere le stampe
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Printer As String
    ''' <summary>
    ''' indica se e' obbligatorio immettere l'entita
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property RequireEntity As Boolean
End Structure
