' Writes stock movements and rebuilds the stock figures kept in dt_maga_gia. The short
' InserisciMovimentoMagazzino fills the many fields of the full overload with neutral values, then
' stores the accounting row reference on the new row itself. The recalculation routines use the
' same two steps: they zero the target column for the chosen company, product and warehouse, then
' write fresh totals through AggiornaGiacenzaProdotto. Every command runs on the caller's
' connection and transaction, and nothing here commits or rolls back. Errors are logged with
' Utility.LogRecord and come back as -1, False or FattoreDefault.
Partial Public Class FunzioniMagazzino

    ' Short form of InserisciMovimentoMagazzino: only warehouse, product, reason, unit and quantity are
    ' required; the rest are optional (order of origin, job detail, list row, accounting refs).
    Public Function InserisciMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal Causale As CausaliMovimentoMagazzino,
                                                ByVal UnitaMisura As String, ByVal Quantita As Double, Optional ByVal Prezzo As Double = 0, Optional ByVal DataMovimentiMag As Integer = 0,
                                                Optional ByVal TipoElemento As String = "", Optional ByVal CodiceElemento As String = "", Optional ByVal RiferimentoNumeroMovimentoContabile As Integer = 0,
                                                Optional ByVal RiferimentoRigaMovimentoContabile As Integer = 0, Optional ByVal ChiaveCommessa As Integer = 0, Optional ByVal TipoOrderOrigine As TipoOrdine = TipoOrdine.Nessuno,
                                                Optional ByVal ChiaveTestataOrderOrigine As Integer = 0, Optional ByVal NumeroOrderOrigine As String = "", Optional ByVal DataOrigineOrder As Integer = 0,
                                                Optional ByVal CodiceCommessa As String = "", Optional ByVal ChiaveDettaglioCommessa As Integer = 0, Optional ByVal VoceDiCosto As String = "",
                                                Optional ByVal MagazzinoOrigine As String = "", Optional ByVal UbicazioneOrigine As String = "", Optional ByVal ChiaveListaMovimentazione As Integer = 0) As Integer
        Try
            ' A zero or negative date is replaced by today's date, written as an eight-digit
            ' year-month-day integer.
            If DataMovimentiMag <= 0 Then DataMovimentiMag = CInt(Date.Today.ToString("yyyyMMdd"))
            ' The accounting number and job key are passed as strings through CStr, so a default
            ' of 0 arrives as "0", not "". Every field this short form does not expose is filled
            ' with 0, "" or a Nessuno/Nessuna enum value.
            Dim Chiave As Integer = InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, Prodotto, Causale, UnitaMisura, Quantita, Prezzo, DataMovimentiMag, TipoElemento, CodiceElemento,
                                                                CStr(RiferimentoNumeroMovimentoContabile), CStr(ChiaveCommessa), 0, 0, "", 0, TipoDDT.Nessuno, ChiaveTestataOrderOrigine, 0, NumeroOrderOrigine,
                                                                DataOrigineOrder, TipoOrderOrigine, 0, 0, TipoFattura.Nessuna, "", 0, CodiceCommessa, ChiaveDettaglioCommessa, 0, VoceDiCosto, 0, 0, 0, 0, "",
                                                                MagazzinoOrigine, UbicazioneOrigine, ChiaveListaMovimentazione)
            ' Throwing sends a non-positive key into the catch, so the caller gets -1 and the
            ' error is logged.
            If Chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
            ' The full overload has no accounting row argument, so that reference is written
            ' afterwards on the row just created, in the same transaction. A zero reference leaves
            ' the column as the insert set it.
            If RiferimentoRigaMovimentoContabile <> 0 Then
                Dim Cmd As New OdbcCommand("UPDATE dt_maga_mov SET RIFRIGAMOVCONTABILE=? WHERE CHIAVE=?", DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@RIGA", CStr(RiferimentoRigaMovimentoContabile))
                Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
                Cmd.ExecuteNonQuery()
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ' STATOLISTA values a list takes while it must not be exported.
    Public Enum StatoExportLista
        ''' <summary>
        ''' Bloccato takes the value of StatoListaMovimentazione.Sospeso, so a suspended list
        ''' compares equal to it.
        ''' </summary>
        Bloccato = StatoListaMovimentazione.Sospeso
        PreparazioneSemilavorato = 9
    End Enum

    ' The open inventory (not closed) with the latest date; empty (Chiave 0) when there is none.
    Public Function RecuperaUltimoInvetarioAperto(ByRef DBdata As OdbcConnection) As Inventario
        ' Open inventories are read with no transaction (Nothing).
        Dim Aperti As List(Of Inventario) = RecuperaInventariAperti(DBdata, Nothing)
        If Aperti Is Nothing OrElse Aperti.Count = 0 Then Return New Inventario
        ' When two inventories share a date, the higher key wins: for example, keys 12 and 15 on
        ' the same date give 15.
        Return Aperti.OrderByDescending(Function(I) I.DataInventario).ThenByDescending(Function(I) I.Chiave).First
    End Function

    ' Rebuilds the stock (dt_maga_gia.QUANTITA) of a product, in every warehouse or only in Magazzino,
    ' from its movements (SEGNO '-' subtracts).
    Public Function RicalcolaGiacenze(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, Optional ByVal Magazzino As String = "") As Boolean
        Try
            ' The same filter text goes on both the UPDATE and the later SELECT, and the command
            ' keeps its parameters. Their order (company, product, warehouse) must therefore match
            ' in both statements.
            Dim Filtro As String = If(Magazzino <> "", " AND MAGAZZINO=?", "")
            Dim Cmd As New OdbcCommand("UPDATE dt_maga_gia SET QUANTITA=0 WHERE DITTA=? AND PRODOTTO=?" & Filtro, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing company or product into an empty string.
            For Each V As Object In If(Magazzino <> "", {Login.Azienda & "", Prodotto & "", Magazzino}, {Login.Azienda & "", Prodotto & ""}) : Cmd.Parameters.AddWithValue("@P", V) : Next
            ' Zeroing first matters because a warehouse with no valid movements left returns no
            ' row from the SELECT. Without this step it would keep its old quantity; with it, it
            ' ends at 0.
            Cmd.ExecuteNonQuery()
            ' Only movements with a null or empty STATO count. For example, +10, a '-' movement of
            ' 3 and +2 in one warehouse give 9.
            Cmd.CommandText = "SELECT MAGAZZINO, SUM(CASE WHEN SEGNO='-' THEN -QUANTITA ELSE QUANTITA END) AS QTA FROM dt_maga_mov WHERE DITTA=? AND PRODOTTO=?" & Filtro &
                              " AND (STATO IS NULL OR STATO='') GROUP BY MAGAZZINO"
            Dim Tab As New DataTable
            Call New OdbcDataAdapter(Cmd).Fill(Tab)
            For Each R As DataRow In Tab.Rows
                ' Each warehouse total becomes the Reale stock. A failed write throws, so the
                ' method returns False, but warehouses already written stay changed within the
                ' caller's transaction.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, R("MAGAZZINO") & "", Prodotto, CDbl(If(IsDBNull(R("QTA")), 0, R("QTA"))), TipologiaGiacenza.Reale, False) Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & Prodotto & "_" & R("MAGAZZINO"))
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Stock of the product in the warehouse, rebuilt from its movements (ChiaveMovimento: the movement that changed it).
    Public Function AggiornaCampoProgrGiacenzaProdottiMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal Magazzino As String, Optional ByVal ChiaveMovimento As Integer = 0) As Boolean
        ' If(Magazzino, "") turns Nothing into "", which makes RicalcolaGiacenze recompute the
        ' product in every warehouse.
        Return RicalcolaGiacenze(DBdata, DBdataTran, Prodotto, If(Magazzino, ""))
    End Function

    ' Location stock of the warehouse for the product of the movement, rebuilt.
    Public Function AggiornaCampoProgrGiacenzaMagazzinoAree(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal ChiaveMovimento As Integer) As Boolean
        Dim Movimento As MovimentoMagazzino = RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento)
        ' A movement that cannot be found (key 0 or below) returns False and nothing is
        ' recomputed.
        If Movimento.Chiave <= 0 Then Return False
        ' The product comes from the stored movement, not from the caller.
        Return RicalcolaGiacenzeUbi(DBdata, DBdataTran, Movimento.Prodotto, If(Magazzino, ""), "")
    End Function

    ' Factor that turns a quantity in UMDa into UMA, from the product's units (an_prod_um.VALORE: base
    ' units in one of that unit; a unit without a row is the base). Inverso gives UMA -> UMDa;
    ' FattoreDefault when no conversion is known.
    Public Function CalcolaFattoreConversione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal UMDa As String, ByVal UMA As String,
                                              ByVal Inverso As Boolean, Optional ByVal FattoreDefault As Decimal = 0) As Decimal
        Try
            ' Units are compared trimmed and case-insensitively, so "kg " and "KG" give 1 without
            ' a database read.
            If (UMDa & "").Trim.ToUpper = (UMA & "").Trim.ToUpper Then Return 1
            Dim FP As New FunzioniProdotti(Login)
            Dim Da As FunzioniProdotti.UMProdotto = FP.RecuperaUMProdottoDaProdUM(DBdata, DBdataTran, Prodotto, UMDa, True)
            Dim A As FunzioniProdotti.UMProdotto = FP.RecuperaUMProdottoDaProdUM(DBdata, DBdataTran, Prodotto, UMA, True)
            ' Example: a box unit with VALORE 12 and a piece unit with no row (taken as 1) give
            ' 12/1 = 12 from box to piece; Inverso gives 1/12.
            Dim ValDa As Decimal = If(Da.Chiave > 0, Da.Valore, 1D), ValA As Decimal = If(A.Chiave > 0, A.Valore, 1D)
            ' FattoreDefault (0 unless given) is returned when neither unit has a row, or when a
            ' VALORE of zero would make the division fail.
            If (Da.Chiave <= 0 AndAlso A.Chiave <= 0) OrElse ValDa = 0 OrElse ValA = 0 Then Return FattoreDefault
            Return If(Inverso, ValA / ValDa, ValDa / ValA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FattoreDefault
        End Try
    End Function

    ' Rebuilds the stock committed by open sales offers (QTAIMPEGNATAPEROFFVEN): rows not completed of
    ' offers still pending, in progress, accepted or partial.
    Public Function RicalcolaProgrGiacenze_ImpegniMaga_OffVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try
            ' The company value goes first in Valori, so the list order follows the placeholders
            ' of both statements.
            Dim Filtri As New List(Of String), Valori As New List(Of Object) From {Login.Azienda & ""}
            If (FiltraProdotto & "").Trim <> "" Then Filtri.Add("PRODOTTO=?") : Valori.Add(FiltraProdotto)
            If (FiltraMagazzino & "").Trim <> "" Then Filtri.Add("MAGAZZINO=?") : Valori.Add(FiltraMagazzino)
            ' Zeroing first clears products and warehouses that no longer have open offer rows.
            Dim Cmd As New OdbcCommand("UPDATE dt_maga_gia SET QTAIMPEGNATAPEROFFVEN=0 WHERE DITTA=?" & String.Concat(Filtri.Select(Function(F) " AND " & F)), DBdata, DBdataTran)
            For Each V As Object In Valori : Cmd.Parameters.AddWithValue("@P", V) : Next
            Cmd.ExecuteNonQuery()
            ' Only rows with TIPORIGA 1 count, and only when their AVANZAMENTO is not 'C' and they
            ' name both an article and a warehouse.
            Cmd = New OdbcCommand("SELECT R.CODICEARTICOLO AS PRODOTTO, R.MAGAZZINO, SUM(R.QUANTITA) AS QTA FROM dt_offven_rows R INNER JOIN dt_offven_head H ON H.CHIAVE=R.CHIAVEOFFERTA" &
                                  " WHERE R.DITTA=? AND (R.STATO IS NULL OR R.STATO='') AND R.TIPORIGA=1 AND COALESCE(R.AVANZAMENTO,'')<>'C' AND H.ESITO IN ('I','E','A','P') AND R.CODICEARTICOLO<>'' AND R.MAGAZZINO<>''" &
                                  String.Concat(Filtri.Select(Function(F) " AND R." & F.Replace("PRODOTTO", "CODICEARTICOLO"))) & " GROUP BY R.CODICEARTICOLO, R.MAGAZZINO", DBdata, DBdataTran)
            ' The new command starts with no parameters, so the same values are added again in the
            ' same order.
            For Each V As Object In Valori : Cmd.Parameters.AddWithValue("@P", V) : Next
            Dim Tab As New DataTable
            Call New OdbcDataAdapter(Cmd).Fill(Tab)
            For Each R As DataRow In Tab.Rows
                ' Each total is written as the ImpegnataPerOffVen stock. A failure throws, so the
                ' whole method returns False after logging.
                If Not AggiornaGiacenzaProdotto(DBdata, DBdataTran, R("MAGAZZINO") & "", R("PRODOTTO") & "", CDbl(If(IsDBNull(R("QTA")), 0, R("QTA"))), TipologiaGiacenza.ImpegnataPerOffVen, False) Then
                    Throw New Exception("er_QTAIMPEGNATAPEROFFVEN_" & R("PRODOTTO") & "_" & R("MAGAZZINO"))
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
