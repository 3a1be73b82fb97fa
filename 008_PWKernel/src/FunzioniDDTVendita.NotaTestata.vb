' Updates one header note of a sales delivery note inside the caller's transaction. It reads the
' note's CHIAVEDDT, rewrites the text and extra fields, and resets the header's printed flag when
' the note is carried onto the document.
Partial Public Class FunzioniDDTVendita

    'Modifica una nota di testata (dt_ddtven_head_note, campi come InserisciNotaTestataDDTVendita); se va sul DDT, il DDT torna non stampato.
    Public Function ModificaNotaTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuDDT As Boolean,
                                                  ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal kNotaOrigine As Integer, ByVal RiportaPkList As Boolean, ByVal RiportaFatVen As Boolean, ByVal RiportaDocTra As Boolean) As Boolean
        Try
            Dim Cmd As New OdbcCommand("SELECT CHIAVEDDT FROM dt_ddtven_head_note WHERE CHIAVE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveNota)
            Dim ChiaveDDT As Object = Cmd.ExecuteScalar()
            ' When no note row has this key, ExecuteScalar returns Nothing, so the method stops
            ' before writing anything.
            If ChiaveDDT Is Nothing OrElse IsDBNull(ChiaveDDT) Then Throw New Exception("er_RecuperaNotaTestataDDTVendita_" & ChiaveNota)
            Dim Campi As New Specialized.StringCollection
            Campi.Add("DDT='" & RiportaNotaSuDDT.ToString.ToLower & "'")
            ' Doubled quotes keep a value such as l'ordine inside its literal. A Nothing value is
            ' written as empty text.
            Campi.Add("POSIZIONE='" & If(Posizione, "").Replace("'", "''") & "'")
            Campi.Add("ARGOMENTONOTA='" & If(ArgomentoNota, "").Replace("'", "''") & "'")
            Campi.Add("DATASCADENZA=" & DataScadenza)
            Campi.Add("KNOTAORIGINE=" & kNotaOrigine)
            Campi.Add("RIPORTAPKLIST=" & Utility.Convert_BooleanToInt(RiportaPkList))
            Campi.Add("RIPORTAFATVEN=" & Utility.Convert_BooleanToInt(RiportaFatVen))
            Campi.Add("RIPORTADOCTRA=" & Utility.Convert_BooleanToInt(RiportaDocTra))
            If Not New FunzioniCommenti(Login).ModificaCommento(DBdata, DBdataTran, "dt_ddtven_head_note", ChiaveNota, Nota, Campi, False, True) Then Throw New Exception("er_ModificaCommento")
            ' CInt(ChiaveDDT) is the header key read by the first query.
            If RiportaNotaSuDDT AndAlso Not SettaFlagStampatoTestataDDTVendita(DBdata, DBdataTran, CInt(ChiaveDDT), False) Then Throw New Exception("er_SettaFlagStampatoTestataDDTVendita_" & ChiaveDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is rolled back here, so the caller must roll back its transaction.
            Return False
        End Try
    End Function

End Class
