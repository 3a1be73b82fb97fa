' 006 production orders: search, card, creation and confirmation, shop-floor recordings, output declarations.
Public Class OrdiniTests
    Implements IDisposable
    ''' <summary>
    ''' Query-string prefix; each request appends its page number and action.
    ''' </summary>
    Private Const App = "app=GestioneOrdiniProduzione&page="

    ''' <summary>
    ''' Inserts an order for 40 PZ of PRD-OP1 on line LTST, warehouse MAGT1, with state Stato (R by
    ''' default).
    ''' </summary>
    Friend Shared Function NuovoOrdine(Numero As String, Optional Stato As String = "R") As Integer
        Sql("INSERT INTO dt_ordprz (NUMEROORDINE, ANNO, CODICEPRODOTTO, DESCPROD, MAGAZZINO, UM, QUANTITA, LINEAPRODUZIONE, STATOORDINE, DATAORDINE, DATACONSEGNARICHIESTA, DATACREAZIONE, DITTA) VALUES (?, 2024, 'PRD-OP1', 'Supporto motore', 'MAGT1', 'PZ', 40, 'LTST', ?, 20240315, 20240405, NOW(), '01')", Numero, Stato)
        ' Returns the highest key with that number, so if a number is reused the newest order is
        ' returned.
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
    End Function

    ' The production line and the product of the orders, and the right to see every line.
    Sub New()
        ' INSERT IGNORE leaves an existing row in place instead of failing on its key.
        Sql("INSERT IGNORE INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('LTST', 'Linea prova', '01')")
        Sql("INSERT IGNORE INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('PRD-OP1', 'Supporto motore', 'PZ', '01', NOW())")
        ' A plain INSERT, so each construction adds a supply row; Dispose deletes every row for
        ' PRD-OP1.
        Sql("INSERT INTO an_prod_app (CODICEPRODOTTO, TIPOAPPROVIGIONAMENTO, LINEAPRODUZIONE, PREDEFINITO, DITTA) VALUES ('PRD-OP1', 'P', 'LTST', 'true', '01')")
        Sql("INSERT IGNORE INTO an_prz_impianti (CODICE, DESCRIZIONE, DITTA) VALUES ('PRESSA1', 'Pressa prova', '01')")
        Sql("INSERT IGNORE INTO an_prz_fasi (CODICE, DESCRIZIONE, SOGGETTARILEVAZIONE, DITTA) VALUES ('FTST', 'Stampaggio prova', 'true', '01')")
        Sql("INSERT IGNORE INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGT1', 'Magazzino prova', '01')")
        ' A group-wide grant of all production lines, so the orders of line LTST are visible.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'LINEEAUTORIZZATETUTTE', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM an_prz_linee WHERE CODICE='LTST'") : Sql("DELETE FROM an_prod WHERE CODICE='PRD-OP1'") : Sql("DELETE FROM an_prod_app WHERE CODICEPRODOTTO='PRD-OP1'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE='PRESSA1'") : Sql("DELETE FROM an_prz_fasi WHERE CODICE='FTST'")
        Sql("DELETE FROM an_magazzini WHERE CODICE='MAGT1'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='LINEEAUTORIZZATETUTTE'")
        ' Removes the stock movements and stock rows that output declarations on PRD-OP1 create.
        Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO='PRD-OP1'") : Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO='PRD-OP1'")
    End Sub

    <Fact>
    Public Sub SearchAndCardShowTheOrder()
        Dim K = NuovoOrdine("OPT-001")
        Try
            ' Search by order number on page 5.
            Dim Lista = Schermo(New GestioneOrdiniProduzione.RicercaOrdini, App & "5&azione=caricatabella&modalitaricerca=perordine&cercanumeroordine=OPT-001")
            Assert.True(Lista.Contains("OPT-001") AndAlso Lista.Contains("PRD-OP1"), Lista & Log())
            ' A number matching nothing must not list the order.
            Assert.DoesNotContain("OPT-001", Schermo(New GestioneOrdiniProduzione.RicercaOrdini, App & "5&azione=caricatabella&modalitaricerca=perordine&cercanumeroordine=ZZZ"))
            ' Page 6's header table of the card, reached by order key.
            Dim Scheda = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, App & "6&azione=caricatabellatestata&chiaveordine=" & K)
            Assert.True(Scheda.Contains("OPT-001") AndAlso Scheda.Contains("Supporto motore"), Log())
        Finally
            ' The finally block deletes the order even when an assertion fails.
            Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
        End Try
    End Sub

    ' A user whose authorized lines are LTST2 and LTST3: the card of an order of line LTST offers no edit button.
    <Fact>
    Public Sub CardOffersNoEditOnALineNotAuthorized()
        Dim K = NuovoOrdine("OPT-005")
        ' User-level rows for pwnet: all-lines false and an explicit list that leaves out LTST.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'pwnet', 'GestioneOrdiniProduzione', 'LINEEAUTORIZZATETUTTE', 'false'), ('01', 'AMMINISTRAZIONE', 'pwnet', 'GestioneOrdiniProduzione', 'LINEEAUTORIZZATE', 'LTST2,LTST3')")
        Try
            Dim Scheda = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, App & "6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K)
            ' The card's toolbar must be rendered, while Clic finds no passamodalitamodifica
            ' action in it and yields "".
            Assert.True(Scheda.Contains("toolschedaordine") AndAlso Clic(Scheda, {"azione=passamodalitamodifica&"}) = "", Scheda & Log())
        Finally
            ' Removes only the pwnet rows, leaving the group-wide grant from the constructor in
            ' place.
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND UTENTE='pwnet' AND FUNZIONE IN ('LINEEAUTORIZZATETUTTE', 'LINEEAUTORIZZATE')")
            Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
        End Try
    End Sub

    ' An order with one phase and its program on the press: order, phase and program keys.
    Private Shared Function OrdineInProduzione(Numero As String) As Integer()
        Dim K = NuovoOrdine(Numero)
        ' The phase deposits into MAGT1, which is where the declared output later appears in
        ' stock.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, SOGGETTARILEVAZIONE, MAGAZZINOVERSAMENTO, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'MAGT1', '01')", K)
        Dim KF = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, NOW(), NOW(), '01')", K, KF)
        ' Keys in a fixed order: 0 is the order, 1 the phase, 2 the program.
        Return {K, KF, CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K))}
    End Function

    Private Shared Sub TogliOrdine(K As Integer)
        ' Child tables are cleared first (declarations, recordings, programs, phases), then the
        ' order row itself.
        For Each T In {"dt_ordprz_vers", "dt_ordprz_ril", "dt_ordprz_prog", "dt_ordprz_fasi"} : Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE=?", K) : Next
        Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
    End Sub

    <Fact>
    Public Sub ShopFloorRecordingIsStored()
        Dim O = OrdineInProduzione("OPT-003")
        Try
            ' The recording action takes the program key O(2).
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, App & "2&azione=inseriscirilevazione&chiaveprogramma=" & O(2))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_ril WHERE CHIAVEORDINE=? AND CHIAVEPROGRAMMA=? AND CODICEPRODOTTO='PRD-OP1'", O(0), O(2))) > 0, Html & Log())
        Finally
            TogliOrdine(O(0))
        End Try
    End Sub

    <Fact>
    Public Sub OutputIsDeclaredOnARecording()
        Dim O = OrdineInProduzione("OPT-004")
        Try
            Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, App & "2&azione=inseriscirilevazione&chiaveprogramma=" & O(2))
            Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_ril WHERE CHIAVEORDINE=?", O(0)))
            ' Gives the recording 30 pieces, so the declaration of 20 stays within what was
            ' recorded.
            Sql("UPDATE dt_ordprz_ril SET QUANTITA=30 WHERE CHIAVE=?", R)
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, App & "2&azione=versaquantita&confermato=true&chiaveordine=" & O(0) & "&chiaverilevazione=" & R & "&quantitaversata=20")
            ' The declarations on the recording must add up to exactly 20.
            Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R)) = 20D, Html & Log())
            ' The same 20 must show up as stock of PRD-OP1 in MAGT1, the phase's deposit
            ' warehouse.
            Assert.Equal(20D, CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_maga_gia WHERE PRODOTTO='PRD-OP1' AND MAGAZZINO='MAGT1'")))
        Finally
            TogliOrdine(O(0))
        End Try
    End Sub
End Class
