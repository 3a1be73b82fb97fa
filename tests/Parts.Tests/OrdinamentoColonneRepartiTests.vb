' 006 pages 3 (assembly) and 4 (machining): each column's sort button of the list posts the page's search once, so sorting by
' employee or by work centre lists today's hours as sorting by job does.
Public Class OrdinamentoColonneRepartiTests
    Private Const App = "app=GestioneOrdiniProduzione&page="

    ''' <summary>
    ''' Shared setup of both tests. It gives PRESSA1 as both the assembly and the machining work
    ''' centre, and writes two recordings of today on it with opposite job and employee orders:
    ''' TORDA goes with DIP2 and TORDB with DIP1. It then loads page Numero's list for today and
    ''' returns what Clic yields for the inactive up-arrow button carrying ordinamento=Colonna.
    ''' </summary>
    Private Shared Function Ordinata(Pagina As Control, Numero As Integer, Colonna As String) As String
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'CENTRODILAVOROMONTAGGIO', 'PRESSA1'), ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'CENTRODILAVOROLAVORAZIONE', 'PRESSA1')")
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CODICECOMMESSA, CODICEDIPENDENTE, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, TOTALEORE, STATO, DITTA) VALUES (0, 'TORDA', 'DIP2', 'PRESSA1', NOW(), NOW(), 1, '', '01'), (0, 'TORDB', 'DIP1', 'PRESSA1', NOW(), NOW(), 1, '', '01')")
        Dim Oggi = Today.ToString("yyyyMMdd")
        Dim Html = Schermo(Pagina, App & Numero & "&azione=caricatabella&container1=c1&container2=c2&container3=c3&tab=situazione&cercadatada=" & Oggi & "&cercadataa=" & Oggi)
        Return Clic(Html, "ButtonNotActiveUpArrow", "ordinamento=" & Colonna & "&")
    End Function

    <Fact>
    Public Sub AssemblyListSortedByEmployee()
        Dim Q = Ordinata(New GestioneOrdiniProduzione.GestioneMontaggio, 3, "dipendente")
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMontaggio, Q, Nothing, True)
        ' By employee, DIP1 precedes DIP2, so TORDB must come before TORDA. Requiring IndexOf
        ' above 0 also fails the test when TORDB is missing and IndexOf gives -1.
        Assert.True(Html.IndexOf("TORDB") > 0 AndAlso Html.IndexOf("TORDB") < Html.IndexOf("TORDA"), Q & vbLf & Right(Html, 600) & Log())
    End Sub

    <Fact>
    Public Sub MachiningListSortedByWorkCentre()
        Dim Q = Ordinata(New GestioneOrdiniProduzione.GestioneLavorazioni, 4, "centrodilavoro")
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneLavorazioni, Q, Nothing, True)
        ' Both rows share PRESSA1, so their order under this sort is not fixed. The test checks
        ' only that the sorted search still lists both rows.
        Assert.True(Html.Contains("TORDA") AndAlso Html.Contains("TORDB"), Q & vbLf & Right(Html, 600) & Log())
    End Sub
End Class
