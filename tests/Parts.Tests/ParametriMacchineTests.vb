' 006 machine parameters: the press-mould-compound combinations of AssegnaParametriMacchine (page 7), their parameters, and their assignment to an order (page 2).
Public Class ParametriMacchineTests
    Implements IDisposable
    ''' <summary>
    ''' Query prefix for page 7, the combinations screen. Each call appends the action's name.
    ''' </summary>
    Private Const Pm = "app=GestioneOrdiniProduzione&page=7&azione="
    ''' <summary>
    ''' Query prefix for page 2, where a combination is assigned to an order.
    ''' </summary>
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    ''' <summary>
    ''' Created with each instance and disposed last in Dispose, after this class's own rows are
    ''' gone.
    ''' </summary>
    Private ReadOnly Base As New OrdiniJobsTests

    Sub New()
        ' INSERT IGNORE leaves the mould and compound untouched if they already exist.
        ' ParametriMacchineDomandaTests and ParametroTolleranzaSchedaOrdineTests also create an
        ' instance of this class and so reuse these rows.
        Sql("INSERT IGNORE INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('STM-PM1', 'Stampo prova', 'PZ', '01', NOW()), ('MSC-PM1', 'Mescola prova', 'KG', '01', NOW())")
        ' Numeric parameter PTEMP (TIPO 3, unit C, 1 decimal). Every parameter inserted by these
        ' tests uses this code.
        Sql("INSERT IGNORE INTO an_spetec (CODICE, DESCRIZIONE, TIPO, TIPOCONFRONTO, UM, DECIMALI, VALORIPREDEFINITI, CONDIZIONETABELLA, DESCRIZIONELUNGA, CONDIZIONEEREDITATO, DITTA) VALUES ('PTEMP', 'Temperatura stampo', 3, 0, 'C', 1, '', '', '', '', '01')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Children are deleted before their parents: order-combination parameters, order
        ' combinations, combination parameters, combinations, then the parameter and products.
        ' Deleting by STAMPO also removes the 41 rows added by the sort test.
        Sql("DELETE FROM dt_ordprz_prstme_para WHERE CODICEPARAMETRO='PTEMP'") : Sql("DELETE FROM dt_ordprz_prstme WHERE STAMPO='STM-PM1'")
        Sql("DELETE FROM dt_stamppresmesc_para WHERE CODICEPARAMETRO='PTEMP'") : Sql("DELETE FROM dt_stamppresmesc WHERE STAMPO='STM-PM1'")
        Sql("DELETE FROM an_spetec WHERE CODICE='PTEMP'") : Sql("DELETE FROM an_prod WHERE CODICE IN ('STM-PM1', 'MSC-PM1')")
        Base.Dispose()
    End Sub

    ' The combination of press PRESSA1, mould STM-PM1 and compound MSC-PM1 for PRD-OP1, entered on page 7: its key.
    Private Shared Function Combinazione() As Integer
        ' confermato=true posts the insert directly, with no confirm step.
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        ' Returns the newest STM-PM1/PRESSA1 key. It returns 0 when no such row exists, which is
        ' why callers assert K > 0.
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_stamppresmesc WHERE STAMPO='STM-PM1' AND PRESSA='PRESSA1'"))
    End Function

    Private Shared Function Parametro(K As Integer) As String
        ' The value is sent as "180,5" with a comma, as the page expects. The returned HTML is
        ' used only in failure messages.
        Return Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "inserisciparametro&chiavecombinazione=" & K & "&parametro=PTEMP&valorenumerico1=180,5&valorenumerico2=0&tolleranza=2&container2=c2")
    End Function

    <Fact>
    Public Sub CombinationIsEnteredAndListed()
        ' If an earlier call left a combination in place, K can point to that older row.
        Dim K = Combinazione()
        Assert.True(K > 0, Log())
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "caricatabella&container1=c1&container2=c2&container3=c3")
        Assert.True(Html.Contains("STM-PM1") AndAlso Html.Contains("PRESSA1"), Right(Html, 400) & Log())
    End Sub

    ' On the second of three pages of combinations, a column's sort arrow sorts that page: it does not move on a page.
    <Fact>
    Public Sub SortingStaysOnTheCurrentPage()
        ' The keys are fixed at 990101 to 990141. All 41 rows use mould STM-PM1, so Dispose
        ' removes them.
        For I = 1 To 41
            Sql("INSERT INTO dt_stamppresmesc (CHIAVE, PRESSA, STAMPO, MESCOLA, PRODOTTO, DITTA) VALUES (?, 'PRESSA1', 'STM-PM1', 'MSC-PM1', 'PRD-OP1', '01')", 990100 + I)
        Next
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "caricatabella&container1=c1&container2=c2&container3=c3")
        ' The page moves forward through its own link, after which the page field must read 2.
        Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Clic(Html, {"azione=pageforward&"}))
        Assert.Matches("value=""2""[^>]*InputPage", Html)
        ' After the descending sort link is followed, the page field must still read 2.
        Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Clic(Html, {"ordverso=decrescente&"}))
        Assert.True(Regex.IsMatch(Html, "value=""2""[^>]*InputPage"), Right(Html, 600) & Log())
    End Sub

    <Fact>
    Public Sub ParameterIsStoredOnTheCombination()
        Dim K = Combinazione()
        Dim Html = Parametro(K)
        ' A stored value of 180.5 shows that the comma in "180,5" was read as a decimal separator.
        Assert.True(CDec(Sql("SELECT COALESCE(MAX(VALORENUMERICO1), 0) FROM dt_stamppresmesc_para WHERE CHIAVECOMBINAZIONE=? AND CODICEPARAMETRO='PTEMP'", K)) = 180.5D, Right(Html, 300) & Log())
    End Sub

    ' The combination (with its parameter) chosen on an order on page 2, as the order card posts it: the key of the order's combination.
    Private Shared Function Assegna(O As Integer, ByRef Html As String) As Integer
        ' The combination is created and given its PTEMP parameter before it is posted onto order
        ' O.
        Dim K = Combinazione()
        Parametro(K)
        ' risposta1 to risposta3 answer the assignment's questions as the order card would. Html
        ' receives the response so callers can report it.
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inseriscicombinazione&azione2=inseriscicombinazione&chiavecombinazione=" & K & "&stampo=STM-PM1&chiavedettaglio=1&risposta1=true&risposta2=true&risposta3=false&chiaveordine=" & O)
        ' Returns the key of the order's own combination row, or 0 if none was written.
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_prstme WHERE CHIAVEORDINE=? AND PRESSA='PRESSA1'", O))
    End Function

    <Fact>
    Public Sub CombinationIsAssignedToTheOrderWithItsParameters()
        Dim Html = ""
        ' The parameter must have been copied onto the order's combination, whose key is KO, not
        ' onto the original combination.
        Dim KO = Assegna(OrdiniTests.NuovoOrdine("990091"), Html)
        Assert.True(KO > 0, Right(Html, 300) & Log())
        Assert.Equal(180.5D, CDec(Sql("SELECT COALESCE(MAX(VALORENUMERICO1), 0) FROM dt_ordprz_prstme_para WHERE CHIAVECOMBINAZIONE=?", KO)))
    End Sub

    <Fact>
    Public Sub AlertLevelOfTheOrderCombinationIsShownAndSaved()
        Dim O = OrdiniTests.NuovoOrdine("990092")
        ' Because a literal is passed to a ByRef parameter, VB hands over a temporary, so the page
        ' HTML is discarded here.
        Dim KO = Assegna(O, "")
        ' The same query Q is used first to open the alert window and then, with confermato=true
        ' added, to save it.
        Dim Q = Pm & "livellosegnalazioni&provenienza=ordineproduzione&chiavecombinazione=" & KO & "&chiaveordine=" & O & "&container1=c1&container2=c2"
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Q)
        Assert.True(Html.Contains("windowlivellosegnalazioni") AndAlso Html.ToLower.Contains("numeroesitinegativi"), Right(Html, 300) & Log())
        Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Q & "&confermato=true&attivasegnalazione=true&numeroesitinegativi=3")
        ' Both must hold: 3 is saved on the order combination, and the reply leads back to page 6.
        Assert.True(CInt(Sql("SELECT NUMEROESITINEGATIVI FROM dt_ordprz_prstme WHERE CHIAVE=?", KO)) = 3 AndAlso Html.Contains("page=6"), Right(Html, 300) & Log())
    End Sub

    ' A parameter of lookup type whose values are in the global database (DB PWGLOBAL), picked in a combination's parameters
    ' window: its values' search opens that database.
    <Fact>
    Public Sub GlobalParameterIsLookedUpInTheGlobalDatabase()
        ' TIPO 4 makes this a lookup parameter. Its values are read from an_prz_turni in the
        ' database named PWGLOBAL.
        Sql("INSERT INTO an_spetec (CODICE, DESCRIZIONE, TIPO, DB, TABELLA, COLONNACODICE, COLONNADESCRIZIONE, VALORIPREDEFINITI, CONDIZIONETABELLA, DESCRIZIONELUNGA, CONDIZIONEEREDITATO, DITTA) VALUES ('PGLOB', 'Turno di stampaggio', 4, 'PWGLOBAL', 'an_prz_turni', 'CODICE', 'DESCRIZIONE', '', '', '', '', '01')")
        Try
            Dim L = Login()
            ' Whenever ConnString contains "Database=", this string differs from it in text, so
            ' the final equality shows which connection string was sent.
            L.DBGlobalString = TestDb.ConnString.Replace("Database=", "DATABASE=")
            Dim Finestra = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "gestioneabbinamento_parametri&chiavecombinazione=" & Combinazione() & "&parametro=PGLOB&container2=c2", L)
            ' The search button's request is parsed as a query string, and its dbconn value
            ' carries the encrypted connection string.
            Dim Cerca = HttpUtility.ParseQueryString(Clic(Finestra, "RicercaValori_ButtonSearch"))
            Assert.Equal(L.DBGlobalString, New TelnoVan.TelnoVan(L).DecryptData(Cerca("dbconn")))
        Finally
            ' The combination made here is removed by Dispose, not by this block.
            Sql("DELETE FROM an_spetec WHERE CODICE='PGLOB'")
        End Try
    End Sub
End Class
