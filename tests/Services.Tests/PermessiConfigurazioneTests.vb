' PegasoMobile.svc HR/permits/configuration on the shipped seed: the app's request form offers the company's absence justifications
Public Class PermessiConfigurazioneTests
    <Fact>
    Public Sub ConfigurationOffersAbsenceJustifications()
        ' pwnet is the employee TPCD1; TPCG is an absence that needs approval
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TPCD1', 'Luca', 'Bianchi', '', 1, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TPCD1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('TPCG', 'Ferie', 1, 2, '01')")
        Dim R = Send("GET", "PegasoMobile.svc/HR/permits/configuration", Nothing, "Authorization", "Bearer " & MobileToken("t-pc1"), "pw-device", "t-pc1", "pw-user", "pwnet")
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("TPCD1", JsonValue(R.Body, "employee"))
        Assert.Contains("""Code"":""TPCG""", R.Body.Substring(R.Body.IndexOf("""justificatives""")))
    End Sub
End Class
