' 014 page 7 (printer configurations): the filter row's user search popup lists the users by name, as the list shows them.
Public Class EtichetteStampantiFiltroUtenteTests
    <Fact>
    Public Sub UserPopupListsTheUsersByName()
        Dim Html = Schermo(New GestioneEtichette.ConfStampa, "app=GestioneEtichette&page=7&azione=caricatabella&container1=C1&container2=C2&container3=C3")
        Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "FindUtente_ButtonSearch", "app=PopupRicerca"))
        Assert.True(Popup.Contains("Utente PWNET"), Popup & Log())
    End Sub
End Class
