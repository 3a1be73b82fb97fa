' Reverses and records payments on dt_scad due-date rows. EliminaTestataPagamento undoes a
' payment: it may delete the linked accounting entry and removes the dt_scad_pag detail rows and
' the dt_scad_pagh header. It then resets or recomputes the PAGAMENTO flag and TOTALEPAGATO of
' each due date the payment touched. PagaScadenza only opens connections and passes them, in a
' fixed argument order, to a further overload that does the payment work. In both pairs, the
' overload that takes a connection and transaction never commits or rolls back, so the caller owns
' the transaction outcome.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWXmlDocument


Imports System.Web.Security
Imports System.Collections.Specialized


Partial Public Class FunzioniScadenziari


#Region "Funzioni di pagamento"

    ''' <summary>
    ''' Opens its own connection and transaction and delegates to the overload below. It commits
    ''' only when that overload returns True, and otherwise rolls back, so a partial deletion is
    ''' never kept.
    ''' </summary>
    Public Function EliminaTestataPagamento(ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The overload swallows its own exceptions and returns False, so this check turns that
            ' result back into an exception that reaches the rollback in the Catch.
            If EliminaTestataPagamento(DBData, DBDataTran, Chiave, EliminaRegContabilita) = False Then
                Throw New Exception("er_EliminaTestataPagamento_" & Chiave)
            End If

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            ' State 0 is ConnectionState.Closed, so this closes the connection only when the Try
            ' exited before reaching its own Close.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Works inside the caller's transaction and only returns False on error, without rolling back,
    ''' so the caller must roll back. The rows to repair are read first, then the payment records
    ''' are deleted, then each due date is re-flagged from the payments that remain.
    ''' </summary>
    Public Function EliminaTestataPagamento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean

        Try
            Dim FuncContab As New FunzioniContabilita(Login)
            Dim Testata = RecuperaTestataPagamento(DBData, DBDataTran, Chiave)

            ' A Chiave of 0 or less on the returned header is treated as "payment not found".
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataPagamento_" & Chiave)
            End If

            If EliminaRegContabilita = True Then
                If Testata.KRegCont > 0 Then
                    If FuncContab.EliminaRegistrazione(DBData, DBDataTran, Testata.KRegCont, True, False, False, False, False, True, False, False, False) = False Then
                        Throw New Exception("er_EliminaRegistrazionePagamento_" & Chiave)
                    End If
                End If
            End If

            ' When the payment belongs to an effetto, every due date of that effetto is reloaded.
            ' Otherwise only the due dates linked to this payment through dt_scad_pag are
            ' reloaded, restricted to rows with an empty STATO and a DITTA that is empty or equal
            ' to the current company.
            Dim ChiaveEffetto = PrelevaEffettoDaTestataPagamento(DBData, DBDataTran, Chiave)

            Dim Where As String = ""
            If ChiaveEffetto.Chiave > 0 Then
                Where &= " WHERE CHIAVEEFFETTO=" & ChiaveEffetto.Chiave
            Else
                Where &= " WHERE CHIAVE IN "
                Where &= " (SELECT DISTINCT CHIAVESCADENZA FROM dt_scad_pag WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Where &= " AND CHIAVEPAGAMENTO=" & Chiave & ")"
            End If

            Dim Sql As String = " SELECT *  FROM dt_scad " & Where

            Dim CmdDati As New OdbcCommand(Sql, DBData, DBDataTran)
            ' The ? placeholder exists only in the subquery branch, so the company parameter must
            ' be added only when there is no effetto.
            If ChiaveEffetto.Chiave <= 0 Then
                CmdDati.Parameters.AddWithValue("@DITTA", Login.Azienda)
            End If
            ' This SELECT must run before the dt_scad_pag delete below, because the subquery finds
            ' the due dates through those rows.
            Dim DatDati As New OdbcDataAdapter(CmdDati)
            Dim Dati As New DataTable
            DatDati.Fill(Dati)


            Dim DeleteKey As New StringCollection
            DeleteKey.Add("CHIAVEPAGAMENTO=" & Chiave)
            ' Zero deleted detail rows is accepted, since a header may have no details. The header
            ' delete below must remove at least one row, or the whole operation fails.
            If (Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_pag", DeleteKey, True)) < 0 Then
                Throw New Exception("er_DeleteRecord_dt_scad_pag_CHIAVEPAGAMENTO_" & Chiave)
            End If

            DeleteKey = New StringCollection
            DeleteKey.Add("CHIAVE=" & Chiave)
            If (Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_pagh", DeleteKey, True)) <= 0 Then
                Throw New Exception("er_DeleteRecord_dt_scad_pagh" & Chiave)
            End If

            ' Saves the effetto again with its own fetched values, except that 0 is passed in two
            ' argument positions.
            If ChiaveEffetto.Chiave > 0 Then
                If Not ModificaEffetto(DBData, DBDataTran, ChiaveEffetto.Chiave, 0, ChiaveEffetto.DataDoc, ChiaveEffetto.NumeroDoc, ChiaveEffetto.Cliente, ChiaveEffetto.Valuta, ChiaveEffetto.Importo, ChiaveEffetto.BancaAppoggio, ChiaveEffetto.BancaCliente, ChiaveEffetto.DataScadenza, 0, ChiaveEffetto.Nota, ChiaveEffetto.PortafoglioRiba) Then
                    Throw New Exception("er_ModificaEffetto_" & ChiaveEffetto.Chiave)
                End If
            End If


            ' Each due date is re-flagged by type. Every UPDATE must affect a row, or the loop
            ' throws and the caller rolls back everything.
            For Each Riga As Data.DataRow In Dati.Rows


                ' Rows with CAUSALECONT "AN" never trigger AggiornaPagamentoFattura. An unpaid
                ' ("N") "AN" row is removed entirely through EliminaScadenze instead of being
                ' updated.
                If Riga("CAUSALECONT") = "AN" Then
                    If Riga("PAGAMENTO") = "N" Then
                        If EliminaScadenze(DBData, DBDataTran, Riga("CHIAVE"), Riga("TIPOSCADENZIARIO"), False) = False Then
                            Throw New Exception("ER_EliminaScadenze_" & Riga("CHIAVE"))
                        End If
                    ElseIf Riga("CHIAVEEFFETTO") > 0 Then
                        Sql = "UPDATE dt_scad SET"
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        Sql = Sql & " PAGAMENTO='Z', TOTALEPAGATO=0 WHERE CHIAVE=" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If
                    Else
                        ' The sum runs after this payment's dt_scad_pag rows were deleted, so it
                        ' covers only the other payments still on this due date. If none remain,
                        ' SUM returns DBNull and the total stays 0.
                        Dim SqlImp As String = "SELECT SUM(VALOREPAGATO) FROM dt_scad_pag WHERE CHIAVESCADENZA =" & Riga("CHIAVE")
                        Dim CmdImp As New Odbc.OdbcCommand(SqlImp, DBData, DBDataTran)
                        Dim ImpPagato As Object = CmdImp.ExecuteScalar()
                        Dim ValoreTemp As Decimal = 0.0
                        If ImpPagato IsNot System.DBNull.Value Then
                            ValoreTemp = Decimal.Parse(ImpPagato)
                        End If
                        Sql = "UPDATE dt_scad SET "
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        ' With nothing left paid, the row returns to 'N', unless it carries an
                        ' IMPABBUONO, in which case it stays 'Z'. Example: remaining payments of
                        ' 30.5 and 20 with no IMPABBUONO give 'Z' and TOTALEPAGATO=50.5.
                        If ValoreTemp = 0 Then
                            If Riga("IMPABBUONO") <> 0 Then
                                Sql &= " PAGAMENTO='Z',"
                            Else
                                Sql &= " PAGAMENTO='N',"
                            End If
                            Sql &= " TOTALEPAGATO=0 "
                        Else
                            ' The total is written as an SQL literal. Replacing the comma makes a
                            ' comma-decimal culture's "50,5" into "50.5".
                            Sql &= " PAGAMENTO='Z', TOTALEPAGATO=" & Math.Round(ValoreTemp, 6).ToString.Replace(",", ".")
                        End If
                        Sql &= " WHERE CHIAVE =" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If
                    End If
                Else
                    ' A due date that is in a CHIAVEDISTINTA is set to 'I'. The checks run in this
                    ' order, so a distinta wins over an effetto, and an effetto wins over a
                    ' KANTBON.
                    If Riga("CHIAVEDISTINTA") > 0 Then
                        Sql = "UPDATE dt_scad SET"
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        Sql = Sql & " PAGAMENTO='I', TOTALEPAGATO=0 WHERE CHIAVE=" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If

                    ElseIf Riga("CHIAVEEFFETTO") > 0 Then
                        Sql = "UPDATE dt_scad SET"
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        Sql = Sql & " PAGAMENTO='Z', TOTALEPAGATO=0 WHERE CHIAVE=" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If

                    ElseIf Riga("KANTBON") > 0 Then
                        Sql = "UPDATE dt_scad SET"
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        Sql = Sql & " PAGAMENTO='Z', TOTALEPAGATO=0 WHERE CHIAVE=" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If

                        ' After the due date is cleared, the linked KANTBON record is also
                        ' returned to the Nessuno state, inside the same transaction.
                        If ImpostaStatoAntBon(DBData, DBDataTran, Riga("KANTBON"), FunzioniScadenziari.StatoAntBon.Nessuno) = False Then
                            Throw New Exception("er_ImpostaStatoAntBon_" & Riga("KANTBON"))
                        End If


                    Else
                        ' Same recomputation as in the "AN" branch: the remaining payments decide
                        ' between 'Z' with their rounded sum, 'Z' with 0 when an IMPABBUONO
                        ' exists, and 'N'.
                        Dim SqlImp As String = "SELECT SUM(VALOREPAGATO) FROM dt_scad_pag WHERE CHIAVESCADENZA =" & Riga("CHIAVE")
                        Dim CmdImp As New Odbc.OdbcCommand(SqlImp, DBData, DBDataTran)
                        Dim ImpPagato As Object = CmdImp.ExecuteScalar()
                        Dim ValoreTemp As Decimal = 0.0
                        If ImpPagato IsNot System.DBNull.Value Then
                            ValoreTemp = Decimal.Parse(ImpPagato)
                        End If
                        Sql = "UPDATE dt_scad SET"
                        Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                        Sql &= " PWUTENTE=?,"
                        Sql &= " PWPROGRAMMA=?,"
                        If ValoreTemp = 0 Then
                            If Riga("IMPABBUONO") <> 0 Then
                                Sql &= " PAGAMENTO='Z',"
                            Else
                                Sql &= " PAGAMENTO='N',"
                            End If
                            Sql &= " TOTALEPAGATO=0 "
                        Else
                            Sql &= " PAGAMENTO='Z', TOTALEPAGATO=" & Math.Round(ValoreTemp, 6).ToString.Replace(",", ".")
                        End If
                        Sql &= " WHERE CHIAVE =" & Riga("CHIAVE")
                        CmdDati = New OdbcCommand(Sql, DBData, DBDataTran)
                        CmdDati.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
                        CmdDati.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
                        If CmdDati.ExecuteNonQuery <= 0 Then
                            Throw New Exception("er_update")
                        End If
                    End If

                    ' Whichever branch ran above, a linked invoice has its payment status
                    ' refreshed after the due date is updated.
                    If Riga("CHIAVEFATTURA") > 0 Then
                        If AggiornaPagamentoFattura(DBData, DBDataTran, Riga("CHIAVEFATTURA"), True, Riga("TIPOSCADENZIARIO")) = False Then
                            Throw New Exception("er_AggiornaPagamentoFattura_" & Riga("CHIAVEFATTURA"))
                        End If
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Opens two connections to the company database. DBdataScad carries the transaction and DBdata
    ''' has none.
    ''' </summary>
    Public Function PagaScadenza(ByVal ChiaveScadenza As Integer, ByVal PagaInteramente As Boolean, ByVal ImportoPagato As Decimal, ByRef ChiavePagamento As Integer, ByVal DataPagamento As Integer, ByVal DataRegistrazione As Integer, ByVal BancaAppoggio As String, ByVal Cambio As Decimal, Optional ByVal ForzaValoreOltre As Boolean = False, Optional ByVal Provenienza As String = "") As Boolean


        Dim DBdata As New odbc.OdbcConnection
        Dim DBdataScad As New odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataScad.ConnectionString = Login.DBAziendaString
            DBdataScad.Open()

            DBdataTran = DBdataScad.BeginTransaction


            ' The transacted connection goes in the first position and the non-transacted one in
            ' the third. Swapping them would put the transaction on the wrong connection.
            If PagaScadenza(DBdataScad, DBdataTran, DBdata, ChiaveScadenza, PagaInteramente, ImportoPagato, ChiavePagamento, DataPagamento, DataRegistrazione, BancaAppoggio, Cambio, ForzaValoreOltre, Provenienza) = False Then
                Throw New Exception("er_PagaScadenze")
            End If

            ' Only statements on DBdataScad are committed here. Anything done through DBdata is
            ' outside this transaction.
            DBdataTran.Commit()

            DBdataScad.Close()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
            If DBdataScad.State <> 0 Then
                DBdataScad.Close()
            End If

        End Try


    End Function


    ''' <summary>
    ''' Used when the caller already holds a connection and transaction. This method opens only the
    ''' extra non-transacted connection the inner overload needs, and it never commits or rolls back
    ''' the caller's transaction.
    ''' </summary>
    Public Function PagaScadenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScadenza As Integer, ByVal PagaInteramente As Boolean, ByVal ImportoPagato As Decimal, ByRef ChiavePagamento As Integer, ByVal DataPagamento As Integer, ByVal DataRegistrazione As Integer, ByVal BancaAppoggio As String, ByVal Cambio As Decimal, Optional ByVal ForzaValoreOltre As Boolean = False, Optional ByVal Provenienza As String = "") As Boolean


        Dim DBdataScad As New odbc.OdbcConnection

        Try


            DBdataScad.ConnectionString = Login.DBAziendaString
            DBdataScad.Open()


            ' The caller's transacted connection keeps the first position. The newly opened
            ' DBdataScad fills the third, non-transacted slot.
            If PagaScadenza(DBdata, DBdataTran, DBdataScad, ChiaveScadenza, PagaInteramente, ImportoPagato, ChiavePagamento, DataPagamento, DataRegistrazione, BancaAppoggio, Cambio, ForzaValoreOltre, Provenienza) = False Then
                Throw New Exception("er_PagaScadenze")
            End If


            DBdataScad.Close()


            Return True
        Catch ex As Exception
            ' Returns False without touching DBdataTran, so the caller must roll back its own
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally

            If DBdataScad.State <> 0 Then
                DBdataScad.Close()
            End If

        End Try


    End Function

#End Region


End Class
