' Reads and maintains bank records in the an_banche table and resolves group-level payment modes
' from an_modpag_grpele over ODBC, always scoped to the company in Login.Azienda. Operations come
' as overload families. A variant without a connection opens its own from Login.DBAziendaString. A
' connection-only variant forwards Nothing as the transaction. The connection-plus-transaction
' variant does the SQL work and leaves commit or rollback to its caller. Write wrappers begin a
' transaction, run the inner overload, commit on True and roll back otherwise, and every method
' catches and logs its own errors through Utility.LogRecord, returning an empty string, Nothing or
' False instead of throwing.
Option Strict Off
Option Explicit On
Imports System.Data.Odbc
Imports System.Collections.Specialized
Partial Public Class FunzioniAnagrafiche

#Region "Gestione Modalita pagamento per gruppo-elementi"
    ''' <summary>
    ''' Self-contained variant: opens a private connection, runs the lookup outside any transaction
    ''' and returns the group payment mode, or an empty string when opening the connection or the
    ''' lookup fails.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi(ByVal Gruppo As String, ByVal Elemento As String, ByVal ModPagElemento As String) As String
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            RecuperaModPagGruppoElementi = RecuperaModPagGruppoElementi(myConnection, Nothing, Gruppo, Elemento, ModPagElemento)
            myConnection.Close()
            ' Exit Function returns at once, but the Finally block below still runs.
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi = ""
        Finally
            ' With Option Strict Off the ConnectionState value is converted to Boolean, so Closed
            ' (0) reads as False and any other state as True; the connection is closed here only
            ' when an exception skipped the earlier Close.
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an already open connection without a transaction by forwarding Nothing
    ''' as the transaction.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi(ByRef DBdata As OdbcConnection, ByVal Gruppo As String, ByVal Elemento As String, ByVal ModPagElemento As String) As String
        Try
            RecuperaModPagGruppoElementi = RecuperaModPagGruppoElementi(DBdata, Nothing, Gruppo, Elemento, ModPagElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the group payment mode mapped to the given group, element and element payment mode.
    ''' When no mapping row exists, it falls back to the payment mode in the financial attributes of
    ''' the element record loaded with Gruppo as key. The result is an empty string if that record
    ''' is missing or any step fails.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Gruppo As String, ByVal Elemento As String, ByVal ModPagElemento As String) As String
        Try
            RecuperaModPagGruppoElementi = ""
            Dim StrSql As String
            ' A row counts when it belongs to the current company or to no company (DITTA null or
            ' empty) and its STATO is null or empty; ODBC binds the ? markers by position, so
            ' parameters must be added in the same order as the markers, whatever their names.
            StrSql = "SELECT MODPAGGRUPPO FROM an_modpag_grpele WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND (STATO='' OR STATO IS NULL)"
            StrSql = StrSql & " AND GRUPPO=?"
            StrSql = StrSql & " AND ELEMENTO=?"
            StrSql = StrSql & " AND MODPAGELEMENTO=?"
            Dim myCmd As OdbcCommand = Nothing
            ' The command is enlisted in the caller's transaction when one is given, since ADO.NET
            ' rejects commands on a connection with a pending transaction unless they carry it.
            If DBDataTran IsNot Nothing Then
                myCmd = New OdbcCommand(StrSql, DBdata, DBDataTran)
            Else
                myCmd = New OdbcCommand(StrSql, DBdata)
            End If
            ' Appending an empty string turns a Nothing argument into '', so the parameter binds
            ' as an empty string rather than a null.
            myCmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            myCmd.Parameters.AddWithValue("@Gruppo", Gruppo & "")
            myCmd.Parameters.AddWithValue("@Elemento", Elemento & "")
            myCmd.Parameters.AddWithValue("@ModPagElemento", ModPagElemento & "")
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null,
            ' and both cases take the fallback; with several matching rows only the first one
            ' returned is used.
            Dim ris As Object = myCmd.ExecuteScalar
            If ris IsNot DBNull.Value AndAlso ris IsNot Nothing Then
                RecuperaModPagGruppoElementi = ris.ToString
            Else
                ' The fallback loads the element record through the same connection and
                ' transaction, keyed by Gruppo and with ModalitaRecuperoindirizzi.NonRecuperare.
                Dim fnc As New FunzioniElementi(Login)
                Dim st As FunzioniElementi.AnagraficaElementi = _
                    fnc.PrelevaAnagraficaElementi(DBdata, DBDataTran, Gruppo, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                ' An empty Codice means no element record was found; the exception is caught below
                ' and becomes an empty result, and an existing record whose payment mode is empty
                ' also yields an empty string.
                If st.Codice = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Gruppo)
                End If
                RecuperaModPagGruppoElementi = st.AttributiFinanziari.ModalitaPagamento
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi = ""
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant of the grouped lookup on its own connection; returns Nothing on any
    ''' failure.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi_Multiple(ByVal Gruppo As String, ByVal Elemento As String, ByVal ListaModPagElemento As ArrayList) As SortedList
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            RecuperaModPagGruppoElementi_Multiple = RecuperaModPagGruppoElementi_Multiple(myConnection, Nothing, Gruppo, Elemento, ListaModPagElemento)
            myConnection.Close()
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi_Multiple = Nothing
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only variant that forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi_Multiple(ByRef DBdata As OdbcConnection, ByVal Gruppo As String, ByVal Elemento As String, ByVal ListaModPagElemento As ArrayList) As SortedList
        Try
            RecuperaModPagGruppoElementi_Multiple = RecuperaModPagGruppoElementi_Multiple(DBdata, Nothing, Gruppo, Elemento, ListaModPagElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi_Multiple = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves each element payment mode in ListaModPagElemento and groups the inputs by the group
    ''' mode they map to. The result is a SortedList keyed by group mode, each value an ArrayList of
    ''' the original element modes in input order. Example: RB and BB both resolving to R1 and RD to
    ''' R2 give R1 -&gt; [RB, BB] and R2 -&gt; [RD]. An empty input list gives an empty SortedList.
    ''' </summary>
    Public Function RecuperaModPagGruppoElementi_Multiple(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Gruppo As String, ByVal Elemento As String, ByVal ListaModPagElemento As ArrayList) As SortedList
        Try
            Dim slst As New SortedList
            ' For Each converts each entry to String, and every lookup shares the caller's
            ' connection and transaction.
            For Each mp As String In ListaModPagElemento
                Dim ris As String = RecuperaModPagGruppoElementi(DBdata, DBDataTran, Gruppo, Elemento, mp)
                ' A single unresolved mode aborts the whole call: the exception makes the method
                ' return Nothing, never a partial grouping.
                If ris = "" Then
                    Throw New Exception("er_RecuperaModPagGruppoElementi_" & Gruppo & "_" & Elemento & "_" & mp)
                Else
                    Dim lst As New ArrayList
                    ' When the key exists, the ArrayList already stored under it is extended in
                    ' place and the freshly created list is replaced; a value repeated in the
                    ' input is added again to its group.
                    If slst.ContainsKey(ris) Then
                        lst = slst.Item(ris)
                        lst.Add(mp)
                        slst.Item(ris) = lst
                    Else
                        lst.Add(mp)
                        slst.Add(ris, lst)
                    End If
                End If
            Next
            RecuperaModPagGruppoElementi_Multiple = slst
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaModPagGruppoElementi_Multiple = Nothing
        End Try
    End Function
#End Region

#Region "Gestione anagrafiche banca"
    ''' <summary>
    ''' Copies the current row of a DataTable row enumerator into a new Banca, reading each column
    ''' by name through late binding. The caller must already have called MoveNext. Any exception
    ''' while reading, such as a missing column, makes the method return Nothing rather than a
    ''' partly filled Banca.
    ''' </summary>
    Private Function RiempiStrutturaBanca(ByVal RigheDati As System.Collections.IEnumerator) As Banca
        Try
            RiempiStrutturaBanca = New Banca
            RiempiStrutturaBanca.Codice = RigheDati.Current("CODICE")
            RiempiStrutturaBanca.Descrizione = RigheDati.Current("DESCRIZIONE")
            RiempiStrutturaBanca.Abi = RigheDati.Current("ABI")
            RiempiStrutturaBanca.Cab = RigheDati.Current("CAB")
            RiempiStrutturaBanca.Localita = RigheDati.Current("LOCALITA")
            RiempiStrutturaBanca.Provincia = RigheDati.Current("PROVINCIA")
            RiempiStrutturaBanca.Indirizzo = RigheDati.Current("INDIRIZZO")
            RiempiStrutturaBanca.Civico = RigheDati.Current("CIVICO")
            RiempiStrutturaBanca.Cap = RigheDati.Current("CAP")
            RiempiStrutturaBanca.Nazione = RigheDati.Current("NAZIONE")
            RiempiStrutturaBanca.IDInternazionale = RigheDati.Current("IDINTERNAZIONALE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaBanca = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant: returns Nothing when the connection fails or no bank matches.
    ''' </summary>
    Public Function RecuperaBanca(ByVal Codice As String) As Banca
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            RecuperaBanca = RecuperaBanca(myConnection, Nothing, Codice)
            myConnection.Close()
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBanca = Nothing
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only variant that forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaBanca(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Banca
        Try
            RecuperaBanca = RecuperaBanca(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBanca = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the bank with the given code that belongs to the current company or to no company. The
    ''' rows are filled into an in-memory table and each is mapped in turn. If more than one row
    ''' matches, such as a shared row and a company row with the same code, the result is the last
    ''' row read.
    ''' </summary>
    Public Function RecuperaBanca(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As Banca
        Dim myCommand As Odbc.OdbcCommand = Nothing
        Dim myDataAdapter As Odbc.OdbcDataAdapter = Nothing
        Dim mytable As DataTable

        Dim MyEnum As System.Collections.IEnumerator
        Try
            ' Unlike the payment-mode lookup, this query does not filter on STATO, so rows whose
            ' STATO has been set are still returned.
            Dim StrSql As String = "SELECT * FROM an_banche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSql = StrSql & " AND CODICE=?"
            If DBTran IsNot Nothing Then
                myCommand = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                myCommand = New OdbcCommand(StrSql, DBdata)
            End If
            myCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@Codice", Codice & "")
            myDataAdapter = New OdbcDataAdapter(myCommand)
            mytable = New DataTable
            myDataAdapter.Fill(mytable)

            MyEnum = mytable.Rows.GetEnumerator
            ' Starting from Nothing makes an empty result set return Nothing.
            RecuperaBanca = Nothing

            While MyEnum.MoveNext
                RecuperaBanca = RiempiStrutturaBanca(MyEnum)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBanca = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant of the ABI/CAB lookup on its own connection.
    ''' </summary>
    Public Function RecuperaBancaDaAbiCab(ByVal Abi As String, ByVal Cab As String) As Banca
        Dim myConnection As New OdbcConnection
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()
            RecuperaBancaDaAbiCab = RecuperaBancaDaAbiCab(myConnection, Nothing, Abi, Cab)
            myConnection.Close()
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBancaDaAbiCab = Nothing
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only variant that forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaBancaDaAbiCab(ByRef DBdata As OdbcConnection, ByVal Abi As String, ByVal Cab As String) As Banca
        Try
            RecuperaBancaDaAbiCab = RecuperaBancaDaAbiCab(DBdata, Nothing, Abi, Cab)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBancaDaAbiCab = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same approach as RecuperaBanca but keyed on the ABI and CAB pair: company or shared rows
    ''' only, the last matching row wins and no match gives Nothing.
    ''' </summary>
    Public Function RecuperaBancaDaAbiCab(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Abi As String, ByVal Cab As String) As Banca
        Dim myCommand As OdbcCommand = Nothing
        Dim myDataAdapter As OdbcDataAdapter = Nothing
        Dim mytable As DataTable

        Dim MyEnum As System.Collections.IEnumerator
        Try
            Dim StrSql As String = "SELECT * FROM an_banche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSql = StrSql & " AND ABI=? AND CAB=?"
            If DBTran IsNot Nothing Then
                myCommand = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                myCommand = New OdbcCommand(StrSql, DBdata)
            End If
            myCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@Abi", Abi & "")
            myCommand.Parameters.AddWithValue("@Cab", Cab & "")
            myDataAdapter = New OdbcDataAdapter(myCommand)
            mytable = New DataTable
            myDataAdapter.Fill(mytable)

            MyEnum = mytable.Rows.GetEnumerator
            RecuperaBancaDaAbiCab = Nothing

            While MyEnum.MoveNext
                RecuperaBancaDaAbiCab = RiempiStrutturaBanca(MyEnum)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaBancaDaAbiCab = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one bank inside its own transaction, committing only when the inner insert returns
    ''' True.
    ''' </summary>
    Public Function InserisciBanca(ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String, ByVal IDInternazionale As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()

            myTran = myConnection.BeginTransaction()

            If Not InserisciBanca(myConnection, myTran, Codice, Descrizione, Abi, Cab, Localita, Provincia, Indirizzo, Civico, Cap, Nazione, IDInternazionale) Then
                ' The inner method has already logged its error; throwing here routes control to
                ' the rollback, so one failure produces two log entries.
                Throw New Exception("Er_InserisciBanca_" & Codice)
            End If

            myTran.Commit()
            myConnection.Close()
            InserisciBanca = True
            Exit Function
        Catch ex As Exception
            ' myTran is still Nothing when the failure happened before BeginTransaction, for
            ' example while opening the connection, so there is nothing to roll back.
            If myTran IsNot Nothing Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciBanca = False
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a bank row for the current company in the caller's connection and transaction.
    ''' PWDATA gets the database time and PWUTENTE and PWPROGRAMMA get the current user and program.
    ''' INUSE, USERINUSE, PRGINUSE and STATO start as 0 or empty.
    ''' </summary>
    Public Function InserisciBanca(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String, ByVal IDInternazionale As String) As Boolean
        Try
            Dim StrSql As String = "INSERT INTO an_banche (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            StrSql = StrSql & "CODICE,DESCRIZIONE,ABI,CAB,LOCALITA,PROVINCIA,INDIRIZZO,CIVICO,CAP,NAZIONE,IDINTERNAZIONALE)"
            ' The VALUES list holds 14 markers, three for user, program and company and eleven for
            ' the bank fields, matching the 14 parameters added below in the same order.
            StrSql = StrSql & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?,"
            StrSql = StrSql & "?"
            StrSql = StrSql & ")"
            Dim myCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(StrSql, DBdata)
            Else
                myCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            myCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            myCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@Codice", Codice & "")
            myCommand.Parameters.AddWithValue("@Descrizione", Descrizione & "")
            myCommand.Parameters.AddWithValue("@Abi", Abi & "")
            myCommand.Parameters.AddWithValue("@Cab", Cab & "")
            myCommand.Parameters.AddWithValue("@Localita", Localita & "")
            myCommand.Parameters.AddWithValue("@Provincia", Provincia & "")
            myCommand.Parameters.AddWithValue("@Indirizzo", Indirizzo & "")
            myCommand.Parameters.AddWithValue("@Civico", Civico & "")
            myCommand.Parameters.AddWithValue("@Cap", Cap & "")
            myCommand.Parameters.AddWithValue("@Nazione", Nazione & "")
            myCommand.Parameters.AddWithValue("@IDInternazionale", IDInternazionale & "")
            ' Anything other than exactly one inserted row counts as failure, so the method
            ' returns False.
            If myCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            InserisciBanca = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciBanca = False
        End Try
    End Function

    ''' <summary>
    ''' Updates one bank inside its own transaction, committing only when the inner update returns
    ''' True and rolling back otherwise.
    ''' </summary>
    Public Function ModificaBanca(ByVal OldCodice As String, ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String, ByVal IDInternazionale As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()

            myTran = myConnection.BeginTransaction()

            If Not ModificaBanca(myConnection, myTran, OldCodice, Codice, Descrizione, Abi, Cab, Localita, Provincia, Indirizzo, Civico, Cap, Nazione, IDInternazionale) Then
                Throw New Exception("Er_ModificaBanca_" & Codice)
            End If

            myTran.Commit()
            myConnection.Close()
            ModificaBanca = True
            Exit Function
        Catch ex As Exception
            If myTran IsNot Nothing Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaBanca = False
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every data column of the row whose code is OldCodice, so the code itself can change
    ''' when Codice differs. DITTA is overwritten with the current company, so a row previously
    ''' shared by all companies (empty DITTA) becomes owned by the current one after an update.
    ''' </summary>
    Public Function ModificaBanca(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal OldCodice As String, ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String, ByVal IDInternazionale As String) As Boolean
        Try
            Dim StrSql As String = "UPDATE an_banche SET "
            StrSql = StrSql & "PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & "PWUTENTE=?,"
            StrSql = StrSql & "PWPROGRAMMA=?,"
            StrSql = StrSql & "DITTA=?,"
            StrSql = StrSql & "CODICE=?,"
            StrSql = StrSql & "DESCRIZIONE=?,"
            StrSql = StrSql & "ABI=?,"
            StrSql = StrSql & "CAB=?,"
            StrSql = StrSql & "LOCALITA=?,"
            StrSql = StrSql & "PROVINCIA=?,"
            StrSql = StrSql & "INDIRIZZO=?,"
            StrSql = StrSql & "CIVICO=?,"
            StrSql = StrSql & "CAP=?,"
            StrSql = StrSql & "NAZIONE=?,"
            StrSql = StrSql & "IDINTERNAZIONALE=?"
            ' The WHERE clause filters on CODICE alone, with no company condition; its marker is
            ' the fifteenth and binds to OldCodice, which is added last.
            StrSql = StrSql & " WHERE CODICE=?"
            Dim myCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCommand = New OdbcCommand(StrSql, DBdata)
            Else
                myCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            myCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            myCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("@Codice", Codice & "")
            myCommand.Parameters.AddWithValue("@Descrizione", Descrizione & "")
            myCommand.Parameters.AddWithValue("@Abi", Abi & "")
            myCommand.Parameters.AddWithValue("@Cab", Cab & "")
            myCommand.Parameters.AddWithValue("@Localita", Localita & "")
            myCommand.Parameters.AddWithValue("@Provincia", Provincia & "")
            myCommand.Parameters.AddWithValue("@Indirizzo", Indirizzo & "")
            myCommand.Parameters.AddWithValue("@Civico", Civico & "")
            myCommand.Parameters.AddWithValue("@Cap", Cap & "")
            myCommand.Parameters.AddWithValue("@Nazione", Nazione & "")
            myCommand.Parameters.AddWithValue("@IDInternazionale", IDInternazionale & "")
            myCommand.Parameters.AddWithValue("@OldCodice", OldCodice & "")
            ' The update must touch exactly one row: no match, or several rows sharing the old
            ' code, both return False, and the transactional wrapper then rolls back.
            If myCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            ModificaBanca = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaBanca = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one bank inside its own transaction, rolling back when the inner delete does not
    ''' report success.
    ''' </summary>
    Public Function EliminaBanca(ByVal Codice As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()

            myTran = myConnection.BeginTransaction()

            If Not EliminaBanca(myConnection, myTran, Codice) Then
                Throw New Exception("Er_EliminaBanca_" & Codice)
            End If

            myTran.Commit()
            myConnection.Close()
            EliminaBanca = True
            Exit Function
        Catch ex As Exception
            If myTran IsNot Nothing Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaBanca = False
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row with this code through Utility.DeleteRecord, whose WHERE conditions are
    ''' literal strings. The code is therefore embedded as an SQL literal with single quotes
    ''' doubled, so O'B becomes CODICE='O''B'. There is no company condition, and the call succeeds
    ''' only when DeleteRecord returns 1.
    ''' </summary>
    Public Function EliminaBanca(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim whereFields As New StringCollection
            whereFields.Add("CODICE='" & Replace(Codice & "", "'", "''") & "'")
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_banche", whereFields, True) <> 1 Then
                Throw New Exception("Er_EliminaBanca_" & Codice)
            End If
            EliminaBanca = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaBanca = False
        End Try
    End Function

    ''' <summary>
    ''' Sets the STATO flag of one bank inside its own transaction, rolling back when the inner call
    ''' does not report success.
    ''' </summary>
    Public Function AnnullaBanca(ByVal Codice As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()

            myTran = myConnection.BeginTransaction()

            If Not AnnullaBanca(myConnection, myTran, Codice) Then
                Throw New Exception("Er_AnnullaBanca_" & Codice)
            End If

            myTran.Commit()
            myConnection.Close()
            AnnullaBanca = True
            Exit Function
        Catch ex As Exception
            If myTran IsNot Nothing Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AnnullaBanca = False
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Instead of removing the row, asks Utility.SetFlag to write A into STATO for the row with
    ''' this code, quoted the same way as in EliminaBanca; success requires a return value of
    ''' exactly 1.
    ''' </summary>
    Public Function AnnullaBanca(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim whereFields As New StringCollection
            whereFields.Add("CODICE='" & Replace(Codice & "", "'", "''") & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "an_banche", "A", "STATO", whereFields) <> 1 Then
                Throw New Exception("Er_AnnullaBanca_" & Codice)
            End If
            AnnullaBanca = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaBanca = False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that updates the bank found by its old ABI and CAB pair instead of its
    ''' code. It takes no IDInternazionale argument and reports failure with the Er_ModificaBanca_
    ''' prefix, the same one ModificaBanca uses.
    ''' </summary>
    Public Function ModificaBancaDaAbiCab(ByVal OldAbi As String, ByVal OldCab As String, ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String) As Boolean
        Dim myConnection As New OdbcConnection
        Dim myTran As OdbcTransaction = Nothing
        Try
            myConnection.ConnectionString = Login.DBAziendaString
            myConnection.Open()

            myTran = myConnection.BeginTransaction()

            If Not ModificaBancaDaAbiCab(myConnection, myTran, OldAbi, OldCab, Codice, Descrizione, Abi, Cab, Localita, Provincia, Indirizzo, Civico, Cap, Nazione) Then
                Throw New Exception("Er_ModificaBanca_" & Codice)
            End If

            myTran.Commit()
            myConnection.Close()
            ModificaBancaDaAbiCab = True
            Exit Function
        Catch ex As Exception
            If myTran IsNot Nothing Then myTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaBancaDaAbiCab = False
        Finally
            If myConnection.State Then myConnection.Close()
        End Try
    End Function

#End Region

End Class
