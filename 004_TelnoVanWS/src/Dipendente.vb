' Copies an HR employee record's code, name and surname into a serializable data-contract object,
' with a fixed light-grey colour.
Imports System.Runtime.Serialization

<DataContract()>
Public Class Dipendente

    <DataMember()>
    Public code As String

    <DataMember()>
    Public name As String

    <DataMember()>
    Public surname As String

    <DataMember()>
    Public color As String

    Sub New(ByVal ObjUser As PWKernel.FunzioniHR.DatiHrDipendente)
        ' The colour is a constant here, not read from the source record as Utente does.
        color = "#F0F0F0"
        code = ObjUser.Codice
        name = ObjUser.Nome
        surname = ObjUser.Cognome
    End Sub
End Class
