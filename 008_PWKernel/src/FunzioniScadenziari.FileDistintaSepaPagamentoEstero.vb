' Opens the company and main databases, hands both connections to the overload that builds the
' foreign SEPA payment batch file, and turns any failure into a logged empty result.
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniScadenziari

    Public Function GeneraFileDistintaSEPA_Pagamento_Estero(ByVal Banca As String, ByVal Data As Integer, ByVal ListaScad As String, ByRef TotaleTransazioni As Decimal, ByRef Errore As String, ByRef ParametroErrore As String, ByVal ModRagg As ModalitaRaggruppamentoScad) As String

        Dim MyDB As New OdbcConnection
        Dim CnConn As New OdbcConnection

        Try

            MyDB.ConnectionString = Login.DBAziendaString
            CnConn.ConnectionString = Login.DBString

            MyDB.Open()
            CnConn.Open()

            ' ByRef arguments are passed straight through, so the overload's writes to them reach
            ' this method's caller.
            Dim File As String = GeneraFileDistintaSEPA_Pagamento_Estero(MyDB, CnConn, Banca, Data, ListaScad, TotaleTransazioni, Errore, ParametroErrore, ModRagg)
            ' A Nothing or blank path counts as failure, so the caller gets an empty string.
            If If(File, "").Trim = "" Then
                Throw New Exception("er_GeneraFileDistintaSEPA_Pagamento_" & Banca & "_" & Data)
            End If

            MyDB.Close()
            CnConn.Close()
            Return File

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Closes whichever connection an exception left open.
            If MyDB.State <> ConnectionState.Closed Then MyDB.Close()
            If CnConn.State <> ConnectionState.Closed Then CnConn.Close()
        End Try
    End Function


End Class
