' Declares the nested structures and enums used by the other parts of the partial class
' FunzioniMigrazioniDati.
Imports PWKernel
Imports TelnoVan.GestioneFilesDirectory

Namespace Global.PWKernel
Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Private, so only code inside FunzioniMigrazioniDati can use it.
    ''' </summary>
    Private Structure JALNENEX_StrutturaNazione

        Public Codice As String
        Public AliasN As String
        Public Continente As String
        Public AreaGeo As String

    End Structure

    ''' <summary>
    ''' Being a structure, assigning or passing it copies every field.
    ''' </summary>
    Public Structure Dordavio_Contatto

        Public Ruolo As String
        Public Nominativo As String
        Public Mail As String
        Public Telefono As String
        Public Note As String
        Public ContattoGiaEsistente As Integer 'campo che compare solo in caso di importazione contatti dell'anagrafe esterna non presenti nell'anagrafe interna
        Public ContattoSbagliato As Boolean
        Public DocumentiAssegnati As String

    End Structure

    Enum ModalitaImportExport
        ''' <summary>
        ''' Set to -1 so the unset state differs from BetonSystem, which is 0 and therefore the
        ''' default value.
        ''' </summary>
        NonImpostato = -1
        BetonSystem = 0
        BetonWin = 1
        DornerElectronic = 2
    End Enum

    Enum TipoFileStudioPaghe
        Nessuno = 0
        TeamSystem_RILPRE = 1
        Zucchetti_TRRIPA = 2
        CentroPaghe_TRORAPRO = 3
    End Enum

    ''' <summary>
    ''' Has no member for 0, so a default-initialized variable matches neither name.
    ''' </summary>
    Public Enum TipoElabTriggerAS
        [Insert] = 1
        Update = 3
    End Enum

End Class

End Namespace
