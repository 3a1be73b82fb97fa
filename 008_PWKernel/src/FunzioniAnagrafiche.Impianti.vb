' Reads production-plant data from the company database over ODBC: plants enabled for MES, the
' employees authorised on a plant, and the automation settings stored per plant and task in
' dt_prz_imp_conf. Most lookups come as a chain of overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction, and the
' first two end up in the last, which builds the SQL and runs it. Every query keeps only rows
' whose DITTA is empty or the current company and whose STATO is empty. Failures are logged
' through Utility.LogRecord and turned into Nothing, "" or TipoTask.Error rather than thrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Runs the plant query on the caller's open connection outside any transaction. A Nothing
    ''' result means the query failed.
    ''' </summary>
    Public Function RecuperaListaImpiantiMES(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaImpiantiMES(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one entry per active plant row of the current company (or with no company) that has
    ''' ABILITAMES = 1. An empty list means no rows matched; Nothing means an exception was logged.
    ''' </summary>
    Public Function RecuperaListaImpiantiMES(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim StringaSql As String = ""
            StringaSql = StringaSql & "SELECT * FROM an_prz_impianti"
            StringaSql = StringaSql & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA ='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')" & " AND ABILITAMES = 1"
            Dim Comando As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires the command to
            ' carry that transaction. Passing Nothing is only valid when no transaction is open.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StringaSql, DBData)
            Else
                Comando = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If
            Dim MyDA As New OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim mySequence As IEnumerator = MyDT.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            ' Each row is passed to RiempiStrutturaImpiantoProduzione as the enumerator itself,
            ' already positioned by MoveNext, so the mapper reads the row through Current.
            While mySequence.MoveNext
                Risultato.Add(RiempiStrutturaImpiantoProduzione(mySequence))
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens and owns a dedicated connection for a single lookup. The Finally block closes it on
    ''' every exit path, including the early return from Catch.
    ''' </summary>
    Public Function RecuperaListaDipendentiAutorizzatiImpianto(CodiceImpianto As String) As List(Of String)

        ' prima aprol la connessione
        Dim DbConnection As New Odbc.OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            Dim Result As List(Of String) = RecuperaListaDipendentiAutorizzatiImpianto(DbConnection, Nothing, CodiceImpianto)
            If Result Is Nothing Then
                ' Rethrowing here lets the log record carry the plant code as well as whatever the
                ' inner call logged. The method still returns Nothing to the caller.
                Throw New Exception("er_RecuperaListaDipendentiAutorizzatiImpianto_" & CodiceImpianto)
            End If
            DbConnection.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Chiudo comunque la connessione
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction. The caller keeps ownership and must close
    ''' it.
    ''' </summary>
    Public Function RecuperaListaDipendentiAutorizzatiImpianto(ByRef DBData As OdbcConnection, CodiceImpianto As String) As List(Of String)

        Try
            Return RecuperaListaDipendentiAutorizzatiImpianto(DBData, Nothing, CodiceImpianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works in two steps. The plant record is loaded first to get its department, and then
    ''' employees are selected whose REPARTOPROD equals that department. The result holds employee
    ''' codes only.
    ''' </summary>
    Public Function RecuperaListaDipendentiAutorizzatiImpianto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceImpianto As String) As List(Of String)
        Try
            Dim StrutturaImpianto As ImpiantoProduzione = RecuperaImpiantoProduzione(DBData, DBDataTran, CodiceImpianto)
            ' A blank or missing Codice on the returned plant is taken to mean the plant was not
            ' found. The method then aborts with Nothing instead of querying employees.
            If (If(StrutturaImpianto.Codice, "").Trim = "") Then
                Throw New Exception("er_RecuperaImpiantoProduzione_" & CodiceImpianto)
            End If

            ' A plant with no Reparto is searched as '' and matches only employees whose
            ' REPARTOPROD is an empty string, not those where it is NULL. The department value is
            ' escaped through ValidateString before it is concatenated.
            Dim StringaSQL As String = "SELECT CODICE FROM an_hr_dipendenti WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND REPARTOPROD = '" & Utility.ValidateString(If(StrutturaImpianto.Reparto, ""), TelnoVan.TelnoVan.MatchType.SQL) & "'"
            Dim ListaDipendenti As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StringaSQL, Nothing)
            ' Utility.GetIEnumerator returning Nothing is treated as a query failure, so the SQL
            ' text is logged through the exception message.
            If ListaDipendenti Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & StringaSQL)
            End If

            Dim Result As New List(Of String)
            Do While ListaDipendenti.MoveNext
                ' CStr fails on a NULL CODICE. That exception discards the whole list, and the
                ' method returns Nothing.
                Result.Add(CStr(ListaDipendenti.Current.Item("CODICE")))
            Loop
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Funzioni private per gestione configurazioni impianto"
    ''' <summary>
    ''' Maps an enum value to the task code stored in CODICETASK. The names mostly match, but
    ''' Fanuc_CNC maps to "Fanuc_CNCReader", and ConvertCodiceTaskToTipoTask maps that code back, so
    ''' the round trip holds.
    ''' </summary>
    Public Shared Function ConvertTipoTaskToCodiceTask(ByVal Tipo As FunzioniAnagrafiche.TipoTask) As String
        Try
            Dim Result As String = ""
            Select Case Tipo
                Case TipoTask.Lomb_TCPRobot
                    Result = "Lomb_TCPRobot"
                Case TipoTask.Cyvinor_Carriponte
                    Result = "Cyvinor_Carriponte"
                Case TipoTask.Fanuc_CNC
                    Result = "Fanuc_CNCReader"
                Case TipoTask.Risatti_Collaudo
                    Result = "Risatti_Collaudo"
                Case TipoTask.Cemb_Bilanciatrice
                    Result = "Cemb_Bilanciatrice"
                Case TipoTask.Rexroth_Avvitatore
                    Result = "Rexroth_Avvitatore"
                Case TipoTask.Risatti_MotorTester
                    Result = "Risatti_MotorTester"
                Case TipoTask.Risatti_EOLCheck
                    Result = "Risatti_EOLCheck"
                Case Else
                    Result = ""
            End Select

            ' Unmapped values, including TipoTask.Nothing and TipoTask.Error, produce an exception
            ' that is caught just below. The caller receives "" and nothing is logged.
            If If(Result, "").Trim = "" Then
                Throw New Exception("er_TipoNonValido_" & CInt(Tipo))
            Else
                Return Result
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces. For example, " fanuc_cncreader " becomes
    ''' "FANUC_CNCREADER" and returns TipoTask.Fanuc_CNC, while an unknown or Nothing code returns
    ''' TipoTask.Nothing.
    ''' </summary>
    Public Shared Function ConvertCodiceTaskToTipoTask(ByVal Codice As String) As FunzioniAnagrafiche.TipoTask
        Try
            Dim Result As TipoTask = TipoTask.[Nothing]
            Select Case If(Codice, "").Trim().ToUpper
                Case "LOMB_TCPROBOT"
                    Result = TipoTask.Lomb_TCPRobot
                Case "CYVINOR_CARRIPONTE"
                    Result = TipoTask.Cyvinor_Carriponte
                Case "FANUC_CNCREADER"
                    Result = TipoTask.Fanuc_CNC
                Case "RISATTI_COLLAUDO"
                    Result = TipoTask.Risatti_Collaudo
                Case "CEMB_BILANCIATRICE"
                    Result = TipoTask.Cemb_Bilanciatrice
                Case "REXROTH_AVVITATORE"
                    Result = TipoTask.Rexroth_Avvitatore
                Case "RISATTI_MOTORTESTER"
                    Result = TipoTask.Risatti_MotorTester
                Case "RISATTI_EOLCHECK"
                    Result = TipoTask.Risatti_EOLCheck
                Case Else
                    Result = TipoTask.[Nothing]
            End Select

            Return Result

        Catch ex As Exception
            ' TipoTask.Error is returned only when an exception is raised. Unknown codes are not
            ' errors here.
            Return TipoTask.[Error]
        End Try
    End Function

    ''' <summary>
    ''' Copies the columns of the row the enumerator is positioned on into a new ConfigImpiantoAuto,
    ''' relying on implicit conversion to each member's type. If a column value cannot be converted,
    ''' the exception is logged and Nothing is returned in place of a configuration.
    ''' </summary>
    Private Function RiempiStrutturaConfigImpiantoAuto(ByVal RigheDati As IEnumerator) As FunzioniAnagrafiche.ConfigImpiantoAuto
        Try
            Dim result As New ConfigImpiantoAuto With {
                .CodiceTask = RigheDati.Current("CODICETASK"),
                .CodiceImpianto = RigheDati.Current("CODICEIMPIANTO"),
                .IP = RigheDati.Current("IP"),
                .Porta = RigheDati.Current("PORTA"),
                .IP2 = RigheDati.Current("IP2"),
                .Porta2 = RigheDati.Current("PORTA2"),
                .PercorsoCartella = RigheDati.Current("PERCORSOCARTELLA"),
                .LanciaXComando = RigheDati.Current("LANCIAXCOMANDO"),
                .DisabilitaComandi = RigheDati.Current("DISABILITACOMANDI"),
                .DisabilitaCoda = RigheDati.Current("DISABILITACODA"),
                .Username = RigheDati.Current("USERNAME"),
                .Password = RigheDati.Current("PASSWORD")
            }
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs with its own short-lived connection and no transaction. It returns the same result as
    ''' the transaction-aware overload.
    ''' </summary>
    Public Function RecuperaConfigImpiantoAuto(CodiceTask As String, CodiceImpianto As String) As ConfigImpiantoAuto
        ' prima aprol la connessione
        Dim DbConnection As New Odbc.OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            Dim Result As ConfigImpiantoAuto = RecuperaConfigImpiantoAuto(DbConnection, Nothing, CodiceTask, CodiceImpianto)
            DbConnection.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Chiudo comunque la connessione
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function
    Public Function RecuperaConfigImpiantoAuto(ByRef DBData As OdbcConnection, CodiceTask As String, CodiceImpianto As String) As ConfigImpiantoAuto
        Try
            Return RecuperaConfigImpiantoAuto(DBData, Nothing, CodiceTask, CodiceImpianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the configuration for one task on one plant, with both codes trimmed and escaped.
    ''' If several rows match, only the last one read is kept. If none match, an empty new
    ''' ConfigImpiantoAuto is returned, so Nothing signals only a logged error.
    ''' </summary>
    Public Function RecuperaConfigImpiantoAuto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceTask As String, CodiceImpianto As String) As ConfigImpiantoAuto
        Try
            Dim StringaSql As String = "SELECT * FROM dt_prz_imp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StringaSql = StringaSql & " AND CODICETASK = '" & Utility.ValidateString(If(CodiceTask, "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            StringaSql = StringaSql & " AND CODICEIMPIANTO = '" & Utility.ValidateString(If(CodiceImpianto, "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StringaSql, DBData)
            Else
                Comando = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If
            Dim MyDA As New OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim mySequence As IEnumerator = MyDT.Rows.GetEnumerator
            Dim Risultato As New ConfigImpiantoAuto
            While mySequence.MoveNext
                ' Each pass overwrites the previous result. With rows R1 and R2 the method returns
                ' R2's values, or Nothing if R2 failed to map.
                Risultato = RiempiStrutturaConfigImpiantoAuto(mySequence)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaConfigImpiantoAutoDaImpianto(CodiceImpianto As String) As ConfigImpiantoAuto
        ' prima aprol la connessione
        Dim DbConnection As New Odbc.OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            Dim Result As ConfigImpiantoAuto = RecuperaConfigImpiantoAutoDaImpianto(DbConnection, Nothing, CodiceImpianto)
            DbConnection.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Chiudo comunque la connessione
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function
    Public Function RecuperaConfigImpiantoAutoDaImpianto(ByRef DBData As OdbcConnection, CodiceImpianto As String) As ConfigImpiantoAuto
        Try
            Return RecuperaConfigImpiantoAutoDaImpianto(DBData, Nothing, CodiceImpianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as the task-and-plant lookup, but the task code is not filtered. A plant with
    ''' configurations for two tasks yields whichever row is read last.
    ''' </summary>
    Public Function RecuperaConfigImpiantoAutoDaImpianto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceImpianto As String) As ConfigImpiantoAuto
        Try
            Dim StringaSql As String = "SELECT * FROM dt_prz_imp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StringaSql = StringaSql & " AND CODICEIMPIANTO = '" & Utility.ValidateString(If(CodiceImpianto, "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StringaSql, DBData)
            Else
                Comando = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If
            Dim MyDA As New OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim mySequence As IEnumerator = MyDT.Rows.GetEnumerator
            Dim Risultato As New ConfigImpiantoAuto
            While mySequence.MoveNext
                Risultato = RiempiStrutturaConfigImpiantoAuto(mySequence)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the enum to its code before querying. An unmapped type becomes "", and the query
    ''' then looks for rows with an empty CODICETASK.
    ''' </summary>
    Public Function RecuperaListaConfigImpiantoAuto(Tipo As TipoTask) As ArrayList
        ' prima aprol la connessione
        Dim DbConnection As New Odbc.OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            Dim CodiceTask As String = ConvertTipoTaskToCodiceTask(Tipo)
            Dim Result As ArrayList = RecuperaListaConfigImpiantoAuto(DbConnection, Nothing, CodiceTask)
            DbConnection.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Chiudo comunque la connessione
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction, after the same enum-to-code conversion.
    ''' </summary>
    Public Function RecuperaListaConfigImpiantoAuto(ByRef DBData As OdbcConnection, Tipo As TipoTask) As ArrayList
        Try
            Dim CodiceTask As String = ConvertTipoTaskToCodiceTask(Tipo)
            Return RecuperaListaConfigImpiantoAuto(DBData, Nothing, CodiceTask)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only translates the enum and forwards to the string-based overload with the same connection
    ''' and transaction.
    ''' </summary>
    Public Function RecuperaListaConfigImpiantoAuto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Tipo As TipoTask) As ArrayList
        Try
            Dim CodiceTask As String = ConvertTipoTaskToCodiceTask(Tipo)
            Return RecuperaListaConfigImpiantoAuto(DBData, DBDataTran, CodiceTask)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers that already hold the task code as a string. It opens and closes its own
    ''' connection.
    ''' </summary>
    Public Function RecuperaListaConfigImpiantoAuto(CodiceTask As String) As ArrayList
        ' prima aprol la connessione
        Dim DbConnection As New Odbc.OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            Dim Result As ArrayList = RecuperaListaConfigImpiantoAuto(DbConnection, Nothing, CodiceTask)
            DbConnection.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Chiudo comunque la connessione
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaConfigImpiantoAuto(ByRef DBData As OdbcConnection, CodiceTask As String) As ArrayList
        Try
            Return RecuperaListaConfigImpiantoAuto(DBData, Nothing, CodiceTask)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every configuration, across all plants, stored for one task code of the current
    ''' company. An empty list means none exist.
    ''' </summary>
    Public Function RecuperaListaConfigImpiantoAuto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceTask As String) As ArrayList
        Try
            Dim StringaSql As String = "SELECT * FROM dt_prz_imp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StringaSql = StringaSql & " AND CODICETASK = '" & Utility.ValidateString(If(CodiceTask, "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StringaSql, DBData)
            Else
                Comando = New OdbcCommand(StringaSql, DBData, DBDataTran)
            End If
            Dim MyDA As New OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim mySequence As IEnumerator = MyDT.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            While mySequence.MoveNext
                ' A row that fails to map adds Nothing to the list, so consumers should expect
                ' Nothing entries.
                Risultato.Add(RiempiStrutturaConfigImpiantoAuto(mySequence))
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert inside a transaction on a dedicated connection. The work is committed only
    ''' when the connection-and-transaction overload of InserisciConfigImpiantoAuto reports success.
    ''' </summary>
    Public Function InserisciConfigImpiantoAuto(CodiceImpianto As String, Tipo As TipoTask, IP As String, Porta As Integer, IP2 As String, Porta2 As Integer, Cartella As String, LanciaXComando As Boolean, DisabilitaComandi As Boolean, DisabilitaCoda As Boolean, Username As String, Password As String) As Boolean
        Dim DbConnection As New Odbc.OdbcConnection
        Dim DbTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            DbTransaction = DbConnection.BeginTransaction
            ' A False result is turned into an exception so that the Catch block logs it and rolls
            ' back the same way as any other failure.
            If InserisciConfigImpiantoAuto(DbConnection, DbTransaction, CodiceImpianto, Tipo, IP, Porta, IP2, Porta2, Cartella, LanciaXComando, DisabilitaComandi, DisabilitaCoda, Username, Password) = False Then
                Throw New Exception("er_InserisciConfigImpiantoAuto")
            Else
                DbTransaction.Commit()
                DbConnection.Close()
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DbTransaction stays Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back. The rollback must run before Finally closes the connection.
            If DbTransaction IsNot Nothing Then
                DbTransaction.Rollback()
            End If
            Return False
        Finally
            If DbConnection.State <> ConnectionState.Closed Then
                DbConnection.Close()
            End If
        End Try
    End Function
#End Region

End Class
