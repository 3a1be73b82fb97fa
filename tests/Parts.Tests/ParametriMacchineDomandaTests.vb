' 006 machine parameters (page 7): the delete button of a combination's menu, as the list draws it, asks its question in words and deletes nothing.
Public Class ParametriMacchineDomandaTests
    Implements IDisposable
    Private ReadOnly Base As New ParametriMacchineTests ' the mould, compound and parameter of its combinations

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub DeletingACombinationAsksItsQuestion()
        Dim K = CInt(GetType(ParametriMacchineTests).GetMethod("Combinazione", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
        Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, "app=GestioneOrdiniProduzione&page=7&azione=caricatabella&container1=c1&container2=c2&container3=c3"))
        Dim Elimina = Regex.Match(Html, "AjaxExecute\('(app=(?:(?!AjaxExecute).)*?chiavecombinazione=" & K & "&(?:(?!AjaxExecute).)*?&azione=eliminaabbinamento)'").Groups(1).Value
        Assert.True(Elimina <> "", Right(Html, 400) & Log())
        ' the search fields' values as the browser reads them (the list's own, empty here)
        Elimina = Regex.Replace(Elimina, "'\+encodeURIComponent\(\$\('([^']*)'\)\.value\)\+'",
                                Function(m) HttpUtility.UrlEncode(Regex.Match(Html, "id=""" & m.Groups(1).Value & """[^>]*value=""([^""]*)""").Groups(1).Value))
        Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Elimina)
        Assert.Contains("<td class=""Message"">Eliminare l'abbinamento con i suoi parametri e le sue note?</td>", Html)
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_stamppresmesc WHERE CHIAVE=?", K)))
    End Sub
End Class
