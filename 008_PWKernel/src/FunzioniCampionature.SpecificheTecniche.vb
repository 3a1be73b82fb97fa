' Reads, inserts, edits and deletes technical specification rows in the dt_camp_stec table. Within
' each group of request key, model key and section, the ORDINE column is kept as a run of
' positions with no gaps. Most operations come as layered overloads: an outer one opens its own
' ODBC connection from Login.DBAziendaString, and for writes it also opens a transaction that it
' commits or rolls back. The innermost overload, which takes a connection and a transaction, does
' the SQL work, and the read operations add a middle overload for a caller's connection with no
' transaction. Failures are logged through Utility.LogRecord and reported as Nothing, False or -1
' rather than thrown. Rows become SpecificaTecnica objects through
' RiempiStrutturaSpecificaTecnica, which reads the enumerator's current row.
Imports TelnoVan.TelnoVan
Imports System.Drawing
Imports Ionic.Zip
Imports Siberix.ReportWriter

Partial Public Class FunzioniCampionature

#Region "SPECIFICATECNICHE"

    '---------------------------- SPECIFICA TECNICA ------------------------------
    Private Function RiempiStrutturaSpecificaTecnica(ByVal RigheDati As IEnumerator(Of DataRow)) As SpecificaTecnica
        Try
            ' Reads only the enumerator's current row and never advances it, so the caller must
            ' already have had MoveNext return True. Each column is assigned straight from the
            ' DataRow, so a missing column or a failed conversion ends in the Catch below.
            Return New SpecificaTecnica With {.Chiave = RigheDati.Current("CHIAVE"),
                                                      .ChiaveRichiesta = RigheDati.Current("CHIAVERICHIESTA"),
                                                      .ChiaveModello = RigheDati.Current("CHIAVEMODELLO"),
                                                      .DetRefModello = RigheDati.Current("DETREFMODELLO"),
                                                      .Sezione = RigheDati.Current("SEZIONE"),
                                                      .Ordine = RigheDati.Current("ORDINE"),
                                                      .Valore = RigheDati.Current("VALORE"),
                                                      .ValoreAlternativo = RigheDati.Current("VALOREALT"),
                                                      .Data = RigheDati.Current("DATA")}

        Catch ex As Exception
            ' A mapping failure yields Nothing, not an exception, so callers in a loop can receive
            ' Nothing for a row they asked for.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection, delegates to the innermost overload with no transaction and
    ''' returns Nothing on any failure. The Finally block closes the connection when an exception
    ''' has left it open; after the normal Close it does nothing.
    ''' </summary>
    Public Function RecuperaSpecificaTecnica(ByVal Chiave As Integer) As SpecificaTecnica

        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim ris As SpecificaTecnica = RecuperaSpecificaTecnica(DBAzienda, Nothing, Chiave)

            DBAzienda.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller has already opened and still owns; it is not closed here, and
    ''' the query runs outside any transaction.
    ''' </summary>
    Public Function RecuperaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As SpecificaTecnica
        Try
            Return RecuperaSpecificaTecnica(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by CHIAVE. If no row matches, it returns a freshly constructed
    ''' SpecificaTecnica rather than Nothing, and the edit and delete methods check its Chiave for a
    ''' positive value to detect that case.
    ''' </summary>
    Public Function RecuperaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As SpecificaTecnica

        Try
            Dim sSQL As String = "SELECT * FROM dt_camp_stec WHERE CHIAVE=" & Chiave
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            ' Utility.GetIEnumerator signals failure by returning Nothing; throwing here sends the
            ' failing SQL text into the log and makes the method return Nothing.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim Ris As New SpecificaTecnica
            ' If more than one row matched, each pass overwrites Ris, so the last row read is the
            ' one returned.
            While RigheDati.MoveNext
                Ris = RiempiStrutturaSpecificaTecnica(RigheDati)
            End While

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the model keys used by a request, each once; the result is an empty list when there
    ''' are none and Nothing on failure.
    ''' </summary>
    Public Function RecuperaModelli_DaChiaveRichiesta(ByVal ChiaveRichiesta As Integer) As ArrayList
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim ris As ArrayList = RecuperaModelli_DaChiaveRichiesta(DBAzienda, Nothing, ChiaveRichiesta)

            DBAzienda.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    Public Function RecuperaModelli_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer) As ArrayList
        Try
            Return RecuperaModelli_DaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaModelli_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer) As ArrayList
        Try
            ' DISTINCT collapses the many specification rows of one model into a single key. For
            ' example, ten rows spread over models 5 and 7 give the list {5, 7}.
            Dim sSQL As String = "SELECT distinct CHIAVEMODELLO FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & ChiaveRichiesta

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim Ris As New ArrayList
            While RigheDati.MoveNext
                Ris.Add(RigheDati.Current("CHIAVEMODELLO"))
            End While

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the next free ORDINE position in a request, model and section group, or -1 on
    ''' failure. This lets callers tell an error apart from a valid position, which is always 1 or
    ''' more.
    ''' </summary>
    Public Function RecuperaMaxOrdineDettaglioSpecifica(ByVal ChiaveRichiesta As Integer, ByVal ChiaveModello As Integer, ByVal Sezione As Sezione) As Integer

        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim ris As Integer = RecuperaMaxOrdineDettaglioSpecifica(DBAzienda, Nothing, ChiaveRichiesta, ChiaveModello, Sezione)
            DBAzienda.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes the Integer model key on to the innermost overload, whose ChiaveModello parameter is
    ''' a String; either way the key is concatenated into the SQL unquoted.
    ''' </summary>
    Public Function RecuperaMaxOrdineDettaglioSpecifica(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer, ByVal ChiaveModello As Integer, ByVal Sezione As Sezione) As Integer
        Try
            Return RecuperaMaxOrdineDettaglioSpecifica(DBdata, Nothing, ChiaveRichiesta, ChiaveModello, Sezione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function RecuperaMaxOrdineDettaglioSpecifica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal ChiaveModello As String, ByVal Sezione As Sezione) As Integer
        Try
            Dim MaxOrdine As Integer = 0
            Dim sSQL As String = "SELECT MAX(ORDINE) FROM dt_camp_stec where CHIAVERICHIESTA=" & ChiaveRichiesta & " AND CHIAVEMODELLO=" & ChiaveModello & " and SEZIONE=" & Sezione
            Dim Stm As Odbc.OdbcCommand = Nothing
            ' Attaches the transaction only when one is supplied, so this overload also works on a
            ' plain connection from the outer overloads.
            If DBdataTran Is Nothing Then Stm = New Odbc.OdbcCommand(sSQL, DBdata) Else Stm = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)

            ' MAX over an empty group returns a database NULL; concatenating with an empty string
            ' turns that, or Nothing, into an empty string, which the test below catches.
            Dim RecuperaMaxOrdine As String = Stm.ExecuteScalar & ""
            ' Existing positions 1, 2 and 3 give MAX 3, so the method returns 4; an empty group
            ' returns 1, the first position.
            If RecuperaMaxOrdine.Trim <> "" Then
                MaxOrdine = Integer.Parse(RecuperaMaxOrdine) + 1
            Else
                MaxOrdine = 1
            End If

            Return MaxOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own transaction, so the shift that makes room and the INSERT itself
    ''' are committed together, or both are rolled back if either fails.
    ''' </summary>
    Public Function InserisciSpecificatecnica(ByVal ChiaveRichiesta As Integer, ByVal ChiaveModello As Integer, ByVal DettagliORefModello As Integer, ByVal Sezione As Sezione, ByVal Ordine As Integer, ByVal Valore As String, ByVal ValoreAlternativo As String, ByVal Data As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If Not InserisciSpecificatecnica(DBAzienda, DBAziendaTran, ChiaveRichiesta, ChiaveModello, DettagliORefModello, Sezione, Ordine, Valore, ValoreAlternativo, Data) Then
                Throw New Exception("er_InserisciSpecificatecnica")
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a row at position Ordine, moving the existing rows of the same request, model and
    ''' section group aside first. The transaction argument goes into every command, so it must
    ''' belong to DBdata.
    ''' </summary>
    Public Function InserisciSpecificatecnica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal ChiaveModello As Integer, ByVal DettagliRefModello As Integer, ByVal Sezione As Sezione, ByVal Ordine As Integer, ByVal Valore As String, ByVal ValoreAlternativo As String, ByVal Data As Integer) As Boolean
        Try
            ' Checks whether position Ordine is already taken in the target group; if it is free,
            ' nothing has to move.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & ChiaveRichiesta & " AND CHIAVEMODELLO=" & ChiaveModello & " AND SEZIONE=" & Sezione & " AND ORDINE=" & Ordine
            Dim Stm As Odbc.OdbcCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            If Stm.ExecuteScalar >= 1 Then
                ' Opens a gap by shifting every row at or after Ordine up by one. With positions
                ' 1, 2 and 3, inserting at 2 turns the old 2 and 3 into 3 and 4, and the new row
                ' takes 2.
                Dim sSQLoreder = "UPDATE dt_camp_stec SET ORDINE=ORDINE+1 WHERE CHIAVERICHIESTA=" & ChiaveRichiesta & " AND CHIAVEMODELLO=" & ChiaveModello & " AND SEZIONE=" & Sezione & " AND ORDINE>=" & Ordine
                Stm = New Odbc.OdbcCommand(sSQLoreder, DBdata, DBdataTran)
                ' The count above found at least one row in the shifted range, so an update that
                ' touches no rows means the data changed between the two statements, and the whole
                ' insert fails.
                If Not Stm.ExecuteNonQuery() >= 1 Then
                    Throw New Exception("ER_ModificaSpecificaTecnicaOrdineElementi")
                End If
            End If

            ' The lock columns INUSE, USERINUSE and PRGINUSE start cleared, the audit columns come
            ' from Login and the database clock, and STATO starts empty.
            sSQL = "INSERT INTO dt_camp_stec (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERICHIESTA,CHIAVEMODELLO,DETREFMODELLO,SEZIONE,ORDINE,VALORE,VALOREALT,DATA)"
            sSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The new CHIAVE is computed inside the INSERT as the table-wide maximum plus one, or
            ' 1 for an empty table; for example, a highest key of 41 gives 42. The alias NEWK
            ' names the table in the subquery.
            sSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_stec AS NEWK),"
            sSQL += ChiaveRichiesta & ","
            sSQL += ChiaveModello & ","
            sSQL += DettagliRefModello & ","
            sSQL += Sezione & ","
            sSQL += Ordine & ","
            ' Concatenating with an empty string turns a Nothing value into an empty string before
            ' validation. Unlike the edit path, the text is not trimmed here.
            sSQL += "'" & Utility.ValidateString(Valore & "", MatchType.StringaNormale) & "',"
            sSQL += "'" & Utility.ValidateString(ValoreAlternativo & "", MatchType.StringaNormale) & "',"
            sSQL &= Data
            sSQL += ")"

            Stm = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success; any other count makes the method return
            ' False, and the outer overload then rolls back the shift.
            If Not Stm.ExecuteNonQuery() = 1 Then
                Throw New Exception("Er_InserisciSpecificaTecnica")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the edit in its own transaction, so any reordering of neighbouring rows and the update
    ''' of the row itself succeed or fail together.
    ''' </summary>
    Public Function ModificaSpecificaTecnica(ByVal Chiave As Integer, ByVal Valore As String, ByVal ValoreAlternativo As String, ByVal Data As Integer, ByVal OrdineNuovo As Integer, ByVal OrdineAttuale As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If Not ModificaSpecificaTecnica(DBAzienda, DBAziendaTran, Chiave, Valore, ValoreAlternativo, Data, OrdineNuovo, OrdineAttuale) Then
                Throw New Exception("er_ModificaSpecificaTecnica_" & Chiave)
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the values of a row and optionally moves it from OrdineAttuale to OrdineNuovo within
    ''' its group. The shift relies on the OrdineAttuale supplied by the caller, not on the stored
    ''' ORDINE.
    ''' </summary>
    Public Function ModificaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Valore As String, ByVal ValoreAlternativo As String, ByVal Data As Integer, ByVal OrdineNuovo As Integer, ByVal OrdineAttuale As Integer) As Boolean

        Try

            ' Only the key is passed in, so the row is reloaded to learn its request, model and
            ' section, which define the group whose positions may shift.
            Dim SpecificaTecnica As SpecificaTecnica = RecuperaSpecificaTecnica(DBdata, DBdataTran, Chiave)

            ' A lookup that finds no row yields a Chiave that is not positive, and that is turned
            ' into a failure here.
            If SpecificaTecnica.Chiave <= 0 Then Throw New Exception("er_RecuperaSpecificaTecnica_" & Chiave)


            ' Counts rows already at the target position in the same group; the command is
            ' executed only if the position actually changes, thanks to short-circuit AndAlso.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & SpecificaTecnica.ChiaveRichiesta & " AND CHIAVEMODELLO=" & SpecificaTecnica.ChiaveModello & " AND SEZIONE=" & SpecificaTecnica.Sezione & " AND ORDINE=" & OrdineNuovo
            Dim Stm As Odbc.OdbcCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' When the position is unchanged, or the target is free, ORDINE is simply overwritten
            ' below and no neighbour moves. Both shift ranges leave out the edited row, which sits
            ' at OrdineAttuale.
            If OrdineNuovo <> OrdineAttuale AndAlso Stm.ExecuteScalar >= 1 Then
                ' Moving down shifts the lines in the range (OrdineAttuale, OrdineNuovo] up by one. For
                ' example, moving a line from 2 to 4 makes the old 3 and 4 become 2 and 3, and the
                ' edited line then takes 4.
                Dim sSQLoreder = "UPDATE dt_camp_stec SET ORDINE=ORDINE-1  WHERE CHIAVERICHIESTA=" & SpecificaTecnica.ChiaveRichiesta & " AND CHIAVEMODELLO=" & SpecificaTecnica.ChiaveModello & " AND SEZIONE=" & SpecificaTecnica.Sezione & " AND ORDINE>" & OrdineAttuale & " AND ORDINE<=" & OrdineNuovo
                ' Moving up shifts the lines in the range [OrdineNuovo, OrdineAttuale) down by one.
                If OrdineNuovo < OrdineAttuale Then sSQLoreder = "UPDATE dt_camp_stec SET ORDINE=ORDINE+1  WHERE CHIAVERICHIESTA=" & SpecificaTecnica.ChiaveRichiesta & " AND CHIAVEMODELLO=" & SpecificaTecnica.ChiaveModello & " AND SEZIONE=" & SpecificaTecnica.Sezione & " AND ORDINE>=" & OrdineNuovo & " AND ORDINE<" & OrdineAttuale
                Stm = New Odbc.OdbcCommand(sSQLoreder, DBdata, DBdataTran)
                ' The target position was occupied, so the shift must touch at least one row;
                ' touching none fails the edit and rolls it back.
                If Not Stm.ExecuteNonQuery() >= 1 Then
                    Throw New Exception("er_ModificaSpecificaTecnicaOrdineElementi")
                End If
            End If

            ' A single statement refreshes the audit columns and writes the trimmed texts, the
            ' date value and the new position, so the row ends up in the gap the shift opened.
            sSQL = "UPDATE dt_camp_stec SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL += " VALORE='" & Utility.ValidateString((Valore & "").Trim, MatchType.StringaNormale) & "',"
            sSQL += " VALOREALT='" & Utility.ValidateString((ValoreAlternativo & "").Trim, MatchType.StringaNormale) & "',"
            sSQL += " DATA=" & Data & ","
            sSQL += " ORDINE=" & OrdineNuovo
            sSQL += " WHERE CHIAVE=" & Chiave
            Stm = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' CHIAVE identifies a single row, so any count other than one fails the edit and rolls
            ' back any shift already made.
            If Not Stm.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_ModificaSpecificaTecnica_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row and closes the gap it leaves in one transaction, so the remaining positions
    ''' change only if the delete itself succeeds.
    ''' </summary>
    Public Function EliminaSpecificaTecnica(ByVal Chiave As Integer) As Boolean
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBAziendaTran As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            If Not EliminaSpecificaTecnica(DBAzienda, DBAziendaTran, Chiave) Then
                Throw New Exception("er_EliminaSpecificaTecnica_" & Chiave)
            End If
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a row by key after moving the later rows of its group down one place; Chiave is only
    ''' read, although it is passed by reference.
    ''' </summary>
    Public Function EliminaSpecificaTecnica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean

        Try

            ' The row is reloaded first, because its group and its ORDINE decide which neighbours
            ' must move down.
            Dim SpecificaTecnica As SpecificaTecnica = RecuperaSpecificaTecnica(DBdata, DBdataTran, Chiave)
            If SpecificaTecnica.Chiave <= 0 Then Throw New Exception("er_RecuperaSpecificaTecnica" & Chiave)


            ' Counts rows positioned after the one being removed; when it is the last in its
            ' group, no renumbering is needed.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & SpecificaTecnica.ChiaveRichiesta & " AND CHIAVEMODELLO=" & SpecificaTecnica.ChiaveModello & " AND SEZIONE=" & SpecificaTecnica.Sezione & " AND ORDINE>" & SpecificaTecnica.Ordine
            Dim Stm As Odbc.OdbcCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            If Stm.ExecuteScalar >= 1 Then
                ' Closes the gap: with positions 1 to 4, deleting 2 turns the old 3 and 4 into 2
                ' and 3.
                Dim sSQLoreder = "UPDATE dt_camp_stec SET ORDINE=ORDINE-1 WHERE CHIAVERICHIESTA=" & SpecificaTecnica.ChiaveRichiesta & " AND CHIAVEMODELLO=" & SpecificaTecnica.ChiaveModello & " AND SEZIONE=" & SpecificaTecnica.Sezione & " AND ORDINE>" & SpecificaTecnica.Ordine
                Stm = New Odbc.OdbcCommand(sSQLoreder, DBdata, DBdataTran)
                If Not Stm.ExecuteNonQuery() >= 0 Then
                    Throw New Exception("ER_ModificaSpecificaTecnicaOrdineElementi")
                End If
            End If

            ' Utility.DeleteRecord receives its filter as a list of conditions; here a single
            ' CHIAVE condition, so exactly one deleted row is expected and any other count fails
            ' the delete.
            Dim StringaUpdate As New Specialized.StringCollection()
            StringaUpdate.Add("CHIAVE=" & Chiave)
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_stec", StringaUpdate, True) = 1 Then
                Throw New Exception("er_EliminaSpecificaTecnica_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Opens a private connection to list every specification row of a request; it returns Nothing
    ''' on failure and an empty list when the request has none.
    ''' </summary>
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta(ByVal ChiaveRichiesta As Integer) As ArrayList
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim ris As ArrayList = RecuperaSpecificheTecniche_DaChiaveRichiesta(DBAzienda, Nothing, ChiaveRichiesta)
            DBAzienda.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer) As ArrayList
        Try
            Return RecuperaSpecificheTecniche_DaChiaveRichiesta(DBdata, Nothing, ChiaveRichiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The ORDER BY groups the rows by model, reference and section, and lists each group in
    ''' position order, which is the order the callers receive in the list.
    ''' </summary>
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer) As ArrayList
        Try
            Dim sSQL As String = "SELECT * FROM dt_camp_stec WHERE CHIAVERICHIESTA=" & ChiaveRichiesta & " ORDER BY CHIAVEMODELLO,DETREFMODELLO,SEZIONE,ORDINE"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)
            Dim Ris As New ArrayList
            While RigheDati.MoveNext
                ' Each list entry is the result of RiempiStrutturaSpecificaTecnica, so a row that
                ' fails to map appears as Nothing rather than stopping the loop.
                Ris.Add(RiempiStrutturaSpecificaTecnica(RigheDati))
            End While
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates to
    ''' RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione with no transaction, passing only the
    ''' request key and section. It returns Nothing if opening the connection or the call fails.
    ''' </summary>
    Public Function RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione_modello(ByVal ChiaveRichiesta As Integer, ByVal Sezione As Sezione) As ArrayList
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim ris As ArrayList = RecuperaSpecificheTecniche_DaChiaveRichiesta_Sezione(DBAzienda, Nothing, ChiaveRichiesta, Sezione)
            DBAzienda.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#End Region

End Class
