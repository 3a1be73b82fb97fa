' Reads defect records for production orders from table dt_ordprz_dif, inserts and updates them,
' and reopens a bill-of-materials component of an order. Each reader comes in three overloads. One
' opens its own ODBC connection from Login.DBAziendaString, one takes an open connection, and one
' also takes a transaction; the first two lead to the last, which holds the SQL. Every reader maps
' rows through RiempiStrutturaDifettosita. The writes that take a caller's connection leave commit
' and rollback to that caller, while the standalone writes open, commit or roll back their own
' transaction. Failures are logged through Utility.LogRecord with the current user and returned as
' Nothing, False or -1 rather than rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin

Partial Public Class FunzioniOrdiniProduzione
#Region "Procedure Riapertura Componente Distinta"
    ''' <summary>
    ''' Reopens a component in two steps on the caller's connection and transaction: it gives back
    ''' to production-committed stock the part not yet drawn, then clears the component's settled
    ''' flag. It returns False after logging if either step fails. It never commits or rolls back,
    ''' so the caller must roll back to undo a warehouse update whose flag update then failed.
    ''' </summary>
    Public Function RiapriComponenteDistintaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Componente As DistintaOrdine) As Boolean
        Try
            ' Only the undrawn remainder is moved: Quantita 10 and QuantitaPrelevata 4 give
            ' DeltaQuantita 6. A fully drawn component (10 and 10) skips the warehouse update
            ' entirely and only has its flag cleared.
            If Componente.Quantita > Componente.QuantitaPrelevata Then
                Dim Magazzino As New FunzioniMagazzino(Login)
                Dim DeltaQuantita As Decimal = Componente.Quantita - Componente.QuantitaPrelevata
                If Magazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Componente.Magazzino, Componente.CodiceProdotto, DeltaQuantita, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) = False Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            ' SetFlag receives its row filter as "FIELD=value" entries; this single entry selects
            ' the component by key, and SALDARIGADISTINTA is written as false.
            Dim SaldaListaCampi As New Collections.Specialized.StringCollection
            SaldaListaCampi.Add("CHIAVE=" & Componente.Chiave)
            ' Exactly one row must change; an unknown key (0 rows) or a key matching several rows
            ' is treated as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", "false", "SALDARIGADISTINTA", SaldaListaCampi) <> 1 Then
                Throw New Exception("er_dt_ordiniproduzione_distinte")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Funzioni Dati Difettosita"
    ''' <summary>
    ''' Copies the enumerator's current row into a new Difettosita, one column per field. The caller
    ''' must already have called MoveNext and got True, because Current is not valid before that.
    ''' Any error while reading or converting a column is logged and yields Nothing, which the list
    ''' readers add to their lists unchanged and the single readers return as their result.
    ''' </summary>
    Private Function RiempiStrutturaDifettosita(ByVal RigheDati As IEnumerator(Of DataRow)) As Difettosita
        Try
            Dim Dati As New Difettosita

            Dati.Chiave = RigheDati.Current("CHIAVE")
            Dati.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            Dati.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            Dati.ChiaveProgramma = RigheDati.Current("CHIAVEPROGRAMMA")
            Dati.ChiaveRilevazione = RigheDati.Current("CHIAVERILEVAZIONE")
            Dati.CodiceDifettosita = RigheDati.Current("CODICEDIFETTOSITA")
            Dati.NumeroDifettosita = RigheDati.Current("NUMERODIFETTOSITA")
            Dati.NumeroNonRecuperate = RigheDati.Current("NUMERONONRECUPERATE")
            Dati.QtaRecuperata = RigheDati.Current("QTARECUPERATA")

            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection without a transaction, delegates, and closes it. The Finally also
    ''' closes the connection when something after Open threw.
    ''' </summary>
    Public Function RecuperaDifettosita(ByVal Chiave As Integer) As Difettosita
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As Difettosita = RecuperaDifettosita(DBDati, Chiave)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction; the inner overload already logs and returns Nothing on its
    ''' own failures, so this Catch only sees errors raised before that call.
    ''' </summary>
    Public Function RecuperaDifettosita(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Difettosita
        Try
            Return RecuperaDifettosita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the record whose CHIAVE equals the key. Because d starts as a new empty Difettosita,
    ''' a key with no row returns that empty structure rather than Nothing; callers should test its
    ''' fields, while Nothing signals a database or mapping error.
    ''' </summary>
    Public Function RecuperaDifettosita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Difettosita
        Try
            Dim d As New Difettosita
            ' The key is an Integer, so concatenating it puts only digits and possibly a minus
            ' sign into the SQL text.
            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVE=" & Chiave
            Dim Comm As OdbcCommand
            ' The transaction must be attached when one is pending on the connection, since
            ' ADO.NET rejects a command on such a connection without it; with Nothing the query
            ' runs outside any transaction.
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)
            Dim Righe = RigheTabelle.Rows.GetEnumerator
            ' If several rows matched, each overwrites d, so the last row read is the one
            ' returned.
            Do While Righe.MoveNext
                d = RiempiStrutturaDifettosita(Righe)
            Loop
            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection variant of the lookup by detection and defect code; opens, delegates, closes,
    ''' and closes again in Finally if an error left the connection open.
    ''' </summary>
    Public Function RecuperaDifettositaRilCod(ByVal ChiaveRilevazione As Integer, ByVal CodiceDif As String) As Difettosita
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As Difettosita = RecuperaDifettositaRilCod(DBDati, ChiaveRilevazione, CodiceDif)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    Public Function RecuperaDifettositaRilCod(ByRef DBdata As OdbcConnection, ByVal ChiaveRilevazione As Integer, ByVal CodiceDif As String) As Difettosita
        Try
            Return RecuperaDifettositaRilCod(DBdata, Nothing, ChiaveRilevazione, CodiceDif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the defect with a given code within one detection. It keeps the same rules as
    ''' RecuperaDifettosita: no match returns an empty structure, and several matches return the
    ''' last one read.
    ''' </summary>
    Public Function RecuperaDifettositaRilCod(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal CodiceDif As String) As Difettosita
        Try
            Dim d As New Difettosita
            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVERILEVAZIONE=" & ChiaveRilevazione
            ' The code is a string, so it goes through an ODBC positional placeholder instead of
            ' into the text; ODBC binds by position, so the name passed to AddWithValue is only a
            ' label.
            Sql = Sql & " AND CODICEDIFETTOSITA=?"
            Dim Comm As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            ' Appending "" turns a Nothing code into an empty string, so the parameter never
            ' carries null and a Nothing code is searched as an empty code.
            Comm.Parameters.AddWithValue("CODICEDIFETTOSITA", CodiceDif & "")
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)
            Dim Righe = RigheTabelle.Rows.GetEnumerator
            Do While Righe.MoveNext
                d = RiempiStrutturaDifettosita(Righe)
            Loop
            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and calls the transaction overload directly with Nothing, the same
    ''' path the two-argument overload takes.
    ''' </summary>
    Public Function RecuperaDifettositaOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As ArrayList = RecuperaDifettositaOrdine(DBDati, Nothing, ChiaveOrdine)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    Public Function RecuperaDifettositaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Return RecuperaDifettositaOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every defect of the production order as an ArrayList of Difettosita, in the order
    ''' the database returns them, as there is no ORDER BY. No matching rows gives an empty list and
    ''' a failure gives Nothing, so callers can tell "none" from "error".
    ''' </summary>
    Public Function RecuperaDifettositaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVEORDINE=" & ChiaveOrdine
            Dim Comm As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)

            Dim Righe = RigheTabelle.Rows.GetEnumerator
            Do While Righe.MoveNext
                ' A row that fails to map is added as Nothing, so code iterating the list can meet
                ' Nothing entries.
                Lista.Add(RiempiStrutturaDifettosita(Righe))
            Loop
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection variant of the phase lookup, following the same open, delegate and close
    ''' pattern as the other readers.
    ''' </summary>
    Public Function RecuperaDifettositaFase(ByVal ChiaveFase As Integer) As ArrayList
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As ArrayList = RecuperaDifettositaFase(DBDati, Nothing, ChiaveFase)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    Public Function RecuperaDifettositaFase(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As ArrayList
        Try
            Return RecuperaDifettositaFase(DBdata, Nothing, ChiaveFase)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same mechanics as RecuperaDifettositaOrdine, filtered on the phase key CHIAVEFASE: empty
    ''' list when nothing matches, Nothing on error.
    ''' </summary>
    Public Function RecuperaDifettositaFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVEFASE=" & ChiaveFase
            Dim Comm As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)

            Dim Righe = RigheTabelle.Rows.GetEnumerator
            Do While Righe.MoveNext
                Lista.Add(RiempiStrutturaDifettosita(Righe))
            Loop
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection variant of the programme lookup, with the same open, delegate and close
    ''' pattern.
    ''' </summary>
    Public Function RecuperaDifettositaProgramma(ByVal ChiaveProgramma As Integer) As ArrayList
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As ArrayList = RecuperaDifettositaProgramma(DBDati, Nothing, ChiaveProgramma)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    Public Function RecuperaDifettositaProgramma(ByRef DBdata As OdbcConnection, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            Return RecuperaDifettositaProgramma(DBdata, Nothing, ChiaveProgramma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same mechanics as RecuperaDifettositaOrdine, filtered on CHIAVEPROGRAMMA.
    ''' </summary>
    Public Function RecuperaDifettositaProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma
            Dim Comm As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)

            Dim Righe = RigheTabelle.Rows.GetEnumerator
            Do While Righe.MoveNext
                Lista.Add(RiempiStrutturaDifettosita(Righe))
            Loop
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection variant of the detection lookup.
    ''' </summary>
    Public Function RecuperaDifettositaRilevazione(ByVal ChiaveRilevazione As Integer) As ArrayList
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ritorno As ArrayList = RecuperaDifettositaRilevazione(DBDati, Nothing, ChiaveRilevazione)
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If

        End Try
    End Function
    Public Function RecuperaDifettositaRilevazione(ByRef DBdata As OdbcConnection, ByVal ChiaveRilevazione As Integer) As ArrayList
        Try
            Return RecuperaDifettositaRilevazione(DBdata, Nothing, ChiaveRilevazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on CHIAVERILEVAZIONE only, so unlike RecuperaDifettositaRilCod it returns all defect
    ''' codes of that detection, possibly several rows.
    ''' </summary>
    Public Function RecuperaDifettositaRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList

            Dim Sql As String = "SELECT * FROM dt_ordprz_dif WHERE CHIAVERILEVAZIONE=" & ChiaveRilevazione
            Dim Comm As OdbcCommand
            If DBdataTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Dati As New OdbcDataAdapter(Comm)
            Dim RigheTabelle As New DataTable
            Dati.Fill(RigheTabelle)

            Dim Righe = RigheTabelle.Rows.GetEnumerator
            Do While Righe.MoveNext
                Lista.Add(RiempiStrutturaDifettosita(Righe))
            Loop
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region "Funzioni Gestione Difettosita"
    ''' <summary>
    ''' Standalone insert: opens a connection and a transaction, inserts, and commits only when a
    ''' positive key comes back. The inner overload catches its own errors and returns -1, so the
    ''' check on ChiaveNuova is what turns such a failure into an exception that reaches the
    ''' rollback. Returns the new key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciDifettosita(ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveRilevazione As Integer, ByVal ChiaveProgramma As Integer, ByVal CodiceDifettosita As String, _
                                         ByVal NumeroDifettosita As Integer, ByVal IfAggRilevazione As Boolean) As Integer
        Dim DBDati As New OdbcConnection
        Dim DBtran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBtran = DBDati.BeginTransaction()

            ' The inner overload expects ChiaveProgramma before ChiaveRilevazione, the reverse of
            ' this method's own parameter list, so the arguments are passed in that swapped order.
            Dim ChiaveNuova As Integer = InserisciDifettosita(DBDati, DBtran, ChiaveOrdine, ChiaveFase, ChiaveProgramma, ChiaveRilevazione, CodiceDifettosita, NumeroDifettosita, IfAggRilevazione)
            If ChiaveNuova <= 0 Then
                Throw New Exception("er_InserisciDifettosita")
            End If
            DBtran.Commit()
            DBDati.Close()
            Return ChiaveNuova
        Catch ex As Exception
            If DBtran IsNot Nothing Then
                DBtran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one defect with 0 non-recovered pieces and 0 recovered quantity. When
    ''' IfAggRilevazione is True it then calls AggiornaScartiRilProd for the same detection on the
    ''' same connection and transaction, so that call runs inside the transaction already holding
    ''' the new row. If either step fails it returns -1 and leaves rollback to the caller.
    ''' </summary>
    Public Function InserisciDifettosita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveProgramma As Integer, ByVal ChiaveRilevazione As Integer, ByVal CodiceDifettosita As String, _
                                         ByVal NumeroDifettosita As Integer, ByVal IfAggRilevazione As Boolean) As Integer
        Try
            Dim ChiaveDif As Integer = InserisciDifettosita_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveFase, ChiaveProgramma, ChiaveRilevazione, CodiceDifettosita, NumeroDifettosita, 0, 0)
            If ChiaveDif <= 0 Then
                Throw New Exception("er_InserisciDifettosita_Dati")
            End If
            If IfAggRilevazione = True Then
                If AggiornaScartiRilProd(DBdata, DBdataTran, ChiaveRilevazione) = False Then
                    Throw New Exception("er_AggiornaScartiRilProd_" & ChiaveRilevazione)
                End If
            End If
            Return ChiaveDif
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Computes the next key and inserts the row, both on the caller's transaction, so the MAX read
    ''' and the insert form one unit of work. The two recovery counters are parameters, though
    ''' InserisciDifettosita passes 0 and 0.
    ''' </summary>
    Private Function InserisciDifettosita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer, ByVal ChiaveProgramma As Integer, ByVal ChiaveRilevazione As Integer, ByVal CodiceDifettosita As String, _
                                         ByVal NumeroDifettosita As Integer, ByVal NumeroNonRecuperate As Integer, ByVal QtaRecuperata As Decimal) As Integer
        Try
            Dim ChiaveNuova As Integer = 1

            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_dif"
            Dim Comm As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ExecuteScalar gives DBNull on an empty table, and appending "" turns that into an
            ' empty string, so the key stays 1. Otherwise the maximum plus one is used: a maximum
            ' of 41 gives 42.
            Dim TmpRs As String = Comm.ExecuteScalar & ""
            If TmpRs <> "" Then
                ChiaveNuova = Integer.Parse(TmpRs) + 1
            End If

            ' The audit columns get fixed values: INUSE 0, empty USERINUSE and PRGINUSE, PWDATA
            ' from the database clock, PWUTENTE and PWPROGRAMMA from the two parameters, and an
            ' empty STATO. DITTA takes the company from Login.
            Sql = "INSERT INTO dt_ordprz_dif (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CHIAVERILEVAZIONE,CODICEDIFETTOSITA,NUMERODIFETTOSITA,NUMERONONRECUPERATE,QTARECUPERATA)"
            Sql = Sql & " VALUES(0,'','',"
            ' These two ? placeholders are bound by position to the AddWithValue calls below,
            ' which must stay in the same order as the columns.
            Sql = Sql & "CURRENT_TIMESTAMP,?,?,"
            Sql = Sql & "'" & Utility.ValidateString(Login.Azienda, MatchType.SqlString) & "','',"
            Sql = Sql & ChiaveNuova & ","
            Sql = Sql & ChiaveOrdine & ","
            Sql = Sql & ChiaveFase & ","
            Sql = Sql & ChiaveProgramma & ","
            Sql = Sql & ChiaveRilevazione & ","
            Sql = Sql & "'" & Utility.ValidateString(CodiceDifettosita, MatchType.SqlString) & "',"
            Sql = Sql & NumeroDifettosita & ","
            Sql = Sql & NumeroNonRecuperate & ","
            ' Rounds to six decimals and swaps any comma for a dot, because ToString follows the
            ' current culture. Under a comma-decimal culture, 2.1234567 renders as "2,123457" and
            ' is written as 2.123457.
            Sql = Sql & Math.Round(QtaRecuperata, 6).ToString.Replace(",", ".") & ")"
            Comm = New OdbcCommand(Sql, DBdata, DBdataTran)
            Comm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one inserted row counts as success; any other count is logged and returns
            ' -1.
            If Comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciDistitaOrdineProduzione_Dati")
            End If
            Return ChiaveNuova
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Standalone update of a defect's counts inside its own transaction. The inner overload's
    ''' integer result decides the outcome: 0 raises the exception that rolls back, and any other
    ''' value commits and is returned through the Boolean return type as True. Any error gives False
    ''' after rollback and logging.
    ''' </summary>
    Public Function ModificaDifettosita(ByVal ChiaveDif As Integer, _
                                        ByVal NumeroDifettosita As Integer, ByVal NumeroNonRecuperate As Integer, ByVal QtaRecuperata As Decimal, ByVal IfAggRilevazione As Boolean) As Boolean
        Dim DBDati As New OdbcConnection
        Dim DBtran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBtran = DBDati.BeginTransaction()

            Dim Ris As Integer = ModificaDifettosita(DBDati, DBtran, ChiaveDif, NumeroDifettosita, NumeroNonRecuperate, QtaRecuperata, IfAggRilevazione)
            If Ris = 0 Then
                Throw New Exception("er_ModificaDifettosita")
            End If
            DBtran.Commit()
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            If DBtran IsNot Nothing Then
                DBtran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function
#End Region
End Class
