' The date picker (020) on the site, as the calendar button of a date field asks for it: its month list, day columns and close button in words.
Public Class DatePickerNomiTests
    <Fact>
    Public Sub DatePickerDrawsItsMonthAndDayNames()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito, Id = S.Entra(U)
            Dim P = S.Ajax("app=SelezionaData&pwfactory=01&loginid=" & Id & "&sessionid=" & Id & "_0&id=Dt&container=DP&selectedyear=2024&selectedmonth=3&selectedday=5&year=2024&month=3&day=5&evonchange=")
            Assert.Contains("<option selected=""selected"" value=""3"">Marzo</option>", P)
            Assert.Contains("<option value=""12"">Dicembre</option>", P)
            Assert.Matches("Sett\.</th><th[^>]*>Lun</th><th[^>]*>Mar</th><th[^>]*>Mer</th><th[^>]*>Gio</th><th[^>]*>Ven</th><th[^>]*>Sab</th><th[^>]*>Dom</th>", P)
            Assert.Contains("value=""Chiudi""", P)
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
