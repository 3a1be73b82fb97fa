' Looks up a movement list by the caller's key, checks that RecuperaTestataAllestimentoVendita
' finds a header for the list's ChiaviOrigine, then calls AggiungiCollo for it inside a
' transaction. Any failure is logged and returned as a Result with Success False and an error
' code.
Imports TelnoVanWS.Warehouse
Imports System.ServiceModel
Imports System.Runtime.Caching
Imports Newtonsoft.Json
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan
Imports System.Data
Imports System.Security.Cryptography
Imports ObnoNo
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq
Imports GestioneOrdiniProduzione

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

    Public Function AddPackage(ByVal Key As String) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.AddPackage

        Dim DbConnection As New OdbcConnection
        Dim Tx As OdbcTransaction = Nothing
        Dim Result As New Result

        Try

            Result.Success = True

            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()

            Dim FAV As New PWKernel.FunzioniAllestimentiVendita(Login)

            Dim LstMov As PWKernel.FunzioniMagazzino.ListaMovimentazione = FunzioniMagazzino.RecuperaListaMovimentazione(DbConnection, Key)
            ' A non-positive Chiave means no list was found; StrResult is set before throwing so
            ' the Catch keeps this code instead of er_generico.
            If LstMov.Chiave <= 0 Then
                Result.StrResult = "er_list"
                Throw New Exception($"er_RecuperaListaMovimentazione_{Key}")
            End If

            Dim AV As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita = FAV.RecuperaTestataAllestimentoVendita(DbConnection, LstMov.ChiaviOrigine)
            ' No StrResult is set here, so a missing header reports er_generico.
            If AV.Chiave <= 0 Then Throw New Exception($"er_RecuperaTestataAllestimentoVendita_{LstMov.ChiaviOrigine}")

            ' Both lookups run before the transaction, so if they fail Tx is still Nothing and the
            ' Catch skips the rollback.
            Tx = DbConnection.BeginTransaction

            If FAV.AggiungiCollo(DbConnection, Tx, LstMov.ChiaviOrigine) = False Then
                Result.StrResult = "er_addpackage"
                Throw New Exception($"er_RecuperaTestataAllestimentoVendita_{LstMov.ChiaviOrigine}")
            End If

            Tx.Commit()

            DbConnection.Close()
            Return Result

        Catch ex As Exception
            Result.Success = False
            If Result.StrResult = "" Then Result.StrResult = "er_generico"
            Utility.LogRecord(ex, "WebService")
            If Not Tx Is Nothing Then Tx.Rollback()
            Return Result
        Finally
            ' Runs on both the success and failure paths.
            If Not DbConnection.State = ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function

End Class
