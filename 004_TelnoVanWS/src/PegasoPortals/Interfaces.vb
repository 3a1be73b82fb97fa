' Declares the lookup pop-up types used by portals: a search-result envelope with code/value
' pairs, a serialisable pop-up configuration that exposes only its name and filter options, and
' fuller server-side classes built from DataRow records. The full configuration also carries the
' reference table, code and description fields, the target database and the company/state
' filtering settings. The full configuration's constructor starts with advanced filters disabled
' and an empty filter list.
Imports System.Runtime.Serialization

Namespace PegasoPortals
<DataContract()>
Public Structure searchResult
    <DataMember()> Public Property success As Boolean
    <DataMember()> Public Property strResult As String
    <DataMember()> Public Property strError As String
    <DataMember()> Public Property resultList As List(Of searchCodeValue)
End Structure

<DataContract()>
Public Structure searchCodeValue
    <DataMember()> Public Property code As String
    <DataMember()> Public Property value As String
End Structure

<DataContract()>
Public Class ConfigurazionePopUp
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The Name settings serialise the Italian property names as "name", "enableAdvancedFilters"
    ''' and "filters".
    ''' </summary>
    <DataMember(Name:="name")>
    Public Property Nome As String
    <DataMember(Name:="enableAdvancedFilters")>
    Public Property AbilitaFiltriAggiuntivi As Boolean
    <DataMember(Name:="filters")>
    Public Property FiltriAggiuntivi As List(Of PopUpFiltro)

End Class

Public Class ConfigurazionePopUpCompleta
    Public Nome As String
    Public AbilitaFiltriAggiuntivi As Boolean
    Public FiltriAggiuntivi As List(Of PopUpFiltroCompleta)

    Public TabellaRiferimento As String
    Public CampoCodice As String
    Public CampoDescrizione As String
    Public Database As TelnoVan.TelnoVan.DBSelection

    Public Condizione As String
    Public FiltraDitta As Boolean
    Public CampoDitta As String
    Public FiltraStato As Boolean
    Public CampoStato As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The row must contain every column read here. Values are assigned through implicit
    ''' conversions, so each column's content has to convert to its field's type.
    ''' </summary>
    Public Sub New(Row As DataRow)
        Nome = Row("CODICE")
        AbilitaFiltriAggiuntivi = False
        FiltriAggiuntivi = New List(Of PopUpFiltroCompleta)

        TabellaRiferimento = Row("TABRIF")
        CampoCodice = Row("CAMPOCODICE")
        CampoDescrizione = Row("CAMPODESCRIZIONE")
        ' The DB column is converted to text and parsed into a DBSelection by the extension
        ' helper.
        Database = TelnoVan.Extensions.DBSelectionExtensions.DBSelectionFromString(Row("DB").ToString())

        Condizione = Row("CONDIZIONE")
        FiltraDitta = Row("FILTRADITTA")
        CampoDitta = Row("CAMPODITTA")
        FiltraStato = Row("FILTRASTATO")
        CampoStato = Row("CAMPOSTATO")

        ' A blank state or company column name falls back to "STATO" or "DITTA".
        If String.IsNullOrWhiteSpace(CampoStato) Then CampoStato = "STATO"
        If String.IsNullOrWhiteSpace(CampoDitta) Then CampoDitta = "DITTA"

    End Sub

End Class

Public Class PopUpFiltroCompleta
    Public NomeCampo As String
    Public Campo As String
    Public TipoFiltro As PegasoMobile.FilterType
    Public Valori As String
    Public Ordine As Integer
    Public NomeConfigurazione As String

    Public Sub New(Row As DataRow)
        NomeCampo = Row("NOMECAMPO")
        Campo = Row("CAMPO")
        ' TIPOFILTRO is converted implicitly from the row value into the FilterType enum.
        TipoFiltro = Row("TIPOFILTRO")
        Valori = Row("VALORI")
        Ordine = Row("ORDINE")
        NomeConfigurazione = Row("NOMECONF")
    End Sub
End Class
End Namespace
