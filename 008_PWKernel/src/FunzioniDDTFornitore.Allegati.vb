' Reads the attachment rows of a supplier note from dt_ddtfor_all through one private reader that
' both public lookups share, one by attachment key and one by note key. Both run on the caller's
' connection, inside its transaction when one is given, and log any error and return Nothing.
Partial Public Class FunzioniDDTFornitore

    'Allegati del DDT fornitore (dt_ddtfor_all, colonne come InserisciAllegato), come FunzioniDDTTrasporto.RecuperaAllegato/RecuperaListaAllegati.
    Private Function LeggiAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Campo As String, ByVal Valore As Integer) As ArrayList
        Dim Cmd As OdbcCommand = If(DBdataTran Is Nothing, New OdbcCommand("", DBdata), New OdbcCommand("", DBdata, DBdataTran))
        ' Campo is joined into the SQL text rather than bound. Rows whose DITTA is NULL or empty
        ' match every company.
        Cmd.CommandText = "SELECT * FROM dt_ddtfor_all WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & Campo & "=? ORDER BY CHIAVE"
        ' ODBC binds the ? markers by position, so DITTA must be added before the key. A Nothing
        ' company is sent as "".
        Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
        Cmd.Parameters.AddWithValue("@K", Valore)
        Dim Lista As New ArrayList
        Using Rd As OdbcDataReader = Cmd.ExecuteReader()
            While Rd.Read()
                ' Appending "" turns a NULL text column into an empty string.
                Lista.Add(New AllegatoDDT With {.Chiave = CInt(Rd("CHIAVE")), .ChiaveDDT = CInt(Rd("CHIAVEDDT")), .CodiceDocumento = CInt(Rd("CODICEDOCUMENTO")),
                                                .Descrizione = Rd("DESCRIZIONE") & "", .TipoDocumento = Rd("TIPODOCUMENTO") & ""})
            End While
        End Using
        Return Lista
    End Function

    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoDDT
        Try
            Dim Lista As ArrayList = LeggiAllegati(DBdata, DBdataTran, "CHIAVE", Chiave)
            ' With rows ordered by CHIAVE, only the first is returned. No match also ends in
            ' Nothing.
            If Lista.Count > 0 Then Return CType(Lista(0), AllegatoDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    Public Function RecuperaListaAllegati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As ArrayList
        Try
            Return LeggiAllegati(DBdata, DBdataTran, "CHIAVEDDT", ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
