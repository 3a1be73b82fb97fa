' Turns an outgoing delivery note from the garrorel_alldati_btsis exchange tables into a sales
' DDT, in a fixed order. The steps are customer and destination, movement blocks, warehouse, the
' row list with unit checks, header, priced rows, note and extra header fields; then come the
' exchange outcome and the removal of duplicate copies. Every failing step throws, so the single
' catch logs the error and returns -1, and everything written on DbConn stays inside DbTrans. Only
' the unit-error path writes its outcome on DbConnTemp, so that outcome is kept whatever happens
' to the transaction. Login and Utility come from the constructor in the Articoli part of the same
' partial class.
Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Outgoing counterpart of BTSYS_ConfermaSingolaBollaIngresso: the note kTestata of garrorel_alldati_btsis_*
    ''' becomes a sales DDT (formula cod_fatt x m3 plus the additions add_01..04) inside DbTrans. Returns the DDT
    ''' key, 0 when a movement block stops it (ForzaBlkMov False), -1 on failure. Unit errors are stored on
    ''' DbConnTemp, outside the transaction, which the caller then discards.
    ''' </summary>
    Public Function BTSYS_ConfermaSingolaBolla(ByRef DbConn As OdbcConnection, ByRef DbTrans As OdbcTransaction, ByRef DbConnTemp As OdbcConnection, ByVal kTestata As String, ByVal ForzaBlkMov As Boolean) As Int32
        Try
            Dim clsEle As New FunzioniElementi(Login), clsProd As New FunzioniProdotti(Login), clsList As New FunzioniListini(Login)
            Dim clsDDT As New FunzioniDDTVendita(Login), clsAnag As New FunzioniAnagrafiche(Login), clsWeb As New FunzioniPegasoWeb(Login)
            ' CInt fails on a key that is not a whole number, which ends in the catch with -1.
            Dim k As Integer = CInt((kTestata & "").Trim), NewNumDoc As Integer = 0, nrBolla As String = "", codCli As String = "", dataDoc As Integer = 0
            ' Every row of this join runs the whole loop body. With no matching head the loop is
            ' skipped, and the final update then finds no row, throws and returns -1.
            Dim comando As New OdbcCommand("SELECT * FROM (garrorel_alldati_btsis_head h LEFT JOIN garrorel_alldati_btsis_rows r ON h.CHIAVE=r.KTESTATA)" &
                                           " LEFT JOIN garrorel_alldati_btsis_pagg p ON h.CHIAVE=p.KTESTATA WHERE h.CHIAVE=?", DbConn, DbTrans)
            comando.Parameters.AddWithValue("@CHIAVE", k)
            Dim tbl As New DataTable, da As New OdbcDataAdapter(comando)
            da.Fill(tbl)
            For Each r As DataRow In tbl.Rows
                ' The data column must hold a yyyyMMdd integer; a null there makes CInt throw.
                nrBolla = (r("nr_bolla") & "").Trim : codCli = (r("cod_cli") & "").Trim : dataDoc = CInt(r("data"))
                ' The billing customer is also the heading by default; cod_dst replaces the
                ' heading with the destination when present, and an unknown code aborts.
                Dim cliFat As FunzioniElementi.AnagraficaElementi = clsEle.PrelevaAnagraficaElementi(DbConn, DbTrans, codCli, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
                If (cliFat.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & codCli)
                Dim intest As FunzioniElementi.AnagraficaElementi = cliFat
                If (r("cod_dst") & "").Trim <> "" Then
                    intest = clsEle.PrelevaAnagraficaElementi(DbConn, DbTrans, (r("cod_dst") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True)
                    If (intest.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & r("cod_dst"))
                End If

                ' Movement block of the customer or of the destination for sales DDTs ("ba_"/"be_").
                If Not ForzaBlkMov Then
                    ' Both codes are checked, so without a destination the customer is checked
                    ' twice. A result starting with er_ is a failed check and aborts; any other
                    ' non-empty result is a block.
                    For Each c As String In New String() {cliFat.Codice, intest.Codice}
                        Dim notaBlk As String = ""
                        Dim blk As String = clsWeb.ControllaBloccoMov(DbConn, DbTrans, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, c, notaBlk) & ""
                        If blk.StartsWith("er_") Then Throw New Exception(blk & "_" & c)
                        If blk <> "" Then
                            ' The block is recorded on the head inside DbTrans, and the method
                            ' returns 0 before any DDT exists.
                            comando = New OdbcCommand("UPDATE garrorel_alldati_btsis_head SET NOTAESITO=?, ESITO=? WHERE CHIAVE=?", DbConn, DbTrans)
                            comando.Parameters.AddWithValue("@NOTAESITO", ("movimentazione bloccata " & c & " " & notaBlk).Trim)
                            comando.Parameters.AddWithValue("@ESITO", CInt(EsitoImportBtSys.MovimentazioneBloccata))
                            comando.Parameters.AddWithValue("@CHIAVE", k)
                            If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_Update_TestataScambioBTSys_" & kTestata)
                            If Not BTSYS_AggiornaHeadEsito(DbConn, DbTrans, k, "garrorel_alldati_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_garrorel_alldati_btsis_" & k)
                            Return 0
                        End If
                    Next
                End If

                Dim CodMag As String = ""
                ' The warehouse comes from the production plant in id_imp, and an unknown plant
                ' aborts. An empty warehouse falls back to MAGAZZINOPRINCIPALE when that parameter
                ' exists, else CodMag stays "".
                If (r("id_imp") & "").Trim <> "" Then
                    Dim impianto As FunzioniAnagrafiche.ImpiantoProduzione = clsAnag.RecuperaImpiantoProduzione(DbConn, DbTrans, (r("id_imp") & "").Trim)
                    If (impianto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & r("id_imp"))
                    CodMag = impianto.CodMagazzino
                End If
                If (CodMag & "").Trim = "" AndAlso Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") Then CodMag = Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & ""

                ' Slot 0 is the concrete formula, slots 1-4 the additions. All units must fit the product.
                Dim Q = Function(c As String) If(IsDBNull(r(c)), 0D, CDec(r(c)))
                Dim elencoRighe As New List(Of BTSYS_RigaDaIns), strErrore As String = ""
                For i As Integer = 0 To 4
                    ' n runs from "00" to "04". Slot 2 reads add_02, add_um02 and a_pes_02, while
                    ' slot 0 reads cod_fatt, um_frm, m3 and desc_frm.
                    Dim n As String = "0" & i
                    Dim riga As New BTSYS_RigaDaIns
                    riga.CodProd = (If(i = 0, r("cod_fatt"), r("add_" & n)) & "").Trim
                    ' An addition with no code or zero weight is skipped. The formula row is
                    ' skipped only when cod_fatt is empty, even when m3 is 0.
                    If riga.CodProd = "" OrElse (i > 0 AndAlso Q("a_pes_" & n) = 0) Then Continue For
                    riga.UM = (If(i = 0, r("um_frm"), r("add_um" & n)) & "").Trim
                    riga.Quantita = If(i = 0, Q("m3"), Q("a_pes_" & n))
                    riga.Nota = If(i = 0, (r("desc_frm") & "").Trim, "")
                    Dim prod As FunzioniProdotti.Prodotto = clsProd.PrelevaProdotto(DbConn, DbTrans, riga.CodProd, False, False)
                    If (prod.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & riga.CodProd)
                    riga.DescProd = prod.Descrizione
                    ' A unit that differs from the product's is kept only when BTSYS_ConvertiUM
                    ' returns True for the row. The first refused unit stops the loop, and the
                    ' message names its column, such as "add_um03 KG unita misura non valida con
                    ' prodotto".
                    If (prod.UnitaMisura & "").Trim <> riga.UM AndAlso Not BTSYS_ConvertiUM(riga, prod) Then
                        strErrore = If(i = 0, "um_frm ", "add_um" & n & " ") & riga.UM & " unita misura non valida con prodotto"
                        Exit For
                    End If
                    elencoRighe.Add(riga)
                Next
                If strErrore <> "" Then
                    ' The error goes on DbConnTemp with no transaction, so it stays when the
                    ' caller discards DbTrans. Exactly one row must match KTESTATA; otherwise the
                    ' update throws and the method still returns -1.
                    comando = New OdbcCommand("UPDATE garrorel_alldati_btsis_rows SET NOTAESITO=?, ESITO=? WHERE KTESTATA=?", DbConnTemp)
                    comando.Parameters.AddWithValue("@NOTAESITO", strErrore)
                    comando.Parameters.AddWithValue("@ESITO", CInt(EsitoImportBtSys.ConErrori))
                    comando.Parameters.AddWithValue("@KTESTATA", k)
                    If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_Update_TestataScambioBTSys_" & kTestata)
                    If Not BTSYS_AggiornaHeadEsito(DbConnTemp, Nothing, k, "garrorel_alldati_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_garrorel_alldati_btsis_" & k)
                    Return -1
                End If

                ' Uses the customer's currency when set, else the company currency.
                Dim Valuta As String = If((cliFat.Valuta & "").Trim <> "", cliFat.Valuta, Login.ValutaAzienda)
                Dim causale As String = (r("causale") & "").Trim, numDDT As String = nrBolla, ts As TimeSpan
                ' dataDoc in yyyyMMdd form becomes the date. An h_bolla such as "08:30" is added
                ' as the time of day only when it parses as a TimeSpan; otherwise the time is
                ' midnight.
                Dim dOra As Date = Date.ParseExact(dataDoc.ToString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                If TimeSpan.TryParse(r("h_bolla") & "", ts) Then dOra = dOra.Add(ts)
                ' The note number nr_bolla becomes the DDT number. The returned key must be
                ' positive, and it links the rows, note and extra fields written below.
                NewNumDoc = clsDDT.CreaTestataDDTVendita(DbConn, DbTrans, numDDT, dataDoc, intest.Codice, cliFat.Codice, "", causale, r("cod_pag") & "", Valuta, r("aspetto") & "", "", CodMag,
                                                         r("cartrasp") & "", r("trasport") & "", 0, 0, dOra, r("cod_vet") & "", "", 0, 0, "", "", "", 0D, "", True, "", 0D, 0D, 0D, 0D, 0,
                                                         Date.MinValue, "", 0D, True, TelnoVan.TelnoVan.TipoBloccoMov.No)
                If NewNumDoc <= 0 Then Throw New Exception("er_CreaTestataDDTVendita_" & kTestata)

                ' Prices, discounts and commissions from the customer's sales price list, as the import check finds it.
                Dim Mega As String = clsEle.RecuperaMegaConsorzio(DbConn, DbTrans, cliFat)
                ' Only Nothing aborts here.
                If Mega Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & cliFat.Codice)
                ' The sales price list is passed only when the customer has financial attributes
                ' (Codice > 0); otherwise "" is passed.
                Dim UmListino As String = If(cliFat.AttributiFinanziari.Codice > 0, cliFat.AttributiFinanziari.ListinoVendita & "", "")
                For Each riga As BTSYS_RigaDaIns In elencoRighe
                    ' Looks up the bracket valid at the document date for this product, quantity,
                    ' currency, unit and warehouse. With no bracket (Chiave 0), L stays a new
                    ' ListinoDettagliato.
                    Dim Sc As FunzioniListini.Scaglione = clsList.RecuperaScaglioneValiditaAl(DbConn, DbTrans, riga.CodProd, dataDoc, riga.Quantita, Valuta, cliFat.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, cliFat.Codice,
                                                                                              cliFat.ClienteFatturazione, cliFat.CategoriaAppartenenza, cliFat.Consorzio, cliFat.Associazione, "", False, UmListino, CodMag, riga.UM, 0)
                    Dim L As New FunzioniListini.ListinoDettagliato
                    If Sc.Chiave > 0 Then L = clsList.CalcolaListinoDettagliato(Sc)
                    ' The commission holders start from the customer's capozona, agent and shop,
                    ' each with a 0 percentage, before CalcolaProvvigioni.
                    Dim Cz As String = cliFat.Capozona, Ag As String = cliFat.Agente, Ng As String = cliFat.Negozio, PCz As Decimal = 0, PAg As Decimal = 0, PNg As Decimal = 0
                    If Not clsList.CalcolaProvvigioni(DbConn, DbTrans, Sc, cliFat, cliFat.AttributiFinanziari, Cz, PCz, Ag, PAg, Ng, PNg) Then Throw New Exception("er_CalcolaProvvigioni")
                    ' The row insert receives DbConnTemp as well as the transaction. Every row
                    ' must give a positive result, or the whole DDT is aborted.
                    If clsDDT.InserisciRigaDDTVendita(DbConnTemp, DbConn, DbTrans, NewNumDoc, numDDT, dataDoc, 0, 0, causale, CodMag, intest.Codice, cliFat.Codice, Valuta, dataDoc, "",
                                                      TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale, riga.CodProd, riga.UM, riga.Quantita, L.Prezzo, L.Sconto1, L.Sconto2, L.Sconto3, L.Sconto4, L.Sconto5,
                                                      L.Sconto6, L.Sconto7, L.Sconto8, L.Sconto9, L.ScontoNC, "", 0, "", 0D, 0D, Cz, PCz, Ag, PAg, Ng, PNg, riga.Nota, False, 0, "", 0, False, False, False,
                                                      False, False, False, Nothing, False, riga.DescProd, cliFat.Consorzio, cliFat.Associazione, intest.AreaManager, False, False, 0, Mega, "",
                                                      riga.UM, riga.Quantita, L.Prezzo, True) <= 0 Then Throw New Exception("er_InserisciRigaDDTVendita_" & kTestata & "_" & riga.CodProd)
                Next

                If (r("nota") & "").Trim <> "" Then
                    ' A non-empty note is added as a FONDO user note of the header.
                    If Not clsDDT.InserisciNotaTestataDDTVendita(DbConn, DbTrans, NewNumDoc, r("nota") & "", "FONDO", True, "", 0, FunzioniCommenti.TipoNota.Utente, 0, False, False, False) Then Throw New Exception("er_InserisciNotaTestataDDTVendita_" & NewNumDoc)
                End If
                ' Extra header fields, read from the joined columns of the same name.
                Dim clsParAgg As New FunzioniParametriAggiuntivi(Login), datiTestata As New ArrayList
                ' Only configured fields that have a same-named column in the joined result are
                ' copied, as trimmed text.
                For Each configItem As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In clsParAgg.RecuperaListaConfigurazioneParametriAggDiTabella("dt_ddtven_head_pa", True)
                    If Not tbl.Columns.Contains(configItem.Campo) Then Continue For
                    Dim parametro As New FunzioniParametriAggiuntivi.SingoloParametro()
                    parametro.Campo = configItem.Campo : parametro.Tipo = configItem.Tipo : parametro.Lunghezza = configItem.Lunghezza
                    parametro.Valore = (r(configItem.Campo) & "").Trim
                    datiTestata.Add(parametro)
                Next
                ' Called even when no field matched and datiTestata is empty.
                If Not clsParAgg.InserisciParametriAgg(DbConn, DbTrans, "dt_ddtven_head_pa", FunzioniParametriAggiuntivi.keyType.chiave, NewNumDoc, datiTestata, True) Then Throw New Exception("er_InserisciParametriAgg_" & NewNumDoc)
                ' Runs last on the DDT, after rows, note and extra fields are all in place.
                If Not clsDDT.AggiornaTestataDDTVendita(DbConn, DbTrans, NewNumDoc, True, False) Then Throw New Exception("er_AggiornaTestataDDTVendita_" & NewNumDoc & "_" & kTestata)
            Next

            ' Marks the head imported: clears the note, stores today as a yyyyMMdd integer, and
            ' records the new DDT key. Exactly one head row must change.
            comando = New OdbcCommand("UPDATE garrorel_alldati_btsis_head SET NOTAESITO='', ESITO=?, DATAIMPORT=?, CHIAVEPEGASO=? WHERE CHIAVE=?", DbConn, DbTrans)
            comando.Parameters.AddWithValue("@ESITO", CInt(EsitoImportBtSys.Importato))
            comando.Parameters.AddWithValue("@DATAIMPORT", CInt(Date.Now.ToString("yyyyMMdd")))
            comando.Parameters.AddWithValue("@CHIAVEPEGASO", NewNumDoc)
            comando.Parameters.AddWithValue("@CHIAVE", k)
            If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_Update_TestataScambioBTSys_" & kTestata)

            ' The other copies of the same note (number, customer, date) are deleted with their rows and pagg.
            comando = New OdbcCommand("SELECT CHIAVE FROM garrorel_alldati_btsis_head WHERE CHIAVE<>? AND nr_bolla=? AND cod_cli=? AND data=?", DbConn, DbTrans)
            comando.Parameters.AddWithValue("@CHIAVE", k)
            comando.Parameters.AddWithValue("@nr_bolla", nrBolla)
            comando.Parameters.AddWithValue("@cod_cli", codCli)
            comando.Parameters.AddWithValue("@data", dataDoc)
            Dim altre As New DataTable
            da = New OdbcDataAdapter(comando)
            da.Fill(altre)
            For Each a As DataRow In altre.Rows
                ' Rows and pagg are deleted first by KTESTATA; then the same collection's entry is
                ' switched to CHIAVE for the head. A negative count aborts, while zero deleted
                ' records are accepted.
                Dim elencoPK As New StringCollection From {"KTESTATA=" & (a("CHIAVE") & "").Trim}
                If Utility.DeleteRecord(DbConn, DbTrans, "garrorel_alldati_btsis_rows", elencoPK, True) < 0 Then Throw New Exception("er_eliminaRigheImport")
                If Utility.DeleteRecord(DbConn, DbTrans, "garrorel_alldati_btsis_pagg", elencoPK, True) < 0 Then Throw New Exception("er_eliminaPAGGImport")
                elencoPK(0) = "CHIAVE=" & (a("CHIAVE") & "").Trim
                If Utility.DeleteRecord(DbConn, DbTrans, "garrorel_alldati_btsis_head", elencoPK, True) < 0 Then Throw New Exception("er_eliminaTestataImport")
            Next
            ' The head outcome of k is recomputed only after its duplicates are gone.
            If Not BTSYS_AggiornaHeadEsito(DbConn, DbTrans, k, "garrorel_alldati_btsis") Then Throw New Exception("er_BTSYS_AggiornaHeadEsito_garrorel_alldati_btsis_" & k)
            Return NewNumDoc
        Catch ex As Exception
            ' Every er_ code thrown above ends here, and the message names the step that failed.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
