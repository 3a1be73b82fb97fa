Partial Public Class FunzioniCommessa

    ' Inserts one job row (dt_commes_rows) inside the caller's transaction; True when written.
    Function InserisciRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal CodiceProdotto As String, ByVal Quantita As Decimal,
                                   ByVal DescrizioneProdotto As String, ByVal UnitaMisura As String, ByVal Materiale As String, ByVal Marca As String, ByVal Dimensioni As String, ByVal CodiceCommerciale As String,
                                   ByVal PresenzaFigli As Boolean, ByVal Livello As Integer, ByVal CodiceCompleto As String, ByVal QuantitaInCommessa As Double, ByVal QuantitaInOrdineAcquisto As Double,
                                   ByVal QuantitaInOrdineContoLavoro As Double, ByVal QuantitaInAllestimento As Double, ByVal QuantitaInLavorazione As Double, ByVal QuantitaImpegnataPerContoLavoro As Double,
                                   ByVal QuantitaImpegnataPerProduzione As Double, ByVal QuantitaInOrdineAcquistoInTransito As Double, ByVal QuantitaInOrdineContoLavoroInTransito As Double,
                                   ByVal QuantitaUtilizzata As Double, ByVal DataConsegna As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal NumeroOrdine As String,
                                   ByVal DataOrdine As Integer, ByVal CodiceFornitore As String, ByVal DescrizioneFornitore As String, ByVal CostoAcquisti As Double, ByVal CostoContoLavoro As Double,
                                   ByVal CostoProduzione As Double, ByVal CostoMateriale As Double, ByVal TotaleCostoProprio As Double, ByVal CostoDerivatoAcquisti As Double, ByVal CostoDerivatoContoLavoro As Double,
                                   ByVal CostoDerivatoProduzione As Double, ByVal CostoDerivatoMateriale As Double, ByVal TotaleCostoDerivato As Double) As Boolean
        Try
            Dim Cmd As New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM dt_commes_rows", DBData, DBDataTran)
            Dim Chiave As Integer = CInt(Cmd.ExecuteScalar())
            Dim Tipo As String = ""
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto : Tipo = "A"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro : Tipo = "C"
                Case TelnoVan.TelnoVan.TipoOrdine.Produzione : Tipo = "P"
            End Select
            Dim Valori As Object() = {Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", Chiave, CodiceCommessa & "", CodiceProdotto & "", Quantita, DescrizioneProdotto & "", UnitaMisura & "",
                Materiale & "", Marca & "", Dimensioni & "", CodiceCommerciale & "", PresenzaFigli.ToString, Livello, CodiceCompleto & "", QuantitaInCommessa, QuantitaInOrdineAcquisto, QuantitaInOrdineContoLavoro,
                QuantitaInAllestimento, QuantitaInLavorazione, QuantitaImpegnataPerContoLavoro, QuantitaImpegnataPerProduzione, QuantitaInOrdineAcquistoInTransito, QuantitaInOrdineContoLavoroInTransito,
                QuantitaUtilizzata, DataConsegna, ChiaveOrdine, Tipo, NumeroOrdine & "", DataOrdine, CodiceFornitore & "", DescrizioneFornitore & "", CostoAcquisti, CostoContoLavoro, CostoProduzione, CostoMateriale,
                TotaleCostoProprio, CostoDerivatoAcquisti, CostoDerivatoContoLavoro, CostoDerivatoProduzione, CostoDerivatoMateriale, TotaleCostoDerivato}
            Cmd = New OdbcCommand("INSERT INTO dt_commes_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICECOMMESSA,CODICEPRODOTTO,QUANTITA,DESCRIZIONEPRODOTTO,UM,MATERIALE,MARCA,DIMENSIONI," &
                "CODICECOMMERCIALE,PRESENZAFIGLI,LIVELLO,CODICECOMPLETO,QUANTITAINCOMMESSA,QUANTITAINORDINEACQUISTO,QUANTITAINORDINECONTOLAVORO,QUANTITAINALLESTIMENTO,QUANTITAINLAVORAZIONE," &
                "QUANTITAIMPEGNATAPERCONTOLAVORO,QUANTITAIMPEGNATAPERPRODUZIONE,QUANTITAINORDINEACQUISTOINTRANSITO,QUANTITAINORDINECONTOLAVOROINTRANSITO,QUANTITAUTILIZZATA,DATACONSEGNA,CHIAVEORDINE," &
                "TIPOORDINE,NUMEROORDINE,DATAORDINE,CODICEFORNITORE,DESCRIZIONEFORNITORE,COSTOACQUISTI,COSTOCONTOLAVORO,COSTOPRODUZIONE,COSTOMATERIALE,TOTALECOSTOPROPRIO,COSTODERIVATOACQUISTI," &
                "COSTODERIVATOCONTOLAVORO,COSTODERIVATOPRODUZIONE,COSTODERIVATOMATERIALE,TOTALECOSTODERIVATO) VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,''" & String.Concat(Enumerable.Repeat(",?", Valori.Length - 3)) & ")", DBData, DBDataTran)
            For Each V As Object In Valori
                Cmd.Parameters.AddWithValue("@P", V)
            Next
            Return Cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
