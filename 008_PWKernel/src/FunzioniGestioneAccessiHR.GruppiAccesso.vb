' Sets up the class from a login, maps a data row to an access-group record, and updates one
' access rule inside the caller's transaction, returning False on any failure.
Partial Public Class FunzioniGestioneAccessiHR
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    ''' <summary>
    ''' RigheDati must already sit on a row. Appending "" turns DBNull into an empty string before
    ''' Trim, and Val of an empty or non-numeric USOOSPITI gives 0, so "1" means True and blank
    ''' means False.
    ''' </summary>
    Private Function RiempiStrutturaGruppiAccesso(ByVal RigheDati As IEnumerator) As AnagraficaGruppiAccesso
        Dim R As DataRow = RigheDati.Current
        Return New AnagraficaGruppiAccesso With {.Codice = (R("CODICE") & "").Trim, .Descrizione = (R("DESCRIZIONE") & "").Trim, .UsoOspiti = Val(R("USOOSPITI") & "") <> 0}
    End Function
End Class

Partial Public Class FunzioniGestioneAccessiHR
    Public Function ModificaRegolaAccesso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, CodiceGruppo As String, CodiceZona As String, CodiceFasciaOraria As String, DataValiditaDA As Integer, DataValiditaA As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim DBCommand As New OdbcCommand("UPDATE dt_accessi_regole SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,CODICEGRUPPO=?,CODICEZONA=?,CODICEFASCIAORARIA=?,VALIDITADA=?,VALIDITAA=? WHERE CHIAVE=? AND (DITTA IS NULL OR DITTA='' OR DITTA=?)", DBdata, DBdataTran)
            ' ODBC binds by position, so this array must follow the "?" order in the SQL: user,
            ' program, group, zone, band, dates, key, company.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), If(CodiceGruppo, ""), If(CodiceZona, ""), If(CodiceFasciaOraria, ""), DataValiditaDA, DataValiditaA, Chiave, If(Login.Azienda, "")}
                DBCommand.Parameters.AddWithValue("?", V)
            Next
            ' The key must match exactly one rule whose DITTA is empty, NULL or the current
            ' company.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRegolaAccesso_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
