' Billing document kinds, numbered from zero, so an unset value means BillOfSale.
Namespace eCommerce

    Public Enum Fatturazione
        <Runtime.Serialization.EnumMember> BillOfSale = 0
        <Runtime.Serialization.EnumMember> Invoice = 1
        <Runtime.Serialization.EnumMember> FacilitatedTaxSystem = 2
    End Enum

End Namespace
