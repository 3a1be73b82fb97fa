' Reads rows of the analytic journal table dt_coge_lg_an over ODBC, turns them into
' RecordGiornaleCoAn values, and inserts one such record inside its own transaction. Every lookup
' comes as three overloads: one opens and closes its own connection from Login.DBAziendaString,
' one takes an open connection, and one also takes a transaction. The first two forward to the
' third, which builds the SQL and runs it. The count and list queries written inline keep only
' rows whose DITTA is empty or equal to Login.Azienda and whose STATO is empty. Every method
' catches its errors, logs them and returns a fallback value instead of throwing.
Imports System.Data.Odbc
Imports System.Math
Partial Public Class FunzioniContabilita

#Region "Gestione Giornale CoAn"
    ''' <summary>
    ''' Copies one row into a record by column name. The caller must already have called MoveNext
    ''' and got True, so that Current is a DataRow. A missing column or a failed conversion, such as
    ''' a null column value that cannot be stored in the field's type, raises an error; it is logged
    ''' with the current user and the method returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRecordGiornaleCoAn(ByVal RigheDati As System.Collections.IEnumerator) As RecordGiornaleCoAn
        Try
            Dim RecordGiornaleCoAn As RecordGiornaleCoAn

            RecordGiornaleCoAn.Chiave = RigheDati.Current("CHIAVE")
            RecordGiornaleCoAn.KReg = RigheDati.Current("KREG")
            RecordGiornaleCoAn.ContoDiCosto = RigheDati.Current("CONTODICOSTO")
            RecordGiornaleCoAn.Contropartita = RigheDati.Current("CONTROPARTITA")
            RecordGiornaleCoAn.CentroDiCosto = RigheDati.Current("CENTRODICOSTO")
            RecordGiornaleCoAn.VoceDiCosto = RigheDati.Current("VOCEDICOSTO")
            RecordGiornaleCoAn.Importo = RigheDati.Current("IMPORTO")
            RecordGiornaleCoAn.ImportoVa = RigheDati.Current("IMPORTOVA")
            RecordGiornaleCoAn.DataReg = RigheDati.Current("DATAREG")
            RecordGiornaleCoAn.DataComp = RigheDati.Current("DATACOMP")
            RecordGiornaleCoAn.SegnoRecord = RigheDati.Current("SEGNORECORD")
            RecordGiornaleCoAn.PwInUser = RigheDati.Current("PWINUSER")
            RecordGiornaleCoAn.PwInDate = RigheDati.Current("PWINDATE")
            RecordGiornaleCoAn.Cig = RigheDati.Current("CIG")
            RecordGiornaleCoAn.Cup = RigheDati.Current("CUP")

            Return RecordGiornaleCoAn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone lookup by CHIAVE. It opens its own connection and runs the query with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCoAn(ByVal Chiave As Int32) As RecordGiornaleCoAn
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()
            Dim Dati As RecordGiornaleCoAn
            Dim trans As OdbcTransaction = Nothing

            Dati = RecuperaRecordGiornaleCoAn(conn, trans, Chiave)
            conn.Close()
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs whether or not an error occurred, so the connection is never left open when
            ' Open succeeded but the query threw.
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection with no pending transaction. The caller
    ''' keeps ownership and must close the connection.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCoAn(ByRef DBdata As OdbcConnection, ByVal Chiave As Int32) As RecordGiornaleCoAn
        Try
            Return RecuperaRecordGiornaleCoAn(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the real lookup. If no row matches, it returns the freshly created default record
    ''' rather than Nothing. For example, Chiave 0 with no such row gives a record whose fields all
    ''' hold their default values.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCoAn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Int32) As RecordGiornaleCoAn
        Try
            Dim Dati As New RecordGiornaleCoAn

            ' Chiave is an Int32, so the concatenated text can only be digits with an optional
            ' minus sign.
            Dim Istruzione As String = "SELECT * FROM dt_coge_lg_an WHERE  CHIAVE=" & Chiave

            Dim cmdGen As New OdbcCommand(Istruzione, DBdata)
            ' ODBC requires a command on a connection with a pending transaction to carry that
            ' transaction, so the command is rebuilt with it whenever one is supplied.
            If DBdataTran IsNot Nothing Then cmdGen = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            Dim dad As New OdbcDataAdapter(cmdGen)
            Dim dt As New DataTable
            dad.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            ' Each row overwrites Dati, so if several rows shared a key, only the last one read
            ' would be returned.
            While RigheDati.MoveNext
                Dati = RiempiStrutturaRecordGiornaleCoAn(RigheDati)
            End While
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Lista CoAn da KRegistrazione"
    ''' <summary>
    ''' Tells whether registration KRegCont has at least one visible analytic row. False means
    ''' either no rows or an error, and the caller cannot tell the two apart.
    ''' </summary>
    Public Function VerificaPresenzaListaRecordCoAnDaKRegistrazione(ByVal KRegCont As Int32) As Boolean
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim trans As OdbcTransaction = Nothing

            ' The Return value is computed first and the Finally block then closes the connection
            ' before the method actually returns.
            Return VerificaPresenzaListaRecordCoAnDaKRegistrazione(conn, trans, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
        ' Reached only when the Try block threw, because every successful path returns inside Try.
        Return False
    End Function
    Public Function VerificaPresenzaListaRecordCoAnDaKRegistrazione(ByRef DBdata As OdbcConnection, ByVal KRegCont As Int32) As Boolean
        Try
            Dim trans As OdbcTransaction = Nothing

            Return VerificaPresenzaListaRecordCoAnDaKRegistrazione(DBdata, trans, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The count is filtered the same way as RecuperaListaRecordCoAnDaKRegistrazione, so True here
    ''' means that method would return a non-empty list on the same connection and transaction.
    ''' </summary>
    Public Function VerificaPresenzaListaRecordCoAnDaKRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Int32) As Boolean
        Try
            Dim ListaDati As New ArrayList
            Dim cmdRec As OdbcCommand
            Dim Istruzione As String = "SELECT count(*) FROM dt_coge_lg_an WHERE  "
            ' The company filter lets rows with no company through alongside the current one, and
            ' any nonempty STATO hides the row.
            Istruzione &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Istruzione &= " AND KREG=" & KRegCont
            cmdRec = New OdbcCommand(Istruzione, DBdata)
            If DBdataTran IsNot Nothing Then cmdRec = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position, not by name, so this single value fills the
            ' only placeholder. Adding another "?" earlier in the text would shift the binding.
            ' When Login.Azienda is Nothing, an empty string is sent instead, so only rows with an
            ' empty or null DITTA match.
            cmdRec.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' ExecuteScalar returns an Object, and the comparison converts it late-bound. A count
            ' of 0 gives False and any positive count gives True.
            If cmdRec.ExecuteScalar <= 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Standalone list of the visible rows for one registration, using its own connection. It
    ''' returns an empty list when nothing matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazione(ByVal KRegCont As Int32) As ArrayList
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim ListaDati As New ArrayList
            Dim trans As OdbcTransaction = Nothing

            ListaDati = RecuperaListaRecordCoAnDaKRegistrazione(conn, trans, KRegCont)

            conn.Close()
            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function
    Public Function RecuperaListaRecordCoAnDaKRegistrazione(ByRef DBdata As OdbcConnection, ByVal KRegCont As Int32) As ArrayList
        Try
            Dim trans As OdbcTransaction = Nothing
            Return RecuperaListaRecordCoAnDaKRegistrazione(DBdata, trans, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns one record per matching row, ordered by CONTROPARTITA descending. Rows without a
    ''' company are included together with the current company's rows.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Int32) As ArrayList
        Try
            Dim ListaDati As New ArrayList
            Dim dt As DataTable

            Dim Istruzione As String = "SELECT * FROM dt_coge_lg_an WHERE  "
            Istruzione &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Istruzione &= " AND KREG=" & KRegCont
            Istruzione &= " ORDER BY CONTROPARTITA DESC"
            Dim cmdGen = New OdbcCommand(Istruzione, DBdata)
            If DBdataTran IsNot Nothing Then cmdGen = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            cmdGen.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim dad As New OdbcDataAdapter(cmdGen)
            dt = New DataTable
            dad.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Whatever RiempiStrutturaRecordGiornaleCoAn returns for a row, including its
                ' failure value, is added to the list, so the list always has one entry per row
                ' read.
                ListaDati.Add(RiempiStrutturaRecordGiornaleCoAn(RigheDati))
            End While

            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function

#End Region

#Region "Lista CoAn da Conto da KRegistrazione"
    ''' <summary>
    ''' Like RecuperaListaRecordCoAnDaKRegistrazione, but narrowed to one CONTROPARTITA and,
    ''' optionally, one sign.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneConto(ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim ListaDati As New ArrayList
            Dim trans As OdbcTransaction = Nothing

            ListaDati = RecuperaListaRecordCoAnDaKRegistrazioneConto(conn, trans, KRegCont, CodConto, SegnoRecord)

            conn.Close()
            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneConto(ByRef DBdata As OdbcConnection,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Try
            Dim trans As OdbcTransaction = Nothing
            Return RecuperaListaRecordCoAnDaKRegistrazioneConto(DBdata, trans, KRegCont, CodConto, SegnoRecord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' CodConto is matched against CONTROPARTITA. SegnoRecord.Nessuno means the sign is not
    ''' filtered.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneConto(ByRef DBdata As OdbcConnection,
                                                                 ByRef DBdataTran As OdbcTransaction,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Try
            Dim ListaDati As New ArrayList
            Dim dt As DataTable

            Dim Istruzione As String = "SELECT * FROM dt_coge_lg_an WHERE  "
            Istruzione &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Istruzione += " AND KREG=" & KRegCont
            ' The account code is passed through Utility.ValidateString with the Sql match type
            ' before being wrapped in single quotes in the statement text.
            Istruzione += " AND CONTROPARTITA='" & Utility.ValidateString(CodConto, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            If SegnoRecord <> FunzioniContabilita.SegnoRecord.Nessuno Then
                ' The enum is written as its integer value. For example, any value other than
                ' Nessuno adds "AND SEGNORECORD=" followed by CInt of that value, while Nessuno
                ' adds nothing.
                Istruzione += " AND SEGNORECORD=" & CInt(SegnoRecord)
            End If
            Istruzione &= " ORDER BY CONTROPARTITA DESC"
            ' The transaction is passed straight to the constructor even when it is Nothing,
            ' unlike the overloads above that only rebuild the command when a transaction exists.
            Dim cmdGen = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            cmdGen.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim dad As New OdbcDataAdapter(cmdGen)
            dt = New DataTable
            dad.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ListaDati.Add(RiempiStrutturaRecordGiornaleCoAn(RigheDati))
            End While

            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns the CHIAVE values of the matching rows as one comma-separated string instead of
    ''' records. It returns "" both when nothing matches and on error.
    ''' </summary>
    Public Function RecuperaListaKRecordCoAnDaKRegistrazioneConto(ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As String
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim ListaDati As String
            Dim trans As OdbcTransaction = Nothing

            ListaDati = RecuperaListaKRecordCoAnDaKRegistrazioneConto(conn, trans, KRegCont, CodConto, SegnoRecord)

            conn.Close()
            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function
    Public Function RecuperaListaKRecordCoAnDaKRegistrazioneConto(ByRef DBdata As OdbcConnection,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As String
        Try
            Dim trans As OdbcTransaction = Nothing
            Return RecuperaListaKRecordCoAnDaKRegistrazioneConto(DBdata, trans, KRegCont, CodConto, SegnoRecord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Uses the same account and sign filters as RecuperaListaRecordCoAnDaKRegistrazioneConto, but
    ''' takes the company and state condition from Utility.SQL_DittaStato. Because of that, no DITTA
    ''' parameter is added to the command here.
    ''' </summary>
    Public Function RecuperaListaKRecordCoAnDaKRegistrazioneConto(ByRef DBdata As OdbcConnection,
                                                                 ByRef DBdataTran As OdbcTransaction,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As String
        Try
            Dim ListaDati As String = ""

            Dim Istruzione As String = "SELECT CHIAVE FROM dt_coge_lg_an WHERE  " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            Istruzione += " AND KREG=" & KRegCont
            Istruzione += " AND CONTROPARTITA='" & Utility.ValidateString(CodConto, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            If SegnoRecord <> FunzioniContabilita.SegnoRecord.Nessuno Then
                Istruzione += " AND SEGNORECORD=" & CInt(SegnoRecord)
            End If
            Istruzione &= " ORDER BY CONTROPARTITA DESC"
            Dim cmdGen = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            Dim dad As New OdbcDataAdapter(cmdGen)
            Dim dt As New DataTable
            dad.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Each key is followed by a comma. For keys 12 and 15 the loop builds "12,15,".
                ListaDati &= RigheDati.Current("CHIAVE") & ","
            End While
            ' Removes the trailing comma, so "12,15," becomes "12,15". With no rows the string
            ' stays "". Trim also drops any surrounding spaces.
            If ListaDati.Trim.EndsWith(",") Then ListaDati = ListaDati.Trim.TrimEnd(CChar(","))
            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
        End Try
    End Function

#Region "Lista CoAn da Conto da KRegistrazione"
    ''' <summary>
    ''' Same as the CONTROPARTITA list, except that CodConto is matched against CONTODICOSTO and the
    ''' result is ordered by that column.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneContoCosto(ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Dim conn As New OdbcConnection

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim ListaDati As New ArrayList
            Dim trans As OdbcTransaction = Nothing

            ListaDati = RecuperaListaRecordCoAnDaKRegistrazioneContoCosto(conn, trans, KRegCont, CodConto, SegnoRecord)

            conn.Close()
            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneContoCosto(ByRef DBdata As OdbcConnection,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Try
            Dim trans As OdbcTransaction = Nothing
            Return RecuperaListaRecordCoAnDaKRegistrazioneContoCosto(DBdata, trans, KRegCont, CodConto, SegnoRecord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns records for registration KRegCont whose CONTODICOSTO equals CodConto, optionally
    ''' also filtered by sign, with the same company and state filter and the same positional DITTA
    ''' parameter as the other list queries.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneContoCosto(ByRef DBdata As OdbcConnection,
                                                                 ByRef DBdataTran As OdbcTransaction,
                                                                 ByVal KRegCont As Int32,
                                                                 ByVal CodConto As String,
                                                                 ByVal SegnoRecord As SegnoRecord) As ArrayList
        Try
            Dim ListaDati As New ArrayList
            Dim dt As DataTable

            Dim Istruzione As String = "SELECT * FROM dt_coge_lg_an WHERE  "
            Istruzione &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Istruzione += " AND KREG=" & KRegCont
            Istruzione += " AND CONTODICOSTO='" & Utility.ValidateString(CodConto, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            If SegnoRecord <> FunzioniContabilita.SegnoRecord.Nessuno Then
                Istruzione += " AND SEGNORECORD=" & CInt(SegnoRecord)
            End If
            Istruzione &= " ORDER BY CONTODICOSTO DESC"
            Dim cmdGen = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            cmdGen.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim dad As New OdbcDataAdapter(cmdGen)
            dt = New DataTable
            dad.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ListaDati.Add(RiempiStrutturaRecordGiornaleCoAn(RigheDati))
            End While

            Return ListaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Standalone insert. It opens a connection, begins a transaction, delegates to the overload
    ''' that takes the connection and transaction, and commits only if that call returns a positive
    ''' number. On success it returns that number; on any failure it returns -1.
    ''' </summary>
    Public Function InserisciRecordGiornaleCoAn(ByVal KReg As Int32,
                                                ByVal ContoDiCosto As String, ByVal ControPartita As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                                ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal DataReg As Int32, ByVal DataComp As Int32, ByVal SegnoRecord As SegnoRecord,
                                                ByVal Cig As String, ByVal Cup As String) As Int32
        Dim conn As New Odbc.OdbcConnection
        Dim trans As OdbcTransaction = Nothing

        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            ' The transaction belongs to this method, so the inner insert runs atomically and is
            ' either committed here or rolled back in the Catch.
            trans = conn.BeginTransaction

            Dim ErrInsert = InserisciRecordGiornaleCoAn(conn, trans, KReg, ContoDiCosto, ControPartita, CentroDiCosto, VoceDiCosto, Importo, ImportoVa, DataReg, DataComp, SegnoRecord, Cig, Cup)
            ' A result of zero or less is turned into an exception so that it follows the same
            ' rollback and logging path as a thrown error.
            If ErrInsert <= 0 Then
                Throw New Exception("er_InserisciRecordGiornaleCoAn")
            End If

            trans.Commit()
            conn.Close()
            Return ErrInsert
        Catch ex As Exception
            ' trans is still Nothing if Open or BeginTransaction failed, and in that case there is
            ' nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            ' Unlike the lookups, which log against Login.Utente, this method logs the error under
            ' the fixed name "PWNET".
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function


#End Region

End Class
