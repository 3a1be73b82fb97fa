' Requests the services' WCF host cannot read, and faults that carry their status, over HTTP: each is answered and the site
' goes on answering.
Public Class RichiesteIlleggibiliTests
    ''' <summary>
    ''' SitoAttivo checks that a plain page still returns 200 after a bad request, which shows the
    ''' host survived that request.
    ''' </summary>
    Private Shared Sub SitoAttivo()
        Assert.Equal(HttpStatusCode.OK, Send("GET", "HomePage.aspx", Nothing).Status)
    End Sub

    <Fact>
    Public Sub NullStructureAndEmptyBodyAnsweredWithErrorSiteStillUp()
        ' A null Company structure in the body must get a 400, and the error body must name the
        ' field.
        Dim R = Send("POST", "eCommerceService.svc/SendInvoice", "{""Company"":null,""Number"":""1""}")
        Assert.Equal(HttpStatusCode.BadRequest, R.Status)
        Assert.Contains("Company", R.Body)
        SitoAttivo()
        ' Passing Nothing sends no body at all, which must also get a 400 rather than a server
        ' error.
        Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "eCommerce.svc/SendClientOrder", Nothing).Status)
        SitoAttivo()
    End Sub

    <Fact>
    Public Sub WrongCredentialsAnswered401()
        ' Send takes headers as name/value arguments. A wrong Basic password must get 401, with
        ' the JSON string "er_CheckAuthentication" as the whole body.
        Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", "{}", "Authorization", Basic("warehouse", "no"), "Company", "01")
        Assert.Equal(HttpStatusCode.Unauthorized, R.Status)
        Assert.Equal("""er_CheckAuthentication""", R.Body)
    End Sub

    <Fact>
    Public Sub NonNumericQueryValueAnsweredWithErrorSiteStillUp()
        ' max_items=abc cannot be converted to a number, which must produce a 400 and leave the
        ' site answering.
        Assert.Equal(HttpStatusCode.BadRequest, Send("GET", "Spooler.svc/PrintingQueue?max_items=abc", Nothing, "Authorization", Basic("spooler", "spooler-pw")).Status)
        SitoAttivo()
    End Sub
End Class
