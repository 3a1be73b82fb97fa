' Rebuilds three progressive quantities kept per company, product and warehouse in dt_maga_gia:
' the quantity in processing from open dt_ordprz rows, the quantity on order to subcontractors
' from open dt_ordter_rows rows, and the quantity in preparation from vl_allven_rows. Each
' recalculation follows the same order. It first zeroes the target column for the filtered rows,
' then sums the still-open quantity per product and warehouse, then posts each total through the
' transactional AggiornaGiacenzaProdotto overload. The three methods run on the caller's
' connection and transaction and leave commit or rollback to it. The final overload opens its own
' connection and transaction around a single update.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Math
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPiaMag

Partial Public Class FunzioniMagazzino

#Region "RicalcolaProgrGiacenze_QtaInOrd_OrdPrz"
    ''' <summary>
    ''' Ricalcola la quantità in lavorazione (quantitainlavorazione)
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_QtaInOrd_OrdPrz(ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        ' Any failure is logged and turned into a False return without rolling back, so the caller
        ' must roll back its transaction, because the zeroing and any totals already posted are
        ' still pending in it.
        Try
            Dim SqlSelect As String
            ' The command is bound to the caller's transaction, so the reset becomes durable only
            ' when the caller commits.
            Dim DBCommand As New Odbc.OdbcCommand("", DBData, DBDataTran)

            '*****TOLGO L'IMPEGNATO DA ZERO******
            SqlSelect = "UPDATE dt_maga_gia SET QUANTITAINLAVORAZIONE=0"
            SqlSelect &= " WHERE DITTA=?"
            ' Concatenating with an empty string turns a Nothing company into an empty string, so
            ' the parameter always gets a value.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' A Nothing or blank filter means no restriction, so with both filters empty every
            ' product and warehouse of the company is reset.
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND PRODOTTO=?"
                ' The parameters are added in the same order as their ? markers, because ODBC
                ' binds placeholders by position and not by name.
                DBCommand.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If
            ' Rows already at zero are left untouched, so the update count covers only rows that
            ' actually change.
            SqlSelect &= " AND QUANTITAINLAVORAZIONE<>0"

            DBCommand.CommandText = SqlSelect
            Dim CntAggiornamento As Integer = DBCommand.ExecuteNonQuery()
            ' Only a negative row count is treated as failure, so zero affected rows, for example
            ' when nothing was in processing, is a normal outcome.
            If CntAggiornamento < 0 Then
                Throw New Exception("er_QUANTITAINLAVORAZIONE_0")
            End If


            Dim Prodotto As String = ""
            Dim Magazzino As String = ""
            Dim TotDaEvadere As Decimal = 0 'Numeric(9, 2) = 0

            Dim DBCommand2 As New Odbc.OdbcCommand("", DBData, DBDataTran)
            ' The query keeps only rows that are not marked as balanced and still have a positive
            ' residual, QUANTITA minus QUANTITAVERSATA.
            SqlSelect = "SELECT * FROM dt_ordprz WHERE QUANTITAVERSATA<QUANTITA AND SALDARIGAORDINE<>'true'"
            SqlSelect &= " AND CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & 4 & ")"
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND CODICEPRODOTTO=?"
                DBCommand2.Parameters.AddWithValue("@CODICEPRODOTTO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand2.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If

            ' The grouping loop below depends on this ordering, because a product and warehouse
            ' pair is flushed as soon as the key changes, and unsorted rows would split one pair
            ' into several postings.
            SqlSelect &= " ORDER BY CODICEPRODOTTO,MAGAZZINO"

            DBCommand2.CommandText = SqlSelect
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand2)
            Dim Tabella As New DataTable

            DBAdapter.Fill(Tabella)

            For Each dbRow As DataRow In Tabella.Rows
                ' Rows with a blank product or warehouse are skipped entirely, so they neither
                ' flush the current group nor add to it.
                If (dbRow("CODICEPRODOTTO") & "").Trim <> "" AndAlso (dbRow("MAGAZZINO") & "").Trim <> "" Then
                    ' A key change closes the previous group. For example, sorted rows
                    ' (P1,M1,10,4), (P1,M1,5,0) and (P1,M2,8,3) post 6+5=11 for P1/M1 when the
                    ' P1/M2 row arrives, then 5 for P1/M2 after the loop.
                    If (Prodotto & "").Trim <> dbRow("CODICEPRODOTTO") OrElse
                         (Magazzino & "").Trim <> dbRow("MAGAZZINO") Then
                        ' On the first valid row Prodotto and Magazzino are still empty, so
                        ' nothing is posted yet.
                        If (Prodotto & "").Trim <> "" AndAlso (Magazzino & "").Trim <> "" Then
                            '****MEMORIZZO IMPEGNATO PER PRODOTTO MOVIMENTO MAGAZZINO******
                            If AggiornaGiacenzaProdotto(DBData, DBDataTran, Magazzino, Prodotto, TotDaEvadere, TipologiaGiacenza.InLavorazione, False, CInt(System.DateTime.Now().ToString("yyyyMMdd"))) = False Then
                                Throw New Exception("er_QUANTITAINLAVORAZIONE " & Prodotto & " " & Magazzino)
                            End If
                            ' The total is reset only after a successful post, so it restarts from
                            ' zero for the new pair.
                            TotDaEvadere = 0
                        End If
                    End If
                    ' The residual of the current row is added after any flush, so it always
                    ' counts toward the pair named by this row.
                    TotDaEvadere += dbRow("QUANTITA") - dbRow("QUANTITAVERSATA")
                    Prodotto = dbRow("CODICEPRODOTTO")
                    Magazzino = dbRow("MAGAZZINO")
                End If
            Next
            ' The last pair is never closed inside the loop, so it is posted here, and an empty
            ' result set posts nothing.
            If TotDaEvadere > 0 Then
                '****MEMORIZZO IMPEGNATO PER PRODOTTO SUL MOVIMENTO DI MAGAZZINO*****
                If AggiornaGiacenzaProdotto(DBData, DBDataTran, Magazzino, Prodotto, TotDaEvadere, TipologiaGiacenza.InLavorazione, False, CInt(System.DateTime.Now().ToString("yyyyMMdd"))) = False Then
                    Throw New Exception("er_QUANTITAINLAVORAZIONE " & Prodotto & " " & Magazzino)
                End If
            End If

            Return True

        Catch ex As Exception
            ' The log entry uses the same tag in all three recalculations, so the exception
            ' message is what tells the processing, subcontractor and product/warehouse cases
            ' apart.
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "RicalcolaProgrGiacenze_QtaInOrd_OrdTer"
    ''' <summary>
    ''' Ricalcola gli ordinati ai terzisti (quantitainordinecontolavoro)
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_QtaInOrd_OrdTer(ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try
            Dim SqlSelect As String
            ' Same reset pattern as the processing recalculation, applied to the column for
            ' quantity on order to subcontractors.
            Dim DBCommand As New Odbc.OdbcCommand("", DBData, DBDataTran)

            '*****TOLGO L'IMPEGNATO DA ZERO******
            SqlSelect = "UPDATE dt_maga_gia SET QUANTITAINORDINECONTOLAVORO=0"
            SqlSelect &= " WHERE DITTA=?"
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND PRODOTTO=?"
                DBCommand.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If
            SqlSelect &= " AND QUANTITAINORDINECONTOLAVORO<>0"

            DBCommand.CommandText = SqlSelect
            Dim CntAggiornamento As Integer = DBCommand.ExecuteNonQuery()
            If CntAggiornamento < 0 Then
                Throw New Exception("er_QUANTITAINORDINECONTOLAVORO_0")
            End If


            Dim Prodotto As String = ""
            Dim Magazzino As String = ""
            Dim TotDaArrivare As Decimal = 0 'Numeric(9, 2) = 0

            Dim DBCommand2 As New Odbc.OdbcCommand("", DBData, DBDataTran)
            ' The filter keeps only rows with TIPORIGA 1, a billing-progress flag other than 'C',
            ' received quantity below ordered quantity, and no balance flag, so only quantities
            ' still to arrive are summed.
            SqlSelect = "SELECT * FROM dt_ordter_rows WHERE QUANTITARICEVUTA<QUANTITA AND SALDARIGAORDINE<>'true' AND AVANZAMETOBOLLETTAZIONE<>'C' AND TIPORIGA=" & 1
            SqlSelect &= " AND CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & 4 & ")"
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND CODICEPRODOTTO=?"
                DBCommand2.Parameters.AddWithValue("@CODICEPRODOTTO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand2.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If

            ' As in the processing recalculation, the sort by product and warehouse is what makes
            ' the key-change flush in the loop below correct.
            SqlSelect &= " ORDER BY CODICEPRODOTTO,MAGAZZINO"

            DBCommand2.CommandText = SqlSelect
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand2)
            Dim Tabella As New DataTable

            DBAdapter.Fill(Tabella)

            For Each dbRow As DataRow In Tabella.Rows
                If (dbRow("CODICEPRODOTTO") & "").Trim <> "" AndAlso (dbRow("MAGAZZINO") & "").Trim <> "" Then
                    If (Prodotto & "").Trim <> dbRow("CODICEPRODOTTO") OrElse
                         (Magazzino & "").Trim <> dbRow("MAGAZZINO") Then
                        If (Prodotto & "").Trim <> "" AndAlso (Magazzino & "").Trim <> "" Then
                            '****MEMORIZZO IMPEGNATO PER PRODOTTO MOVIMENTO MAGAZZINO******
                            If AggiornaGiacenzaProdotto(DBData, DBDataTran, Magazzino, Prodotto, TotDaArrivare, TipologiaGiacenza.InOrdineContoLavoro, False, CInt(System.DateTime.Now().ToString("yyyyMMdd"))) = False Then
                                Throw New Exception("er_QUANTITAINORDINEACQUISTO " & Prodotto & " " & Magazzino)
                            End If
                            TotDaArrivare = 0
                        End If
                    End If
                    ' The residual to arrive is QUANTITA minus QUANTITARICEVUTA. For example, 20
                    ' ordered and 12 received adds 8.
                    TotDaArrivare += dbRow("QUANTITA") - dbRow("QUANTITARICEVUTA")
                    Prodotto = dbRow("CODICEPRODOTTO")
                    Magazzino = dbRow("MAGAZZINO")
                End If
            Next
            ' The final flush is needed here too, because the loop only posts a pair when the next
            ' pair begins.
            If TotDaArrivare > 0 Then
                '****MEMORIZZO IMPEGNATO PER PRODOTTO SUL MOVIMENTO DI MAGAZZINO*****
                If AggiornaGiacenzaProdotto(DBData, DBDataTran, Magazzino, Prodotto, TotDaArrivare, TipologiaGiacenza.InOrdineContoLavoro, False, CInt(System.DateTime.Now().ToString("yyyyMMdd"))) = False Then
                    Throw New Exception("er_QUANTITAINORDINEACQUISTO " & Prodotto & " " & Magazzino)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "RicalcolaProgrGiacenze_QtaInAll"

    ''' <summary>
    ''' Ricalcola le quantità in allestimento (quantitainallestimento)
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_QtaInAll(ByRef dbData As OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByRef dbDataRead As Odbc.OdbcConnection, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try
            ' The check runs before the column is zeroed, so an anomaly aborts the method while
            ' the current in-preparation values are still intact.
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login) 'aiuta a controllare se ci sono allestimenti non salvati prima di rilanciare il calcolo, sennò viene
            'scarracciato il dato che prima esisteva
            If Not FunzioniAllestimentiVendita.ControllaAllestimentiApertiAnomali(dbData, dbDataTran, dbDataRead) Then Throw New Exception("er_ControllaAllestimentiApertiAnomali")

            Dim SqlSelect As String
            Dim DBCommand As New Odbc.OdbcCommand("", dbData, dbDataTran)

            '*****TOLGO L'IMPEGNATO IN ALLESTIMENTO DA ZERO******
            SqlSelect = "UPDATE dt_maga_gia SET QUANTITAINALLESTIMENTO=0"
            SqlSelect &= " WHERE DITTA=?"
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND PRODOTTO=?"
                DBCommand.Parameters.AddWithValue("@PRODOTTO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If
            SqlSelect &= " AND QUANTITAINALLESTIMENTO<>0"

            DBCommand.CommandText = SqlSelect
            Dim CntAggiornamento As Integer = DBCommand.ExecuteNonQuery()
            If CntAggiornamento < 0 Then
                Throw New Exception("er_QUANTITAINALLESTIMENTO_0")
            End If

#Region "ordinato ad allestimento non chiuso"
            ' The map goes from trimmed article code to trimmed warehouse to summed quantity, so
            ' totals are grouped in memory and no longer depend on row order.
            Dim dbArt_Mag_TotOrdinatoAllestimentoNonChiuso As New Dictionary(Of String, Dictionary(Of String, Decimal))

            ' perchè quando ricalcola le giacenze non deve considerare solo tabelloni aperti nel contratto di vendita 
            Dim DBCommand2 As New Odbc.OdbcCommand("", dbData, dbDataTran)
            ' The database already sums QUANTITA per article and warehouse, so normally each pair
            ' arrives as a single row.
            SqlSelect = "SELECT CODICEARTICOLO,MAGAZZINO,SUM(QUANTITA) as QUANTITA " & _
                " FROM vl_allven_rows WHERE "
            ' Only rows with TIPORIGA 1 and a billing-progress flag other than 'C' count as open
            ' preparation.
            SqlSelect &= " TIPORIGA=" & 1
            SqlSelect &= " AND AVANZAMENTOBOLLETTAZIONE<>'C'"
            'ESCUDO CODICE PRODOTTO DIVERSI DA TIPO COMPONENTE DISTINTA(=4)
            SqlSelect &= " AND CODICEARTICOLO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = " & 4 & ")"
            If (FiltraProdotto & "").Trim <> "" Then
                SqlSelect &= " AND CODICEARTICOLO=?"
                DBCommand2.Parameters.AddWithValue("@CODICEARTICOLO", FiltraProdotto)
            End If
            If (FiltraMagazzino & "").Trim <> "" Then
                SqlSelect &= " AND MAGAZZINO=?"
                DBCommand2.Parameters.AddWithValue("@MAGAZZINO", FiltraMagazzino)
            End If

            SqlSelect &= " GROUP BY CODICEARTICOLO,MAGAZZINO"

            SqlSelect &= " ORDER BY CODICEARTICOLO,MAGAZZINO"

            DBCommand2.CommandText = SqlSelect
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand2)
            Dim Tabella As New DataTable

            DBAdapter.Fill(Tabella)

            For Each dbRow As DataRow In Tabella.Rows
                If (dbRow("CODICEARTICOLO") & "").Trim <> "" AndAlso (dbRow("MAGAZZINO") & "").Trim <> "" Then
                    ' The keys are trimmed, so codes that differ only by surrounding spaces, and
                    ' therefore come back from the GROUP BY as separate rows, are merged into one
                    ' total here.
                    If dbArt_Mag_TotOrdinatoAllestimentoNonChiuso.ContainsKey((dbRow("CODICEARTICOLO") & "").Trim) Then

                        Dim dbMagazzini_TotOrdinatoAllestimentoNonChiuso = dbArt_Mag_TotOrdinatoAllestimentoNonChiuso((dbRow("CODICEARTICOLO") & "").Trim)

                        If dbMagazzini_TotOrdinatoAllestimentoNonChiuso.ContainsKey((dbRow("MAGAZZINO") & "").Trim) Then

                            dbMagazzini_TotOrdinatoAllestimentoNonChiuso((dbRow("MAGAZZINO") & "").Trim) += dbRow("QUANTITA")

                        Else

                            ' The first time a warehouse appears under an article that already
                            ' exists, it starts with this row's quantity.
                            dbMagazzini_TotOrdinatoAllestimentoNonChiuso.Add((dbRow("MAGAZZINO") & "").Trim, CDec(dbRow("QUANTITA")))

                        End If

                    Else

                        ' When the article is new, a fresh inner map is created holding just this
                        ' warehouse.
                        Dim dbMagazzini_TotOrdinatoAllestimentoNonChiuso As New Dictionary(Of String, Decimal)

                        dbMagazzini_TotOrdinatoAllestimentoNonChiuso.Add((dbRow("MAGAZZINO") & "").Trim, CDec(dbRow("QUANTITA")))

                        dbArt_Mag_TotOrdinatoAllestimentoNonChiuso.Add((dbRow("CODICEARTICOLO") & "").Trim, dbMagazzini_TotOrdinatoAllestimentoNonChiuso)

                    End If
                End If

            Next

