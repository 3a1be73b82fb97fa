' Copies a web user structure's code, name, surname and colour into a data-contract object whose
' four public fields are serialized.
Imports System.Runtime.Serialization

<DataContract()>
Public Class Utente

    <DataMember()>
    Public code As String

    <DataMember()>
    Public name As String

    <DataMember()>
    Public surname As String

    <DataMember()>
    Public color As String

    Sub New(ByVal ObjUser As PWKernel.FunzioniPegasoWeb.StrutturaUtente)
        code = ObjUser.Codice
        name = ObjUser.Nome
        surname = ObjUser.Cognome
        ' Unlike Dipendente, the colour comes from the user record.
        color = ObjUser.Colore
    End Sub
End Class
