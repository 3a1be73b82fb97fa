' Holds the setup of a pop-up lookup read from database rows: the source table, its code and
' description columns, the target database, a condition, and flags with column names for extra
' filtering on ditta and stato. The DataRow constructor copies each column, converts the DB text
' through the DBSelectionFromString extension, and fills blank column names with defaults.
' PopUpFiltroCompleta reads one filter row in the same way. A configuration starts with an empty
' filter list and AbilitaFiltriAggiuntivi set to False, so a caller has to add filters and switch
' the flag on.
Imports TelnoVan
Imports TelnoVan.Extensions

Namespace SelnovanMobile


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
        ''' The String fields are filled by implicit conversion from the row values, so a DBNull in
        ''' any of these columns fails the conversion before the defaults further down can apply.
        ''' </summary>
        Public Sub New(Row As DataRow)
            Nome = Row.Item("CODICE")
            AbilitaFiltriAggiuntivi = False

            FiltriAggiuntivi = New List(Of PopUpFiltroCompleta)

            TabellaRiferimento = Row.Item("TABRIF")

            CampoCodice = Row.Item("CAMPOCODICE")

            CampoDescrizione = Row.Item("CAMPODESCRIZIONE")

            ' The DB column is converted to text first, so the extension parses a string whatever
            ' type the column holds.
            Database = Row.Item("DB").ToString.DBSelectionFromString

            Condizione = Row.Item("CONDIZIONE")

            FiltraDitta = CBool(Row.Item("FILTRADITTA"))

            CampoDitta = Row.Item("CAMPODITTA")

            FiltraStato = CBool(Row.Item("FILTRASTATO"))

            CampoStato = Row.Item("CAMPOSTATO")
            ' Only blank or whitespace text gets a default: "  " becomes "STATO", while a real
            ' name such as "STATO_DOC" is kept.
            If String.IsNullOrWhiteSpace(CampoStato) Then
                CampoStato = "STATO"
            End If

            If String.IsNullOrWhiteSpace(CampoDitta) Then
                CampoDitta = "DITTA"

            End If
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

            NomeCampo = Row.Item("NOMECAMPO")
            Campo = Row.Item("CAMPO")
            ' The integer code is cast straight to the FilterType enum, and nothing here checks
            ' that the value is a defined member.
            TipoFiltro = CInt(Row.Item("TIPOFILTRO"))
            Valori = Row.Item("VALORI")
            ' Ordine is converted implicitly from the row value and holds the filter's position
            ' within its configuration.
            Ordine = Row.Item("ORDINE")
            NomeConfigurazione = Row.Item("NOMECONF")

        End Sub

    End Class

End Namespace
