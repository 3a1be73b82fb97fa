' Reads and adds the reference row attached to a sales delivery-note line in dt_ddtven_rows_ref,
' scoped to the logged-in company. Both methods log failures and report them through the return
' value instead of throwing, so any rollback is left to whoever owns the transaction.
Partial Public Class FunzioniDDTVendita

    'Referenza (dt_ddtven_rows_ref) della riga DDT: struttura vuota se assente, Nothing su errore.
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer) As ReferenzaRiga
        ' Passing Nothing as the transaction runs the read outside any transaction open on DBdata.
        Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaDDT)
    End Function

    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As ReferenzaRiga
        Try
            Dim Ris As New ReferenzaRiga
            Dim Cmd As New OdbcCommand("SELECT * FROM dt_ddtven_rows_ref WHERE DITTA=? AND CHIAVERIGADDT=? ORDER BY CHIAVE", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Cmd.Parameters.AddWithValue("@CHIAVERIGADDT", ChiaveRigaDDT)
            Dim Tab As New DataTable
            Dim Da As New OdbcDataAdapter(Cmd) : Da.Fill(Tab)
            ' Each row overwrites Ris, so with several references the one with the highest CHIAVE
            ' is returned. Appending "" turns DBNull text columns into empty strings.
            For Each R As DataRow In Tab.Rows
                Ris = New ReferenzaRiga With {.Chiave = R("CHIAVE"), .ChiaveDDT = R("CHIAVEDDT"), .ChiaveRigaDDT = R("CHIAVERIGADDT"),
                    .CodiceReferenza = R("CODEREFPROD") & "", .DescrizioneReferenza = R("DESCREFPROD") & "", .Etichette = R("ETICHETTE") & "",
                    .DescrizioneAggiuntiva = R("DESCRIZIONEAGGIUNTIVA") & ""}
            Next
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal Codice As String,
                                           ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            ' CHIAVE is computed inside the insert as the table-wide MAX plus one, e.g. 41 gives
            ' 42, or 1 on an empty table.
            Dim Cmd As New OdbcCommand("INSERT INTO dt_ddtven_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT,CHIAVERIGADDT,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)" &
                " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_rows_ref AS NEWK),?,?,?,?,?,?)", DBdata, DBdataTran)
            ' ODBC binds by position, so this order must match the nine placeholders. Nothing
            ' strings are sent as empty.
            For Each V In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), Login.Azienda, ChiaveDDT, ChiaveRigaDDT, If(Codice, ""), If(Descrizione, ""), If(Etichette, ""), If(DescrizioneAggiuntiva, "")}
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            ' Any count other than one inserted row is logged and returned as False.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
