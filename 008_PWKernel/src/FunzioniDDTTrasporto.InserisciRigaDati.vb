' Writes transport delivery note rows to the dt_ddttra_rows table over ODBC. The insert function
' builds one INSERT statement as text and runs it on a connection and transaction that the caller
' supplies. It then reads the new row's key back and returns it, or -1 on any error. The caller
' decides whether to commit or roll back. The edit function is different: it opens its own
' connection and transaction, passes both to the overload that takes them, and commits only when
' that overload succeeds.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTTrasporto


    ''' <summary>
    ''' Returns the CHIAVE of the inserted row, or -1 after logging a failure. It never commits or
    ''' rolls back, so a -1 leaves the caller's transaction open for the caller to end.
    ''' </summary>
    Public Function InserisciRigaDDTTrasporto_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String, ByVal Prodotto As String, ByVal UnitaMisura As String,
                                                    ByVal Quantita As Double, ByVal TipoRiga As TipoRigaCicloAttivo, ByVal ChiaveDDT As Integer, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer, ByVal ChiaveDistintaRigaOrdineContoLavoro As Integer, ByVal CodiceCommessa As String, ByVal Peso As Decimal, ByVal Causale As String, ByVal DescProdotto As String, ByVal Temporanea As Boolean) As Integer
        Try

            ' Rows whose type value is 2 or 3 are always stored with quantity 1, whatever quantity
            ' the caller passed.
            If TipoRiga = 2 OrElse TipoRiga = 3 Then
                Quantita = 1
            End If

            Dim Comando As String
            Comando = "INSERT INTO " & "dt_ddttra_rows" & " "
            Comando = Comando & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOELEMENTO,CODICEELEMENTO,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,PRODOTTO,UM,QUANTITA,DATACREAZIONE,TIPORIGA,NUMERORIGA,CHIAVEDDT,NUMERODDT,DATADDT,CHIAVEORDINECONTOLAVORO,CHIAVERIGAORDINECONTOLAVORO,CHIAVEDISTINTARIGAORDINECONTOLAVORO,CODICECOMMESSA,STATODDT,QUANTITACHIUSURADDT,PESO,CAUSALE,DESCPRODOTTO,TEMPORANEA)"
            Comando = Comando & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP" & ",'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the statement as the table-wide maximum plus one, or 1
            ' when the table is empty. For example, an existing maximum of 41 gives 42.
            Comando = Comando & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & "dt_ddttra_rows" & " AS NEWK),"
            Comando = Comando & "'" & Utility.ValidateString(TipoElemento, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(CodiceElemento, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(MagazzinoOrigine, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(Prodotto, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(UnitaMisura, MatchType.TestoNoApice) & "',"
            ' The value is rounded to six decimals and any comma becomes a point, so the SQL
            ' literal parses under a culture with a decimal comma. For example, 2,5 becomes 2.5.
            Comando = Comando & CDbl(Math.Round(Quantita, 6)).ToString.Replace(",", ".") & ","
            ' DATACREAZIONE is stored as an eight-digit year-month-day number taken from the local
            ' clock.
            Comando = Comando & DateTime.Now.ToString("yyyyMMdd") & ","
            ' The enum is concatenated as its numeric value, inside quotes.
            Comando = Comando & "'" & TipoRiga & "',"
            ' Line numbers are counted per delivery note. The first row of a note gets 1, and a
            ' note that already has rows 1 to 3 gets 4.
            Comando = Comando & "(SELECT COALESCE(MAX(NUMERORIGA)+1,1) FROM " & "dt_ddttra_rows" & " AS NEWORD WHERE CHIAVEDDT=" & ChiaveDDT & "),"
            Comando = Comando & ChiaveDDT & ","
            Comando = Comando & "'" & Utility.ValidateString(NumeroDDT, MatchType.TestoNoApice) & "',"
            Comando = Comando & DataDDT & ","
            Comando = Comando & ChiaveOrdineContoLavoro & ","
            Comando = Comando & ChiaveRigaOrdineContoLavoro & ","
            Comando = Comando & ChiaveDistintaRigaOrdineContoLavoro & ","
            Comando = Comando & "'" & Utility.ValidateString(CodiceCommessa, MatchType.TestoNoApice) & "',"
            ' The new row always starts with STATODDT 'A' and QUANTITACHIUSURADDT 0.
            Comando = Comando & "'A',"
            Comando = Comando & "0,"
            Comando = Comando & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            Comando = Comando & "'" & Utility.ValidateString(Causale, MatchType.TestoNoApice) & "',"
            Comando = Comando & "'" & Utility.ValidateString(DescProdotto, MatchType.TestoNoApice) & "',"
            Comando = Comando & Utility.Convert_BooleanToInt(Temporanea)
            Comando = Comando & ")"

            Dim DBCmd As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Exactly one affected row counts as success. Any other count is thrown and ends in
            ' the -1 return below.
            If Not DBCmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_InserisciRigaDDT_Dati")
            End If

            'Recupero Chiave Inserita
            Dim Chiave As Integer = 1
            ' The key is found as the highest CHIAVE among rows tagged with this session's ID in
            ' USERINUSE. Because the query runs in the same transaction, it sees the row just
            ' inserted.
            Comando = "SELECT MAX(CHIAVE) FROM " & "dt_ddttra_rows" & " WHERE USERINUSE = '" & Login.SessionID & "'"
            DBCmd = New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Appending "" turns a Nothing or DBNull result into an empty string. In that case
            ' Chiave stays at its default of 1.
            Dim K As String = DBCmd.ExecuteScalar & ""
            If Not (K = "") Then
                Chiave = Integer.Parse(K)
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the row edit is committed. Every error is logged and returns False
    ''' after a rollback.
    ''' </summary>
    Public Function ModificaRigaDDTTrasporto(Chiave As Integer, TipoRiga As TipoRigaCicloAttivo, UnitaMisura As String, Quantita As Double, MagazzinoOrigine As String, CodiceCommessa As String, DescProdotto As String, Temporanea As Boolean, MagazzinoDestinazione As String, PrelieviAutomatici As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False result is turned into an exception so that it follows the same rollback path
            ' as a thrown error.
            If Not ModificaRigaDDTTrasporto(DBdata, DBdataTran, Chiave, TipoRiga, UnitaMisura, Quantita, MagazzinoOrigine, CodiceCommessa, DescProdotto, Temporanea, MagazzinoDestinazione, PrelieviAutomatici) Then
                Throw New Exception("er_ModificaRigaDDTTrasporto")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' This closes the connection on failure paths. After a successful commit it is already
            ' closed.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

End Class
