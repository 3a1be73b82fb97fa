' 001 invoice card's rows tab, a row's packaging window: a component added to the row's packaging group with its discharge mode and
' kind chosen in the component window keeps them, and its edit shows them chosen; an edit keeps a fractional quantity of boxes.
Public Class FatturaImballoComponenteTests
    ' The invoice setup, card and rows tab of FattureFinestreTests (customer CLTSTW, product ART-DW1, warehouse MAGW1), called as they are.
    Private Shared Function Da(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureFinestreTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Passo(L As StrutturaLogin, Html As String, Chiave As String, Contiene As String, Optional Valori As Dictionary(Of String, String) = Nothing) As String
        Return CStr(Da("Invia", L, Clic(Html, Chiave, Contiene, Valori), False))
    End Function
    ' The option chosen in the drop-down whose id ends with Campo.
    Private Shared Function Scelto(Html As String, Campo As String) As String
        Dim Lista = Regex.Match(Html, "<select[^>]*id=""[^""]*" & Campo & """[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Match(Lista, "<option selected=""selected"" value=""([^""]*)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub ComponentWindowKeepsTheChosenDischargeModeAndKind()
        Try
            Dim L = CType(Da("Prepara"), StrutturaLogin), K = CInt(Da("Fattura", L, "0065"))
            ' The packaging group the product is packed in and the box it takes as a component (master data), managed where the company enables it.
            Sql("INSERT INTO an_imballi (CODICE, DESCRIZIONE, CAPACITA, DITTA) VALUES ('GIWC', 'Scatola componenti', 10, '01')")
            Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (9032, 'ART-DW1', 'GIWC', '0', '', '01')")
            Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, MAGPRELIEVODEFAULT, DITTA, PWDATA) VALUES ('CMP-DW1', 'Cartone finestre', 'PZ', 'MAGW1', '01', NOW())")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIIMBALLI', 'true')")
            Dim Righe = CStr(Da("Ricarica", L, Da("RigaDaOrdine", L, K), "righe"))
            Dim Html = Passo(L, Righe, "TextCell", "azione=gestisciimballi")
            Html = Passo(L, Passo(L, Html, "ButtonAdd", "azione=inseriscigruppoimballi"), "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaGruppoImballi_Hidden", "GIWC"}, {"_TextQuantitaAssegnata", "2"}})
            ' The group's new component: a box discharged on the product's deposit (V), an outer one (E).
            Dim Finestra = Passo(L, Passo(L, Html, "script", "azione=gestisciimballi"), "ButtonAdd", "azione=inseriscicomponenteimballo")
            Dim Post = Clic(Finestra, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaComponenteImballo_Hidden", "CMP-DW1"}, {"_TextQuantitaImballi", "1"}, {"_DropScarico", "V"}, {"_DropTipoComponente", "E"}})
            Dim Dopo = CStr(Da("Invia", L, Post, False))
            Assert.True(CStr(Sql("SELECT CONCAT(SCARICOCOMPONENTE, TIPOCOMPONENTE) FROM dt_fatven_rows_imb WHERE CODICECOMPONENTE='CMP-DW1'")) = "VE", Post & vbLf & Dopo & Log())
            ' The component's edit opens its window with the stored choices selected.
            Finestra = Passo(L, Passo(L, Dopo, "script", "azione=gestisciimballi"), "ButtonModify", "azione=modificacomponenteimballo")
            Assert.Equal("V", Scelto(Finestra, "_DropScarico"))
            Assert.Equal("E", Scelto(Finestra, "_DropTipoComponente"))
        Finally
            Sql("DELETE i FROM dt_fatven_rows_imb i JOIN dt_fatven_head h ON h.CHIAVE=i.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'")
            Sql("DELETE FROM an_imballi WHERE CODICE='GIWC'") : Sql("DELETE FROM an_prod_imb WHERE CHIAVE=9032") : Sql("DELETE FROM an_prod WHERE CODICE='CMP-DW1'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIIMBALLI'")
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            Da("PulisciScheda")
        End Try
    End Sub

    <Fact>
    Public Sub ComponentEditKeepsItsFractionalQuantity()
        Try
            Dim L = CType(Da("Prepara"), StrutturaLogin), K = CInt(Da("Fattura", L, "0065"))
            Sql("INSERT INTO an_imballi (CODICE, DESCRIZIONE, CAPACITA, DITTA) VALUES ('GIWC', 'Scatola componenti', 10, '01')")
            Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (9032, 'ART-DW1', 'GIWC', '0', '', '01')")
            Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, MAGPRELIEVODEFAULT, DITTA, PWDATA) VALUES ('CMP-DW1', 'Cartone finestre', 'PZ', 'MAGW1', '01', NOW())")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIIMBALLI', 'true')")
            Dim Righe = CStr(Da("Ricarica", L, Da("RigaDaOrdine", L, K), "righe"))
            Dim Html = Passo(L, Righe, "TextCell", "azione=gestisciimballi")
            Html = Passo(L, Passo(L, Html, "ButtonAdd", "azione=inseriscigruppoimballi"), "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaGruppoImballi_Hidden", "GIWC"}, {"_TextQuantitaAssegnata", "2"}})
            Dim Finestra = Passo(L, Passo(L, Html, "script", "azione=gestisciimballi"), "ButtonAdd", "azione=inseriscicomponenteimballo")
            Html = Passo(L, Finestra, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaComponenteImballo_Hidden", "CMP-DW1"}, {"_TextQuantitaImballi", "2.5"}, {"_DropScarico", "V"}, {"_DropTipoComponente", "E"}})
            ' The component's edit, confirmed with only its discharge mode changed, keeps the 2.5 boxes it holds.
            Finestra = Passo(L, Passo(L, Html, "script", "azione=gestisciimballi"), "ButtonModify", "azione=modificacomponenteimballo")
            Dim Post = Clic(Finestra, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_DropScarico", "S"}})
            Dim Dopo = CStr(Da("Invia", L, Post, False))
            Assert.True(CStr(Sql("SELECT CONCAT(SCARICOCOMPONENTE, ' ', CAST(QUANTITAIMBALLI AS DECIMAL(18,2))) FROM dt_fatven_rows_imb WHERE CODICECOMPONENTE='CMP-DW1'")) = "S 2.50", Post & vbLf & Dopo & Log())
        Finally
            Sql("DELETE i FROM dt_fatven_rows_imb i JOIN dt_fatven_head h ON h.CHIAVE=i.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'")
            Sql("DELETE FROM an_imballi WHERE CODICE='GIWC'") : Sql("DELETE FROM an_prod_imb WHERE CHIAVE=9032") : Sql("DELETE FROM an_prod WHERE CODICE='CMP-DW1'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIIMBALLI'")
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            Da("PulisciScheda")
        End Try
    End Sub
End Class
