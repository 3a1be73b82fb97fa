' 006 desktop's labels of deposits: the window its icon opens, searched by order number, lists the order's deposit still to print
' with its print button (the deposit made by OrdiniVersamentiTests' steps on order 990051, removed by OrdiniJobsTests).
Public Class EtichetteVersamentiDesktopTests

    ''' <summary>
    ''' Invokes T's private Shared method Nome by reflection with Valori, so this test reuses the
    ''' order and deposit steps of OrdiniVersamentiTests; the result comes back as Object for the
    ''' caller to cast.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Ordini(Q As String) As String
        Return Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Q, Nothing, True)
    End Function

    <Fact>
    Public Sub DesktopListsADepositToPrint()
        ' Base is disposed in Finally, so its setup and its teardown bracket everything this test
        ' writes through its steps.
        Dim Base As New OrdiniVersamentiTests
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneEtichette', 'ETICHDASTAMP')")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'ABILITASTAMPAETICHVERS', 'true')")
        Try
            Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990051"))
            ' Rilevazione records 40 on the order's FSTK phase and returns the recording key;
            ' Versa then deposits 40 on it, and V is the newest deposit of that recording.
            Dim R = CInt(Da(Of OrdiniVersamentiTests)("Rilevazione", K, Da(Of OrdiniVersamentiTests)("Fase", K, "FSTK"), 40, 0))
            Da(Of OrdiniVersamentiTests)("Versa", K, R, 40, 0)
            Dim V = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R))
            Dim Desktop = Schermo(New GestioneOrdiniProduzione.Desktop, "app=GestioneOrdiniProduzione&page=1&azione=caricatabella&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Ordini(Clic(Desktop, {"azione=stampaetichette&", "modalitastampaetich=versamenti&"}))
            ' The search box is filled with 990051 and the control whose query holds
            ' findnumeroordine is posted, as the window's own search would be.
            Dim Lista = Ordini(Clic(Finestra, {"azione=stampaetichette&", "findnumeroordine="}, New Dictionary(Of String, String) From {{"_TextFindNumeroOrdine", "990051"}}))
            ' A non-empty query means the filtered list holds the print button for deposit V and
            ' no other deposit.
            Assert.True(Clic(Lista, {"azione=stampaetichetta&", "kversamento=" & V & "&"}) <> "", Desktop & Finestra & Lista & Log())
        Finally
            Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='GestioneEtichette' AND MODULO='ETICHDASTAMP'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='ABILITASTAMPAETICHVERS'")
            Base.Dispose()
        End Try
    End Sub
End Class
