Partial Public Class FunzioniMagazzino

    ' Short form of InserisciMovimentoMagazzino: only warehouse, product, reason, unit and quantity are
    ' required; the rest is named by the callers (order of origin, job detail, list row, accounting refs).
    Public Function InserisciMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal Causale As CausaliMovimentoMagazzino,
                                                ByVal UnitaMisura As String, ByVal Quantita As Double, Optional ByVal Prezzo As Double = 0, Optional ByVal DataMovimentiMag As Integer = 0,
                                                Optional ByVal TipoElemento As String = "", Optional ByVal CodiceElemento As String = "", Optional ByVal RiferimentoNumeroMovimentoContabile As Integer = 0,
                                                Optional ByVal RiferimentoRigaMovimentoContabile As Integer = 0, Optional ByVal ChiaveCommessa As Integer = 0, Optional ByVal TipoOrderOrigine As TipoOrdine = TipoOrdine.Nessuno,
                                                Optional ByVal ChiaveTestataOrderOrigine As Integer = 0, Optional ByVal NumeroOrderOrigine As String = "", Optional ByVal DataOrigineOrder As Integer = 0,
                                                Optional ByVal CodiceCommessa As String = "", Optional ByVal ChiaveDettaglioCommessa As Integer = 0, Optional ByVal VoceDiCosto As String = "",
                                                Optional ByVal MagazzinoOrigine As String = "", Optional ByVal UbicazioneOrigine As String = "", Optional ByVal ChiaveListaMovimentazione As Integer = 0) As Integer
        Try
            If DataMovimentiMag <= 0 Then DataMovimentiMag = CInt(Date.Today.ToString("yyyyMMdd"))
            Dim Chiave As Integer = InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, Prodotto, Causale, UnitaMisura, Quantita, Prezzo, DataMovimentiMag, TipoElemento, CodiceElemento,
                                                                CStr(RiferimentoNumeroMovimentoContabile), CStr(ChiaveCommessa), 0, 0, "", 0, TipoDDT.Nessuno, ChiaveTestataOrderOrigine, 0, NumeroOrderOrigine,
                                                                DataOrigineOrder, TipoOrderOrigine, 0, 0, TipoFattura.Nessuna, "", 0, CodiceCommessa, ChiaveDettaglioCommessa, 0, VoceDiCosto, 0, 0, 0, 0, "",
                                                                MagazzinoOrigine, UbicazioneOrigine, ChiaveListaMovimentazione)
            If Chiave <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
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
        Bloccato = StatoListaMovimentazione.Sospeso
        PreparazioneSemilavorato = 9
    End Enum

    ' The open inventory (not closed) with the latest date; empty (Chiave 0) when there is none.
    Public Function RecuperaUltimoInvetarioAperto(ByRef DBdata As OdbcConnection) As Inventario
        Dim Aperti As List(Of Inventario) = RecuperaInventariAperti(DBdata, Nothing)
        If Aperti Is Nothing OrElse Aperti.Count = 0 Then Return New Inventario
        Return Aperti.OrderByDescending(Function(I) I.DataInventario).ThenByDescending(Function(I) I.Chiave).First
    End Function

End Class
