' 014 page 7 (printer configurations): the type filter offers each kind of configuration once, under its name.
Public Class EtichetteStampantiFiltroTipoTests
    <Fact>
    Public Sub TypeFilterListsEachKindOnce()
        Dim Html = Schermo(New GestioneEtichette.ConfStampa, "app=GestioneEtichette&page=7&azione=caricatabella&container1=C1&container2=C2&container3=C3")
        Dim Lista = Regex.Match(Html, "id=""ConfStampa_FindTipologia""[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Dim Valori = Regex.Matches(Lista, "value=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList
        Assert.True(Valori.Count > 1 AndAlso Valori.Count = Valori.Distinct.Count AndAlso Lista.Contains(""">Generico<"), Lista & Log())
    End Sub
End Class
