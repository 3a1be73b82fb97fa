' Declares the shared value types for the scadenziari code: two enums that classify the schedule
' side and the import file format, and two structures that hold one payment header and one SEPA
' batch header, which carry these and other enum types as fields.
Imports TelnoVan
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports PWKernel.FunzioniGlobali.EsitoOperazione

Partial Public Class FunzioniScadenziari
    Public Enum TipoScadenziario
        Nessuno = -1
        Cliente = 0
        ''' <summary>
        ''' Every name after Fornitore is an alias equal to Cliente (0), so comparisons cannot tell
        ''' them apart and ToString on 0 may return any of these names.
        ''' </summary>
        Fornitore = 1 : DEBITOR = Cliente : Vendite = Cliente : Venditore = Cliente : Attivo = Cliente : AttivoPassivo = Cliente : Crediti = Cliente : Incassi = Cliente : Normale = Cliente
        Fatture = Cliente : FatturaVendita = Cliente : FattureVendita = Cliente : FatturaDiVendita = Cliente
    End Enum

    Public Enum TipoFileImport
        ''' <summary>
        ''' Nessuno is 0, so a field of this type that is never assigned reads as Nessuno.
        ''' </summary>
        Nessuno = 0
        RiBa = 1
        SepaDirectDebit = 2
        LCR = 3
    End Enum

    ''' <summary>
    ''' As a Structure, it is copied whole on assignment or ByVal passing; unassigned strings stay
    ''' Nothing and numbers 0.
    ''' </summary>
    Public Structure TestataPagamento
        Dim Stato As String
        Dim Chiave As Integer
        Dim DataRegistrazione As Integer
        Dim DataDoc As Integer
        Dim NumeroDoc As String
        Dim Cliente As String
        Dim Valuta As String
        Dim Importo As Decimal
        Dim BancaAppoggio As String
        Dim Nota As String
        Dim Inviato As StatoInvioContabilita
        Dim DataEmissioneRiba As Integer
        Dim PortafoglioRiba As String
        Dim AnticipoRiba As Boolean
        Dim ChiaveDistinta As Integer
        Dim TipoPagamento As String
        ''' <summary>
        ''' An unset field here defaults to 0, which is Cliente, not Nessuno.
        ''' </summary>
        Dim TipoScadenziario As TipoScadenziario
        Dim KRegCont As Integer
        Dim KSepa As Integer
        Dim Cambio As Decimal
    End Structure

    Public Structure TestataSEPA
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim Banca As String
        Dim Data As Integer
        Dim Totale As Decimal
        Dim Esito As String
        Dim KDoc As Integer
        Dim Pagato As Boolean
        Dim ModRagg As ModalitaRaggruppamentoScad
    End Structure

End Class
