' 001 invoice and pro-forma layouts (MODALITASTAMPA) that read their titles from the English dictionary for a foreign customer, from
' the preview: each prints the document's number and customer with every section's title (header, row titles and due dates), each
' title found in the dictionary.
Public Class FattureClienteEsteroLayoutTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Private Shared Function Righe() As String()
        Dim D = Path.Combine(Host.Root, "LOG")
        Return If(Directory.Exists(D), Directory.GetFiles(D).SelectMany(Function(f) File.ReadAllLines(f)).ToArray, New String() {})
    End Function

    ' Each layout's preview of document K: what it lacks (the number, the customer, a title it could not find).
    Private Shared Function Stampa(L As StrutturaLogin, Layout As String(), Schermata As Func(Of Control), Query As String, Numero As String) As List(Of String)
        Dim Errori As New List(Of String)
        For Each Modo In Layout
            L.ParametriAziendali("MODALITASTAMPA") = Modo
            Dim Da = Righe().Length, Inizio = Now.AddSeconds(-1)
            Schermo(Schermata(), Query, L)
            Dim Testo = TestoPdf(Inizio), Chiavi = Righe().Skip(Da).Where(Function(r) r.Contains("KeyNotFoundException")).ToList
            If Not Testo.Contains(Numero) OrElse Not (Testo.Contains("Cliente Altri Srl") OrElse Testo.Contains("CLTSTA")) OrElse Chiavi.Count > 0 Then Errori.Add(Modo & ": " & Left(Testo, 300) & " | " & String.Join(" / ", Chiavi.Select(Function(r) Left(r, 200))))
        Next
        Return Errori
    End Function

    <Fact>
    Public Sub ForeignCustomerPrintsEverySection()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Dim Kr = CInt(Altri("PreparaRigaDDT"))
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, UE) VALUES ('54', 'Germania', 'EUR', 'DE', 'DE', 1)")
        Sql("UPDATE an_enti SET NAZIONE=54 WHERE CODICE='CLTSTA'")
        Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA-0911", ""))
        Dim Errori = Stampa(L, {"GERM", "GARROREL", "VALL", "WELNOLIO", "TAM", "DALLEVAN", "DORVAVIA"}, Function() New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, "FTA-0911")
        Dim Kp = CInt(Altri("NuovaProforma", L, "PFA-0912"))
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & Kp & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        Errori.AddRange(Stampa(L, {"MELLEVIA", "OLMOEC", "TAM"}, Function() New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=anteprimapdf&confermato=true&chiavefattura=" & Kp, "PFA-0912").Select(Function(x) "proforma " & x))
        Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
    End Sub
End Class
