' Enumerations for warehouse list state, stock movement direction, inventory photo rules, search
' kind and site inclusion, each member pinned to an explicit integer.
Namespace Warehouse

    ''' <summary>
    ''' Stato della Lista
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()> _
    Public Enum ListState
        ''' <summary>
        ''' Open is 0, so an unset ListState field reads as Open.
        ''' </summary>
        <System.Runtime.Serialization.EnumMember> Open = 0
        <System.Runtime.Serialization.EnumMember> InProgress = 1
        <System.Runtime.Serialization.EnumMember> Closed = 2
    End Enum

    ''' <summary>
    ''' Only three distinct values exist; the last three names reuse them, so Scarico equals
    ''' Withdrawal (2).
    ''' </summary>
    Public Enum OperationType
        <Runtime.Serialization.EnumMember> No_Operation = 0
        <Runtime.Serialization.EnumMember> Load = 1
        <Runtime.Serialization.EnumMember> Withdrawal = 2
        ''' <summary>
        ''' The aliases have no EnumMember attribute and add no new numbers.
        ''' </summary>
        IncreaseQuantity = Load
        DecreaseQuantity = Withdrawal
        Scarico = Withdrawal
    End Enum

    ''' <summary>
    ''' Stato della Foto
    ''' </summary>
    Public Enum RequireInventoryPhoto
        <Runtime.Serialization.EnumMember> No = 0
        <Runtime.Serialization.EnumMember> Always = 1
        <Runtime.Serialization.EnumMember> OnManualInput = 2
    End Enum


    Public Enum SearchOperationType
        <Runtime.Serialization.EnumMember> No_Operation = 0
        <Runtime.Serialization.EnumMember> SearchJobCode = 1
        <Runtime.Serialization.EnumMember> SearchEmployeeCode = 2
        <Runtime.Serialization.EnumMember> SiteWarehouseStock = 3 'giacenza magazzino sede
        <Runtime.Serialization.EnumMember> ProductionOrderNumber = 4
        <Runtime.Serialization.EnumMember> Supplier = 5
        <Runtime.Serialization.EnumMember> Customer = 6
        <Runtime.Serialization.EnumMember> PalletCode = 7
        <Runtime.Serialization.EnumMember> BoxCode = 8
        ''' <summary>
        ''' The short names share values with the searches above (Stock equals SiteWarehouseStock,
        ''' 3), so a Select Case listing both names runs only the first match.
        ''' </summary>
        Job = SearchJobCode
        Employee = SearchEmployeeCode
        Stock = SiteWarehouseStock
        ProductionOrder = ProductionOrderNumber
        ArticleCodePallet = PalletCode
        ArticleCodeBox = BoxCode
    End Enum


    ''' <summary>
    ''' Include is 0, so an unset SiteUse means Include.
    ''' </summary>
    Public Enum SiteUse
        <Runtime.Serialization.EnumMember> Include = 0
        <Runtime.Serialization.EnumMember> Exclude = 1
    End Enum

End Namespace
