' Keeps sales order data in step with the database: it updates header fields of dt_ordven_head
' (delivery block, preparation, flow-sent flag) and reads and writes per-row cost and performance
' records in dt_ordven_rows_cost and dt_ordven_rows_perf. Each write comes as a pair: a wrapper
' that opens a connection from Login.DBaziendaString, begins a transaction, calls the overload
' taking that connection and transaction, and commits, or rolls back if an error is raised. The
' inner overloads run on the caller's connection, so several writes can share one transaction.
' Errors are logged through Utility.LogRecord and reported as False or Nothing instead of being
' rethrown.
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Use this overload only when no transaction is already open; callers that already hold one
    ''' must call the overload below, or the change would be committed apart from their other
    ''' writes.
    ''' </summary>
    Public Function ImpostaBloccoConsegneOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal BlkConsegne As TelnoVan.TelnoVan.TipoBloccoMov, ByVal NotaBlk As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            ' Turning the inner False into an exception sends control to the Catch block, so the
            ' transaction is rolled back and the method returns False instead of committing a
            ' partial change.
            If ImpostaBloccoConsegneOrdineVendita(DBData, DbDataTrans, ChiaveOrdine, BlkConsegne, NotaBlk) = False Then Throw New Exception("er_ImpostaBloccoConsegneOrdineVendita_" & ChiaveOrdine)
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DbDataTrans is still Nothing when Open or BeginTransaction failed, so the rollback
            ' is skipped in that case.
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, including after the early Return, so the connection is closed
            ' even when Close was never reached.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the delivery block and its note on one order header, together with audit columns. ODBC
    ''' binds the ? markers by position and ignores the parameter names, so values must be added in
    ''' the order the markers appear: user first, then program.
    ''' </summary>
    Public Function ImpostaBloccoConsegneOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal BlkConsegne As TelnoVan.TelnoVan.TipoBloccoMov, ByVal NotaBlk As String) As Boolean
        Try
            Dim comando As String
            comando = "UPDATE dt_ordven_head SET"
            comando = comando & " PWDATA=CURRENT_TIMESTAMP,"
            comando = comando & " PWUTENTE=?,"
            comando = comando & " PWPROGRAMMA=?,"
            ' Concatenating the enum gives its numeric value, so the column stores the number, not
            ' the member name.
            comando = comando & " BLKCONSEGNE=" & BlkConsegne & ","
            ' The note passes through Utility.ValidateString before it is placed inside the
            ' quotes.
            comando = comando & " NOTABLK='" & Utility.ValidateString(NotaBlk, 4) & "'"
            comando = comando & " WHERE CHIAVE=" & ChiaveOrdine
            Dim DBCmd As New Odbc.OdbcCommand(comando, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Exactly one row must change: an unknown key (0 rows) or a duplicated key (2 or more)
            ' both count as failure and roll back the caller's transaction.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ImpostaBloccoConsegneOrdineVendita_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaPreparazioneOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            ' Same open, begin, commit or roll back pattern as the delivery block wrapper.
            If ModificaPreparazioneOrdineVendita(DBData, DbDataTrans, ChiaveOrdine, Utente, Data) = False Then Throw New Exception("er_ModificaPreparazioneOrdineVendita")
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records who prepared the order and when, and clears STAMPATO on every call, whatever its
    ''' previous value. Three markers are bound in order: audit user, program, then preparing user.
    ''' </summary>
    Public Function ModificaPreparazioneOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Try
            Dim comando As String
            comando = "UPDATE dt_ordven_head SET"
            comando = comando & " PWDATA=CURRENT_TIMESTAMP,"
            comando = comando & " PWUTENTE=?,"
            comando = comando & " PWPROGRAMMA=?,"
            comando = comando & " STAMPATO='false',"
            comando = comando & " PREPARATOUSER=?,"
            ' Data is an Integer written as a bare numeric literal, so it needs no quoting or date
            ' formatting.
            comando = comando & " PREPARATODATA=" & Data
            comando = comando & " WHERE CHIAVE=" & ChiaveOrdine
            Dim DBCmd As New Odbc.OdbcCommand(comando, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' A Nothing user is stored as an empty string.
            DBCmd.Parameters.AddWithValue("@PREPARATOUSER", If(Utente, ""))
            ' Failure if the key matches no row or more than one row.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPreparazioneOrdineVendita_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Setta Flag Inviato Documento Flusso
    Public Function SettaFlagInviatoDocFlusso(ByVal KOrdine As Integer, ByVal NewStato As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            ' Same wrapper pattern; the flag change is committed on its own transaction.
            If SettaFlagInviatoDocFlusso(DBData, DbDataTrans, KOrdine, NewStato) = False Then Throw New Exception("er_SettaFlagInviatoDocFlusso")
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'Setta Flag Inviato Documento Flusso
    Public Function SettaFlagInviatoDocFlusso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KOrdine As Integer, ByVal NewStato As Boolean) As Boolean
        ' Builds a single WHERE condition on the order key and hands the update of INVIATOFLUSSO
        ' to Utility.SetFlag on the caller's connection and transaction.
        Try
            Dim listWhere As New Collections.Specialized.StringCollection
            'where chiave
            listWhere.Add("CHIAVE=" & KOrdine)
            'setto flag 
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_head", NewStato, "INVIATOFLUSSO", listWhere) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'restituisce i costi dell'ordine
    Private Function RiempiStrutturacostiOrdVenRow(ByRef DBRead As Odbc.OdbcDataReader) As costiOrdVenRow
        ' Copies the current reader row into a new costiOrdVenRow. Values are assigned straight
        ' from the reader, so a column value that cannot convert to its field raises an error
        ' here, which is logged, and the method returns Nothing.
        Try
            Dim appoggio As New costiOrdVenRow
            appoggio.ChiaveRigaOrd = DBRead("CHIAVERIGAORD")
            appoggio.ChiaveOrdine = DBRead("CHIAVEORDINE")
            appoggio.CoArticolo = DBRead("COARTICOLO")
            appoggio.CoTrasporto = DBRead("COTRASPORTO")
            appoggio.CoServizi = DBRead("COSERVIZI")
            appoggio.CoAdditivi = DBRead("COADDITIVI")
            appoggio.CoAgg1 = DBRead("COAGG1")
            appoggio.CoAgg2 = DBRead("COAGG2")
            appoggio.CoAgg3 = DBRead("COAGG3")
            ' The total is read as stored, not recomputed from the other cost columns.
            appoggio.CoTot = DBRead("COTOT")
            appoggio.Forzature = DBRead("FORZATURE")
            Return appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only, so no transaction is started; the connection is opened only for this one query.
    ''' </summary>
    Public Function RecuperaCostiOrdVenRow(ByVal ChiaveRigaOrd As Integer) As costiOrdVenRow
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            ' Passing Nothing as the transaction makes the inner overload build its command
            ' without one.
            Dim appoggio As costiOrdVenRow = RecuperaCostiOrdVenRow(DBData, Nothing, ChiaveRigaOrd)
            DBData.Close()
            Return appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaCostiOrdVenRow(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOrd As Integer) As costiOrdVenRow
        Try
            Return RecuperaCostiOrdVenRow(DBdata, Nothing, ChiaveRigaOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the cost record of one order row. With no matching row it returns a new, empty
    ''' costiOrdVenRow, not Nothing; Nothing means a query or mapping error.
    ''' </summary>
    Public Function RecuperaCostiOrdVenRow(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrd As Integer) As costiOrdVenRow

        Try
            Dim Appoggio As New costiOrdVenRow
            Dim comando As String
            comando = "SELECT * FROM dt_ordven_rows_cost WHERE CHIAVERIGAORD=" & ChiaveRigaOrd
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            ' ADO.NET refuses to run a command on a connection with a pending local transaction
            ' unless the command is given that transaction, so both cases are built separately.
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(comando, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(comando, DBdata, DBdataTran)
            End If
            Dim DBReader As Odbc.OdbcDataReader = DBCmd.ExecuteReader()
            ' Each row read overwrites the previous result, so if several rows match, the last one
            ' read is returned.
            While DBReader.Read()
                Appoggio = RiempiStrutturacostiOrdVenRow(DBReader)
            End While
            ' The reader is closed before returning so the shared connection can run further
            ' commands.
            DBReader.Close()
            Return Appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first two arguments are passed on as the inner overload's row key and order key.
    ''' </summary>
    Public Function inserisciCostiOrdVenRow(ByVal chiaveRigaDDT As Integer, ByVal chiaveDDT As Integer, ByVal CoArticolo As Decimal, ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal, ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal, ByVal CoAgg3 As Decimal, ByVal Forzature As TelnoVan.TelnoVan.ProfittiForzati) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            If inserisciCostiOrdVenRow(DBData, DbDataTrans, chiaveRigaDDT, chiaveDDT, CoArticolo, CoTrasporto, CoServizi, CoAdditivi, CoAgg1, CoAgg2, CoAgg3, Forzature) = False Then Throw New Exception("er_inserisciCostiDDTVenRow_" & chiaveRigaDDT)
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Here the error is logged before the rollback; the end result is the same as in the
            ' other wrappers.
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one cost record for an order row, with the total computed here rather than supplied
    ''' by the caller.
    ''' </summary>
    Public Function inserisciCostiOrdVenRow(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal chiaveRigaOrd As Integer, ByVal chiaveOrdine As Integer, ByVal CoArticolo As Decimal, ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal, ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal, ByVal CoAgg3 As Decimal, ByVal Forzature As TelnoVan.TelnoVan.ProfittiForzati) As Boolean
        Try
            ' The sum is taken before rounding, so the stored total can differ from the sum of the
            ' stored parts: 1.0000004 + 1.0000004 gives 2.0000008, stored as 2.000001, while each
            ' part is stored as 1.000000.
            Dim CoTot As Decimal = CoArticolo + CoTrasporto + CoServizi + CoAdditivi + CoAgg1 + CoAgg2 + CoAgg3
            'inserisco in dt_ordven_rows_cost
            Dim comando As String
            comando = "INSERT INTO dt_ordven_rows_cost (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            comando += "CHIAVERIGAORD,CHIAVEORDINE,COARTICOLO,COTRASPORTO,COSERVIZI,COADDITIVI,COAGG1,COAGG2,COAGG3,COTOT,FORZATURE)"
            ' VALUES order: INUSE 0, USERINUSE ?, PRGINUSE ?, PWDATA CURRENT_TIMESTAMP, PWUTENTE
            ' ?, PWPROGRAMMA ?, DITTA ?, STATO empty. The parameters at the end are added in this
            ' same marker order.
            comando += " VALUES(0,?,?,"
            comando += "CURRENT_TIMESTAMP,?,?,"
            comando += "?,'',"
            comando += chiaveRigaOrd & ","
            comando += chiaveOrdine & ","
            ' Math.Round uses banker's rounding to six places. ToString follows the current
            ' culture, so under a comma-decimal culture 12.5 prints as "12,5"; the Replace turns
            ' it into the SQL form "12.5".
            comando += Math.Round(CoArticolo, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoTrasporto, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoServizi, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoAdditivi, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoAgg1, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoAgg2, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoAgg3, 6).ToString.Replace(",", ".") & ","
            comando += Math.Round(CoTot, 6).ToString.Replace(",", ".") & ","
            ' The enum goes in as its numeric value.
            comando += Forzature & ")"

            Dim DBCmd As New Odbc.OdbcCommand(comando, dbData, dbDataTran)
            ' USERINUSE gets the session ID, while PRGINUSE and PWPROGRAMMA both get the current
            ' tab application.
            DBCmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            DBCmd.Parameters.AddWithValue("@PRGINUSE", Login.ApplicazioneDelTab)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            ' The insert must add exactly one row, otherwise the caller rolls back.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_Insert_dt_ordven_rows_cost_" & chiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function modificaCostiOrdVenRow(ByVal chiaveRigaOrd As Integer, ByVal CoArticolo As Decimal, ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal, ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal, ByVal CoAgg3 As Decimal, ByVal Forzature As TelnoVan.TelnoVan.ProfittiForzati) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            ' Same wrapper pattern as the insert, keyed only by the order row.
            If modificaCostiOrdVenRow(DBData, DbDataTrans, chiaveRigaOrd, CoArticolo, CoTrasporto, CoServizi, CoAdditivi, CoAgg1, CoAgg2, CoAgg3, Forzature) = False Then Throw New Exception("er_modficaCostiDDTVenRow_" & chiaveRigaOrd)
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every cost column of an existing record and recomputes COTOT exactly as the
    ''' insert does. Only PWUTENTE is bound as a parameter; PWPROGRAMMA and CHIAVEORDINE are left
    ''' unchanged.
    ''' </summary>
    Public Function modificaCostiOrdVenRow(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal chiaveRigaOrd As Integer, ByVal CoArticolo As Decimal, ByVal CoTrasporto As Decimal, ByVal CoServizi As Decimal, ByVal CoAdditivi As Decimal, ByVal CoAgg1 As Decimal, ByVal CoAgg2 As Decimal, ByVal CoAgg3 As Decimal, ByVal Forzature As TelnoVan.TelnoVan.ProfittiForzati) As Boolean
        Try
            Dim CoTot As Decimal = CoArticolo + CoTrasporto + CoServizi + CoAdditivi + CoAgg1 + CoAgg2 + CoAgg3
            Dim comando As String
            comando = "UPDATE dt_ordven_rows_cost"
            comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            comando &= " PWUTENTE=?,"
            comando &= " COARTICOLO=" & Math.Round(CoArticolo, 6).ToString.Replace(",", ".") & ","
            comando &= " COTRASPORTO=" & Math.Round(CoTrasporto, 6).ToString.Replace(",", ".") & ","
            comando &= " COSERVIZI=" & Math.Round(CoServizi, 6).ToString.Replace(",", ".") & ","
            comando &= " COAGG1=" & Math.Round(CoAgg1, 6).ToString.Replace(",", ".") & ","
            comando &= " COAGG2=" & Math.Round(CoAgg2, 6).ToString.Replace(",", ".") & ","
            comando &= " COAGG3=" & Math.Round(CoAgg3, 6).ToString.Replace(",", ".") & ","
            comando &= " COADDITIVI=" & Math.Round(CoAdditivi, 6).ToString.Replace(",", ".") & ","
            ' Same rounding gap as on insert: the total is rounded from the unrounded sum.
            comando &= " COTOT=" & Math.Round(CoTot, 6).ToString.Replace(",", ".") & ","
            comando &= " FORZATURE = " & Forzature
            ' Requires an existing cost record: a row key with no record updates 0 rows and the
            ' method fails, so records are created through inserisciCostiOrdVenRow first.
            comando &= " WHERE CHIAVERIGAORD=" & chiaveRigaOrd

            Dim DBCmd As New Odbc.OdbcCommand(comando, dbData, dbDataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            ' Zero or several matching rows both count as failure.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_ordven_rows_cost_" & chiaveRigaOrd)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    'restituisce le performance dell'ordine 
    Private Function RiempiStrutturaperformanceOrdVenRow(ByRef DBRead As Odbc.OdbcDataReader) As performanceOrdVenRow
        ' Copies the current reader row into a performanceOrdVenRow. As with the cost mapper, a
        ' value that cannot convert is logged and the method returns Nothing.
        Try
            Dim appoggio As New performanceOrdVenRow
            appoggio.ChiaveRigaOrd = DBRead("CHIAVERIGAORD")
            appoggio.ChiaveOrdine = DBRead("CHIAVEORDINE")
            appoggio.dtSAro = DBRead("DTSARO")
            appoggio.dtSAov = DBRead("DTSAOV")
            appoggio.qtSAit = DBRead("QTSAIT")
            appoggio.qtSAl1 = DBRead("QTSAL1")
            appoggio.qtSAl2 = DBRead("QTSAL2")
            appoggio.qtRKit = DBRead("QTRKIT")
            appoggio.qtRKl1 = DBRead("QTRKL1")
            appoggio.qtRKl2 = DBRead("QTRKL2")
            appoggio.noRKit = DBRead("NORKIT")
            appoggio.noRKl1 = DBRead("NORKL1")
            appoggio.noRKl2 = DBRead("NORKL2")
            appoggio.qtPKit = DBRead("QTPKIT")
            appoggio.qtPKl1 = DBRead("QTPKL1")
            appoggio.qtPKl2 = DBRead("QTPKL2")
            appoggio.noPKit = DBRead("NOPKIT")
            appoggio.noPKl1 = DBRead("NOPKL1")
            appoggio.noPKl2 = DBRead("NOPKL2")
            appoggio.DTS1RO = DBRead("DTS1RO")
            appoggio.DTS1SI = DBRead("DTS1SI")
            Return appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper like the cost one: no transaction, and a private connection closed in
    ''' Finally.
    ''' </summary>
    Public Function RecuperaPerformanceOrdVenRow(ByVal ChiaveRigaOrd As Integer) As performanceOrdVenRow
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            Dim appoggio As performanceOrdVenRow = RecuperaPerformanceOrdVenRow(DBData, Nothing, ChiaveRigaOrd)
            DBData.Close()
            Return appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaPerformanceOrdVenRow(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOrd As Integer) As performanceOrdVenRow
        Try
            Return RecuperaPerformanceOrdVenRow(DBdata, Nothing, ChiaveRigaOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With no matching row it returns an empty performanceOrdVenRow; Nothing means an error
    ''' occurred.
    ''' </summary>
    Public Function RecuperaPerformanceOrdVenRow(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrd As Integer) As performanceOrdVenRow

        Try
            Dim Appoggio As New performanceOrdVenRow
            Dim comando As String
            comando = "SELECT * FROM dt_ordven_rows_perf WHERE CHIAVERIGAORD=" & ChiaveRigaOrd
            Dim DBCmd As Odbc.OdbcCommand = Nothing
            ' As in the cost read, the transaction is attached only when one is given, since a
            ' command on a connection with a pending transaction must carry it.
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(comando, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(comando, DBdata, DBdataTran)
            End If
            Dim DBReader As Odbc.OdbcDataReader = DBCmd.ExecuteReader()
            ' The last row read wins if several rows share the row key.
            While DBReader.Read()
                Appoggio = RiempiStrutturaperformanceOrdVenRow(DBReader)
            End While
            DBReader.Close()
            Return Appoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes several values that the performance mapper never reads back (the _Ord counters,
    ''' CostoCons, GGSped) and forwards all of them, in the same order, to the overload taking the
    ''' connection and transaction.
    ''' </summary>
    Public Function inserisciPerformanceOrdVenRow(ByVal chiaveRigaOrd As Integer, ByVal chiaveOrdine As Integer, ByVal dtSAro As Integer, ByVal dtSAov As Integer, ByVal qtSAit As Decimal, ByVal qtSAl1 As Decimal, ByVal qtSAl2 As Decimal, ByVal qtRKit As Decimal, ByVal qtRKl1 As Decimal, ByVal qtRKl2 As Decimal, ByVal noRKit As Integer, ByVal noRKl1 As Integer, ByVal noRKl2 As Integer, ByVal qtPKit As Decimal, ByVal qtPKl1 As Decimal, ByVal qtPKl2 As Decimal, ByVal noPKit As Integer, ByVal noPKl1 As Integer, ByVal noPKl2 As Integer, ByVal noRKit_Ord As Integer, ByVal noRKl1_Ord As Integer, ByVal noRKl2_Ord As Integer, ByVal noPKit_Ord As Integer, ByVal noPKl1_Ord As Integer, ByVal noPKl2_Ord As Integer, ByVal CostoCons As Decimal, ByVal GGSped As Integer, ByVal DTS1RO As Integer, ByVal DTS1SI As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DbDataTrans As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBaziendaString
            DBData.Open()
            DbDataTrans = DBData.BeginTransaction()
            ' An inner False becomes an exception, so the transaction is rolled back.
            If inserisciPerformanceOrdVenRow(DBData, DbDataTrans, chiaveRigaOrd, chiaveOrdine, dtSAro, dtSAov, qtSAit, qtSAl1, qtSAl2, qtRKit, qtRKl1, qtRKl2, noRKit, noRKl1, noRKl2, qtPKit, qtPKl1, qtPKl2, noPKit, noPKl1, noPKl2, noRKit_Ord, noRKl1_Ord, noRKl2_Ord, noPKit_Ord, noPKl1_Ord, noPKl2_Ord, CostoCons, GGSped, DTS1RO, DTS1SI) = False Then Throw New Exception("er_inserisciPerformanceOrdVenRow_" & chiaveRigaOrd)
            DbDataTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is skipped when the connection or transaction could not be opened.
            If DbDataTrans Is Nothing = False Then DbDataTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


End Class
