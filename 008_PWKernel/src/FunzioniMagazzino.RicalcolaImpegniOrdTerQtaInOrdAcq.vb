' Rebuilds two sets of stock totals in dt_maga_gia from open order rows rather than adjusting them
' incrementally. Each function first zeroes its target column for the company, optionally narrowed
' to one product and/or warehouse. It then reads the open rows, aggregates quantities per product
' and warehouse, and writes the sums back through AggiornaGiacenzaProdotto. The subcontracting
' recalculation also spreads the supplier's existing stock over distinta component rows and can
' rewrite those rows' sent and used quantities. Both functions work on the caller's connection and
' on a transaction passed ByRef, report failure by logging and returning False, and rely on
' positional ODBC '?' parameters added in the same order they appear in the SQL.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Recomputes QUANTITAIMPEGNATAPERCONTOLAVORO per product and warehouse from open
    ''' subcontracting orders. With no product filter, the caller's transaction is committed right
    ''' after the reset, and then each product gets its own transaction and commit, so a failure
    ''' part-way leaves earlier products saved. A fresh transaction is left in DBDataTran before
    ''' returning True. With a product filter, all work stays in the caller's transaction.
    ''' dbDataRead is used only for reading product master data.
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_ImpegniMaga_OrdTer(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                              ByRef dbDataRead As OdbcConnection, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String,
                                                              Optional ByVal AggiornaQtaDistinta As Boolean = True) As Boolean
        Try
            Dim FunzioniOrd As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim DizProdotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            ' Today as an eight-digit yyyyMMdd number, converted implicitly from the formatted
            ' string, and passed as the date of every stock update below.
            Dim DataOggi As Integer = Date.Today.ToString("yyyyMMdd")

            Dim Sql As String
            ' Zeroing first means the totals written later are rebuilt from scratch; the last
            ' condition skips rows that are already zero.
            Sql = "UPDATE dt_maga_gia SET QUANTITAIMPEGNATAPERCONTOLAVORO=0"
            Sql = Sql & " WHERE DITTA=?"
            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND PRODOTTO=?"
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND MAGAZZINO=?"
            Sql = Sql & " AND QUANTITAIMPEGNATAPERCONTOLAVORO<>0"

            Dim cmdImpegni As New OdbcCommand(Sql, DBData, DBDataTran)
            cmdImpegni.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmdImpegni.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmdImpegni.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            ' ExecuteNonQuery returns the number of rows affected, so zero matches is acceptable;
            ' only a negative result counts as failure.
            If cmdImpegni.ExecuteNonQuery < 0 Then Throw New Exception("er_update_dt_maga_gia_IMP=0")
            If Trim(FiltraProdotto) = "" Then
                ' Without a product filter the reset is committed on its own, before the
                ' per-product transactions below begin.
                DBDataTran.Commit()
            End If
            '--------------------------------------------------------
            'LISTA DEI PRODOTTI CON IMPEGNI
            '--------------------------------------------------------
            Sql = "SELECT dt_ordter_rows_dis.PRODOTTO AS CODICEPRODOTTO"
            Sql = Sql & " FROM dt_ordter_rows INNER JOIN dt_ordter_rows_dis"
            Sql = Sql & " ON dt_ordter_rows.CHIAVE=dt_ordter_rows_dis.CHIAVERIGAORDINE"
            ' Open rows are those not fully billed ('C'), not settled, and of normal row type;
            ' group-technology assemblies are excluded both as the ordered item and as the
            ' component.
            Sql = Sql & " WHERE dt_ordter_rows.AVANZAMETOBOLLETTAZIONE<>'C' AND dt_ordter_rows.SALDARIGAORDINE<>'true' AND dt_ordter_rows.TIPORIGA=" & OrdineDocumentoGenerico.TipoRigaDocumento.Normale
            Sql = Sql & " AND dt_ordter_rows.DITTA=?"
            Sql = Sql & " AND dt_ordter_rows.CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & FunzioniProdotti.LivelloProdotto.ComplessoATecnologiaDiGruppo & ")"
            Sql = Sql & " AND dt_ordter_rows_dis.PRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & FunzioniProdotti.LivelloProdotto.ComplessoATecnologiaDiGruppo & ")"

            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND dt_ordter_rows_dis.PRODOTTO=?"
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND dt_ordter_rows_dis.MAGAZZINO=?"
            ' Grouping yields each component product once, so the loop below runs once per code.
            Sql = Sql & " GROUP BY dt_ordter_rows_dis.PRODOTTO"

            Dim cmdListaProdotti As New OdbcCommand(Sql, DBData, DBDataTran)
            cmdListaProdotti.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmdListaProdotti.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmdListaProdotti.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            Dim da As New OdbcDataAdapter(cmdListaProdotti)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                If Trim(FiltraProdotto) = "" Then
                    ' DBDataTran is ByRef, so this new transaction also replaces the caller's
                    ' reference.
                    DBDataTran = DBData.BeginTransaction
                End If

                '--------------------------------------------------------
                'CALCOLO DELLE QUANTITA IMPEGNATE DISTINTE BASE
                '--------------------------------------------------------
                Dim OldProdotto As String = ""
                Dim OldFornitore As String = ""
                Dim OldMagazzino As String = ""

                Dim DizQuantitaImpegnataGrezzo As New Dictionary(Of String, Decimal)
                Dim DizQuantitaImpegnataSemilavorato As New Dictionary(Of String, Decimal)

                Dim GiacenzaDaEliminare As Decimal = 0
                Sql = "Select dt_ordter_rows_dis.PRODOTTO As CODICEPRODOTTO,dt_ordter_rows.CODICEFORNITORE,"
                Sql = Sql & "dt_ordter_rows.QUANTITARICEVUTA As QUANTITARICEVUTAORDINE,dt_ordter_rows_dis.COEFFICIENTE,dt_ordter_rows_dis.SALDARIGADISTINTA,"
                Sql = Sql & "dt_ordter_rows_dis.CHIAVE As CHIAVECOMPONENTEDIST,dt_ordter_rows_dis.MAGAZZINO As MAGAZZINOCOMPONENTEDIST,dt_ordter_rows_dis.QUANTITANECESSARIA As QUANTITANECESSARIACOMPDIST,dt_ordter_rows_dis.MAGAZZINOUTILIZZO As MAGAZZINOCOMPONENTEUTIL"
                Sql = Sql & " FROM dt_ordter_rows INNER JOIN dt_ordter_rows_dis"
                Sql = Sql & " On dt_ordter_rows.CHIAVE=dt_ordter_rows_dis.CHIAVERIGAORDINE"
                Sql = Sql & " WHERE dt_ordter_rows.AVANZAMETOBOLLETTAZIONE<>'C' AND dt_ordter_rows.SALDARIGAORDINE<>'true' AND dt_ordter_rows.TIPORIGA=" & OrdineDocumentoGenerico.TipoRigaDocumento.Normale
                Sql = Sql & " AND dt_ordter_rows.DITTA=?"
                Sql = Sql & " AND dt_ordter_rows.CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & FunzioniProdotti.LivelloProdotto.ComplessoATecnologiaDiGruppo & ")"
                Sql = Sql & " AND dt_ordter_rows_dis.PRODOTTO=?"
                If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND dt_ordter_rows_dis.MAGAZZINO=?"
                ' The ordering keeps each supplier's rows together and in start-date order, which
                ' the supplier-change test and the stock consumption below depend on.
                Sql = Sql & " ORDER BY CODICEPRODOTTO,CODICEFORNITORE,DATAINIZIO"

                Dim cmdInProd As New OdbcCommand(Sql, DBData, DBDataTran)
                cmdInProd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                cmdInProd.Parameters.AddWithValue("@PRODOTTO", dr("CODICEPRODOTTO"))
                If Trim(FiltraMagazzino) <> "" Then cmdInProd.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
                Dim dainprod As New OdbcDataAdapter(cmdInProd)
                Dim dtProdotto As New DataTable
                dainprod.Fill(dtProdotto)

                For Each drInProd As DataRow In dtProdotto.Rows
                    ' The query is limited to one product, so this branch fires only on the first
                    ' row, where both dictionaries are still empty; in practice it just sets
                    ' OldProdotto, and the real writing happens after the loop.
                    If OldProdotto <> drInProd("CODICEPRODOTTO") Then
                        '--------------------------------------------
                        'SCRITTURA DELLA QUANTITA IMPEGNATA
                        For Each elemento As KeyValuePair(Of String, Decimal) In DizQuantitaImpegnataSemilavorato
                            If elemento.Value > 0 Then
                                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, elemento.Key, OldProdotto, elemento.Value, TipologiaGiacenza.ImpegnataPerContoLavoro, False, DataOggi) Then Throw New Exception("er_QUANTITAIMPEGNATAPERCONTOLAVORO " & OldProdotto & " " & elemento.Key)
                            End If
                        Next
                        For Each elemento As KeyValuePair(Of String, Decimal) In DizQuantitaImpegnataGrezzo
                            If elemento.Value > 0 Then
                                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, elemento.Key, OldProdotto, elemento.Value, TipologiaGiacenza.ImpegnataPerContoLavoro, False, DataOggi) Then Throw New Exception("er_QUANTITAIMPEGNATAPERCONTOLAVORO " & OldProdotto & " " & elemento.Key)
                            End If
                        Next
                        OldProdotto = drInProd("CODICEPRODOTTO")
                        OldFornitore = ""
                        OldMagazzino = ""
                        DizQuantitaImpegnataSemilavorato = New Dictionary(Of String, Decimal)
                        DizQuantitaImpegnataGrezzo = New Dictionary(Of String, Decimal)
                    End If
                    ' On each new supplier, the usage warehouse of its first row becomes
                    ' OldMagazzino, and that warehouse's current stock of the component is loaded
                    ' once; it is then consumed row by row in start-date order.
                    If OldFornitore <> drInProd("CODICEFORNITORE") Then
                        OldFornitore = drInProd("CODICEFORNITORE")
                        OldMagazzino = drInProd("MAGAZZINOCOMPONENTEUTIL")
                        GiacenzaDaEliminare = RecuperaGiacenzaProdotto(DBData, DBDataTran, OldMagazzino, drInProd("CODICEPRODOTTO"), Nothing, Nothing, Nothing, False).Quantita
                    End If

                    Dim Prodotto As New FunzioniProdotti.Prodotto
                    ' Product master data is cached across all products in the call, so each code
                    ' is read from dbDataRead at most once; an empty Codice means the read failed
                    ' and aborts the recalculation.
                    If DizProdotti.ContainsKey(drInProd("CODICEPRODOTTO")) Then
                        Prodotto = DizProdotti(drInProd("CODICEPRODOTTO"))
                    Else
                        Prodotto = FunzioniProdotto.PrelevaProdotto(dbDataRead, drInProd("CODICEPRODOTTO"), False, False)
                        If Trim(Prodotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & drInProd("CODICEPRODOTTO"))
                        DizProdotti.Add(drInProd("CODICEPRODOTTO"), Prodotto)
                    End If
                    ' This is the quantity already used by what the supplier returned: received
                    ' quantity times the component coefficient, converted when the technical unit
                    ' differs. Example: received 10, coefficient 5, ratio 2.5 gives 125.
                    Dim QuantitaImpegnata As Decimal = drInProd("QUANTITARICEVUTAORDINE") * drInProd("COEFFICIENTE")
                    If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                        QuantitaImpegnata = QuantitaImpegnata * Prodotto.RapportoUnitaMisura
                    End If
                    QuantitaImpegnata = Math.Round(QuantitaImpegnata, 2)

                    'Inizio variabile su cui calcolo la quantità impegnata
                    Dim QuantitaInviata As Decimal = QuantitaImpegnata

                    '--------------------------------------------------
                    'GIACENZA IN ESSERE DEL FORNITORE

                    If (drInProd("SALDARIGADISTINTA") & "").trim = "" OrElse Boolean.Parse(drInProd("SALDARIGADISTINTA")) = False Then
                        ' Reached only for distinta rows not marked settled (blank or false).
                        ' GiacenzaViene is the part of the still-needed quantity (necessary minus
                        ' used) covered by the supplier's stock, capped at what stock remains.
                        ' Example: necessary 100, used 50, stock 30 gives GiacenzaViene 30 and
                        ' QuantitaInviata 80. Remaining stock drops to 0, the semi-finished total
                        ' rises by 30 at the usage warehouse, and the raw total rises by 20 at the
                        ' component warehouse.
                        Dim GiacenzaViene As Decimal = 0

                        If drInProd("QUANTITANECESSARIACOMPDIST") - QuantitaImpegnata > 0 AndAlso GiacenzaDaEliminare > 0 Then
                            If GiacenzaDaEliminare > drInProd("QUANTITANECESSARIACOMPDIST") - QuantitaImpegnata Then
                                GiacenzaViene = drInProd("QUANTITANECESSARIACOMPDIST") - QuantitaImpegnata
                            Else
                                GiacenzaViene = GiacenzaDaEliminare
                            End If
                        End If
                        QuantitaInviata = Math.Round(QuantitaInviata + GiacenzaViene, 2)
                        GiacenzaDaEliminare -= GiacenzaViene

                        'GESTIONE SEMILAVORATO
                        If DizQuantitaImpegnataSemilavorato.ContainsKey(OldMagazzino) Then
                            ' Semi-finished totals are keyed by the supplier's usage warehouse and
                            ' collect the stock assigned to rows.
                            DizQuantitaImpegnataSemilavorato(OldMagazzino) += GiacenzaViene
                        Else
                            DizQuantitaImpegnataSemilavorato.Add(OldMagazzino, GiacenzaViene)
                        End If
                        'GESTIONE GREZZO

                        If DizQuantitaImpegnataGrezzo.ContainsKey(drInProd("MAGAZZINOCOMPONENTEDIST")) Then
                            ' The raw total is what is still missing after counting both used
                            ' quantity and stock already at the supplier. It can be negative when
                            ' more was sent than needed, and totals that are not above zero are
                            ' never written.
                            DizQuantitaImpegnataGrezzo(drInProd("MAGAZZINOCOMPONENTEDIST")) += drInProd("QUANTITANECESSARIACOMPDIST") - QuantitaInviata
                        Else
                            DizQuantitaImpegnataGrezzo.Add(drInProd("MAGAZZINOCOMPONENTEDIST"), drInProd("QUANTITANECESSARIACOMPDIST") - QuantitaInviata)
                        End If
                    End If
                    '--------------------------------------------------
                    If AggiornaQtaDistinta Then
                        '--------------------------------------------------
                        'Aggiornamento riga distinta
                        '--------------------------------------------------
                        Sql = "UPDATE dt_ordter_rows_dis"
                        Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                        Sql = Sql & " PWUTENTE=?,"
                        Sql = Sql & " PWPROGRAMMA=?,"
                        ' The current culture may format decimals with a comma, so it is replaced
                        ' by a dot to form a valid SQL numeric literal.
                        Sql = Sql & " QUANTITAINVIATA=" & Math.Round(QuantitaInviata, 6).ToString.Replace(",", ".") & ","
                        Sql = Sql & " QUANTITAUTILIZZATA=" & Math.Round(QuantitaImpegnata, 6).ToString.Replace(",", ".")
                        Sql = Sql & " WHERE CHIAVE=" & drInProd("CHIAVECOMPONENTEDIST")
                        Dim cmdMod As New OdbcCommand(Sql, DBData, DBDataTran)
                        cmdMod.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                        cmdMod.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                        ' Exactly one distinta row must match CHIAVE; any other count aborts the
                        ' method with False.
                        If cmdMod.ExecuteNonQuery <> 1 Then Throw New Exception("er_Modifica_dt_righeordinecontolavoro_distinte")
                    End If
                Next

                ' All rows share one product code, so the totals are written once here.
                ' Semi-finished totals are also limited to FiltraMagazzino when one is given,
                ' since their key is the usage warehouse, which the SQL filter on the component
                ' warehouse leaves unrestricted.
                If OldProdotto <> "" Then
                    '--------------------------------------------
                    'SCRITTURA DELLA QUANTITA IMPEGNATA
                    For Each elemento As KeyValuePair(Of String, Decimal) In DizQuantitaImpegnataSemilavorato
                        If elemento.Value > 0 AndAlso (Trim(FiltraMagazzino) = "" OrElse elemento.Key = FiltraMagazzino) Then
                            If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, elemento.Key, OldProdotto, elemento.Value, TipologiaGiacenza.ImpegnataPerContoLavoro, False, DataOggi) Then Throw New Exception("er_QUANTITAIMPEGNATAPERCONTOLAVORO " & OldProdotto & " " & elemento.Key)
                        End If
                    Next

                    For Each elemento As KeyValuePair(Of String, Decimal) In DizQuantitaImpegnataGrezzo
                        If elemento.Value > 0 Then
                            If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, elemento.Key, OldProdotto, elemento.Value, TipologiaGiacenza.ImpegnataPerContoLavoro, False, DataOggi) Then Throw New Exception("er_QUANTITAIMPEGNATAPERCONTOLAVORO " & OldProdotto & " " & elemento.Key)
                        End If
                    Next
                End If

                If Trim(FiltraProdotto) = "" Then
                    ' Each product's distinta updates and stock writes are committed together, one
                    ' product at a time.
                    DBDataTran.Commit()
                End If
            Next

            If Trim(FiltraProdotto) = "" Then
                ' Leaves an open transaction in the ByRef argument so the caller can keep using it
                ' and later commit it.
                DBDataTran = DBData.BeginTransaction
            End If
            Return True
        Catch ex As Exception
            ' Nothing is rolled back here; the caller decides what to do with whatever transaction
            ' is open.
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes two purchase totals in dt_maga_gia: quantity on ordinary purchase orders
    ''' (QUANTITAINORDINEACQUISTO) and quantity on purchase-programme orders (QTAINPROGORDACQUISTO).
    ''' Rows are split by causal: programme-type causals feed the second total, the rest feed the
    ''' first. All work runs in the caller's transaction, and nothing is committed here.
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_QtaInOrd_OrdAcq(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                           ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try

            Dim fAnagra As New FunzioniAnagrafiche(Login)
            Dim CausaliNonConsiderate As String = fAnagra.RecuperaCausaliAcquistoDaTipo(DBData, DBDataTran, FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti)
            Dim ListaCausali() As String = (CausaliNonConsiderate & "").Split(","c)
            ' Example: 'A,B' splits into two codes and gives '?,?' for the IN lists. An empty
            ' string still splits into one empty element, but the placeholders are used only when
            ' the causal text is not blank.
            Dim SegnapostiCausali As String = String.Join(",", Enumerable.Repeat("?", ListaCausali.Length))

            Dim Sql As String


            '------------------------------------------------
            'Ordine acquisto IMPEGNO
            '------------------------------------------------
            Sql = "UPDATE dt_maga_gia SET QUANTITAINORDINEACQUISTO=0"
            Sql = Sql & " WHERE DITTA=?"
            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND PRODOTTO=?"
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND MAGAZZINO=?"
            Sql = Sql & " AND QUANTITAINORDINEACQUISTO<>0"
            Dim cmdImpegni As New OdbcCommand(Sql, DBData, DBDataTran)
            cmdImpegni.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmdImpegni.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmdImpegni.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            If cmdImpegni.ExecuteNonQuery < 0 Then Throw New Exception("er_QTAINPROGORDACQUISTO_0")

            ' Open quantity per product and warehouse is ordered minus received, summed over open
            ' normal rows; e.g. 10 ordered with 4 received plus 5 ordered with 0 received gives
            ' 11.
            Sql = " SELECT CODICEPRODOTTO,MAGAZZINO,SUM(QUANTITA-QUANTITARICEVUTA) AS QTAIMPEGNO"
            Sql = Sql & " FROM dt_ordacq_rows WHERE DITTA=? AND TIPORIGA=" & OrdineDocumentoGenerico.TipoRigaDocumento.Normale
            Sql = Sql & " AND QUANTITARICEVUTA<QUANTITA AND SALDARIGAORDINE<>'true' AND AVANZAMETOBOLLETTAZIONE<>'C'"
            Sql = Sql & " AND CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & FunzioniProdotti.LivelloProdotto.ComplessoATecnologiaDiGruppo & ")"
            'CAUSALE DIVERSO PROGRAMMA
            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND CODICEPRODOTTO=?" Else Sql = Sql & " AND CODICEPRODOTTO<>''"
            ' Without a filter, rows with a blank product or warehouse code are left out.
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND MAGAZZINO=?" Else Sql = Sql & " AND MAGAZZINO<>''"
            ' Programme causals are excluded here because they are totalled separately in the
            ' second pass.
            If CausaliNonConsiderate.Trim <> "" Then Sql = Sql & " AND CAUSALE NOT IN(" & SegnapostiCausali & ")"
            Sql = Sql & " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql = Sql & " ORDER BY CODICEPRODOTTO,MAGAZZINO"
            Dim cmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' Parameters are positional, so they must be added in the same order as the '?' marks:
            ' company, product, warehouse, then each causal.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmd.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmd.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            If CausaliNonConsiderate.Trim <> "" Then
                For Each Causale As String In ListaCausali
                    cmd.Parameters.AddWithValue("@CAUSALE", Causale)
                Next
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dtEsistenti As New DataTable
            da.Fill(dtEsistenti)

            For Each dr As DataRow In dtEsistenti.Rows
                ' Each summed quantity is posted as the in-purchase-order total, on top of the
                ' zero set above.
                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, dr("MAGAZZINO"), dr("CODICEPRODOTTO"), dr("QTAIMPEGNO"), TipologiaGiacenza.InOrdineAcquisto, False, DateTime.Now.ToString("yyyyMMdd")) Then _
            Throw New Exception("er_QUANTITAIMPEGNATAPERPRODUZIONE " & dr("CODICEPRODOTTO") & " " & dr("MAGAZZINO"))
            Next

            '------------------------------------------------
            'Programma acquisti IMPEGNO
            '------------------------------------------------
            Sql = "UPDATE dt_maga_gia SET QTAINPROGORDACQUISTO=0"
            Sql = Sql & " WHERE DITTA=?"
            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND PRODOTTO=?"
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND MAGAZZINO=?"
            Sql = Sql & " AND QTAINPROGORDACQUISTO<>0"
            cmdImpegni = New OdbcCommand(Sql, DBData, DBDataTran)
            cmdImpegni.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmdImpegni.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmdImpegni.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            If cmdImpegni.ExecuteNonQuery < 0 Then Throw New Exception("er_QTAINPROGORDACQUISTO_0")

            ' For programme orders the open quantity is ordered minus AVANQTACONFPRG rather than
            ' minus received, while row selection still requires QUANTITARICEVUTA<QUANTITA.
            Sql = " SELECT CODICEPRODOTTO,MAGAZZINO,SUM(QUANTITA-AVANQTACONFPRG) AS QTAIMPEGNO"
            Sql = Sql & " FROM dt_ordacq_rows WHERE DITTA=? AND TIPORIGA=" & OrdineDocumentoGenerico.TipoRigaDocumento.Normale
            Sql = Sql & " AND QUANTITARICEVUTA<QUANTITA AND SALDARIGAORDINE<>'true' AND AVANZAMETOBOLLETTAZIONE<>'C'"
            Sql = Sql & " AND CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & FunzioniProdotti.LivelloProdotto.ComplessoATecnologiaDiGruppo & ")"
            If Trim(FiltraProdotto) <> "" Then Sql = Sql & " AND CODICEPRODOTTO=?" Else Sql = Sql & " AND CODICEPRODOTTO<>''"
            If Trim(FiltraMagazzino) <> "" Then Sql = Sql & " AND MAGAZZINO=?" Else Sql = Sql & " AND MAGAZZINO<>''"
            ' Here the causal list is used inclusively; with no programme causals, only rows with
            ' a blank causal qualify.
            If CausaliNonConsiderate.Trim <> "" Then Sql = Sql & " AND CAUSALE IN(" & SegnapostiCausali & ")" Else Sql = Sql & " AND CAUSALE=''"
            Sql = Sql & " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql = Sql & " ORDER BY CODICEPRODOTTO,MAGAZZINO"
            cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Trim(FiltraProdotto) <> "" Then cmd.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            If Trim(FiltraMagazzino) <> "" Then cmd.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            If CausaliNonConsiderate.Trim <> "" Then
                For Each Causale As String In ListaCausali
                    cmd.Parameters.AddWithValue("@CAUSALE", Causale)
                Next
            End If
            da = New OdbcDataAdapter(cmd)
            dtEsistenti = New DataTable
            da.Fill(dtEsistenti)

            For Each dr As DataRow In dtEsistenti.Rows
                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, dr("MAGAZZINO"), dr("CODICEPRODOTTO"), dr("QTAIMPEGNO"), TipologiaGiacenza.InProgOrdAcquisto, False, DateTime.Now.ToString("yyyyMMdd")) Then _
            Throw New Exception("er_QUANTITAIMPEGNATAPERPRODUZIONE " & dr("CODICEPRODOTTO") & " " & dr("MAGAZZINO"))
            Next

            ' No commit here: the caller owns the transaction.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function

End Class
