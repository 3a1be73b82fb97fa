' 006 pages 3 (assembly) and 4 (machining): their buttons open page 13's hours windows for their own department kind, the work is
' done there, and the list of that kind (page 12) comes back.
Public Class MontaggioLavorazioniTests
    Implements IDisposable
    Private Const App = "app=GestioneOrdiniProduzione&page="
    Private ReadOnly Base As New OrdiniTests
    Private ReadOnly Oggi As String = Today.ToString("yyyyMMdd")

    ' Plant PRESSA1 (OrdiniTests' base data) in an assembly department and a machining one in turn; the user may manage both.
    Sub New()
        Sql("INSERT INTO an_prz_reparti (CODICE, DESCRIZIONE, TIPO, DITTA) VALUES ('RMG3', 'Montaggio prova', 3, '01'), ('RLV2', 'Lavorazione prova', 2, '01')")
        For Each F In {"GESTISCIMONTAGGIO", "GESTISCILAVORAZIONI"}
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', ?, 'true')", F)
        Next
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'CENTRODILAVOROLAVORAZIONE', 'PRESSA1')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T In {"dt_ordprz_ril", "dt_ordprz_fasi", "dt_ordprz_dis"}
            Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE CODICECOMMESSA = 'TMGX')")
        Next
        Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA LIKE 'TMGX%'") : Sql("DELETE FROM dt_ordprz WHERE CODICECOMMESSA = 'TMGX'")
        Sql("DELETE FROM dt_rich_leg WHERE CHIAVERICHIESTA IN (SELECT CHIAVE FROM dt_rich WHERE CODICECOMMESSA = 'TMGX')") : Sql("DELETE FROM dt_rich WHERE CODICECOMMESSA = 'TMGX'")
        Sql("DELETE FROM dt_commes_rows WHERE CODICECOMMESSA = 'TMGX'") : Sql("DELETE FROM dt_commes WHERE CODICE = 'TMGX'")
        Sql("DELETE FROM an_prz_reparti WHERE CODICE IN ('RMG3', 'RLV2')")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE IN ('GESTISCIMONTAGGIO', 'GESTISCILAVORAZIONI', 'CENTRODILAVOROLAVORAZIONE')")
        Base.Dispose()
    End Sub

    ' The page 12 list that page 13's answer loads, drawn.
    Private Shared Function ListaTornata(Html As String) As String
        Return Schermo(New GestioneOrdiniProduzione.GestioneOreCommesse, Clic(Html, "script", "page=12"), Nothing, True)
    End Function

    ' Page 3's insert button, on a job with a row of PRD-OP1: 2,5 hours of PRESSA1 (assembly department) entered in page 13's window
    ' are saved, and the assembly list shows them.
    <Fact>
    Public Sub AssemblyScreenInsertsHours()
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TMGX', 'Commessa montaggio', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TMGX', 'PRD-OP1', 1, '01', NOW())")
        Sql("UPDATE an_prz_impianti SET FASEASSEGNATA = 'FTST', LINEAPRODUZIONE = 'LTST', REPARTO = 'RMG3' WHERE CODICE = 'PRESSA1'")
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMontaggio, App & "3&azione=caricatabella&container1=c1&container2=c2&container3=c3&tab=situazione&cercadatada=" & Oggi & "&cercadataa=" & Oggi)
        Dim Q = Clic(Html, {"azione=inseriscilavorazione&"})
        Assert.True(Q.Contains("page=13&") AndAlso Q.Contains("tipireparto=3"), Q & vbLf & Html)
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
        Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"RicercaCommessa_Hidden", "TMGX"}, {"RicercaCentroDiLavoro_Hidden", "PRESSA1"}, {"TextOraInizio", "8"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "10"}, {"TextMinutiFine", "30"}})
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
        Assert.True(Html.Contains("ok_inseriscilavorazione"), Q & vbLf & Right(Html, 400) & Log())
        Assert.Equal(2.5D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TMGX' AND CENTRODILAVORO = 'PRESSA1'")))
        Assert.Contains("TMGX", ListaTornata(Html))
    End Sub

    ' Page 4's row menu on the first of two machining rows of today: Elimina, confirmed in page 13's window, removes that row, and the
    ' machining list comes back with the other.
    <Fact>
    Public Sub MachiningScreenDeletesARow()
        Sql("UPDATE an_prz_impianti SET REPARTO = 'RLV2' WHERE CODICE = 'PRESSA1'")
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CODICECOMMESSA, REPARTO, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, TOTALEORE, STATO, DITTA) VALUES (0, 'TMGXL', 'RLV2', 'PRESSA1', NOW(), NOW(), 1, '', '01'), (0, 'TMGXK', 'RLV2', 'PRESSA1', NOW(), NOW(), 1, '', '01')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneLavorazioni, App & "4&azione=caricatabella&container1=c1&container2=c2&container3=c3&tab=situazione&cercadatada=" & Oggi & "&cercadataa=" & Oggi)
        Dim Q = Clic(Html, "TextCell", "azione=eliminalavorazione&chiaverilevazione='+encodeURIComponent('" & CInt(Sql("SELECT CHIAVE FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TMGXL'")) & "')")
        Assert.True(Q.Contains("page=13&") AndAlso Q.Contains("tipireparto=2"), Q & vbLf & Html)
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Clic(Html, {"confermato=true&"}), Nothing, True)
        Assert.True(Html.Contains("ok_eliminalavorazione"), Right(Html, 400) & Log())
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TMGXL' AND STATO = ''")))
        Html = ListaTornata(Html)
        Assert.True(Html.Contains("TMGXK") AndAlso Not Html.Contains("TMGXL"), Html)
    End Sub
End Class
