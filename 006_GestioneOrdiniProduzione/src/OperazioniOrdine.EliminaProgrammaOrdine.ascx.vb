' Deletes one production schedule row of an order, chosen by the request keys chiaveordine and
' chiaveprogramma, and can then refresh the order's status and planned dates in a second company
' database. The main connection and its transaction carry the lookups, the deletion and the read
' of the remaining schedule rows. A second connection on the same connection string, opened
' without a transaction, is handed to the deletion routine. A third connection with its own
' transaction is opened only when the parameters enable the sync, and it is committed before the
' main transaction. GeneraWindowRilasciaOrdine is reached only when every step succeeds.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports PWKernel.FunzioniCommenti

Partial Public Class OperazioniOrdine
    Inherits UserControl

    ''' <summary>
    ''' Every failed check throws an error code as the message, so control goes to the catch block,
    ''' which rolls back and logs the error. The user is never shown the release window in that
    ''' case.
    ''' </summary>
    Private Sub EliminaProgrammaOrdine()
        Dim objCn As New Data.Odbc.OdbcConnection
        Dim objTrn As Data.Odbc.OdbcTransaction = Nothing
        Dim objCnBrinotia As New Data.Odbc.OdbcConnection
        Dim objTrnBrinotia As Data.Odbc.OdbcTransaction = Nothing
        Dim objCnIntegra As New Data.Odbc.OdbcConnection

        Try
            objCn.ConnectionString = Login.DBAziendaString
            objCn.Open()
            objTrn = objCn.BeginTransaction()

            objCnIntegra.ConnectionString = Login.DBAziendaString
            objCnIntegra.Open()

            Dim ordineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(objCn, objTrn, CInt(Request("chiaveordine")), False, ModalitaRestituzioneNota.Nessuna)
            ' A key of zero or less means the order row was not found.
            If ordineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            Dim programmaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(objCn, objTrn, CInt(Request("chiaveprogramma")))
            If programmaProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & Request("chiaveprogramma"))
            ' The plant lock is checked before the deletion, so a locked plant leaves the schedule
            ' untouched.
            If FunzioniOrdiniProduzione.RecuperaLockImpiantoProduzione(objCn, objTrn, programmaProduzione.Impianto).isLock Then Throw New Exception("er_impiantoBloccato")
            ' The deletion routine signals failure by returning False, not by throwing, so the
            ' result must be turned into an exception here.
            If Not FunzioniOrdiniProduzione.EliminaProgrammaProduzione(objCnIntegra, objCn, objTrn, CInt(Request("chiaveprogramma")), True, True) Then Throw New Exception("er_EliminaProgrammaProduzione")

            ' Both parameters must be present for the sync to run. Boolean.Parse throws on any
            ' value other than True or False, and that exception rolls the deletion back. Contains
            ' is a substring test on the parameter text. A warehouse of Nothing becomes an empty
            ' string, and String.Contains of an empty string is always True, so an order with no
            ' warehouse skips the sync.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso Not ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains(If(ordineProduzione.Magazzino, "").Trim()) Then
                    objCnBrinotia.ConnectionString = Login.DBAzienda2String
                    objCnBrinotia.Open()
                    objTrnBrinotia = objCnBrinotia.BeginTransaction()

                    Dim dataInizioPrevista As Integer = 0
                    Dim dataFinePrevista As Integer = 0
                    Dim quantitaTotale As Decimal = 0
                    ' The rows are read inside the main transaction after the deletion, so the
                    ' deleted row is no longer among them.
                    Dim listaPianificazione As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(objCn, objTrn, ordineProduzione.Chiave)
                    For Each pianificazioneOrdine As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In listaPianificazione
                        ' Dates are compared as yyyyMMdd numbers, so numeric order matches
                        ' calendar order. The loop keeps the earliest start, the latest end and
                        ' the total scheduled quantity.
                        If dataInizioPrevista = 0 Then dataInizioPrevista = pianificazioneOrdine.DataInizio.ToString("yyyyMMdd")
                        If pianificazioneOrdine.DataInizio.ToString("yyyyMMdd") < dataInizioPrevista Then dataInizioPrevista = pianificazioneOrdine.DataInizio.ToString("yyyyMMdd")
                        If pianificazioneOrdine.DataFine.ToString("yyyyMMdd") > dataFinePrevista Then dataFinePrevista = pianificazioneOrdine.DataFine.ToString("yyyyMMdd")
                        quantitaTotale += pianificazioneOrdine.Quantita
                    Next
                    ' When no schedule rows remain, the order's own planned dates are used.
                    If dataInizioPrevista = 0 Then dataInizioPrevista = ordineProduzione.DataInizioProdPrevista
                    If dataFinePrevista = 0 Then dataFinePrevista = ordineProduzione.DataFineProdPrevista

                    If ordineProduzione.TipoOrdine = "I" Then
                        Dim sql As String = "UPDATE orpr200f"
                        ' The status is C when nothing is scheduled any more, and R when some
                        ' quantity is still scheduled.
                        If quantitaTotale = 0 Then
                            sql &= " SET STAPP='C',"
                        Else
                            sql &= " SET STAPP='R',"
                        End If
                        sql &= " DAIEF=" & dataInizioPrevista & ","
                        sql &= " SETPI=" & Utility.WeekOfYear(dataInizioPrevista) & ","
                        ' The year is the first four digits of the yyyyMMdd number.
                        sql &= " ANNPI=" & dataInizioPrevista.ToString.Substring(0, 4) & ","
                        ' The end fields are written only when the order is fully scheduled or not
                        ' scheduled at all. For example, with an order quantity of 100, a
                        ' remaining total of 40 leaves the end fields as they were, while 100 or 0
                        ' rewrites them.
                        If quantitaTotale >= ordineProduzione.Quantita Then
                            sql &= " DAFEF=" & dataFinePrevista & ","
                            sql &= " SETPF=" & Utility.WeekOfYear(dataFinePrevista) & ","
                            sql &= " ANNPF=" & dataFinePrevista.ToString.Substring(0, 4) & ","
                        ElseIf quantitaTotale = 0 Then
                            sql &= " DAFEF=" & dataFinePrevista & ","
                            sql &= " SETPF=" & Utility.WeekOfYear(dataFinePrevista) & ","
                            sql &= " ANNPF=" & dataFinePrevista.ToString.Substring(0, 4) & ","
                        End If
                        ' This strips the trailing comma left by the last SET item.
                        If sql.EndsWith(",") Then sql = sql.Remove(sql.Length - 1, 1)
                        sql &= " WHERE CDDIT=?"
                        sql &= " AND CDORD=?"

                        ' The ? markers are positional, so the parameters must be added in the
                        ' same order as the WHERE clause.
                        Dim cmd As New Data.Odbc.OdbcCommand(sql, objCnBrinotia, objTrnBrinotia)
                        cmd.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                        cmd.Parameters.AddWithValue("@CDORD", ordineProduzione.NumeroOrdine & "")
                        cmd.ExecuteNonQuery()

                        ' This copies the new start date to the related row that shares the order
                        ' number.
                        sql = "UPDATE impr2a1l"
                        sql &= " SET DASCI=" & dataInizioPrevista
                        sql &= " WHERE IMDIT=?"
                        sql &= " AND CDORD=?"
                        cmd = New Data.Odbc.OdbcCommand(sql, objCnBrinotia, objTrnBrinotia)
                        cmd.Parameters.AddWithValue("@IMDIT", Login.AliasAzienda & "")
                        cmd.Parameters.AddWithValue("@CDORD", ordineProduzione.NumeroOrdine & "")
                        cmd.ExecuteNonQuery()
                    ElseIf ordineProduzione.TipoOrdine = "E" Then
                        ' Type E follows the same rules as type I, using the columns of its own
                        ' table.
                        Dim sql As String = "UPDATE orte200f"
                        If quantitaTotale = 0 Then
                            sql &= " SET STAPP='C',"
                        Else
                            sql &= " SET STAPP='R',"
                        End If
                        sql &= " DIPRT=" & dataInizioPrevista & ","
                        If quantitaTotale >= ordineProduzione.Quantita Then
                            sql &= " DACEF=" & dataFinePrevista & ","
                            sql &= " DACON=" & dataFinePrevista & ","
                        ElseIf quantitaTotale = 0 Then
                            sql &= " DACEF=" & dataFinePrevista & ","
                            sql &= " DACON=" & dataFinePrevista & ","
                        End If
                        If sql.EndsWith(",") Then sql = sql.Remove(sql.Length - 1, 1)
                        sql &= " WHERE CDDIT=?"
                        sql &= " AND CDORT=?"
                        Dim cmd As New Data.Odbc.OdbcCommand(sql, objCnBrinotia, objTrnBrinotia)
                        cmd.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                        cmd.Parameters.AddWithValue("@CDORT", ordineProduzione.NumeroOrdine & "")
                        cmd.ExecuteNonQuery()

                        sql = "UPDATE ortr2a5l"
                        sql &= " SET DUTTE=" & dataInizioPrevista
                        sql &= " WHERE ORDIT=?"
                        sql &= " AND CDORT=?"
                        cmd = New Data.Odbc.OdbcCommand(sql, objCnBrinotia, objTrnBrinotia)
                        cmd.Parameters.AddWithValue("@ORDIT", Login.AliasAzienda & "")
                        cmd.Parameters.AddWithValue("@CDORT", ordineProduzione.NumeroOrdine & "")
                        cmd.ExecuteNonQuery()
                    End If

                    ' The second database is committed first. The variable is set to Nothing so
                    ' the catch block will not roll back a committed transaction.
                    objTrnBrinotia.Commit()
                    objTrnBrinotia = Nothing
                    objCnBrinotia.Close()
                End If
            End If

            ' Clearing objTrn after the commit keeps the catch block from calling Rollback on a
            ' finished transaction.
            objTrn.Commit()
            objTrn = Nothing
            objCn.Close()
            objCnIntegra.Close()
            GeneraWindowRilasciaOrdine("")
        Catch ex As Exception
            ' Only transactions that are still open (non-Nothing) are rolled back.
            If objTrn IsNot Nothing Then objTrn.Rollback()
            If objTrnBrinotia IsNot Nothing Then objTrnBrinotia.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Each connection is closed only if it is still open. This includes the
            ' second-database connection, which stays Closed when the sync is skipped.
            If objCn.State <> Data.ConnectionState.Closed Then objCn.Close()
            If objCnBrinotia.State <> Data.ConnectionState.Closed Then objCnBrinotia.Close()
            If objCnIntegra.State <> Data.ConnectionState.Closed Then objCnIntegra.Close()
        End Try
    End Sub
End Class
