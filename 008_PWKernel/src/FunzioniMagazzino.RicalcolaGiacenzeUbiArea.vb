' Recomputes per-location stock for one product from its location movements, lists negative
' location stock paired with rows that offset it, and reads and inserts warehouse areas.
' RicalcolaGiacenzeUbi collects every warehouse/location/lot/lot-header combination found in the
' movements or the stock table. When the product is lot-traced, it moves lot-0 movements onto the
' product's fictitious lot. It then calls RicalcolaGiacenzaUbi for each combination, which
' rebuilds that stock row from signed movement sums. Every query keeps only rows whose DITTA is
' empty, null or Login.Azienda and whose STATO is empty or null. Overloads without a connection or
' transaction open their own and delegate, and errors are logged and returned as False or Nothing.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Web.HttpUtility
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino


#Region " Funzioni giacenze Ubicazioni "


    ''' <summary>
    ''' Ricalcola le giacenze per Magazzino e Ubicazione 
    ''' <para></para>
    ''' Utilizzato alla conferma del versamento e del prelievo
    ''' <para></para>
    ''' Utilizzato per fare un ricalcolo generale (dal bottone nel tab delle ubicazioni cliccando con il destro nel file pwlg00023.vb)
    ''' </summary>
    Public Function RicalcolaGiacenzeUbi(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal Prodotto As String,
                                         ByVal FiltraMagazzino As String, ByVal FiltraUbicazione As String, objPaCoQuProd As FunzioniProdotti.ParametriControlloQualita) As Boolean
        ' Any exception from any step is logged and turned into False; this method never commits
        ' or rolls back dbDataTran, so the caller decides what happens to updates already made.
        Try

            ' Used only for the fictitious-lot lookups below.
            Dim fConRep As New FunzioniControlloQualita(Login)
            ' Holds one key per combination, in the form
            ' "MAGAZZINO-UBICAZIONE-CHIAVELOTTO-CHIAVETESTATALOTTO". For example, warehouse M1,
            ' location A01, lot 12 and header 5 give "M1-A01-12-5". Null columns concatenate as
            ' empty text, which is why the lot parts are checked before parsing.
            Dim ubigia_Elenco As New List(Of String)

            '1 - recupero le righe da dt_maga_ubi_mov
            Dim Qry As String = "SELECT DISTINCT MAGAZZINO,UBICAZIONE,CHIAVELOTTO,CHIAVETESTATALOTTO FROM dt_maga_ubi_mov WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            ' The product filter is always applied, so only this product's combinations are
            ' collected.
            Qry &= " AND PRODOTTO='" & Utility.ValidateString((Prodotto & "").Trim, MatchType.Complete) & "'"

            ' A blank warehouse or location filter means all warehouses or all locations.
            If (FiltraMagazzino & "").Trim <> "" Then Qry &= " AND MAGAZZINO='" & Utility.ValidateString((FiltraMagazzino & "").Trim, MatchType.Complete) & "'"
            If (FiltraUbicazione & "").Trim <> "" Then Qry &= " AND UBICAZIONE='" & Utility.ValidateString((FiltraUbicazione & "").Trim, MatchType.Complete) & "'"

            Dim dbCommand As New Odbc.OdbcCommand(Qry, dbData, dbDataTran)
            Dim dbRead As Odbc.OdbcDataReader = dbCommand.ExecuteReader()
            While dbRead.Read
                ubigia_Elenco.Add(dbRead.Item("MAGAZZINO") & "-" & dbRead.Item("UBICAZIONE") & "-" & dbRead.Item("CHIAVELOTTO") & "-" & dbRead.Item("CHIAVETESTATALOTTO"))
            End While
            dbRead.Close()

            ' A second pass over the stock table adds combinations that have a stock row but no
            ' active movements, so their stored quantity is also recomputed.
            Qry = "SELECT DISTINCT MAGAZZINO,UBICAZIONE,CHIAVELOTTO,CHIAVETESTATALOTTO FROM dt_maga_ubi_gia WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL)"
            Qry &= " AND PRODOTTO='" & Utility.ValidateString((Prodotto & "").Trim, MatchType.Complete) & "'"

            If (FiltraMagazzino & "").Trim <> "" Then Qry &= " AND MAGAZZINO='" & Utility.ValidateString((FiltraMagazzino & "").Trim, MatchType.Complete) & "'"
            If (FiltraUbicazione & "").Trim <> "" Then Qry &= " AND UBICAZIONE='" & Utility.ValidateString((FiltraUbicazione & "").Trim, MatchType.Complete) & "'"

            dbCommand = New Odbc.OdbcCommand(Qry, dbData, dbDataTran)

            dbRead = dbCommand.ExecuteReader()
            While dbRead.Read
                ' The Contains check keeps a combination already found among the movements from
                ' being recomputed twice.
                If Not ubigia_Elenco.Contains(dbRead.Item("MAGAZZINO") & "-" & dbRead.Item("UBICAZIONE") & "-" & dbRead.Item("CHIAVELOTTO") & "-" & dbRead.Item("CHIAVETESTATALOTTO")) Then
                    ubigia_Elenco.Add(dbRead.Item("MAGAZZINO") & "-" & dbRead.Item("UBICAZIONE") & "-" & dbRead.Item("CHIAVELOTTO") & "-" & dbRead.Item("CHIAVETESTATALOTTO"))
                End If
            End While
            dbRead.Close()

            ' Caches keyed by product (lot header) and by product-warehouse (lot stock), so each
            ' lookup hits the database once per call rather than once per location.
            Dim colTestLotto As New Dictionary(Of String, FunzioniControlloQualita.TestataLotto)
            Dim testLotto As FunzioniControlloQualita.TestataLotto = Nothing
            Dim colGiaLotto As New Dictionary(Of String, FunzioniControlloQualita.GiacenzaLotto)
            Dim giaLotto As FunzioniControlloQualita.GiacenzaLotto = Nothing
            Dim giaUbicaz As FunzioniMagazzino.GiacenzaUbicazione = Nothing
            For Each ubigia As String In ubigia_Elenco
                ' Split positions 0 to 3 follow the key order built above.
                Dim Magazzino As String = ubigia.Split("-")(0)
                Dim Ubicazione As String = ubigia.Split("-")(1)
                Dim ChiaveLotto As Integer = 0
                ' An empty lot part, coming from a null column, leaves the key at 0.
                If (ubigia.Split("-")(2) & "").Trim <> "" Then ChiaveLotto = Integer.Parse(ubigia.Split("-")(2))
                Dim KTestataLotto As Integer = 0
                If (ubigia.Split("-")(3) & "").Trim <> "" Then KTestataLotto = Integer.Parse(ubigia.Split("-")(3))

                ' Only for lot-traced products, and only for combinations with no lot header:
                ' their movements are reassigned to the product's fictitious lot.
                If objPaCoQuProd.Tracciabilita AndAlso KTestataLotto = 0 Then
                    '2 - se è in lotto ed il lotto è 0 recupero il lotto fittizio
                    If Not colGiaLotto.TryGetValue(Prodotto & "-" & Magazzino, giaLotto) Then

                        ' The fictitious lot header is looked up by product, with empty external
                        ' lot codes.
                        If Not colTestLotto.TryGetValue(Prodotto, testLotto) Then
                            testLotto = fConRep.RecuperaTestataLottoDaLottoEsterno(dbData, dbDataTran, Prodotto, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")
                            colTestLotto.Add(Prodotto, testLotto)
                        End If

                        ' Lot stock for this warehouse is fetched and cached only when a
                        ' fictitious header exists (Chiave > 0).
                        If testLotto.Chiave > 0 Then
                            giaLotto = fConRep.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(dbData, dbDataTran, testLotto.Chiave, Magazzino)
                            colGiaLotto.Add(Prodotto & "-" & Magazzino, giaLotto)
                        End If

                    End If

                    If giaLotto.Chiave > 0 Then
                        '3 - Modifico su dt_maga_ubi_mov le righe che possiedono prodotto ed il magazzino e lotto 0
                        Qry = "UPDATE dt_maga_ubi_mov SET CHIAVELOTTO=" & giaLotto.Chiave & ", CHIAVETESTATALOTTO=" & giaLotto.ChiaveTestataLotto
                        Qry &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                        Qry &= " AND MAGAZZINO=? AND PRODOTTO=? AND CHIAVELOTTO=0"
                        dbCommand = New Odbc.OdbcCommand(Qry, dbData, dbDataTran)
                        dbCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
                        dbCommand.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
                        ' ExecuteNonQuery returns the affected row count, so zero rows is accepted
                        ' and only a negative result raises an error.
                        If dbCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_update_lot0_dt_maga_ubi_mov_" & Prodotto & "_" & Magazzino)

                        '3.bis - elimino la quantità 0 esistente per quella ubicazione, codice articolo e lotto
                        giaUbicaz = RecuperaGiacenzaUbicazione(dbData, dbDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto)
                        If giaUbicaz.Chiave > 0 Then
                            Dim keyField2 As New StringCollection
                            keyField2.Add("CHIAVE=" & giaUbicaz.Chiave)
                            ' Exactly one row must be deleted; any other count aborts the whole
                            ' recalculation.
                            If Utility.DeleteRecord(dbData, dbDataTran, "dt_maga_ubi_gia", keyField2, False) <> 1 Then Throw New Exception("er_delete_dt_maga_ubi_mov_lo0_" & Prodotto)
                        End If

                        ' From here the combination carries the fictitious lot's keys, so
                        ' RicalcolaGiacenzaUbi reads the relabelled movements and writes the new
                        ' lot's row.
                        ChiaveLotto = giaLotto.Chiave
                        KTestataLotto = giaLotto.ChiaveTestataLotto
                    End If

                End If

                ' The first combination that fails to recompute stops the loop, and the whole
                ' method returns False.
                If Not RicalcolaGiacenzaUbi(dbData, dbDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, KTestataLotto) Then Throw New Exception("er_RicalcolaGiacenzaUbi_" & Prodotto & "_" & ubigia)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds one stock row as the sum of '+' movements minus the sum of '-' movements for the
    ''' exact warehouse, location, product and lot. For example, '+' rows of 10 and 5 with a '-' row
    ''' of 8 give 7. KTestataLotto does not filter movements; it is used only when a new row is
    ''' inserted.
    ''' </summary>
    Public Function RicalcolaGiacenzaUbi(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal KTestataLotto As Integer) As Boolean
        Try
            '1) Recupero la quantità in movimentazione
            ' Facendo la somma delle entrate (con segno a +) - quella delle uscite (con segno a -)
            Dim Gia As Double = 0
            ' COALESCE makes the sum 0 when no movement matches, so a side with no rows
            ' contributes nothing.
            Dim qry As String = "Select COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_maga_ubi_mov "
            qry &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            qry &= " AND MAGAZZINO=? AND UBICAZIONE=? AND PRODOTTO=? AND CHIAVELOTTO=" & ChiaveLotto
            qry &= " AND SEGNO='" & "+" & "'"
            Dim dbCommand As New Odbc.OdbcCommand(qry, dbData, dbDataTran)
            dbCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            dbCommand.Parameters.AddWithValue("@UBICAZIONE", Ubicazione & "")
            dbCommand.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            ' The scalar result is converted implicitly to Double.
            Dim GiaPos As Double = dbCommand.ExecuteScalar
            Gia += GiaPos

            qry = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_maga_ubi_mov "
            qry &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            qry &= " AND MAGAZZINO=? AND UBICAZIONE=? AND PRODOTTO=? AND CHIAVELOTTO=" & ChiaveLotto
            qry &= " AND SEGNO='" & "-" & "'"
            dbCommand = New Odbc.OdbcCommand(qry, dbData, dbDataTran)
            dbCommand.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            dbCommand.Parameters.AddWithValue("@UBICAZIONE", Ubicazione & "")
            dbCommand.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            Dim GiaNeg As Double = dbCommand.ExecuteScalar
            ' The '-' total is subtracted as a whole, so the stock can end up negative when
            ' outgoing movements exceed incoming ones.
            Gia -= GiaNeg

            '2) Recupero la giacenza in magazzino
            Dim GG As GiacenzaUbicazione = RecuperaGiacenzaUbicazione(dbData, dbDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto)
            If GG.Chiave > 0 Then
                ' The row is rewritten only when the stored quantity differs exactly from the
                ' recomputed value.
                If (Convert.ToDouble(GG.Quantita) <> Gia) Then
                    If Not ModificaRigaGiacenzaUbicazione(dbData, dbDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, Gia, 0, 0) Then Throw New Exception("er_ModificaRigaGiacenzaUbicazione_" & Prodotto)
                End If
            Else
                ' A missing row is created even when the result is 0, so each combination ends
                ' with a stock row. The last argument is today's date as an eight-digit integer in
                ' year-month-day order.
                If Not InserisciRigaGiacenzaUbicazione(dbData, dbDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, KTestataLotto, Gia, CInt(DateTime.Now.ToString("yyyyMMdd"))) Then Throw New Exception("er_InserisciRigaGiacenzaUbicazione_" & Prodotto)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera le ubicazioni che hanno generano negativo
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RecuperaNegativiUbicazioni(ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal SoloRisolvibili As Boolean, ByVal RagruppaPerAree As Boolean) As Dictionary(Of GiacenzaUbicazione, List(Of GiacenzaUbicazione))
        ' Opens its own connection from Login.DBAziendaString and runs the query outside any
        ' transaction. The Finally block closes the connection even when the work fails, in which
        ' case Nothing is returned.
        Dim dbData As New Odbc.OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim toRet As Dictionary(Of GiacenzaUbicazione, List(Of GiacenzaUbicazione)) = Me.RecuperaNegativiUbicazioni(dbData, Nothing, Magazzino, Ubicazione, Prodotto, CodiceArea, CodiceScaffale, SoloRisolvibili, RagruppaPerAree)

            dbData.Close()

            Return toRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera le ubicazioni che hanno generano negativo
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RecuperaNegativiUbicazioni(ByRef DBData As Odbc.OdbcConnection, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal SoloRisolvibili As Boolean, ByVal RagruppaPerAree As Boolean) As Dictionary(Of GiacenzaUbicazione, List(Of GiacenzaUbicazione))
        Try
            ' Passes Nothing as the transaction, so the query runs on DBData alone.
            Return Me.RecuperaNegativiUbicazioni(DBData, Nothing, Magazzino, Ubicazione, Prodotto, CodiceArea, CodiceScaffale, SoloRisolvibili, RagruppaPerAree)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le ubicazioni che hanno generano negativo
    ''' </summary>
    ''' <remarks></remarks>
    Public Function RecuperaNegativiUbicazioni(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal SoloRisolvibili As Boolean, ByVal RagruppaPerAree As Boolean) As Dictionary(Of GiacenzaUbicazione, List(Of GiacenzaUbicazione))
        Try
            ' Maps each negative stock row to the positive rows that could offset it. A positive
            ' row qualifies when it has the same warehouse, area, product, lot and lot header and
            ' a quantity exactly opposite; it must also share the shelf unless RagruppaPerAree is
            ' set. For example, -4 at one location pairs with +4 at another location on the same
            ' shelf.
            Dim toRet As New Dictionary(Of GiacenzaUbicazione, List(Of GiacenzaUbicazione))

            'recupero gli articoli che vanno in negativo ed i versamenti per risolverli
            Dim Qry As String = "SELECT " &
                " vn.*, " &
                " COALESCE(vp.STATO, '') AS STATOVP, " &
                " COALESCE(vp.CHIAVE, 0) AS CHIAVEVP, " &
                " COALESCE(vp.MAGAZZINO, '') AS MAGAZZINOVP, " &
                " COALESCE(vp.UBICAZIONE, '') AS UBICAZIONEVP, " &
                " COALESCE(vp.PRODOTTO, '') AS PRODOTTOVP, " &
                " COALESCE(vp.CHIAVELOTTO, 0) AS CHIAVELOTTOVP, " &
                " COALESCE(vp.CHIAVETESTATALOTTO, 0) AS CHIAVETESTATALOTTOVP, " &
                " COALESCE(vp.QUANTITA, 0) AS QUANTITAVP" &
                " FROM " &
                "  vl_maga_ubi_gia vn " &
                "  LEFT JOIN vl_maga_ubi_gia vp ON " &
                "    vp.MAGAZZINO = vn.MAGAZZINO " &
                "    AND vp.CODICEAREA = vn.CODICEAREA " &
                If(RagruppaPerAree, "", "    AND vp.CODICESCAFFALE = vn.CODICESCAFFALE ") &
                "    AND vp.PRODOTTO = vn.PRODOTTO " &
                "    AND vp.CHIAVETESTATALOTTO = vn.CHIAVETESTATALOTTO " &
                "    AND vp.CHIAVELOTTO = vn.CHIAVELOTTO " &
                "    AND vp.QUANTITA = -vn.QUANTITA" &
                " WHERE " &
                "  (vn.DITTA IS NULL OR vn.DITTA='' OR vn.DITTA='" & Login.Azienda & "') AND (vn.STATO IS NULL OR vn.STATO='') " &
                "  AND (vp.DITTA IS NULL OR vp.DITTA='' OR vp.DITTA='" & Login.Azienda & "') AND (vp.STATO IS NULL OR vp.STATO='') " &
                "  AND vn.QUANTITA < 0 " & If(SoloRisolvibili, "AND vp.CHIAVE > 0", "")
            ' The vp conditions in the WHERE clause also hold when the LEFT JOIN finds no match,
            ' because the vp columns are then null. Negative rows without a partner are therefore
            ' kept, unless SoloRisolvibili adds vp.CHIAVE > 0, which removes them. The optional
            ' filters below restrict only the negative side.
            If (Magazzino & "").Trim <> "" Then Qry &= " AND vn.MAGAZZINO = '" & Utility.ValidateString(Magazzino, MatchType.Complete) & "'"
            If (Prodotto & "").Trim <> "" Then Qry &= " AND vn.PRODOTTO = '" & Utility.ValidateString(Prodotto, MatchType.Complete) & "'"
            If (Ubicazione & "").Trim <> "" Then Qry &= " AND vn.UBICAZIONE = '" & Utility.ValidateString(Ubicazione, MatchType.Complete) & "'"
            If (CodiceArea & "").Trim <> "" Then Qry &= " AND vn.CODICEAREA = '" & Utility.ValidateString(CodiceArea, MatchType.Complete) & "'"
            If (CodiceScaffale & "").Trim <> "" Then Qry &= " AND vn.CODICESCAFFALE = '" & Utility.ValidateString(CodiceScaffale, MatchType.Complete) & "'"

            ' Sorting places the joined rows of the same negative row next to each other.
            Qry &= " ORDER BY vn.PRODOTTO, vn.MAGAZZINO, vn.CODICEAREA, vn.CODICESCAFFALE, vn.CHIAVETESTATALOTTO, vn.CHIAVE"
            Dim dbEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Qry, Nothing)
            While dbEnum.MoveNext
                ' The negative row is built from the vn columns of the current joined row.
                Dim giaUbicazNeg As GiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(dbEnum)
                Dim giaUbicazPos As New GiacenzaUbicazione
                ' CHIAVEVP is 0, through COALESCE, when no offsetting row was joined, and
                ' giaUbicazPos then stays empty.
                If dbEnum.Current("CHIAVEVP") > 0 Then
                    giaUbicazPos = New GiacenzaUbicazione With {
                        .Chiave = dbEnum.Current.Item("CHIAVEVP"),
                        .Magazzino = dbEnum.Current.Item("MAGAZZINOVP"),
                        .Ubicazione = dbEnum.Current.Item("UBICAZIONEVP"),
                        .Prodotto = dbEnum.Current.Item("PRODOTTOVP"),
                        .ChiaveLotto = dbEnum.Current.Item("CHIAVELOTTOVP"),
                        .ChiaveTestataLotto = dbEnum.Current.Item("CHIAVETESTATALOTTOVP"),
                        .Quantita = dbEnum.Current.Item("QUANTITAVP")
                    }
                End If
                ' Grouping relies on GiacenzaUbicazione equality as the dictionary key; each
                ' further partner of the same negative row is appended to its list.
                If toRet.ContainsKey(giaUbicazNeg) Then
                    If giaUbicazPos.Chiave > 0 Then toRet(giaUbicazNeg).Add(giaUbicazPos)
                Else
                    If giaUbicazPos.Chiave > 0 Then
                        toRet.Add(giaUbicazNeg, New List(Of GiacenzaUbicazione) From {giaUbicazPos})
                    Else
                        ' A negative row with no partner is still listed, with an empty list.
                        toRet.Add(giaUbicazNeg, New List(Of GiacenzaUbicazione))
                    End If
                End If
            End While

            Return toRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


#Region " Funzioni Magazzino Aree "

    ''' <summary>
    ''' Copies the columns of the enumerator's current row into an Area; the caller must have
    ''' already advanced it with MoveNext. If any assignment fails, the error is logged and Nothing
    ''' is returned.
    ''' </summary>
    Private Function RiempiStrutturaArea(ByVal RigheDati As IEnumerator) As Area
        Try
            Dim val As New Area

            With val
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .AltezzaCella = RigheDati.Current("ALTEZZACELLA")
                .Lunghezza = RigheDati.Current("LUNGHEZZA")
                .Altezza = RigheDati.Current("ALTEZZA")
                .XDA = RigheDati.Current("XDA")
                .YDA = RigheDati.Current("YDA")
                .XA = RigheDati.Current("XA")
                .YA = RigheDati.Current("YA")
                .CodiceListaDedicataCarico = RigheDati.Current("CODICELISTADEDICATACARICO")
                .CodiceListaDedicataScarico = RigheDati.Current("CODICELISTADEDICATASCARICO")
            End With

            Return val
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero di un'area.
    ''' </summary>
    ''' <param name="Codice">Stringa che individua l'area da cercare.</param>
    ''' <returns>La funzione restituisce una struttura di tipo Area</returns>
    ''' <remarks></remarks>
    Public Function RecuperaArea(ByVal Codice As String) As Area
        ' Opens its own connection and delegates with no transaction; the Finally block closes the
        ' connection on every path.
        Dim dbData As New Odbc.OdbcConnection

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim toRet As Area = RecuperaArea(dbData, Nothing, Codice)

            dbData.Close()

            Return toRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero di un'area.
    ''' </summary>
    ''' <param name="DBdata">Variabile connessione al database.</param>
    ''' <param name="Codice">Stringa che individua l'area da cercare.</param>
    ''' <returns>La funzione restituisce una struttura di tipo area</returns>
    ''' <remarks></remarks>
    Public Function RecuperaArea(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Area
        Try
            ' Delegates with Nothing as the transaction.
            Return RecuperaArea(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per il recupero di un'area.
    ''' </summary>
    ''' <param name="DBdata">Variabile connessione al database.</param>
    ''' <param name="DBdataTran">OdbcTransaction.</param>
    ''' <param name="Codice">Stringa che individua l'area da cercare.</param>
    ''' <returns>La funzione restituisce una struttura di tipo AreaMagazzino</returns>
    ''' <remarks></remarks>
    Public Function RecuperaArea(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Area
        Try
            Dim qry As String
            ' Looks up the area by code among the current company's active rows; the code is bound
            ' as a parameter.
            qry = "SELECT * FROM an_maga_ubi_area WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL) AND CODICE=?"

            Dim dbCommand As Odbc.OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied, so callers without one can
            ' use the same path.
            If DBdataTran Is Nothing Then
                dbCommand = New Odbc.OdbcCommand(qry, DBdata)
            Else
                dbCommand = New Odbc.OdbcCommand(qry, DBdata, DBdataTran)
            End If
            dbCommand.Parameters.AddWithValue("@CODICE", Codice & "")

            Dim dbAdapter As New Odbc.OdbcDataAdapter(dbCommand)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)

            Dim rs As IEnumerator = dbTable.Rows.GetEnumerator()
            ' Stays an empty Area when no row matches; if several rows match, the last one read
            ' wins.
            Dim toRet As New Area

            While rs.MoveNext
                toRet = RiempiStrutturaArea(rs)
            End While

            Return toRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per inserire una nuova area sul database.
    ''' </summary>
    ''' <param name="Codice">Stringa che individua la nuova area.</param>
    ''' <param name="Descrizione">Stringa che descrive la nuova area.</param>
    ''' <param name="AltezzaCella">Numero che identifica l'altezza della cella.</param>
    ''' <param name="Lunghezza">Numero che identifica la Lunghezza dell'area.</param>
    ''' <param name="Altezza">Numero che identifica l'Altezza dell'area.</param>
    ''' <returns>La funzione restituisce un valore di tipo Boolean: True se l'inserimento è andato a buon fine, False in caso contrario.</returns>
    ''' <remarks></remarks>
    Public Function InserisciArea(ByVal Codice As String, ByVal Descrizione As String, ByVal AltezzaCella As Integer, ByVal XDA As Integer, ByVal YDA As Integer, ByVal XA As Integer, ByVal YA As Integer, ByVal Lunghezza As Integer, ByVal Altezza As Integer, ByVal ListaDedicataCarico As String, ByVal ListaDedicataScarico As String) As Boolean
        ' Runs the insert in its own transaction on its own connection: commit on success,
        ' rollback on any failure.
        Dim dbData As New Odbc.OdbcConnection
        Dim dbDataTran As Odbc.OdbcTransaction = Nothing

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            ' A False result from the transactional overload is turned into an exception, so it
            ' takes the same rollback path as an error.
            If Not InserisciArea(dbData, dbDataTran, Codice, Descrizione, AltezzaCella, XDA, YDA, XA, YA, Lunghezza, Altezza, ListaDedicataCarico, ListaDedicataScarico) Then Throw New Exception("er_InserisciArea")

            dbDataTran.Commit()
            dbData.Close()

            Return True
        Catch ex As Exception
            ' dbDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' Closes the connection if the commit path did not already close it.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

#End Region


End Class