#End Region

            ' The date is taken once with Today, so every pair posted in this run carries the same
            ' movement date.
            Dim DataMovimentazione As Integer = CInt(System.DateTime.Today.ToString("yyyyMMdd"))
            For Each art_mag As KeyValuePair(Of String, Dictionary(Of String, Decimal)) In dbArt_Mag_TotOrdinatoAllestimentoNonChiuso
                For Each mag_qta As KeyValuePair(Of String, Decimal) In art_mag.Value
                    ' The decimal total is converted to Double to match the update's quantity
                    ' parameter. Unlike the other two recalculations, pairs are posted here
                    ' regardless of the sign or size of their total.
                    If Not AggiornaGiacenzaProdotto(dbData, dbDataTran, mag_qta.Key, art_mag.Key, Convert.ToDouble(mag_qta.Value), TipologiaGiacenza.InAllestimento, False, DataMovimentazione) Then
                        Throw New Exception("er_QUANTITAINALLESTIMENTO" & art_mag.Key & " " & mag_qta.Key)
                    End If
                Next
            Next
            Return True

        Catch ex As Exception
            ' Unlike the other two recalculations, the error is logged under the current user
            ' instead of a fixed tag.
            Utility.LogRecord(ex, Login.Utente)
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "AggiornaGiacenzaProdotto"
    ''' <summary>
    ''' Aggiorna la giacenza (impegnato, in arrivo) per un prodotto e per un magazzino fornito in input. Inoltre alla inserimento di una riga
    ''' su dt_maga_gia la data ultima movimentazione viene impostata ad oggi solo per i prodotti magazzinabili (gestiti a magazzino)
    ''' </summary>
    ''' <param name="Magazzino">Deposito/magazzino a cui si riferiscono le quantità</param>
    ''' <param name="Prodotto">Prodotto a cui si riferiscono le quantità</param>
    ''' <param name="Quantita">Quantita da aggiornare</param>
    ''' <param name="TipoGiacenza">Tipologia Giacenza (Impegnato da Ordini, Impegnato da Produzione, Quantità in arrivo</param>
    Public Function AggiornaGiacenzaProdotto(ByVal Magazzino As String, ByVal Prodotto As String, ByVal Quantita As Double, ByVal TipoGiacenza As TipologiaGiacenza, ByVal AggiornaDataUltimaMovimentazione As Boolean, ByVal DataMovimento As Integer) As Boolean
        ' This overload owns its connection, opened on the company database string from Login, so
        ' one call commits or rolls back on its own.
        Dim dbData As New OdbcConnection
        Dim dbDataTran As Odbc.OdbcTransaction = Nothing
        Try

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            ' The transaction is assigned only after the open succeeds, so a failed open leaves it
            ' Nothing and the catch block skips the rollback.
            dbDataTran = dbData.BeginTransaction
            ' The work is delegated to the overload that takes a connection and transaction, and a
            ' False result is turned into an exception so that it reaches the rollback path.
            If Not AggiornaGiacenzaProdotto(dbData, dbDataTran, Magazzino, Prodotto, Quantita, TipoGiacenza, AggiornaDataUltimaMovimentazione, DataMovimento) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            dbDataTran.Commit()
            dbData.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes whatever the inner update wrote before failing, and the failure
            ' is reported only as a False return.
            If Not dbDataTran Is Nothing Then
                dbDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection on every path, while the close after the
            ' commit already leaves it closed and skips this.
            If Not dbData.State = ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try

    End Function
#End Region

End Class
