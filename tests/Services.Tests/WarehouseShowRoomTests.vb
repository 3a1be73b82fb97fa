' Warehouse.svc GetShowRoomInfo over HTTP: the handheld's showroom card of a product carries its carton weight and sizes (the
' product's additional parameters an_prod_pa CARTON_*) and its image, a document stored under the site's root (RELATIVO).
' The test makes and removes its own product, document and file.
Public Class WarehouseShowRoomTests
    ''' <summary>
    ''' PWNET_ROOT when set, else /srv/pwnet, plus TSSR; the service has to resolve RELATIVO paths
    ''' against the same root for the image to be found.
    ''' </summary>
    Private Shared ReadOnly Cartella As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "TSSR")

    ''' <summary>
    ''' Shared so it serves before and after the test alike: link, document, additional parameters
    ''' and product go, and the whole folder with its file.
    ''' </summary>
    Private Shared Sub Pulisci()
        Sql("DELETE FROM an_prod_all WHERE CODICEPRODOTTO = 'TSSR1'") : Sql("DELETE FROM dt_arch WHERE TIPO = 'IMMAGINE' AND NUMERO = 'TSSR1'")
        Sql("DELETE FROM an_prod_pa WHERE CODICE = 'TSSR1'") : Sql("DELETE FROM an_prod WHERE CODICE = 'TSSR1'")
        If IO.Directory.Exists(Cartella) Then IO.Directory.Delete(Cartella, True)
    End Sub

    <Fact>
    Public Sub ShowRoomCardCarriesCartonAndImage()
        ' Clearing first removes what an aborted run left behind.
        Pulisci()
        ' a 1 x 1 PNG
        Dim Png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC")
        IO.Directory.CreateDirectory(Cartella)
        IO.File.WriteAllBytes(IO.Path.Combine(Cartella, "lampada.png"), Png)
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSSR1', 'Lampada da esposizione', 'NR', '01', NOW())")
        ' The carton values the card must return: net weight 4.5 and sizes 60, 40 and 30.
        Sql("INSERT INTO an_prod_pa (CODICE, NUMRIGAVALORE, CARTON_NETTO, CARTON_L, CARTON_W, CARTON_H, DITTA) VALUES ('TSSR1', 1, 4.5, 60, 40, 30, '01')")
        ' The relative path is bound as a parameter, backslash included, pointing into the TSSR
        ' folder made above.
        Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, TIPOPERCORSO, PERCORSO, TIPORIFERIMENTO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('IMMAGINE', 'TSSR1', 20261214, NOW(), 'RELATIVO', ?, 'PRODOTTO', 'pwnet', 'png', 'Foto', '01')", "TSSR\lampada.png")
        ' The link row gets a fixed key and, through MAX, the code of the document just stored.
        Sql("INSERT INTO an_prod_all (CHIAVE, CODICEPRODOTTO, CODICEDOCUMENTO, DESCRIZIONE, TIPODOCUMENTO, DITTA) SELECT 990981, 'TSSR1', MAX(CODICE), 'Foto', 'IMMAGINE', '01' FROM dt_arch WHERE NUMERO = 'TSSR1'")
        Try
            Dim R = Send("GET", "Warehouse.svc/GetShowRoomInfo?Product=TSSR1", Nothing, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Lampada da esposizione", JsonValue(R.Body, "Description"))
            ' Decimals come back with six places: 4.5 reads "4.500000".
            Assert.Equal("4.500000", JsonValue(R.Body, "BoxWeight"))
            Assert.Equal("60.000000|40.000000|30.000000", JsonValue(R.Body, "BoxSizeLength") & "|" & JsonValue(R.Body, "BoxSizeWidth") & "|" & JsonValue(R.Body, "BoxSizeHeight"))
            ' The regex takes the single string of the Images array, which holds the file's bytes
            ' as Base64.
            Dim Immagine = Text.RegularExpressions.Regex.Match(R.Body, """Images"":\[""(?<i>[^""]+)""\]").Groups("i").Value
            Assert.StartsWith("iVBORw0KGgo", Immagine) ' the PNG, base64
        Finally
            Pulisci()
        End Try
    End Sub
End Class
