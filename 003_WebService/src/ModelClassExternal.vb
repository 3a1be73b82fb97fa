''' <summary>
''' Full pop-up setup built from one configuration table row. It carries the table, field and
''' database details that the client-facing ConfigurazionePopUp does not send.
''' </summary>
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
        ' posso inizializzare i valori
    End Sub

    ''' <summary>
    ''' Every column read here must exist in the row. A DBNull in a column cast with CType throws
    ''' instead of giving Nothing.
    ''' </summary>
    Public Sub New(Row As DataRow)
        Me.Nome = CType(Row("CODICE"), String)
        ' The row is never used for these two members. The flag always starts False and the filter
        ' list always starts empty.
        Me.AbilitaFiltriAggiuntivi = False
        Me.FiltriAggiuntivi = New List(Of PopUpFiltroCompleta)
        Me.TabellaRiferimento = CType(Row("TABRIF"), String)
        Me.CampoCodice = CType(Row("CAMPOCODICE"), String)
        Me.CampoDescrizione = CType(Row("CAMPODESCRIZIONE"), String)
        ' DB is read through ToString, not CType, and its text is parsed by DBSelectionFromString.
        Me.Database = TelnoVan.Extensions.DBSelectionExtensions.DBSelectionFromString(Row("DB").ToString())
        Me.Condizione = CType(Row("CONDIZIONE"), String)
        Me.FiltraDitta = CType(Row("FILTRADITTA"), Boolean)
        Me.CampoDitta = CType(Row("CAMPODITTA"), String)
        Me.FiltraStato = CType(Row("FILTRASTATO"), Boolean)
        Me.CampoStato = CType(Row("CAMPOSTATO"), String)
        ' A blank or whitespace-only field name falls back to the default column name, STATO here
        ' and DITTA below.
        If String.IsNullOrWhiteSpace(Me.CampoStato) Then
            Me.CampoStato = "STATO"
        End If

        If String.IsNullOrWhiteSpace(Me.CampoDitta) Then
            Me.CampoDitta = "DITTA"
        End If

    End Sub
End Class

Public Class PopUpFiltroCompleta
    Public NomeCampo As String
    Public Campo As String
    Public TipoFiltro As FilterType
    Public Valori As String
    Public Ordine As Integer
    Public NomeConfigurazione As String

    Public Sub New(Row As DataRow)
        Me.NomeCampo = CType(Row("NOMECAMPO"), String)
        Me.Campo = CType(Row("CAMPO"), String)
        ' The stored value is converted straight to FilterType with no range check, so a number
        ' outside the enum passes through unchanged.
        Me.TipoFiltro = CType(Row("TIPOFILTRO"), FilterType)
        Me.Valori = CType(Row("VALORI"), String)
        Me.Ordine = CType(Row("ORDINE"), Integer)
        Me.NomeConfigurazione = CType(Row("NOMECONF"), String)
    End Sub
End Class


''' <summary>
''' No Name is given on these members, so the wire names are the property names. Renaming a property
''' changes the contract.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure AddressStruct

    <System.Runtime.Serialization.DataMember()>
    Public Property Code As Integer
    <System.Runtime.Serialization.DataMember()>
    Public Property Address As String
    <System.Runtime.Serialization.DataMember()>
    Public Property CivicNumber As String
    <System.Runtime.Serialization.DataMember()>
    Public Property City As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Province As String
    <System.Runtime.Serialization.DataMember()>
    Public Property ZipCode As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Nation As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Phone As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Email As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Fax As String
    <System.Runtime.Serialization.DataMember()>
    Public Property WebSite As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Mobile As String

End Structure

''' <summary>
''' The explicit Name values are what client apps see, so they must stay stable even if the
''' properties are renamed.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Class ConfigurazionePopUp
    <System.Runtime.Serialization.DataMember(Name:="name")>
    Public Property Nome As String
    <System.Runtime.Serialization.DataMember(Name:="enableAdvancedFilters")>
    Public Property AbilitaFiltriAggiuntivi As Boolean

    <System.Runtime.Serialization.DataMember(Name:="filters")>
    Public Property FiltriAggiuntivi As List(Of PopUpFiltro)

End Class

<System.Runtime.Serialization.DataContract()>
Public Class PopUpFiltro
    <System.Runtime.Serialization.DataMember(Name:="fieldName")>
    Public Property NomeCampo As String
    <System.Runtime.Serialization.DataMember(Name:="filterType")>
    Public Property TipoFiltro As FilterType
    <System.Runtime.Serialization.DataMember(Name:="value")>
    Public Property Valore As String
    <System.Runtime.Serialization.DataMember(Name:="value2")>
    Public Property Valore2 As String
    <System.Runtime.Serialization.DataMember(Name:="configurationName")>
    Public Property NomeConfigurazione As String
    <System.Runtime.Serialization.DataMember(Name:="options")>
    Public Property Opzioni As String

End Class
