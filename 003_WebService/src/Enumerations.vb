Imports System.Runtime.Serialization

''' <summary>
''' Values follow declaration order, so inserting a member renumbers every member after it.
''' </summary>
<DataContract>
Public Enum ListType
    <EnumMember> WarehouseWithdrawal
    <EnumMember> WarehouseLoad
    <EnumMember> LoadPurchase
    <EnumMember> Loadcontractor
    <EnumMember> Logistic
    <EnumMember> AllVenWithdrawal
    <EnumMember> ProdOrdWithdrawal
    <EnumMember> ThrPartyWithdrawal
    <EnumMember> DDTTraWithdrawal
    <EnumMember> PurchaseRecive
    <EnumMember> ThirdPartyRecive   'Conto di lavoro/terzista
End Enum

''' <summary>
''' Numbering starts at 1, so an unset field (0) matches no member.
''' </summary>
<DataContract>
Public Enum PersonType
    <EnumMember> LegalPerson = 1
    <EnumMember> FisicalPerson = 2
    <EnumMember> PrivatePerson = 3
    Company = LegalPerson
    Individual = FisicalPerson
    TaxCode = PrivatePerson
End Enum
''' <summary>
''' Starts at 1, so the default 0 is not a valid row type.
''' </summary>
<DataContract>
Public Enum RowType
    <EnumMember> Classic = 1
    <EnumMember> FreeRow = 2
End Enum

''' <summary>States of dt_mobile_richieste.STATOAPPROVAZIONE still waiting (e-mail verification, manager).</summary>
Public Enum stAccessRequest
    InAttesaVerificaEmail = TelnoVan.TelnoVan.StatoApprovazioneDoc.InAttesa
    InAttesaApprovazioneManager = TelnoVan.TelnoVan.StatoApprovazioneDoc.DaApprovare
End Enum

''' <summary>AdditionalOption.ConfirmExcess: 0 = no confirmation asked on excess quantities.</summary>
Public Enum ConfirmifExcess
    NotConfirm = 0
End Enum

''' <summary>STATOBASE of a record; no table in the schema carries it yet.</summary>
Public Enum DBRecordState
    Cancelled = 99
End Enum

''' <summary>dt_giustif_rich.STATOAPPROVAZIONE (FunzioniHR.Approvazione): released to the approver, approved, rejected.</summary>
Public Enum RichiestaPermessoStatoApprovazione
    DaApprovare = PWKernel.FunzioniHR.Approvazione.Rilasciata
    NonChiuso = PWKernel.FunzioniHR.Approvazione.Approvata
    NonConsuntivato = PWKernel.FunzioniHR.Approvazione.NonApprovata
End Enum
