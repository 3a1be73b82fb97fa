' Wraps a PickingList in a data contract whose single member is named di.
Imports GestioneOrdiniProduzione
Imports PWKernel
Imports TelnoVan

<Runtime.Serialization.DataContract()>
Public Structure SendPickingListResult
    <Runtime.Serialization.DataMember()>
    Public Property di As PickingList
End Structure
