' Reads and writes job rows (dt_commes_rows), their details (dt_commes_detail), per-job extra
' values and cost adjustments, and the job header. Each method runs on the connection and
' transaction the caller passes and never commits or rolls back. Public methods catch errors, log
' them through Utility.LogRecord, and return False or Nothing. Costs roll upward:
' AggiornaCostiRigheCommessa sums a row's top-level details into the row and can then call
' CalCosti_CostiComm_AggCostoCommessa for the job, which deleting an extra value can also trigger.
' Quantity moves read a detail with RecuperaDettaglioRigaCommessa, change it with
' AggiornaQuantitaDettaglioRigaCommessa, and relink or add dt_maga_mov movements.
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
            ' COALESCE turns the NULL maximum of an empty table into 0, so the first row gets key
            ' 1; with existing keys up to 7 the new key is 8.
            Dim Cmd As New OdbcCommand("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM dt_commes_rows", DBData, DBDataTran)
            Dim Chiave As Integer = CInt(Cmd.ExecuteScalar())
            Dim Tipo As String = ""
            ' Only these three order types get a letter code; any other TipoOrdine leaves Tipo as
            ' an empty string.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto : Tipo = "A"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro : Tipo = "C"
                Case TelnoVan.TelnoVan.TipoOrdine.Produzione : Tipo = "P"
            End Select
            ' The order of this array must match the column list from PWUTENTE on, skipping the
            ' literal STATO, because the markers are positional; appending "" turns Nothing
            ' strings into empty text, and PresenzaFigli is stored as the text "True" or "False".
            Dim Valori As Object() = {Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", Chiave, CodiceCommessa & "", CodiceProdotto & "", Quantita, DescrizioneProdotto & "", UnitaMisura & "",
                Materiale & "", Marca & "", Dimensioni & "", CodiceCommerciale & "", PresenzaFigli.ToString, Livello, CodiceCompleto & "", QuantitaInCommessa, QuantitaInOrdineAcquisto, QuantitaInOrdineContoLavoro,
                QuantitaInAllestimento, QuantitaInLavorazione, QuantitaImpegnataPerContoLavoro, QuantitaImpegnataPerProduzione, QuantitaInOrdineAcquistoInTransito, QuantitaInOrdineContoLavoroInTransito,
                QuantitaUtilizzata, DataConsegna, ChiaveOrdine, Tipo, NumeroOrdine & "", DataOrdine, CodiceFornitore & "", DescrizioneFornitore & "", CostoAcquisti, CostoContoLavoro, CostoProduzione, CostoMateriale,
                TotaleCostoProprio, CostoDerivatoAcquisti, CostoDerivatoContoLavoro, CostoDerivatoProduzione, CostoDerivatoMateriale, TotaleCostoDerivato}
            ' INUSE, USERINUSE, PRGINUSE, PWDATA and STATO are literals, so there is one marker
            ' per value: three written out plus Valori.Length - 3 repeated ",?", that is 3 + 40
            ' for the 43 values. A new column needs its name and its value at the same position.
            Cmd = New OdbcCommand("INSERT INTO dt_commes_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICECOMMESSA,CODICEPRODOTTO,QUANTITA,DESCRIZIONEPRODOTTO,UM,MATERIALE,MARCA,DIMENSIONI," &
                "CODICECOMMERCIALE,PRESENZAFIGLI,LIVELLO,CODICECOMPLETO,QUANTITAINCOMMESSA,QUANTITAINORDINEACQUISTO,QUANTITAINORDINECONTOLAVORO,QUANTITAINALLESTIMENTO,QUANTITAINLAVORAZIONE," &
                "QUANTITAIMPEGNATAPERCONTOLAVORO,QUANTITAIMPEGNATAPERPRODUZIONE,QUANTITAINORDINEACQUISTOINTRANSITO,QUANTITAINORDINECONTOLAVOROINTRANSITO,QUANTITAUTILIZZATA,DATACONSEGNA,CHIAVEORDINE," &
                "TIPOORDINE,NUMEROORDINE,DATAORDINE,CODICEFORNITORE,DESCRIZIONEFORNITORE,COSTOACQUISTI,COSTOCONTOLAVORO,COSTOPRODUZIONE,COSTOMATERIALE,TOTALECOSTOPROPRIO,COSTODERIVATOACQUISTI," &
                "COSTODERIVATOCONTOLAVORO,COSTODERIVATOPRODUZIONE,COSTODERIVATOMATERIALE,TOTALECOSTODERIVATO) VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,''" & String.Concat(Enumerable.Repeat(",?", Valori.Length - 3)) & ")", DBData, DBDataTran)
            ' ODBC binds ? markers by position, so the repeated "@P" name is irrelevant and only
            ' the order of addition counts.
            For Each V As Object In Valori
                Cmd.Parameters.AddWithValue("@P", V)
            Next
            ' Success means exactly one inserted row.
            Return Cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Updates the order link fields (date, key, type, number, supplier) of a job row; zeros and "" clear them.
    Public Function ModificaCampiDescrittiviRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataConsegna As Integer, ByVal ChiaveOrdine As Integer,
                                                         ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceFornitore As String, ByVal DescrizioneFornitore As String) As Boolean
        Dim Tipo As String = ""
        ' Unlike the insert, all three production variants map to "P"; any other type stores an
        ' empty string.
        Select Case TipoOrdine
            Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto : Tipo = "A"
            Case TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro : Tipo = "C"
            Case TelnoVan.TelnoVan.TipoOrdine.Produzione, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione, TelnoVan.TelnoVan.TipoOrdine.OrdineDiProduzione : Tipo = "P"
        End Select
        ' The row key goes first in the ParamArray and the SET fields follow in UPDATE order;
        ' EseguiCampiDescrittivi binds the key last for the WHERE.
        Return EseguiCampiDescrittivi(DBData, DBDataTran, "dt_commes_rows", Chiave, DataConsegna, ChiaveOrdine, Tipo, NumeroOrdine, DataOrdine, CodiceFornitore, DescrizioneFornitore)
    End Function

    ''' <summary>
    ''' Same update on a detail row, but TIPOORDINE receives the numeric enum value instead of a
    ''' letter code.
    ''' </summary>
    Public Function ModificaCampiDescrittiviDettaglioRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataConsegna As Integer, ByVal ChiaveOrdine As Integer,
                                                                  ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceFornitore As String, ByVal DescrizioneFornitore As String) As Boolean
        Return EseguiCampiDescrittivi(DBData, DBDataTran, "dt_commes_detail", Chiave, DataConsegna, ChiaveOrdine, CInt(TipoOrdine), NumeroOrdine, DataOrdine, CodiceFornitore, DescrizioneFornitore)
    End Function

    ''' <summary>
    ''' Valori(0) is the row key and Valori(1) onward are the SET values in the order of the UPDATE
    ''' text. Both callers pass a literal table name, which is concatenated into the SQL.
    ''' </summary>
    Private Function EseguiCampiDescrittivi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Tabella As String, ParamArray Valori() As Object) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE " & Tabella & " SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,DATACONSEGNA=?,CHIAVEORDINE=?,TIPOORDINE=?,NUMEROORDINE=?,DATAORDINE=?,CODICEFORNITORE=?,DESCRIZIONEFORNITORE=? WHERE CHIAVE=?", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            ' The loop starts at 1 to skip the key, and If(Valori(I), "") binds an empty string in
            ' place of Nothing, while zeros pass through unchanged.
            For I As Integer = 1 To Valori.Length - 1 : Cmd.Parameters.AddWithValue("@P", If(Valori(I), "")) : Next
            Cmd.Parameters.AddWithValue("@CHIAVE", Valori(0))
            ' A key that matches no row updates 0 rows and gives False.
            Return Cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Extra values (dt_commes_valagg) and cost adjustments (dt_commes_rett) of a job; Nothing on error.
    Public Function RecuperaListaValoriAggiuntiviCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As List(Of ValAggCommessa)
        Try
            Dim Lista As New List(Of ValAggCommessa)
            ' LeggiTabellaCommessa sorts by DATA and then CHIAVE, so the list keeps that order.
            For Each R As DataRow In LeggiTabellaCommessa(DBData, DBDataTran, "dt_commes_valagg", CodiceCommessa).Rows
                ' Val reads the leading number of the text form, so a NULL DATA or VALORE becomes
                ' 0 instead of throwing; CHIAVE goes through CInt directly.
                Lista.Add(New ValAggCommessa With {.Chiave = CInt(R("CHIAVE")), .Commessa = R("COMMESSA") & "", .TipoCosto = R("TIPOCOSTO") & "", .Data = CInt(Val(R("DATA") & "")), .Valore = CDec(Val(R("VALORE") & "")), .Descrizione = R("DESCRIZIONE") & ""})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals an error, while a job with no rows gives an empty list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same reading as RecuperaListaValoriAggiuntiviCommessa, without TIPOCOSTO, returning an
    ''' untyped ArrayList of RettificaCommessa.
    ''' </summary>
    Public Function RecuperaListaRettificheCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As ArrayList
        Try
            Dim Lista As New ArrayList
            For Each R As DataRow In LeggiTabellaCommessa(DBData, DBDataTran, "dt_commes_rett", CodiceCommessa).Rows
                Lista.Add(New RettificaCommessa With {.Chiave = CInt(R("CHIAVE")), .Commessa = R("COMMESSA") & "", .Data = CInt(Val(R("DATA") & "")), .Valore = CDec(Val(R("VALORE") & "")), .Descrizione = R("DESCRIZIONE") & ""})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has no Try of its own, so a failure reaches the Catch of whichever list reader called it.
    ''' </summary>
    Private Function LeggiTabellaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Tabella As String, ByVal CodiceCommessa As String) As DataTable
        Dim Cmd As New OdbcCommand("SELECT * FROM " & Tabella & " WHERE COMMESSA=? ORDER BY DATA, CHIAVE", DBData, DBDataTran)
        Cmd.Parameters.AddWithValue("@COMMESSA", CodiceCommessa & "")
        Dim Tab As New DataTable
        Call New OdbcDataAdapter(Cmd).Fill(Tab)
        Return Tab
    End Function

    ' With AggiornaCosti the job's totals are recomputed after the delete.
    Public Function EliminaValoreAggiuntivoCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaCosti As Boolean) As Boolean
        Try
            ' The job code is read before the delete, because afterwards the row is gone and the
            ' job to recompute could no longer be found.
            Dim Cmd As New OdbcCommand("SELECT COMMESSA FROM dt_commes_valagg WHERE CHIAVE=?", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            ' An unknown key makes ExecuteScalar return Nothing, which & "" turns into an empty
            ' Commessa.
            Dim Commessa As String = Cmd.ExecuteScalar() & ""
            Cmd.CommandText = "DELETE FROM dt_commes_valagg WHERE CHIAVE=?"
            ' Deleting zero rows is not treated as a failure.
            If Cmd.ExecuteNonQuery() < 0 Then Return False
            ' Short-circuits: with AggiornaCosti False or no job code the result is True;
            ' otherwise the job recomputation, called with False as its last argument, decides.
            Return Not AggiornaCosti OrElse Commessa = "" OrElse CalCosti_CostiComm_AggCostoCommessa(DBData, DBDataTran, Commessa, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the adjustment without recomputing job costs, and a key matching no row still
    ''' returns True.
    ''' </summary>
    Public Function EliminaRettificaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Cmd As New OdbcCommand("DELETE FROM dt_commes_rett WHERE CHIAVE=?", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            Return Cmd.ExecuteNonQuery() >= 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Sums the own and derived costs of the top-level details of a job row into its derived columns; with AggiornaCommessa also recomputes the job totals.
    Public Function AggiornaCostiRigheCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaCommessa As String, ByVal CostiPuntuali As Boolean, ByVal AggiornaCommessa As Boolean) As Boolean
        Try
            ' tabellaDettagli and tabellaRighe choose the table pair from CostiPuntuali. Only
            ' top-level details are summed: CHIAVEPADRE NULL, empty or '0'.
            Dim Cmd As New OdbcCommand("SELECT * FROM " & tabellaDettagli(CostiPuntuali) & " WHERE CHIAVERIGACOMMESSA=? AND (CHIAVEPADRE IS NULL OR CHIAVEPADRE='' OR CHIAVEPADRE='0')", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveRigaCommessa & "")
            Dim Tab As New DataTable
            Call New OdbcDataAdapter(Cmd).Fill(Tab)
            ' Each name gives two source columns; ACQUISTI reads COSTOACQUISTI and
            ' COSTODERIVATOACQUISTI, and TOTALEDACONF reads TOTALECOSTOPROPRIODACONF and
            ' TOTALECOSTODERIVATODACONF. The order must match the SET list of the UPDATE below.
            Dim Colonne As String() = {"ACQUISTI", "CONTOLAVORO", "PRODUZIONE", "MATERIALE", "TOTALE", "ACQUISTIDACONF", "CONTOLAVORODACONF", "TOTALEDACONF"}
            Dim Somme(Colonne.Length - 1) As Decimal
            ' A column absent from the table or holding NULL counts as 0, so a details table
            ' without the DACONF columns still sums the others.
            Dim Num = Function(R As DataRow, C As String) If(R.Table.Columns.Contains(C) AndAlso Not IsDBNull(R(C)), CDec(R(C)), 0D)
            For Each R As DataRow In Tab.Rows
                For I As Integer = 0 To Colonne.Length - 1
                    ' Substring(6) drops the six letters of "TOTALE", leaving "" for TOTALE and
                    ' "DACONF" for TOTALEDACONF.
                    Dim Proprio As String = If(Colonne(I).StartsWith("TOTALE"), "TOTALECOSTOPROPRIO" & Colonne(I).Substring(6), "COSTO" & Colonne(I))
                    Dim Derivato As String = If(Colonne(I).StartsWith("TOTALE"), "TOTALECOSTODERIVATO" & Colonne(I).Substring(6), "COSTODERIVATO" & Colonne(I))
                    ' Example: a detail with COSTOACQUISTI 10 and COSTODERIVATOACQUISTI 5 adds 15
                    ' to Somme(0).
                    Somme(I) += Num(R, Proprio) + Num(R, Derivato)
                Next
            Next
            Cmd = New OdbcCommand("UPDATE " & tabellaRighe(CostiPuntuali) & " SET COSTODERIVATOACQUISTI=?,COSTODERIVATOCONTOLAVORO=?,COSTODERIVATOPRODUZIONE=?,COSTODERIVATOMATERIALE=?,TOTALECOSTODERIVATO=?," &
                                  "COSTODERIVATOACQUISTIDACONF=?,COSTODERIVATOCONTOLAVORODACONF=?,TOTALECOSTODERIVATODACONF=? WHERE CHIAVE=?", DBData, DBDataTran)
            ' Sums are rounded to 6 decimals and bound in Colonne order; with no top-level details
            ' all eight derived columns become 0.
            For Each S As Decimal In Somme : Cmd.Parameters.AddWithValue("@P", Math.Round(S, 6)) : Next
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveRigaCommessa & "")
            ' A row key that updates nothing throws, and the Catch turns that into False.
            If Cmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_AggiornaCostiRigheCommessa_" & ChiaveRigaCommessa)
            If Not AggiornaCommessa Then Return True
            ' The job code is read back from the row only when the job totals are to be
            ' recomputed.
            Cmd = New OdbcCommand("SELECT CODICECOMMESSA FROM " & tabellaRighe(CostiPuntuali) & " WHERE CHIAVE=?", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveRigaCommessa & "")
            Dim Codice As String = Cmd.ExecuteScalar() & ""
            ' An empty CODICECOMMESSA skips the job recomputation and returns True.
            Return Codice = "" OrElse CalCosti_CostiComm_AggCostoCommessa(DBData, DBDataTran, Codice, CostiPuntuali)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Moves Quantita booked on an advance detail (ANTICIPI) to the destination detail: reserved
    ' quantity when the production-order load mode reserves, quantity in the job otherwise.
    Public Function TrasferisciDaAnticipi(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAnticipo As Integer, ByVal ChiaveDestinazione As Integer,
                                          ByVal Quantita As Decimal, ByVal Modalita As ModalitaCaricoInCommessa) As Boolean
        Try
            ' The PrenotaResiduo and PrenotaOrdinato modes move reserved quantity; every other
            ' mode moves quantity in the job.
            Dim Tipo As TipoQuantitaInCommessa = If(Modalita = ModalitaCaricoInCommessa.PrenotaResiduo OrElse Modalita = ModalitaCaricoInCommessa.PrenotaOrdinato, TipoQuantitaInCommessa.Prenotata, TipoQuantitaInCommessa.InCommessa)
            Dim Anticipo As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveAnticipo)
            ' A detail key of 0 or less from the lookup means the advance detail was not found.
            If Anticipo.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveAnticipo)
            ' Falls back to quantity in the job when the advance holds too little reserved; with 3
            ' reserved and 5 requested, 5 are moved as InCommessa.
            If Tipo = TipoQuantitaInCommessa.Prenotata AndAlso Anticipo.QtaPrenotata < Quantita Then Tipo = TipoQuantitaInCommessa.InCommessa
            ' Both sides use the same Tipo and opposite signs, so the quantity leaving the advance
            ' equals the quantity reaching the destination; any failure throws so the caller can
            ' roll back.
            If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveAnticipo, Tipo, -Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ChiaveAnticipo)
            If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDestinazione, Tipo, Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ChiaveDestinazione)
            ' Relinks the advance's movements of the same job whose QUANTITA does not exceed the
            ' moved amount; moving 5 relinks movements of 2 and 5 but leaves one of 8 on the
            ' advance.
            Dim Cmd As New OdbcCommand("UPDATE dt_maga_mov SET CHIAVEDETTAGLIORIGACOMMESSA=? WHERE CHIAVEDETTAGLIORIGACOMMESSA=? AND CODICECOMMESSA=? AND QUANTITA<=?", DBData, DBDataTran)
            For Each V As Object In New Object() {ChiaveDestinazione, ChiaveAnticipo, Anticipo.CodiceCommessa & "", Quantita} : Cmd.Parameters.AddWithValue("@P", V) : Next
            ' The count of relinked movements is ignored, so relinking none is not a failure.
            Cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Takes Quantita of a detail out of the job (PrelievoDaCommessaManuale movement on the warehouse
    ' where it was loaded), so it goes back to free stock, and lowers the detail's quantity in the job.
    Public Function PrelievoDaCommessaECaricoSuMagazzino(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal Quantita As Double) As Boolean
        Try
            Dim Dett As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            If Dett.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            ' The product is read through DBDataRead, not the transaction connection, and supplies
            ' the fallback warehouse, unit and cost item.
            Dim Prodotto As FunzioniProdotti.Prodotto = New FunzioniProdotti(Login).PrelevaProdotto(DBDataRead, Dett.Prodotto, False, False)
            ' The newest movement of this detail that names a warehouse decides where the goods
            ' return; with none, the product's default pick warehouse is used.
            Dim Cmd As New OdbcCommand("SELECT MAGAZZINO FROM dt_maga_mov WHERE CHIAVEDETTAGLIORIGACOMMESSA=? AND MAGAZZINO<>'' ORDER BY CHIAVE DESC", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveDettaglio)
            Dim Magazzino As String = Cmd.ExecuteScalar() & ""
            If Magazzino = "" Then Magazzino = Prodotto.MagazzinoPrelievoDefault & ""
            ' The detail's unit takes precedence over the product's unit whenever it is set.
            Dim UM As String = If((Dett.UnitaMisura & "") <> "", Dett.UnitaMisura, Prodotto.UnitaMisura)
            ' Today as a yyyyMMdd integer, the form used for the movement date.
            Dim Oggi As Integer = CInt(Date.Today.ToString("yyyyMMdd"))
            ' A result of 0 or less means no movement was written. The detail key is passed both
            ' as the job detail link and as the last argument.
            If New FunzioniMagazzino(Login).InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran, Magazzino, Dett.Prodotto, FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessaManuale,
                    UM, Quantita, 0, Oggi, "", "", 0, 0, "", 0, TipoDDT.Nessuno, 0, 0, "", 0, TipoOrdine.Nessuno, 0, 0, TipoFattura.Nessuna, "", 0,
                    Dett.CodiceCommessa, ChiaveDettaglio, 0, Prodotto.VoceDiCosto & "", 0, 0, 0, 0, "", "", "", ChiaveDettaglio) <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_" & ChiaveDettaglio)
            ' The detail's quantity in the job is lowered only after the movement exists, so
            ' neither write happens without the chance of the other.
            Return AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio, TipoQuantitaInCommessa.InCommessa, -Quantita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Sets the expected profit (dt_commes.GUADAGNOPREVISTO) of a job.
    Public Function ModificaGuadagnoPrevistoCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal GuadagnoPrevisto As Double) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE dt_commes SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,GUADAGNOPREVISTO=? WHERE CODICE=?", DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            ' The profit is rounded to 4 decimals before it is stored.
            Cmd.Parameters.AddWithValue("@GUADAGNO", Math.Round(GuadagnoPrevisto, 4))
            Cmd.Parameters.AddWithValue("@CODICE", CodiceCommessa & "")
            ' A job code that matches no row updates nothing and returns False.
            Return Cmd.ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
