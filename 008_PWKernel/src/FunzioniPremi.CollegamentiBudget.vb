' Reads, inserts, updates and deletes the rows of dt_premi_budget, each of which links a premio
' key to a budget key and holds twelve values VALORE01 to VALORE12 for one ANNO. Most operations
' have a public entry point that opens its own ODBC connection from Login.DBAziendaString and
' starts a transaction when it writes. That entry point then delegates to an overload that takes
' the caller's connection and transaction, so several steps can share one unit of work. The inner
' overloads log any exception through Utility.LogRecord and report failure as Nothing or False
' instead of throwing; the outer ones turn that result into an exception so their transaction is
' rolled back. Deleting a link can also reduce or remove the linked budget through
' FunzioniAnagraficheCoge before the link row itself is removed.
Imports System.Data.Odbc

Partial Public Class FunzioniPremi

#Region "Collegamenti coi budget"

    ''' <summary>
    ''' Returns the link for one premio and budget pair, or Nothing when no row matches or the query
    ''' fails; it runs on the caller's connection and transaction so it can be used inside a larger
    ''' write.
    ''' </summary>
    Public Function RecuperaCollegamentoDaChiavi(ByRef DBData As OdbcConnection,
                                                 ByRef DBDataTran As OdbcTransaction,
                                                 ByVal ChiavePremio As Integer,
                                                 ByVal ChiaveBudget As Integer) As CollegamentoBudget
        Try
            ' The company and state filter from Utility.SQL_DittaStato is combined with both keys;
            ' the integer keys are concatenated as literals, so a key of 0 simply matches rows
            ' whose key is 0.
            Dim SQLString As String = "SELECT * FROM dt_premi_budget WHERE " & Utility.SQL_DittaStato(True, True, , ) & " AND CHIAVEPREMIO = " & ChiavePremio & " AND CHIAVEBUDGET = " & ChiaveBudget
            Dim [Enum] As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            ' A Nothing enumerator means the query could not be run; raising it here sends the SQL
            ' text to the log and makes the method return Nothing.
            If [Enum] Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLString)
            Dim Risultato As CollegamentoBudget = Nothing
            ' Only the first row is read; if several rows share the same two keys, for example
            ' with different ANNO values, the others are ignored.
            If [Enum].MoveNext Then
                Risultato = RiempiStrutturaCollegamentoBudget([Enum])
            End If
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers without a connection: it opens and closes its own, with no transaction,
    ''' and returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaPremio(ByVal ChiavePremio As Integer) As List(Of CollegamentoBudget)
        Dim DBData As New OdbcConnection
        Dim Risultato As List(Of CollegamentoBudget)

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Risultato = RecuperaListaCollegamentiDaPremio(DBData, Nothing, ChiavePremio)
            ' The inner overload has already logged its own error; raising again logs the premio
            ' key as well and leads to the same Nothing result through the catch.
            If Risultato Is Nothing Then Throw New Exception("er_RecuperaListaCollegamentiDaPremio_" & ChiavePremio)

            ' Closed explicitly on success; the Finally block covers the failure paths.
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Runs on every exit; the State test skips the close when the success path has already
            ' closed the connection.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Passes Nothing as transaction, so the query runs on the given connection outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaPremio(ByRef DBData As OdbcConnection,
                                                      ByVal ChiavePremio As Integer) As List(Of CollegamentoBudget)
        Try
            Return RecuperaListaCollegamentiDaPremio(DBData, Nothing, ChiavePremio)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds every link of one premio; an empty list means the premio has no links, while Nothing
    ''' means the read failed, and the wrappers rely on that difference.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaPremio(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiavePremio As Integer) As List(Of CollegamentoBudget)
        Try
            Dim SQLString As String = "SELECT * FROM dt_premi_budget WHERE " & Utility.SQL_DittaStato(True, True, , ) & " AND CHIAVEPREMIO = " & ChiavePremio
            Dim [Enum] As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            If [Enum] Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLString)

            ' The list is returned only after the loop ends, so an error while mapping a row
            ' yields Nothing rather than a partial list.
            Dim Risultato As New List(Of CollegamentoBudget)
            Do While [Enum].MoveNext
                Risultato.Add(RiempiStrutturaCollegamentoBudget([Enum]))
            Loop

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the premio version: own connection, no transaction, Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaBudget(ByVal ChiaveBudget As Integer) As List(Of CollegamentoBudget)
        Dim DBData As New OdbcConnection
        Dim Risultato As List(Of CollegamentoBudget)

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Risultato = RecuperaListaCollegamentiDaBudget(DBData, Nothing, ChiaveBudget)
            ' Raising here adds the budget key to the log before the catch returns Nothing.
            If Risultato Is Nothing Then Throw New Exception("er_RecuperaListaCollegamentiDaBudget_" & ChiaveBudget)

            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Closes the connection only if an earlier step left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction on the caller's connection.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaBudget(ByRef DBData As OdbcConnection,
                                                      ByVal ChiaveBudget As Integer) As List(Of CollegamentoBudget)
        Try
            Return RecuperaListaCollegamentiDaBudget(DBData, Nothing, ChiaveBudget)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Lists every link of one budget across premi; the delete path calls it inside its transaction
    ''' to see which premi still use a budget.
    ''' </summary>
    Public Function RecuperaListaCollegamentiDaBudget(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiaveBudget As Integer) As List(Of CollegamentoBudget)
        Try
            Dim SQLString As String = "SELECT * FROM dt_premi_budget WHERE " & Utility.SQL_DittaStato(True, True, , ) & " AND CHIAVEBUDGET = " & ChiaveBudget
            Dim [Enum] As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            If [Enum] Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLString)

            ' Rows are added in the order the query returns them; no rows gives an empty list, not
            ' Nothing.
            Dim Risultato As New List(Of CollegamentoBudget)
            Do While [Enum].MoveNext
                Risultato.Add(RiempiStrutturaCollegamentoBudget([Enum]))
            Loop

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts one link in its own transaction: it commits only when the inner insert reports
    ''' success, otherwise it rolls back so no partial change remains.
    ''' </summary>
    Public Function InserisciCollegamentoPremioBudget(ByVal ChiavePremio As Integer,
                                                      ByVal Anno As Integer,
                                                      ByVal ChiaveBudget As Integer,
                                                      ByVal Mese01 As Decimal,
                                                      ByVal Mese02 As Decimal,
                                                      ByVal Mese03 As Decimal,
                                                      ByVal Mese04 As Decimal,
                                                      ByVal Mese05 As Decimal,
                                                      ByVal Mese06 As Decimal,
                                                      ByVal Mese07 As Decimal,
                                                      ByVal Mese08 As Decimal,
                                                      ByVal Mese09 As Decimal,
                                                      ByVal Mese10 As Decimal,
                                                      ByVal Mese11 As Decimal,
                                                      ByVal Mese12 As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        ' DBDataTran starts as Nothing so the catch rolls back only when BeginTransaction has
        ' actually run.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If InserisciCollegamentoPremioBudget(DBData, DBDataTran,
                                                 ChiavePremio, Anno, ChiaveBudget,
                                                 Mese01, Mese02, Mese03, Mese04, Mese05, Mese06, Mese07, Mese08, Mese09, Mese10, Mese11, Mese12) = False Then
                ' Turning a False result into an exception routes it to the catch, which performs
                ' the rollback.
                Throw New Exception("er_InserisciCollegamentoPremioBudget " & ChiavePremio & " " & Anno & " " & ChiaveBudget)

            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserts one link row on the caller's connection and transaction; it does not commit, so the
    ''' caller decides whether the row is kept.
    ''' </summary>
    Public Function InserisciCollegamentoPremioBudget(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiavePremio As Integer,
                                                      ByVal Anno As Integer,
                                                      ByVal ChiaveBudget As Integer,
                                                      ByVal Mese01 As Decimal,
                                                      ByVal Mese02 As Decimal,
                                                      ByVal Mese03 As Decimal,
                                                      ByVal Mese04 As Decimal,
                                                      ByVal Mese05 As Decimal,
                                                      ByVal Mese06 As Decimal,
                                                      ByVal Mese07 As Decimal,
                                                      ByVal Mese08 As Decimal,
                                                      ByVal Mese09 As Decimal,
                                                      ByVal Mese10 As Decimal,
                                                      ByVal Mese11 As Decimal,
                                                      ByVal Mese12 As Decimal) As Boolean
        Try
            ' INUSE is 0 and PRGINUSE, USERINUSE and STATO are empty, while PWDATA takes the
            ' database clock. Decimals are written as literals: ToString follows the current
            ' culture, so under an Italian culture 1234.5 prints as "1234,5", and replacing the
            ' comma gives 1234.5 in the statement. The default format has no thousands separator,
            ' so only the decimal comma is changed.
            Dim SQLString As String = "INSERT INTO dt_premi_budget(INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEPREMIO,ANNO,CHIAVEBUDGET,VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12) " &
                                      "VALUES(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, ''," & ChiavePremio & "," & Anno & "," & ChiaveBudget & "," &
                                      Mese01.ToString.Replace(",", ".") & "," & Mese02.ToString.Replace(",", ".") & "," & Mese03.ToString.Replace(",", ".") & "," & Mese04.ToString.Replace(",", ".") & "," &
                                      Mese05.ToString.Replace(",", ".") & "," & Mese06.ToString.Replace(",", ".") & "," & Mese07.ToString.Replace(",", ".") & "," & Mese08.ToString.Replace(",", ".") & "," &
                                      Mese09.ToString.Replace(",", ".") & "," & Mese10.ToString.Replace(",", ".") & "," & Mese11.ToString.Replace(",", ".") & "," & Mese12.ToString.Replace(",", ".") & ")"
            ' ODBC binds ? markers by position and ignores parameter names, so the three
            ' AddWithValue calls must stay in the column order PWUTENTE, PWPROGRAMMA, DITTA.
            Dim CMD As OdbcCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            CMD.Parameters.AddWithValue("DITTA", Login.Azienda)
            ' Exactly one row must be inserted; any other count, or an exception from the driver,
            ' ends in the catch and returns False.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciCollegamentoPremioBudget " & ChiavePremio & " " & Anno & " " & ChiaveBudget)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates one link in its own transaction, committing only when the inner update succeeds and
    ''' rolling back otherwise.
    ''' </summary>
    Public Function ModificaCollegamentoPremioBudget(ByVal ChiavePremio As Integer,
                                                     ByVal Anno As Integer,
                                                     ByVal ChiaveBudget As Integer,
                                                     ByVal Mese01 As Decimal,
                                                     ByVal Mese02 As Decimal,
                                                     ByVal Mese03 As Decimal,
                                                     ByVal Mese04 As Decimal,
                                                     ByVal Mese05 As Decimal,
                                                     ByVal Mese06 As Decimal,
                                                     ByVal Mese07 As Decimal,
                                                     ByVal Mese08 As Decimal,
                                                     ByVal Mese09 As Decimal,
                                                     ByVal Mese10 As Decimal,
                                                     ByVal Mese11 As Decimal,
                                                     ByVal Mese12 As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If ModificaCollegamentoPremioBudget(DBData, DBDataTran,
                                                ChiavePremio, Anno, ChiaveBudget,
                                                Mese01, Mese02, Mese03, Mese04, Mese05, Mese06, Mese07, Mese08, Mese09, Mese10, Mese11, Mese12) = False Then
                ' The exception carries the premio, year and budget keys so the failing link can
                ' be found in the log.
                Throw New Exception("er_ModificaCollegamentoPremioBudget " & ChiavePremio & " " & Anno & " " & ChiaveBudget)

            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the twelve values of the link identified by premio, budget and year on the caller's
    ''' transaction, without committing.
    ''' </summary>
    Public Function ModificaCollegamentoPremioBudget(ByRef DBData As OdbcConnection,
                                                     ByRef DBDataTran As OdbcTransaction,
                                                     ByVal ChiavePremio As Integer,
                                                     ByVal Anno As Integer,
                                                     ByVal ChiaveBudget As Integer,
                                                     ByVal Mese01 As Decimal,
                                                     ByVal Mese02 As Decimal,
                                                     ByVal Mese03 As Decimal,
                                                     ByVal Mese04 As Decimal,
                                                     ByVal Mese05 As Decimal,
                                                     ByVal Mese06 As Decimal,
                                                     ByVal Mese07 As Decimal,
                                                     ByVal Mese08 As Decimal,
                                                     ByVal Mese09 As Decimal,
                                                     ByVal Mese10 As Decimal,
                                                     ByVal Mese11 As Decimal,
                                                     ByVal Mese12 As Decimal) As Boolean
        Try
            ' Only the audit fields and the values change; the keys and DITTA are left as they
            ' are. The WHERE clause matches CHIAVEPREMIO, CHIAVEBUDGET and ANNO without the
            ' company filter used by the reads. Values get the same comma-to-dot conversion as the
            ' insert.
            Dim SQLString As String = "UPDATE dt_premi_budget SET " &
                                      "PWDATA = CURRENT_TIMESTAMP, " &
                                      "PWUTENTE = ?, " &
                                      "PWPROGRAMMA = ?, " &
                                      "VALORE01 = " & Mese01.ToString.Replace(",", ".") & ", " &
                                      "VALORE02 = " & Mese02.ToString.Replace(",", ".") & ", " &
                                      "VALORE03 = " & Mese03.ToString.Replace(",", ".") & ", " &
                                      "VALORE04 = " & Mese04.ToString.Replace(",", ".") & ", " &
                                      "VALORE05 = " & Mese05.ToString.Replace(",", ".") & ", " &
                                      "VALORE06 = " & Mese06.ToString.Replace(",", ".") & ", " &
                                      "VALORE07 = " & Mese07.ToString.Replace(",", ".") & ", " &
                                      "VALORE08 = " & Mese08.ToString.Replace(",", ".") & ", " &
                                      "VALORE09 = " & Mese09.ToString.Replace(",", ".") & ", " &
                                      "VALORE10 = " & Mese10.ToString.Replace(",", ".") & ", " &
                                      "VALORE11 = " & Mese11.ToString.Replace(",", ".") & ", " &
                                      "VALORE12 = " & Mese12.ToString.Replace(",", ".") & " " &
                                      "WHERE CHIAVEPREMIO = " & ChiavePremio & " AND CHIAVEBUDGET = " & ChiaveBudget & " AND ANNO = " & Anno
            ' The two ? markers bind by position, PWUTENTE first, then PWPROGRAMMA.
            Dim CMD As OdbcCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Exactly one row must change: no row for that year, or more than one, both give
            ' False, so this method never creates a missing link.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaCollegamentoPremioBudget " & ChiavePremio & " " & Anno & " " & ChiaveBudget)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes a link in its own transaction; with AggiornaBudget true, the budget change and the
    ''' link removal are committed or rolled back together.
    ''' </summary>
    Public Function EliminaCollegamentoPremioBudget(ByVal ChiavePremio As Integer, ByVal ChiaveBudget As Integer, Optional ByVal AggiornaBudget As Boolean = False) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaCollegamentoPremioBudget(DBData, DBDataTran, ChiavePremio, ChiaveBudget, AggiornaBudget) = False Then
                Throw New Exception("er_EliminaCollegamentoPremioBudget_ " & ChiavePremio & " " & ChiaveBudget)

            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the link by its two keys and passes it to the object overload, which needs its twelve
    ''' values to adjust the budget.
    ''' </summary>
    Public Function EliminaCollegamentoPremioBudget(ByRef DBData As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ByVal ChiavePremio As Integer, ByVal ChiaveBudget As Integer,
                                                    Optional ByVal AggiornaBudget As Boolean = False) As Boolean
        Try
            Dim ObjColl As CollegamentoBudget = RecuperaCollegamentoDaChiavi(DBData, DBDataTran, ChiavePremio, ChiaveBudget)
            ' A missing link, signalled by a zero ChiavePremio, stops the delete; any error while
            ' reading the link also ends in the catch and returns False.
            If ObjColl.ChiavePremio = 0 Then Throw New Exception("er_RecuperaCollegamentoDaChiavi " & ChiavePremio & " " & ChiaveBudget)

            Return EliminaCollegamentoPremioBudget(DBData, DBDataTran, ObjColl, AggiornaBudget)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes a link whose values are already loaded, optionally first taking those values back
    ''' out of the linked budget.
    ''' </summary>
    Public Function EliminaCollegamentoPremioBudget(ByRef DBData As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ByVal ObjColl As CollegamentoBudget,
                                                    Optional ByVal AggiornaBudget As Boolean = False) As Boolean
        Try
            ' Without AggiornaBudget only the link row is removed and the budget stays unchanged.
            If AggiornaBudget Then
                Dim MyAnag As New FunzioniAnagraficheCoge(Login)
                ' The budget is read on the same connection and transaction, so its later save
                ' belongs to the same unit of work.
                Dim ObjBudget As FunzioniAnagraficheCoge.BudgetSpesa = MyAnag.RecuperaBudgetSpesa(DBData, DBDataTran, ObjColl.ChiaveBudget)
                ' A Chiave of zero or below is taken as a budget that was not found.
                If ObjBudget.Chiave <= 0 Then Throw New Exception("er_RecuperaBudgetSpesa_" & ObjColl.ChiaveBudget)

                ' Each of the link's twelve values is subtracted from the matching budget value;
                ' with a budget Mese01 of 500 and a link Mese01 of 200, the budget keeps 300.
                ' RicalcolaTotalePrevisto then rebuilds the total from the reduced values.
                ObjBudget.Mese01 -= ObjColl.Mese01 : ObjBudget.Mese02 -= ObjColl.Mese02 : ObjBudget.Mese03 -= ObjColl.Mese03 : ObjBudget.Mese04 -= ObjColl.Mese04 : ObjBudget.Mese05 -= ObjColl.Mese05 : ObjBudget.Mese06 -= ObjColl.Mese06
                ObjBudget.Mese07 -= ObjColl.Mese07 : ObjBudget.Mese08 -= ObjColl.Mese08 : ObjBudget.Mese09 -= ObjColl.Mese09 : ObjBudget.Mese10 -= ObjColl.Mese10 : ObjBudget.Mese11 -= ObjColl.Mese11 : ObjBudget.Mese12 -= ObjColl.Mese12
                ObjBudget.RicalcolaTotalePrevisto()

                ' The list is read before the link row is deleted, so it still holds the link
                ' being removed; this is why the next test counts only rows with another
                ' ChiavePremio.
                Dim ListaColl As List(Of CollegamentoBudget) = RecuperaListaCollegamentiDaBudget(DBData, DBDataTran, ObjBudget.Chiave)
                If ListaColl Is Nothing Then Throw New Exception("er_RecuperaListaCollegamentiDaBudget_" & ObjBudget.Chiave)

                ' The budget is deleted only when PrevisionaleVuoto is true after the subtraction
                ' and no link from another premio still points to it; otherwise the reduced values
                ' are saved. If premi 5 and 8 share a budget and premio 5's link is removed, one
                ' link remains and the budget is only updated.
                If ObjBudget.PrevisionaleVuoto AndAlso (From Coll As CollegamentoBudget In ListaColl Where Coll.ChiavePremio <> ObjColl.ChiavePremio).Count = 0 Then
                    If MyAnag.EliminaBudget(DBData, DBDataTran, ObjBudget.Chiave, True, False) = False Then Throw New Exception("er_EliminaBudget_" & ObjBudget.Chiave)

                Else
                    If MyAnag.ModificaBudgetSpesa(DBData, DBDataTran, ObjBudget) = False Then Throw New Exception("er_ModificaBudgetSpesa_" & ObjBudget.Chiave)

                End If

            End If

            ' The link row is deleted last, by its two keys, after any budget change; unless
            ' exactly one row is reported, the exception makes the outer overload roll back the
            ' budget change as well.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_premi_budget", New System.Collections.Specialized.StringCollection From {"CHIAVEPREMIO=" & ObjColl.ChiavePremio, "CHIAVEBUDGET=" & ObjColl.ChiaveBudget}, True) <> 1 Then Throw New Exception("er_EliminaCollegamentoPremioBudget_ " & ObjColl.ChiavePremio & " " & ObjColl.ChiaveBudget)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Opens two connections to the same company database but begins the transaction only on
    ''' DBData1, then passes both plus that transaction to the worker overload.
    ''' </summary>
    Public Function CreaBudgetDaPremio(ByVal ChiavePremio As Integer) As Boolean
        Dim DBData1 As New OdbcConnection
        Dim DBData2 As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData1.ConnectionString = Login.DBAziendaString
            DBData2.ConnectionString = Login.DBAziendaString
            DBData1.Open()
            DBData2.Open()
            ' Only work done on DBData1 under this transaction is undone by the rollback in the
            ' catch; statements on DBData2 are outside it.
            DBDataTran = DBData1.BeginTransaction()
            If CreaBudgetDaPremio(DBData1, DBData2, DBDataTran, ChiavePremio) = False Then Throw New Exception("er_CreaBudgetDaPremio_" & ChiavePremio)
            DBDataTran.Commit()
            DBData1.Close()
            DBData2.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            ' Each connection is checked and closed separately, so a failure between the two opens
            ' still closes whichever one is open.
            If DBData1.State <> ConnectionState.Closed Then DBData1.Close()
            If DBData2.State <> ConnectionState.Closed Then DBData2.Close()

        End Try

    End Function

#End Region

End Class
