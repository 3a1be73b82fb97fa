' 006 the pick list of the day's production programs (crealistaprelievo): a program released on a machine for an order with a bill
' of materials is listed for its machine and day, and confirming the preview makes the movement list of its components.
Public Class ListaPrelievoProgrammiTests
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    Private ReadOnly Oggi As String = Today.ToString("yyyyMMdd")

    ' A product made on machine MLP1 in one phase, of two screws each.
    Private Shared Sub Anagrafiche()
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('LLP1', 'Linea prova', '01')")
        Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, UMTECNICA, RAPPORTOUM, LIVELLOPROD, DITTA, PWDATA) VALUES ('PLP1', 'Staffa', 'PZ', 'PZ', 1, 1, '01', NOW()), ('CLP1', 'Vite', 'PZ', 'PZ', 1, 3, '01', NOW())")
        Sql("INSERT INTO an_prod_app (CODICEPRODOTTO, TIPOAPPROVIGIONAMENTO, LINEAPRODUZIONE, PREDEFINITO, CONFERMATO, DITTA) VALUES ('PLP1', 'P', 'LLP1', 'true', 'true', '01')")
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, LINEAPRODUZIONE, DITTA) VALUES ('MLP1', 'Pressa prova', 'LLP1', '01')")
        Sql("INSERT INTO an_prz_fasi (CODICE, DESCRIZIONE, SOGGETTARILEVAZIONE, DITTA) VALUES ('FLP1', 'Stampaggio prova', 'true', '01')")
        Sql("INSERT INTO an_prz_turni (CODICE, DESCRIZIONE, DITTA) VALUES ('TLP1', 'Turno prova', '01')")
        Sql("INSERT INTO dt_prz_cicli (CODICEPRODOTTO, SEQUENZA, FASEPRODUZIONE, CENTRODILAVORO, SOGGETTARILEVAZIONE, DATAINIZIO, DATAFINE, DITTA) VALUES ('PLP1', 10, 'FLP1', 'MLP1', 'true', 20000101, 99991231, '01')")
        Sql("INSERT INTO dt_distin (PADRE, CODICE, SEQUENZA, COEFFICIENTE, DATAINIZIO, DATAFINE, DITTA) VALUES ('PLP1', 'CLP1', 10, 2, 20000101, 99991231, '01')")
    End Sub

    ' An order made by the screen and its phase released on MLP1 for today: the program's key.
    Private Function Programma(Numero As String) As Integer
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=" & Numero & "&dataordine=" & Oggi & "&prodotto=PLP1&magazzino=SEDE&quantita=40&lineaproduzione=LLP1&dataconsegnarichiesta=" & Oggi)
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
        Dim F = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=? AND CODICEFASE='FLP1'", K))
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "rilasciaordine&confermato=true&chiaveordine=" & K & "&chiavefase=" & F & "&numeroimpianti=1&impianto1=MLP1&quantita1=40&datainizioprod1=" & Oggi & "&datafineprod1=" & Oggi & "&numpersone1=1&turno1=TLP1")
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K))
    End Function

    Private Shared Function Liste() As Integer
        Return CInt(Sql("SELECT COUNT(DISTINCT L.CHIAVE) FROM dt_maga_list L JOIN dt_maga_list_rows R ON R.CHIAVELISTA = L.CHIAVE WHERE R.CODICEPRODOTTO='CLP1' AND L.MAGAZZINODESTINAZIONE='TRANSITO'"))
    End Function

    <Fact>
    Public Sub PickListIsMadeFromAReleasedProgram()
        Anagrafiche()
        Dim P = Programma("990301")
        Assert.True(P > 0, Log())
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&cercaimpianto=MLP1&cercagiorno=" & Oggi)
        Assert.True(Html.Contains("990301"), Log())
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&confermato=preview&cercaimpianto=MLP1&cercagiorno=" & Oggi & "&programmi=" & P & "&raggruppalista=false")
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&confermato=true&programmi=" & P & "&prodotti=0-CLP1&escludiprod=&cercaimpianto=0&cercasettimana=0&cercagiorno=" & Oggi & "&raggruppalista=0")
        Assert.True(Liste() = 1, Right(Html, 400) & Log())
    End Sub

    ' Two programs ticked, one list per order asked: the preview's confirmation carries both programs and the choice.
    <Fact>
    Public Sub PreviewConfirmationPicksEveryTickedProgram()
        Anagrafiche()
        Dim Programmi = Programma("990302") & "," & Programma("990303")
        Dim Anteprima = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&confermato=preview&cercaimpianto=MLP1&cercagiorno=" & Oggi & "&programmi=" & Programmi & "&raggruppalista=true")
        Dim Conferma = Clic(Anteprima, {"azione=crealistaprelievo&", "confermato=true"})
        Assert.Contains("programmi=" & HttpUtility.UrlEncode(Programmi).Replace("%2c", "%2C"), Conferma)
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Conferma, Post:=True)
        Assert.True(Liste() = 2, Conferma & Right(Html, 400) & Log())
    End Sub
    ' Three programs of the day, the components of one already in an open pick list (made from it first): the window draws a box for
    ' each free program and none for that one; the preview's Conferma of the ticked boxes makes their list, one that names the third
    ' is refused.
    <Fact>
    Public Sub ProgramInAnotherOpenListGetsNoBox()
        Anagrafiche()
        Dim A = Programma("990304"), B = Programma("990305"), C = Programma("990306")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&confermato=true&programmi=" & C & "&prodotti=0-CLP1&escludiprod=&cercaimpianto=MLP1&cercasettimana=0&cercagiorno=" & Oggi & "&raggruppalista=0")
        Assert.True(Liste() = 1, Log())
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&cercaimpianto=MLP1&cercagiorno=" & Oggi)
        Dim Caselle = String.Join(",", Regex.Matches(Html, "programmi=""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Assert.True(Caselle = A & "," & B AndAlso Html.Contains("990306"), Caselle & vbLf & Html & Log())
        Dim Conferma = Function(Programmi As String) Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "crealistaprelievo&confermato=preview&cercaimpianto=MLP1&cercagiorno=" & Oggi & "&programmi=" & Programmi & "&raggruppalista=false"), {"azione=crealistaprelievo&", "confermato=true"}), Post:=True)
        Html = Conferma(C & "," & A)
        Assert.True(Html.Contains("dettagli presenti in altre liste") AndAlso Liste() = 1, Right(Html, 600) & Log())
        Html = Conferma(Caselle)
        Assert.True(Liste() = 2, Right(Html, 600) & Log())
    End Sub
End Class
