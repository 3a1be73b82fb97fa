' Returns the active sale reason codes of types V, P, O and T for the logged-in company, or for no
' company, as one comma-separated string. It also deletes a header note by its key and can then
' update the DDT header the note belongs to.
Partial Public Class FunzioniDDTVendita

    'Codici (separati da virgola) delle causali di vendita che muovono merce e si possono bollettare: vendita, programma vendite, omaggio, trasporto.
    Public Function RecuperaCausaliVenditaBollettabili(ByRef DBdata As OdbcConnection, Optional ByRef DBdataTran As OdbcTransaction = Nothing) As String
        Dim Cmd As New OdbcCommand("SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND TIPOCAUSALE IN ('V','P','O','T') ORDER BY CODICE", DBdata, DBdataTran)
        ' A null company binds an empty string, so only codes with no company set match.
        Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
        Dim Tab As New DataTable
        Dim Da As New OdbcDataAdapter(Cmd) : Da.Fill(Tab)
        ' Each code is trimmed, and an empty result gives an empty string.
        Return String.Join(",", Tab.Rows.Cast(Of DataRow).Select(Function(R) (R("CODICE") & "").Trim))
    End Function

    'Come EliminaNotaRigaDDT, sulle note di testata (dt_ddtven_head_note).
    Public Function EliminaNotaTestataDDTVendita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota,
                                                 ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            Dim Chiavi As New StringCollection
            Chiavi.Add("CHIAVE=" & NotaOrigine.Chiave)
            If Not New FunzioniCommenti(Login).EliminaCommento(DBData, DBDataTran, "dt_ddtven_head_note", Chiavi) Then Throw New Exception("er_EliminaCommento")
            ' CHIAVEDDT among the note's fields picks the header. The note is already deleted when
            ' this runs, so a False return can follow a completed delete.
            If IfAggiornaTestataDDTVendita AndAlso Not AggiornaTestataDDTVendita(DBData, DBDataTran, CInt(NotaOrigine.CampiCodice("CHIAVEDDT")), False, aggFlagStampato) Then
                Throw New Exception("er_AggiornaTestataDDTVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
