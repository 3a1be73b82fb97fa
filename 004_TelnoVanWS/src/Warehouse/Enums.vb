' Declares the enums the warehouse service exchanges: one mode for confirming excess quantities
' and three error codes, for rows, lists and withdrawals. Every member has a fixed number, set
' directly or through another member. The three error enums are data contracts, so only their
' members marked EnumMember take part in serialization. The unmarked members are extra names for
' values already in use.
Namespace Warehouse

    ''' <summary>
    ''' With explicit values 0 to 7, an unset ConfirmExcess means QtaRemaining.
    ''' </summary>
    Public Enum ConfirmExcess
        <System.Runtime.Serialization.EnumMember()> QtaRemaining = 0
        <System.Runtime.Serialization.EnumMember()> QtaRead = 1
        <System.Runtime.Serialization.EnumMember()> MinQtaRemainingRead = 2
        <System.Runtime.Serialization.EnumMember()> MinQtaRemainingReadStock = 3
        <System.Runtime.Serialization.EnumMember()> MinQtaReadStock = 4
        <System.Runtime.Serialization.EnumMember()> MinQtaRemainingStock = 5
        <System.Runtime.Serialization.EnumMember()> QtaStock = 6
        <System.Runtime.Serialization.EnumMember()> QtaReadStockControl = 7
    End Enum

    ''' <summary>
    ''' NoError is 0 in all three error enums, so an error field left unset reports success.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Enum ErrorTypeRow
        <System.Runtime.Serialization.EnumMember()> NoError = 0
        <System.Runtime.Serialization.EnumMember()> GenericError = 1
        <System.Runtime.Serialization.EnumMember()> RowNotFound = 2
        <System.Runtime.Serialization.EnumMember()> DeleteWithdrawal = 3
        <System.Runtime.Serialization.EnumMember()> ProductNotFound = 4
        <System.Runtime.Serialization.EnumMember()> NegativeWithdrawal = 5
        <Runtime.Serialization.EnumMember> DataBaseError = 6
        <Runtime.Serialization.EnumMember> Integration = 7
        <Runtime.Serialization.EnumMember> KeyError = 8
        <Runtime.Serialization.EnumMember> ProductError = 9
        ''' <summary>
        ''' Value 10 here also belongs to ErrorTypeList.WarehouseError and
        ''' ErrorTypeWithdrawal.NegativeWithdrawal, three unrelated meanings.
        ''' </summary>
        <Runtime.Serialization.EnumMember> WithdrawalErrorList = 10
    End Enum

    ''' <summary>
    ''' GenericError is 2 here but 1 in ErrorTypeRow and ErrorTypeWithdrawal, and NegativeWithdrawal
    ''' is 10 in ErrorTypeWithdrawal. Compare these enums by member, never by raw number across
    ''' types.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Enum ErrorTypeList
        <System.Runtime.Serialization.EnumMember()> NoError = 0
        <System.Runtime.Serialization.EnumMember()> CreateList = 1
        <System.Runtime.Serialization.EnumMember()> GenericError = 2
        <System.Runtime.Serialization.EnumMember()> NoDefaultWarehouse = 3
        <System.Runtime.Serialization.EnumMember()> NotValidWarehouse = 4
        <System.Runtime.Serialization.EnumMember()> NegativeWithdrawal = 5
        ''' <summary>
        ''' ER_NessunErrore and ER_GenericError share 0 and 2 with NoError and GenericError, so they
        ''' compare as equal to them. Enum.ToString on a shared value may return either name, and
        ''' being unmarked they add no contract member.
        ''' </summary>
        ER_NessunErrore = NoError
        ER_GenericError = GenericError
        ''' <summary>
        ''' Numbering resumes explicitly at 6. An implicit value here would follow ER_GenericError
        ''' and become 3, colliding with NoDefaultWarehouse.
        ''' </summary>
        <Runtime.Serialization.EnumMember> Application = 6
        <Runtime.Serialization.EnumMember> DataBaseError = 7
        <Runtime.Serialization.EnumMember> Integration = 8
        <Runtime.Serialization.EnumMember> RegistrationRow = 9
        <Runtime.Serialization.EnumMember> WarehouseError = 10
    End Enum

    ''' <summary>
    ''' Withdrawal errors cover lot numbers and dates, origin and destination sites, negative
    ''' quantities and complaint codes, using values 0 to 13.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Enum ErrorTypeWithdrawal
        <System.Runtime.Serialization.EnumMember()> NoError = 0
        <System.Runtime.Serialization.EnumMember()> GenericError = 1
        <System.Runtime.Serialization.EnumMember()> LotNumberNotRequired = 2
        <System.Runtime.Serialization.EnumMember()> LotNumberRequired = 3
        <System.Runtime.Serialization.EnumMember()> InvalidLotDate = 4
        <System.Runtime.Serialization.EnumMember()> InvalidLotDateExp = 5
        <System.Runtime.Serialization.EnumMember()> LotCreation = 6
        <System.Runtime.Serialization.EnumMember()> InvalidLot = 7
        <System.Runtime.Serialization.EnumMember()> OriginSiteError = 8
        <System.Runtime.Serialization.EnumMember()> DestinationSiteError = 9
        <System.Runtime.Serialization.EnumMember()> NegativeWithdrawal = 10
        <System.Runtime.Serialization.EnumMember()> ComplaintCode = 11
        ''' <summary>
        ''' These seven unmarked aliases reuse 3, 4, 5, 7, 8, 10 and 11, so they stay outside the
        ''' data contract and compare equal to their targets.
        ''' </summary>
        LottoNeeded = LotNumberRequired
        ErrorLotDate = InvalidLotDate
        ErrorLotExpDate = InvalidLotDateExp
        LottoError = InvalidLot
        SiteError = OriginSiteError
        Negativity = NegativeWithdrawal
        ComplaintError = ComplaintCode
        ''' <summary>
        ''' New numbers continue at 12 after ComplaintCode's 11, because the aliases above take no
        ''' values of their own.
        ''' </summary>
        <Runtime.Serialization.EnumMember> DataBaseError = 12
        <Runtime.Serialization.EnumMember> Integration = 13
    End Enum

End Namespace
