' Reads, inserts and updates the per-row cost record of sale delivery notes in
' dt_ddtven_rows_cost, lists the note keys waiting to be sent to a carrier, checks whether a
' customer code still has notes not closed for invoicing, sets the INVIATOFLUSSO flag and maps an
' ADR row. Most operations come as overloads: a version without a connection opens one from
' Login.DBAziendaString (plus a transaction for writes), delegates to the
' connection-and-transaction version, then commits or rolls back and closes in Finally. A
' connection-only version passes Nothing as the transaction. Errors are logged with
' Utility.LogRecord and Login.Utente and turned into Nothing, False or an empty string instead of
' being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.SqlClient

Partial Public Class FunzioniDDTVendita


    ''' <summary>
    ''' Copies the named columns of the reader's current row into a new costiDDTVenRow, so the
    ''' caller must already have called Read. A missing column, or a value that cannot be converted
    ''' to its field's type, is logged and gives Nothing instead of a partly filled row.
    ''' </summary>
    Private Function RiempiStrutturacostiDDTVenRow(ByRef DBRead As OdbcDataReader) As costiDDTVenRow
        Try
            Dim ret As New costiDDTVenRow
            With ret
                .ChiaveRigaDDT = DBRead("CHIAVERIGADDT")
                .ChiaveDDT = DBRead("CHIAVEDDT")
                .CoArticolo = DBRead("COARTICOLO")
                .CoTrasporto = DBRead("COTRASPORTO")
                .CoServizi = DBRead("COSERVIZI")
                .CoAdditivi = DBRead("COADDITIVI")
                .CoAgg1 = DBRead("COAGG1")
                .CoAgg2 = DBRead("COAGG2")
                .CoAgg3 = DBRead("COAGG3")
                .CoTot = DBRead("COTOT")
                .RiTrasporto = DBRead("RITRASPORTO")
                .RiServizi = DBRead("RISERVIZI")
                .RiAgg1 = DBRead("RIAGG1")
                .RiAgg2 = DBRead("RIAGG2")
                .RiAgg3 = DBRead("RIAGG3")
                .Forzature = DBRead("FORZATURE")
            End With
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read on a private connection with no transaction. A failure to open the
    ''' connection also comes back as Nothing.
    ''' </summary>
    Public Function RecuperaCostiDDTVenRow(ByVal ChiaveRigaDDT As Integer) As costiDDTVenRow
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command without a transaction.
            Dim Appo As costiDDTVenRow = RecuperaCostiDDTVenRow(DBDati, Nothing, ChiaveRigaDDT)
            DBDati.Close()
            Return Appo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on any path where an exception skipped the Close in the Try
            ' block.
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection. The connection is left open for them to
    ''' close.
    ''' </summary>
    Public Function RecuperaCostiDDTVenRow(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer) As costiDDTVenRow
        Try
            Return RecuperaCostiDDTVenRow(DBdata, Nothing, ChiaveRigaDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ret starts as an empty costiDDTVenRow, so a key with no matching row returns an empty
    ''' object, not Nothing. Nothing is returned only when something throws. If several rows
    ''' matched, the loop would keep the last one.
    ''' </summary>
    Public Function RecuperaCostiDDTVenRow(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As costiDDTVenRow
        Try
            Dim ret As New costiDDTVenRow
            Dim strSQL As String = "SELECT * FROM dt_ddtven_rows_cost WHERE CHIAVERIGADDT=" & ChiaveRigaDDT

            Dim DBCommand As OdbcCommand = Nothing
            ' When the caller has a pending transaction on this connection, the command must be
            ' given that transaction or ADO.NET refuses to execute it.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            Dim DBRead As OdbcDataReader = DBCommand.ExecuteReader
            While DBRead.Read
                ret = RiempiStrutturacostiDDTVenRow(DBRead)
            End While
            DBRead.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert in its own transaction. The transaction is committed only when the inner
    ''' overload reports success, which requires exactly one inserted row.
    ''' </summary>
    Public Function inserisciCostiDDTVenRow(ByVal chiaveRigaDDT As Integer, ByVal chiaveDDT As Integer, ByVal CoArticolo As Decimal,
                                            ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal,
                                            ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal,
                                            ByVal CoAgg3 As Decimal, ByVal RiTrasporto As Decimal, ByVal RiServizi As Decimal,
                                            ByVal RiAgg1 As Decimal, ByVal RiAgg2 As Decimal, ByVal RiAgg3 As Decimal, ByVal Forzature As ProfittiForzati) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction
            ' The inner overload logs and returns False instead of throwing. This line turns False
            ' into an exception so the shared Catch rolls back, which means the failure is logged
            ' twice.
            If inserisciCostiDDTVenRow(dbData, dbDataTran, chiaveRigaDDT, chiaveDDT, CoArticolo, CoTrasporto, CoServizi, CoAdditivi, CoAgg1, CoAgg2, CoAgg3, RiTrasporto, RiServizi, RiAgg1, RiAgg2, RiAgg3, Forzature) = False Then Throw New Exception("er_inserisciCostiDDTVenRow_" & chiaveRigaDDT)
            dbDataTran.Commit()
            dbData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' dbDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one cost row inside the caller's transaction without committing. The audit columns
    ''' are filled from Login: INUSE 0, USERINUSE the session id, PRGINUSE and PWPROGRAMMA the tab
    ''' application, PWDATA the server timestamp, PWUTENTE the user, DITTA the company and STATO
    ''' empty.
    ''' </summary>
    Public Function inserisciCostiDDTVenRow(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction,
                                               ByVal chiaveRigaDDT As Integer, ByVal chiaveDDT As Integer, ByVal CoArticolo As Decimal, ByVal CoTrasporto As Decimal,
                                               ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal, ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal, ByVal CoAgg3 As Decimal, ByVal RiTrasporto As Decimal,
                                               ByVal RiServizi As Decimal, ByVal RiAgg1 As Decimal, ByVal RiAgg2 As Decimal, ByVal RiAgg3 As Decimal, ByVal Forzature As ProfittiForzati) As Boolean
        Try
            ' The total is never passed in and is always the sum of the seven Co parts, with the
            ' Ri values left out. For example, CoArticolo 10, CoTrasporto 2.5, CoServizi 1 and the
            ' rest 0 give CoTot 13.5.
            Dim CoTot As Decimal = CoArticolo + CoTrasporto + CoServizi + CoAdditivi + CoAgg1 + CoAgg2 + CoAgg3
            Dim sSQL As String = "INSERT INTO dt_ddtven_rows_cost (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL += "CHIAVERIGADDT,CHIAVEDDT,COARTICOLO,COTRASPORTO,COSERVIZI,COADDITIVI,COAGG1,COAGG2,COAGG3,COTOT,"
            sSQL += "RITRASPORTO,RISERVIZI,RIAGG1,RIAGG2,RIAGG3,FORZATURE)"
            sSQL += " VALUES(0,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            sSQL += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL += "'" & Login.Azienda & "','',"
            sSQL += chiaveRigaDDT & ","
            sSQL += chiaveDDT & ","
            ' Each amount is rounded to 6 decimals, and a culture decimal comma is swapped for a
            ' dot so the SQL literal parses. Under an Italian culture, 1.2345678 becomes
            ' "1,234568" and then "1.234568". Decimal Math.Round defaults to banker's rounding, so
            ' 0.0000005 rounds to 0.
            sSQL += Math.Round(CoArticolo, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoTrasporto, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoServizi, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoAdditivi, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoAgg1, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoAgg2, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoAgg3, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(CoTot, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(RiTrasporto, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(RiServizi, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(RiAgg1, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(RiAgg2, 6).ToString.Replace(",", ".") & ","
            sSQL += Math.Round(RiAgg3, 6).ToString.Replace(",", ".") & ","
            ' CStr of an enum in VB yields its underlying number, so FORZATURE stores the numeric
            ' ProfittiForzati value.
            sSQL += CStr(Forzature)
            sSQL += ")"

            Dim cmd As New OdbcCommand(sSQL, dbData, dbDataTran)
            ' Any affected-row count other than one becomes an error, so the standalone overload
            ' rolls back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_Insert_dt_ddtven_rows_cost_" & chiaveRigaDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update in its own transaction. It mirrors the insert wrapper, including the
    ''' double logging when the inner overload returns False.
    ''' </summary>
    Public Function modificaCostiDDTVenRow(ByVal chiaveRigaDDT As Integer, ByVal CoArticolo As Decimal,
                                           ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal,
                                           ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal,
                                           ByVal CoAgg3 As Decimal, ByVal RiTrasporto As Decimal, ByVal RiServizi As Decimal,
                                           ByVal RiAgg1 As Decimal, ByVal RiAgg2 As Decimal, ByVal RiAgg3 As Decimal,
                                           ByVal Forzature As ProfittiForzati) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction
            If modificaCostiDDTVenRow(dbData, dbDataTran, chiaveRigaDDT, CoArticolo, CoTrasporto, CoServizi, CoAdditivi, CoAgg1, CoAgg2, CoAgg3, RiTrasporto, RiServizi, RiAgg1, RiAgg2, RiAgg3, Forzature) = False Then
                Throw New Exception("er_modficaCostiDDTVenRow_" & chiaveRigaDDT)
            Else
                dbDataTran.Commit()
                dbData.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every amount of the cost row for chiaveRigaDDT and refreshes PWDATA, PWUTENTE and
    ''' PWPROGRAMMA. CHIAVEDDT, DITTA, STATO and the in-use columns are left as they were. COTOT is
    ''' recomputed from the parts as on insert, so the stored total keeps following its components.
    ''' </summary>
    Public Function modificaCostiDDTVenRow(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal chiaveRigaDDT As Integer, ByVal CoArticolo As Decimal,
                                           ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal,
                                           ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal,
                                           ByVal CoAgg3 As Decimal, ByVal RiTrasporto As Decimal, ByVal RiServizi As Decimal,
                                           ByVal RiAgg1 As Decimal, ByVal RiAgg2 As Decimal, ByVal RiAgg3 As Decimal,
                                           ByVal Forzature As ProfittiForzati) As Boolean
        Try
            Dim CoTot As Decimal = CoArticolo + CoTrasporto + CoServizi + CoAdditivi + CoAgg1 + CoAgg2 + CoAgg3
            Dim sSQL As String = "UPDATE dt_ddtven_rows_cost"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL += " COARTICOLO=" & Math.Round(CoArticolo, 6).ToString.Replace(",", ".") & ","
            sSQL += " COTRASPORTO=" & Math.Round(CoTrasporto, 6).ToString.Replace(",", ".") & ","
            sSQL += " COSERVIZI=" & Math.Round(CoServizi, 6).ToString.Replace(",", ".") & ","
            sSQL += " COAGG1=" & Math.Round(CoAgg1, 6).ToString.Replace(",", ".") & ","
            sSQL += " COAGG2=" & Math.Round(CoAgg2, 6).ToString.Replace(",", ".") & ","
            sSQL += " COAGG3=" & Math.Round(CoAgg3, 6).ToString.Replace(",", ".") & ","
            sSQL += " COADDITIVI=" & Math.Round(CoAdditivi, 6).ToString.Replace(",", ".") & ","
            sSQL += " COTOT=" & Math.Round(CoTot, 6).ToString.Replace(",", ".") & ","
            sSQL += " RITRASPORTO=" & Math.Round(RiTrasporto, 6).ToString.Replace(",", ".") & ","
            sSQL += " RISERVIZI=" & Math.Round(RiServizi, 6).ToString.Replace(",", ".") & ","
            sSQL += " RIAGG1=" & Math.Round(RiAgg1, 6).ToString.Replace(",", ".") & ","
            sSQL += " RIAGG2=" & Math.Round(RiAgg2, 6).ToString.Replace(",", ".") & ","
            sSQL += " RIAGG3=" & Math.Round(RiAgg3, 6).ToString.Replace(",", ".") & ","
            ' Concatenating the enum also writes its numeric value, matching what the insert
            ' stores.
            sSQL += " FORZATURE=" & Forzature
            sSQL += " WHERE CHIAVERIGADDT=" & chiaveRigaDDT
            Dim cmd As New OdbcCommand(sSQL, dbData, dbDataTran)
            ' Zero matching rows counts as a failure, so this update never creates a missing cost
            ' row and an insert must come first.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_ddtven_rows_cost_" & chiaveRigaDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The result is a comma-separated list of CHIAVE values. An empty string means no match or a
    ''' failure in this wrapper. Nothing can also arrive here when the three-argument overload
    ''' fails, and it is passed through unchanged.
    ''' </summary>
    Public Function RecuperaDDTInCoda(ByVal CodVettore As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Appo As String = RecuperaDDTInCoda(DBData, CodVettore)
            DBData.Close()
            Return Appo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaDDTInCoda(ByRef DBData As OdbcConnection, ByVal CodVettore As String) As String
        Try
            Return RecuperaDDTInCoda(DBData, Nothing, CodVettore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Selects heads that belong to the current company or to no company, have an empty STATO, are
    ''' not yet sent to the carrier, belong to the given carrier and have a causale enabled by
    ''' RecuperaCausaliVenPerInvioVettAuto.
    ''' </summary>
    Public Function RecuperaDDTInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodVettore As String) As String
        Try
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim lstStrCausali As String = FunzioniAnagrafiche.RecuperaCausaliVenPerInvioVettAuto(DBData, DBDataTran)
            Dim strSQL As String = "SELECT * FROM dt_ddtven_head " &
                        "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            strSQL += " AND INVIATODOCVETTORE = 0 AND VETTORE = ?"
            ' The causali arrive as one comma-separated string and become a quoted IN list: "A,B"
            ' gives IN ('A','B'). An empty list gives IN (''), which matches only an empty
            ' causale. Spaces after commas are kept inside the quotes.
            strSQL += " AND CAUSALE IN ('" + Trim(lstStrCausali).Replace(",", "','") + "')"

            Dim DBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' ODBC binds ? markers by position and ignores the parameter name, so this must stay
            ' the only parameter, or parameters must be added in marker order.
            DBCommand.Parameters.AddWithValue("@VETTORE", Trim(CodVettore))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            Dim Righe As IEnumerator = DBDataTable.Rows.GetEnumerator
            Dim ret As String = ""
            While Righe.MoveNext
                ' Builds the list with a trailing comma, for example "12,15,20,".
                ret &= Righe.Current("CHIAVE") & ","
            End While
            ' VB converts the "," argument to a Char, giving "12,15,20". With no rows ret stays
            ' "".
            If ret.EndsWith(",") Then ret = ret.TrimEnd(",")
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True means at least one matching head is still open for invoicing. False is also returned on
    ''' any error, so False does not prove that none exist.
    ''' </summary>
    Public Function ControllaPresenzaDDTApertiDaElemento(ByVal CodiceElemento As String, ByVal FiltraClienteFatturazione As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Appo As Boolean = ControllaPresenzaDDTApertiDaElemento(DBData, Nothing, CodiceElemento, FiltraClienteFatturazione)
            DBData.Close()
            Return Appo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ControllaPresenzaDDTApertiDaElemento(ByRef DBData As OdbcConnection, ByVal CodiceElemento As String, ByVal FiltraClienteFatturazione As Boolean) As Boolean
        Try
            Return ControllaPresenzaDDTApertiDaElemento(DBData, Nothing, CodiceElemento, FiltraClienteFatturazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ControllaPresenzaDDTApertiDaElemento(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal FiltraClienteFatturazione As Boolean) As Boolean
        Dim DBComand As OdbcCommand
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_ddtven_head"
            sSQL += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The parenthesis opened here is closed before the invoicing condition, which keeps
            ' the optional OR grouped apart from the AND filters.
            sSQL += " AND (INTESTATARIO = ?"
            If FiltraClienteFatturazione Then
                sSQL += " OR CLIENTEFATTURAZIONE = ?"
            End If
            ' Under SQL three-valued logic, a head whose AVANZAMENTOFATTURAZIONE is NULL fails the
            ' <> 'C' test and is not counted.
            sSQL += ") AND AVANZAMENTOFATTURAZIONE <> 'C'"
            If DBDataTran IsNot Nothing Then
                DBComand = New OdbcCommand(sSQL, DBdata, DBDataTran)
            Else
                DBComand = New OdbcCommand(sSQL, DBdata)
            End If
            ' A Nothing code becomes an empty string. The second parameter is added only when the
            ' OR clause was written, so the parameters always match the ? markers in number and
            ' order.
            DBComand.Parameters.AddWithValue("@INTESTATARIO", If(CodiceElemento, ""))
            If FiltraClienteFatturazione Then
                DBComand.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", If(CodiceElemento, ""))
            End If
            ' ExecuteScalar returns an Object, and the comparison with 0 relies on VB late-bound
            ' conversion of the COUNT result.
            If DBComand.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears INVIATOFLUSSO on one head in its own transaction, committing only when the
    ''' inner overload succeeds.
    ''' </summary>
    Public Function SettaFlagInviatoDocFlusso(ByVal KDDT As Integer, ByVal NewStato As Boolean) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction
            If SettaFlagInviatoDocFlusso(dbData, dbDataTran, KDDT, NewStato) = False Then
                Throw New Exception("er_SettaFlagInviatoDocFlusso")
            Else
                dbDataTran.Commit()
                dbData.Close()
                Return True
            End If
        Catch ex As Exception
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The filter CHIAVE=KDDT goes to Utility.SetFlag as a where list. Any return value other than
    ''' 1 is treated as failure, which makes the standalone overload roll back.
    ''' </summary>
    Public Function SettaFlagInviatoDocFlusso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KDDT As Integer, ByVal NewStato As Boolean) As Boolean
        Try
            Dim LstWhere As New Collections.Specialized.StringCollection
            LstWhere.Add("CHIAVE=" & KDDT)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NewStato, "INVIATOFLUSSO", LstWhere) <> 1 Then
                Throw New Exception("er_SetFlag")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the current DataRow of an enumerator over table rows, so MoveNext must already have
    ''' returned True. Columns are taken by name through late binding, and any error is logged and
    ''' gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaAdr(RigheDati As IEnumerator) As RigaAdr
        Try

            Dim ret As New RigaAdr

            With ret
                .KDDT = RigheDati.Current("KDDT")
                .CodONU = RigheDati.Current("CODONU")
                .CategAdr = RigheDati.Current("CATEGADR")
                .QtaTot = RigheDati.Current("QTATOT")
                .RiskTot = RigheDati.Current("RISKTOT")
                .UtilizzoADR = RigheDati.Current("UTILIZZOADR")
                .UMTecnica = RigheDati.Current("UMTECNICA")
                .QtaTecnica = RigheDati.Current("QTATECNICA")
            End With

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function




End Class
