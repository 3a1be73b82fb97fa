' Three helpers record job costs through the caller's connection and transaction: one looks up a
' cost item and remembers it in the caller's table, one inserts a single cost line, and one adds a
' cost share to a job detail row. Both writers succeed only when exactly one row is affected, and
' on any exception they log it with the current user and return False. None of them commits or
' rolls back.
Partial Public Class FunzioniCommessa

    Public Function CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(ByRef dbDataRead As OdbcConnection, Tipo As TipoProdotto, ByVal codProd As String, ByRef hashVoceDiCosto As Hashtable) As String
        Dim v As String = CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, Tipo, codProd, hashVoceDiCosto)
        ' The result is stored under the product code, with Nothing as the empty key, only when it
        ' is not Nothing and the key is absent. A failed lookup is not remembered and an existing
        ' entry is kept.
        If v IsNot Nothing AndAlso Not hashVoceDiCosto.ContainsKey(If(codProd, "")) Then hashVoceDiCosto(If(codProd, "")) = v
        Return v
    End Function

    ' One cost line of a job: into tm_comm_costi (CalcoloTemp) or dt_commes_costi; Sottrazione stores the value negated.
    Public Function InserisciCostoStatistico_CYVINOR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CalcoloTemp As Boolean, Azione As AzioneSuiCosti, TipoRiga As TipoRigaStatistiche,
                                                     Commessa As String, Componente As String, TipoProd As TipoProdotto, CodiceProdotto As String, TipoElemento As String, CodiceElemento As String,
                                                     Mese As Integer, Anno As Integer, Valore As Decimal, Quantita As Decimal, Optional Stazione As String = "", Optional UM As String = "",
                                                     Optional VoceDiCosto As String = "", Optional StatoPrezzo As StatoConfermaPrezzo = StatoConfermaPrezzo.PrezzoConfermato) As Boolean
        Try
            ' The quantity is negated too: subtracting 12.50 for 3 units stores -12.50 and -3.
            Dim Segno As Integer = If(Azione = AzioneSuiCosti.Sottrazione, -1, 1)
            Dim cmd As New OdbcCommand("INSERT INTO " & If(CalcoloTemp, "tm_comm_costi", "dt_commes_costi") & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,COMMESSA,COMPONENTE,STAZIONE,TIPORIGA,TIPOPRODOTTO,CODICEPRODOTTO,TIPOELEMENTO,CODICEELEMENTO,MESE,ANNO,VALORE,QUANTITA,UM,VOCEDICOSTO,STATOPREZZO) VALUES (0,'','',?,?,?,?,'',?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", DBdata, DBdataTran)
            ' The nineteen values follow the order of the ? markers, because ODBC binds by
            ' position. The names p0, p1 and so on only keep the names distinct.
            For Each v As Object In New Object() {Now.ToString("yyyyMMdd"), Login.Utente & "", "PWKERNEL", Login.Azienda & "", Commessa & "", Componente & "", Stazione & "", CInt(TipoRiga), CInt(TipoProd), CodiceProdotto & "", TipoElemento & "", CodiceElemento & "", Mese, Anno, Segno * Valore, Segno * Quantita, UM & "", VoceDiCosto & "", CInt(StatoPrezzo)}
                cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, v)
            Next
            Return cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Adds a cost share to a job detail row (dt_commes_detail): purchase or subcontracting column, to confirm (DACONF) when the price is not final.
    Public Function CYVINOR_CalCosti_CostiComm_AggCostoComponente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveComponente As Integer, Valore As Decimal, TipoCosto As CYVINOR_TipoCostoXCalcolo, StatoPrezzo As StatoConfermaPrezzo) As Boolean
        Try
            Dim DaConf As String = If(StatoPrezzo = StatoConfermaPrezzo.DaConfermare OrElse StatoPrezzo = StatoConfermaPrezzo.NonConfermato OrElse StatoPrezzo = StatoConfermaPrezzo.Bozza, "DACONF", "")
            ' Example: a subcontracting share in state Bozza goes to COSTOCONTOLAVORODACONF and
            ' TOTALECOSTOPROPRIODACONF.
            Dim Col As String = If(TipoCosto = CYVINOR_TipoCostoXCalcolo.ContoLavoro, "COSTOCONTOLAVORO", "COSTOACQUISTI") & DaConf
            Dim Tot As String = "TOTALECOSTOPROPRIO" & DaConf
            ' COALESCE starts a NULL column from zero, and the same amount goes to both the column
            ' and its total.
            Dim cmd As New OdbcCommand("UPDATE dt_commes_detail SET " & Col & "=COALESCE(" & Col & ",0)+?," & Tot & "=COALESCE(" & Tot & ",0)+? WHERE CHIAVE=?", DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("v1", Valore)
            cmd.Parameters.AddWithValue("v2", Valore)
            cmd.Parameters.AddWithValue("k", ChiaveComponente)
            ' A key that matches no row returns False without raising.
            Return cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
