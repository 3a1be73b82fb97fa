Public Class LicenceTests
    <Fact>
    Public Sub UnregisteredApplicationIsRefused()
        Dim r = New Convalidate().ConvalidateSerialKey(TestDb.ConnString, "01", "ADMIN", "admin", "pwnet")
        Assert.Equal(Convalidate.resultConvalidation.NoLicense, r.IsValid)
        ' the database answered: the refusal comes from the missing pw_app_att row, not from a connection error
        Assert.StartsWith("Application not registered", r.errorMessage)
    End Sub
End Class
