' Records one warehouse movement through two overloads that pass control down a chain. The first
' opens its own ODBC connection and transaction, looks up the movement causal code on a second,
' separate connection, and hands everything to the second overload. The second resolves the
' warehouse code with the caller's connection and transaction, then calls a further overload with
' the resolved warehouse and causal structures. Each level turns any non-positive result or
' exception into a logged -1. Only the first overload commits or rolls back.
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Entry point that owns its connections and transaction. It passes 0 for the
    ''' accounting-movement and commessa-detail reference parameters, because this path never
    ''' carries them.
    ''' </summary>
    Public Function InserisciMovimentoMagazzino(ByVal Magazzino As String, ByVal Prodotto As String, ByVal CodiceCausale As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, _
                                            ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, _
                                            ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiavePrelievo As Integer, ByVal Nota As String,
                                            ByVal MagazzinoOrdine As String, ByVal Ubicazione As String, ByVal ChiaveRigaLista As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' OldDBdata is opened outside the transaction and is used only to read the causal, so that
        ' lookup is not part of the transaction.
        Dim OldDBdata As New OdbcConnection
        Dim blnRit As Integer

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction starts before any lookup, so every write made further down the chain
            ' through DBdata and DBdataTran is committed or rolled back as a unit.
            DBdataTran = DBdata.BeginTransaction

            OldDBdata.ConnectionString = Login.DBAziendaString
            OldDBdata.Open()
            Dim Causale As FunzioniMagazzino.CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(OldDBdata, CodiceCausale)

            ' A causal whose code is null or blank means the lookup found nothing. Throwing here
            ' rolls back the still-empty transaction and returns -1.
            If (Causale.Codice Is Nothing OrElse Causale.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino_" & CodiceCausale)
            End If

            blnRit = InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, Prodotto, Causale, UnitaMisura, Quantita, Prezzo, Data, TipoElemento, CodiceElemento, 0, 0, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, ChiaveOrdine, ChiaveRigaOrdine,
                                                 NumeroOrdine, DataOrdine, TipoOrdine, ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, CodiceCommessa, ChiaveDettaglioRigaCommessa, ChiaveMovimentoOrigine, VoceDiCosto, ChiaveCollegamentoMovimenti, ChiaveLotto, ChiaveTestataLotto, ChiavePrelievo, Nota, MagazzinoOrdine, Ubicazione, ChiaveRigaLista)
            ' Only a positive result reaches Commit. For example, an inner result of 0 or -1
            ' throws, so the caller receives -1 and nothing is saved.
            If blnRit <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

            DBdataTran.Commit()
            DBdata.Close()
            OldDBdata.Close()

            Return blnRit

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so Rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return -1

        Finally

            ' On success both connections are already closed. The state checks let this block
            ' close whatever an exception left open without closing anything twice.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If OldDBdata.State <> ConnectionState.Closed Then
                OldDBdata.Close()
            End If

        End Try


    End Function

    ''' <summary>
    ''' Runs inside a connection and transaction supplied by the caller and never commits or rolls
    ''' back. On failure it only logs and returns -1, which leaves rollback to the caller. The
    ''' optional order-warehouse, location and list-row arguments default to "" and 0.
    ''' </summary>
    Public Function InserisciMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codMagazzino As String, ByVal Prodotto As String, ByVal Causale As CausaliMovimentoMagazzino, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Data As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoChiaveDettaglioCommessa As String, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer,
                                            ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal TipoDDT As TelnoVan.TelnoVan.TipoDDT, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer,
                                            ByVal TipoFattura As TelnoVan.TelnoVan.TipoFattura, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CodiceCommessa As String, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal ChiaveMovimentoOrigine As Integer, ByVal VoceDiCosto As String, ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal ChiavePrelievo As Integer, ByVal Nota As String,
                                            Optional ByVal MagazzinoOrdine As String = "", Optional ByVal Ubicazione As String = "", Optional ByVal ChiaveRigaLista As Integer = 0) As Integer
        Dim blnRit As Integer

        Try
            ' The warehouse lookup uses the caller's transaction, so it reads within the same unit
            ' of work as the insert that follows.
            Dim Magazzino As FunzioniMagazzino.Magazzino = RecuperaInformazioniMazzino(DBdata, DBdataTran, codMagazzino)

            If (Magazzino.Codice Is Nothing OrElse Magazzino.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & codMagazzino)
            End If

            blnRit = InserisciMovimentoMagazzino(DBdata, DBdataTran, Magazzino, Prodotto, Causale, UnitaMisura, Quantita, Prezzo, Data, TipoElemento, CodiceElemento, RiferimentoNumeroMovimentoContabile, RiferimentoChiaveDettaglioCommessa, ChiaveDDT, ChiaveRigaDDT, NumeroDDT, DataDDT, TipoDDT, ChiaveOrdine, ChiaveRigaOrdine,
                                                 NumeroOrdine, DataOrdine, TipoOrdine, ChiaveFattura, ChiaveRigaFattura, TipoFattura, NumeroFattura, DataFattura, CodiceCommessa, ChiaveDettaglioRigaCommessa, ChiaveMovimentoOrigine, VoceDiCosto, ChiaveCollegamentoMovimenti, ChiaveLotto, ChiaveTestataLotto, ChiavePrelievo, Nota, MagazzinoOrdine, Ubicazione, ChiaveRigaLista)
            ' This applies the same rule that a result of zero or less is a failure. The resulting
            ' -1 is what makes the first overload's own check throw and roll back.
            If blnRit <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")

            Return blnRit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try


    End Function

End Class
