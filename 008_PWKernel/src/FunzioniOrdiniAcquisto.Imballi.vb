' Writes and deletes packaging records of purchase order rows in dt_ordacq_rows_imb, using the
' caller's connection and transaction. Neither method commits or rolls back. Errors are logged and
' reported only through the return value (-1 or False), so the caller decides whether to roll
' back.
Partial Public Class FunzioniOrdiniAcquisto

    'Scrive un imballo della riga ordine in dt_ordacq_rows_imb (colonne lette da RiempiStrutturaImballoRigaOrdine) e ne restituisce la chiave; -1 su errore.
    Public Function InserisciImballoRigaOrdine_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal ChiaveImballo As Integer,
                                                    ByVal CodiceGruppoImballi As String, ByVal CodiceComponente As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal QuantitaAssegnata As Decimal,
                                                    ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal MultiploArrotondamento As Integer,
                                                    ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Integer
        Try
            ' The new key is one above the current maximum, or 1 on an empty table. For example, a
            ' maximum of 41 gives 42. It is read inside the caller's transaction.
            Dim Chiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordacq_rows_imb", DBdata, DBdataTran).ExecuteScalar())
            ' Stores the mode as the letter that RiempiStrutturaImballoRigaOrdine reads back. Any
            ' mode other than Versamento or Spedizione is stored as "N".
            Dim Scarico As String = If(ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento, "V", If(ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione, "S", "N"))
            Dim Tipo As String = If(TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno, "E", If(TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno, "I", "N"))
            Dim Cmd As New OdbcCommand("INSERT INTO dt_ordacq_rows_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,CHIAVEORDINE,CHIAVEIMBALLO,CODICEGRUPPOIMBALLI," &
                "CODICECOMPONENTE,QUANTITAIMBALLI,CAPACITAIMBALLO,QUANTITAASSEGNATA,SCARICOCOMPONENTE,MULTIPLOARROTONDAMENTO,TIPOCOMPONENTE) VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',?,?,?,?,?,?,?,?,?,?,?,?)", DBdata, DBdataTran)
            ' ODBC binds parameters by position, so this array must follow the order of the ?
            ' placeholders. Null strings become "" and quantities are rounded to 6 decimals.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), If(Login.Azienda, ""), Chiave, ChiaveRigaOrdine, ChiaveOrdine, ChiaveImballo, If(CodiceGruppoImballi, ""),
                    If(CodiceComponente, ""), Math.Round(QuantitaImballi, 6), Math.Round(CapacitaImballo, 6), Math.Round(QuantitaAssegnata, 6), Scarico, MultiploArrotondamento, Tipo}
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            ' Any count other than exactly one row is treated as a failure.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciImballoRigaOrdine_Dati_" & ChiaveRigaOrdine)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers such as InserisciImballoAutoRigaOrdine test for a result of 0 or less and
            ' abort.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes by record key. It returns False unless exactly one row was removed, including when
    ''' the key does not exist.
    ''' </summary>
    Public Function EliminaImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As Boolean
        Try
            Dim Cmd As New OdbcCommand("DELETE FROM dt_ordacq_rows_imb WHERE CHIAVE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveImballo)
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_EliminaImballoRigaOrdine_" & ChiaveImballo)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
