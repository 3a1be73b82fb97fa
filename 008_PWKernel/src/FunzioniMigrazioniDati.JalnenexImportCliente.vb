' Imports one customer from the V_WELDAREL_Clienti view on the source connection into an_enti on
' the target connection, inside the caller's transaction. The method reads every view row for the
' requested customer and branch. For each row it writes the head record under the bare customer
' code, once per call. If the row has a branch, it also writes a branch record under
' "customer.branch". Each record is added through JALNENEX_ImportCliente_Inserisci or updated
' through JALNENEX_ImportCliente_Modifica, depending on whether the code already exists. All rows
' share the same mapping tables.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports TelnoVan

Partial Public Class FunzioniMigrazioniDati

    ' Def variab

    Public Function JALNENEX_ImportCliente(ByRef DBSqlServer As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ChiaveTask As Integer, CodiceTask As String, HashNazioni As Collections.Hashtable, CodClie As String, CodSede As String) As Boolean

        ' Any exception ends the whole import and returns False. Rows already written stay in
        ' DBDataTran, which this method never commits or rolls back, so the caller decides their
        ' fate.
        Try

            'Recupero Info Azienda
            If HashNazioni Is Nothing Then
                ' HashNazioni is passed ByVal, so a table loaded here lives only for this call and
                ' is reloaded on every call that passes Nothing.
                HashNazioni = JALNENEX_RecuperaInfoSincronizzazione(DBDataRead, ChiaveTask, CodiceTask, Login.Azienda)
            End If

            Dim Cmd As OdbcCommand = Nothing
            Dim Sql As String = ""

            ' These collections are created once per call and passed to every helper invocation,
            ' so mappings built for one row are visible when later rows are written.
            Dim HashMappingCliente As New Hashtable, HashMappingIndirizzoCorrispondenza As New Hashtable
            Dim ListaMappingCliente As New ArrayList, ListaClientiSuDB As New ArrayList

            Dim Importati As Integer = 0

            ' With an empty or null CodSede the filter becomes "CodiceSede IS NULL OR CodiceSede =
            ' ''". Customer C01 with no branch therefore matches both NULL and blank branch rows,
            ' while CodSede "02" matches only branch 02. ODBC binds '?' by position, so the
            ' parameter order must follow the placeholders.
            Sql = "SELECT * FROM V_WELDAREL_Clienti WHERE CodiceCliente = ? AND (" & If(If(CodSede, "").Trim = "", "CodiceSede IS NULL OR ", "") & "CodiceSede = ?)"
            Dim DataAdap As New OdbcDataAdapter(Sql, DBSqlServer)
            DataAdap.SelectCommand.Parameters.AddWithValue("@CodiceCliente", If(CodClie, ""))
            DataAdap.SelectCommand.Parameters.AddWithValue("@CodiceSede", If(CodSede, ""))
            Dim DT As New DataTable()
            DataAdap.Fill(DT)

            Dim NumRighe As Integer = DT.Rows.Count
            ' Reading from the filled in-memory table leaves DBSqlServer free for the per-row
            ' queries issued inside the loop.
            Dim LocalDr As IDataReader = DT.CreateDataReader

            Dim ListaClientiDaImportare As New Specialized.StringCollection()
            While LocalDr.Read()

                ' Concatenating with "" turns DBNull into an empty string before trimming.
                Dim CodiceSedeScrittura As String = (LocalDr("CodiceSede") & "").trim
                Dim CodiceClienteScrittura As String = (LocalDr("CodiceCliente") & "").trim
                Dim CodiceClienteConSede As String = CodiceClienteScrittura
                If If(CodiceSedeScrittura, "").Trim() <> "" Then
                    ' For example, customer "C01" with branch "02" becomes "C01.02", which is the
                    ' key used for the branch record in an_enti.
                    CodiceClienteConSede &= "." & CodiceSedeScrittura
                End If

                If If(CodiceClienteConSede, "").Trim() <> "" Then

                    Dim Cmd4 As OdbcCommand = Nothing

                    Dim Count As Object = Nothing

                    ' The head record is handled only for the first row of each customer code in
                    ' this call, even when several branch rows follow.
                    If Not ListaClientiSuDB.Contains((LocalDr("CodiceCliente") & "").trim) Then

                        ' A row whose DITTA is NULL or blank counts as existing for every company,
                        ' so it is updated rather than duplicated.
                        Sql = "SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=? AND TIPO='CLIENTE'  "
                        ' The command must join DBDataTran to run on the connection that holds the
                        ' open transaction.
                        Cmd4 = New OdbcCommand(Sql, DBData, DBDataTran)
                        Cmd4.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
                        Cmd4.Parameters.AddWithValue("@Codice", If(CodiceClienteScrittura, "").Trim)
                        Count = Cmd4.ExecuteScalar()

                        If Count Is Nothing OrElse Count Is DBNull.Value Then

                            ' TOP 1 with no ORDER BY feeds a single view row to the head write,
                            ' and the query does not fix which one.
                            Sql = "SELECT TOP 1 *  FROM V_WELDAREL_Clienti  WHERE CodiceCliente=?"
                            Dim Cmd5 As New OdbcCommand(Sql, DBSqlServer)
                            Cmd5.Parameters.AddWithValue("@CodiceCliente", (LocalDr("CodiceCliente") & "").trim)
                            Dim Adapter2 = New OdbcDataAdapter(Cmd5)
                            Dim DT2 = New DataTable()
                            Adapter2.Fill(DT2)
                            'Emetto result
                            Dim DR2 As IDataReader = DT2.CreateDataReader()

                            While DR2.Read()
                                ' For the head write the flag is True and both code arguments are
                                ' the bare customer code. A False return is turned into an
                                ' exception so the Catch block reports it.
                                If JALNENEX_ImportCliente_Inserisci(DBSqlServer, DBData, DBDataTran, DR2, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, HashMappingCliente, HashMappingIndirizzoCorrispondenza, True, CodiceClienteScrittura, CodiceClienteScrittura, ListaMappingCliente) = False Then
                                    Throw New Exception("er_JALNENEX_ImportCliente_Inserisci_" & CodiceClienteScrittura)
                                End If
                            End While


                            DR2.Close()

                        Else

                            Sql = "SELECT TOP 1 * FROM V_WELDAREL_Clienti  WHERE CodiceCliente=?"
                            Dim Cmd5 As New OdbcCommand(Sql, DBSqlServer)
                            Cmd5.Parameters.AddWithValue("@CodiceCliente", (LocalDr("CodiceCliente") & "").trim)
                            Dim Adapter2 = New OdbcDataAdapter(Cmd5)
                            Dim DT2 = New DataTable()
                            Adapter2.Fill(DT2)
                            'Emetto result
                            Dim DR2 As IDataReader = DT2.CreateDataReader()

                            While DR2.Read()
                                ' This is the same call shape as the insert branch, but existing
                                ' head records go through the modify routine.
                                If JALNENEX_ImportCliente_Modifica(DBSqlServer, DBData, DBDataTran, DR2, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, HashMappingCliente, HashMappingIndirizzoCorrispondenza, True, CodiceClienteScrittura, CodiceClienteScrittura, ListaMappingCliente) = False Then
                                    Throw New Exception("er_JALNENEX_ImportCliente_Modifica_" & CodiceClienteScrittura)
                                End If
                            End While
                            DR2.Close()


                        End If

                        ' The code is marked only after its head write succeeds, since a failure
                        ' throws before reaching this point.
                        ListaClientiSuDB.Add((LocalDr("CodiceCliente") & "").trim)

                    End If

                    ' Second lookup, by the branch key. Rows without a branch are written only
                    ' as the head record above.
                    If CodiceSedeScrittura <> "" Then
                    Sql = "SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=? AND TIPO='CLIENTE'  "
                    Cmd4 = New OdbcCommand(Sql, DBData, DBDataTran)
                    Cmd4.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
                    ' The lookup uses the composite "customer.branch" code, so the branch
                    ' existence check is independent of the head check above.
                    Cmd4.Parameters.AddWithValue("@Codice", If(CodiceClienteConSede, "").Trim)
                    Count = Cmd4.ExecuteScalar()
                    If Count Is Nothing OrElse Count Is DBNull.Value Then

                        ' There is no TOP 1 here, so every view row with this customer and branch
                        ' pair is passed to the helper in turn.
                        Sql = "SELECT *  FROM V_WELDAREL_Clienti  WHERE CodiceCliente=? AND CodiceSede=?"
                        Dim Cmd5 As New OdbcCommand(Sql, DBSqlServer)
                        Cmd5.Parameters.AddWithValue("@CodiceCliente", (LocalDr("CodiceCliente") & "").trim)
                        Cmd5.Parameters.AddWithValue("@CodiceSede", (LocalDr("CodiceSede") & "").trim)
                        Dim Adapter2 = New OdbcDataAdapter(Cmd5)
                        Dim DT2 = New DataTable()
                        Adapter2.Fill(DT2)
                        'Emetto result
                        Dim DR2 As IDataReader = DT2.CreateDataReader()

                        While DR2.Read()
                            ' For branch writes the flag is False, the first code is the bare
                            ' customer code and the second is the composite code.
                            If JALNENEX_ImportCliente_Inserisci(DBSqlServer, DBData, DBDataTran, DR2, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, HashMappingCliente, HashMappingIndirizzoCorrispondenza, False, CodiceClienteScrittura, CodiceClienteConSede, ListaMappingCliente) = False Then
                                Throw New Exception("er_er_JALNENEX_ImportCliente_Inserisci_" & CodiceClienteConSede)
                            End If
                        End While

                        DR2.Close()

                    Else

                        Sql = "SELECT *  FROM V_WELDAREL_Clienti  WHERE CodiceCliente=? AND CodiceSede=?"
                        Dim Cmd5 As New OdbcCommand(Sql, DBSqlServer)
                        Cmd5.Parameters.AddWithValue("@CodiceCliente", (LocalDr("CodiceCliente") & "").trim)
                        Cmd5.Parameters.AddWithValue("@CodiceSede", (LocalDr("CodiceSede") & "").trim)
                        Dim Adapter2 = New OdbcDataAdapter(Cmd5)
                        Dim DT2 = New DataTable()
                        Adapter2.Fill(DT2)
                        'Emetto result
                        Dim DR2 As IDataReader = DT2.CreateDataReader()

                        While DR2.Read()
                            ' Existing branch records are sent to the modify routine with the same
                            ' False flag and composite code.
                            If JALNENEX_ImportCliente_Modifica(DBSqlServer, DBData, DBDataTran, DR2, DBDataRead, ChiaveTask, CodiceTask, HashNazioni, HashMappingCliente, HashMappingIndirizzoCorrispondenza, False, CodiceClienteScrittura, CodiceClienteConSede, ListaMappingCliente) = False Then
                                Throw New Exception("er_JALNENEX_ImportCliente_Modifica_" & CodiceClienteConSede)
                            End If
                        End While
                        DR2.Close()

                    End If
                    End If


                End If

            End While

            LocalDr.Close()

            ' True means every matching row completed its head and, where present, its branch
            ' write.
            Return True

        Catch ex As Exception

            ' The error is logged under CodiceTask before returning.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            ' When ChiaveTask is 0 the method waits for console input before returning, so that
            ' run mode blocks until a key is pressed.
            If ChiaveTask = 0 Then
                Console.ReadLine()
            End If

            Return False

        End Try

    End Function

End Class
