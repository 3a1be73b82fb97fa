Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ' Sets KREGTESTATA (the key of the registration's header row) on a dt_coge_lg row.
    Public Function AttribuisciKregTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRecord As Integer, ByVal KregTestata As Integer) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE dt_coge_lg SET KREGTESTATA=? WHERE CHIAVE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("?", KregTestata) : Cmd.Parameters.AddWithValue("?", ChiaveRecord)
            Return Cmd.ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Stores on the transfer row the comma-separated keys of the counterpart rows it takes over (LISTAKGIRORICE).
    Public Function AttribuisciChiaviGiroDaRice(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviRighe As String, ByVal ChiaveRecordGiro As String) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE dt_coge_lg SET LISTAKGIRORICE=? WHERE CHIAVE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("?", (ListaChiaviRighe & "").Trim) : Cmd.Parameters.AddWithValue("?", CInt(ChiaveRecordGiro))
            Return Cmd.ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
