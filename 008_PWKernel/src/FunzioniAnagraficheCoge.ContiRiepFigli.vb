' Checks for, lists and reads the state of the summary accounts (an_contiriep, vl_contiriepge) for
' the current company. A row belongs to the company when DITTA is null, empty or equal to
' Login.Azienda. Each public function has up to three overloads. One opens and closes its own
' connection from Login.DBAziendaString, one takes a connection and passes Nothing as the
' transaction, and one does the work, enlisting its command in the transaction when one is given.
' Exceptions are logged with Login.Utente and become a sentinel result: False, Nothing or "-1".
' The SezConto variants keep a child whose section is SezConto.Nessuno only if a nested presence
' check finds children of its own, then load each kept account through RecuperaContoRiepilogo.
Imports System.IO
Imports OfficeOpenXml
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Controlla se esiste almeno un conto riepilogo figlio
    ''' Ho precisato DITTA = Azienda perchè, sembra, in clienti/fornitori, va bene così
    ''' </summary>
    Public Function PresenzaContiRiepFigli(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As Boolean
        ' The answer comes from a COUNT(*) of matching children, so no rows are read. Any failure
        ' is logged and reported as False, so callers cannot tell "no children" from "query
        ' failed".
        Try
            Dim Counter As New System.Collections.ArrayList
            Dim StrSQLQuery As String
            ' The ODBC ? placeholders are positional. Parameters must be added in the order the
            ' placeholders appear in the final text, DITTA first and then CODCONTORIEPPADRE. The
            ' optional STATO clause between them adds no placeholder.
            StrSQLQuery = "SELECT COUNT(*) FROM an_contiriep WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            ' An account counts as active when STATO is null or empty; every other value is
            ' filtered out.
            If VisualSoloAttivi = True Then
                StrSQLQuery += " AND (STATO IS NULL OR STATO='')"
            End If

            StrSQLQuery += " AND CODCONTORIEPPADRE=?"
            StrSQLQuery += " AND PIANO=" & Piano

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            ' With a transaction the count runs inside it and sees the caller's pending changes;
            ' without one it runs on the bare connection.
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata, DBdataTran)
            End If
            ' A null Azienda is bound as "", so DITTA=? repeats DITTA='' and only rows without a
            ' company match.
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A null parent code is bound as "", so only children whose CODCONTORIEPPADRE is empty
            ' are counted.
            DBcommand.Parameters.AddWithValue("@CODCONTORIEPPADRE", If(CodContoRiepPadre, ""))
            Dim Puntatore As Object = DBcommand.ExecuteScalar
            ' ExecuteScalar returns the count, so for example 3 gives True, while 0 or a missing
            ' value gives False.
            If Puntatore IsNot Nothing AndAlso Puntatore IsNot DBNull.Value And Not Puntatore = 0 Then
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
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli in cui PianoCalcolato è specificato
    ''' </summary>
    Public Function RecuperaContiRiepFigliConPianoSezConto(ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        ' This overload owns the connection: it opens it and closes it on every path.
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetArr As System.Collections.ArrayList
            RetArr = RecuperaContiRiepFigliConPianoSezConto(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato)

            ' Closing here returns the connection before the result is handed back; the Finally
            ' check covers the paths where an exception skipped this line.
            DBdata.Close()
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing, not an empty list, signals an error, so callers must test for Nothing
            ' before iterating.
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli in cui PianoCalcolato è specificato
    ''' </summary>
    Public Function RecuperaContiRiepFigliConPianoSezConto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        Try

            ' Nothing as the transaction makes the worker build its command on the connection
            ' alone.
            Return RecuperaContiRiepFigliConPianoSezConto(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli in cui PianoCalcolato è specificato
    ''' </summary>
    Public Function RecuperaContiRiepFigliConPianoSezConto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        Try
            Dim RetArr As New System.Collections.ArrayList
            Dim DBcommand As Odbc.OdbcCommand = Nothing

            ' DISTINCT works over CODICE, SEZCONTO and TIPOCONTO together. Only CODICE and
            ' SEZCONTO are used below, because the full account is reloaded per row.
            Dim StrSQLQuery As String = "SELECT DISTINCT CODICE,SEZCONTO,TIPOCONTO  FROM vl_contiriepge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            If VisualSoloAttivi = True Then
                StrSQLQuery += " AND (STATO IS NULL OR STATO='')"
            End If
            StrSQLQuery += " AND CODCONTORIEPPADRE=?"
            ' The enum value is written as its number, so a section of value 2 produces
            ' "SEZCONTO=-1 OR SEZCONTO=2". Rows marked -1 match every requested section.
            StrSQLQuery += " AND  (SEZCONTO=" & -1 & " OR SEZCONTO=" & SezConto & ")"
            StrSQLQuery += " AND PIANO=" & Piano
            ' Three cases are traced here. With Piano=0 and Level=0 the filter is only
            ' LIVELLORICL=0. With Piano=0 and Level=2 it is "(LIVELLORICL=2 AND
            ' CONTORIEPILOGOA2<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA2='')". With Piano=4 and
            ' Level=1 it is only "CONTORIEPILOGOA1<>''".
            If Piano = 0 AndAlso LivelloRiclassificato = 0 Then
                StrSQLQuery += " AND LIVELLORICL=0"
            ElseIf Piano = 0 Then 'Riclassificato
                StrSQLQuery += " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
            Else
                StrSQLQuery += " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>''"
            End If
            ' Sorting by CODICE makes the returned list follow account code order.
            StrSQLQuery += " ORDER BY CODICE"
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DBcommand.Parameters.AddWithValue("@CODCONTORIEPPADRE", If(CodContoRiepPadre, ""))
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBDataTable As New DataTable
            DBAdapter.Fill(DBDataTable)
            For Each row As DataRow In DBDataTable.Rows
                ' The trimmed SEZCONTO text is compared with the enum through VB's implicit
                ' conversion. A row in section Nessuno is kept only when the nested check, run
                ' with the same plan, section and level filters, finds children of its own.
                If (row("SEZCONTO") & "").Trim = FunzioniAnagraficheCoge.SezConto.Nessuno Then
                    If PresenzaContiRiepFigliDaPianoSezConto(DBdata, DBdataTran, (row("CODICE") & "").Trim, Piano, VisualSoloAttivi, SezConto, LivelloRiclassificato) = True Then
                        ' Each kept code is reloaded in full through RecuperaContoRiepilogo on the
                        ' same connection and transaction, which costs one more query per row.
                        RetArr.Add(RecuperaContoRiepilogo(DBdata, DBdataTran, (row("CODICE") & "").Trim, Piano))
                    End If
                Else
                    RetArr.Add(RecuperaContoRiepilogo(DBdata, DBdataTran, (row("CODICE") & "").Trim, Piano))
                End If
            Next
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure on any row discards the entries already gathered and returns Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigliConSezConto(ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetArr As System.Collections.ArrayList
            RetArr = RecuperaContiRiepFigliConSezConto(DBdata, Nothing, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato)

            DBdata.Close()
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigliConSezConto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        Try

            Return RecuperaContiRiepFigliConSezConto(DBdata, Nothing, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigliConSezConto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer) As System.Collections.ArrayList
        Try
            ' The three reclassification plan numbers are read from the accounting configuration
            ' in the caller's connection and transaction. They are then handed to the
            ' nine-argument overload, which callers already holding them can call directly.
            Dim FunzPW As New FunzioniPegasoWeb(Login)
            Dim PianoRicl1 As Integer = FunzPW.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1")
            Dim PianoRicl2 As Integer = FunzPW.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2")
            Dim PianoRicl3 As Integer = FunzPW.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3")
            Return RecuperaContiRiepFigliConSezConto(DBdata, DBdataTran, CodContoRiepPadre, VisualSoloAttivi, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigliConSezConto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal VisualSoloAttivi As Boolean, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer) As System.Collections.ArrayList
        Try
            Dim RetArr As New System.Collections.ArrayList
            ' Controllo stores "CODICE-PIANO" keys of accounts already added. Rows with the same
            ' code and plan can still arrive twice, because DISTINCT includes SEZCONTO and level 0
            ' does not filter on plan.
            Dim Controllo As New System.Collections.ArrayList
            Dim DBcommand As Odbc.OdbcCommand = Nothing
            ' The level picks the configured plan: for example, Level=2 with PIANORICL2=5 gives
            ' plan 5. Level 0 and any level outside 1 to 3 leave the plan at 0.
            Dim PianoRiclCorrente As Integer = 0
            Select Case LivelloRiclassificato
                Case 0 : PianoRiclCorrente = 0
                Case 1 : PianoRiclCorrente = PianoRicl1
                Case 2 : PianoRiclCorrente = PianoRicl2
                Case 3 : PianoRiclCorrente = PianoRicl3
            End Select
            ' PIANO is selected because it is not fixed for level 0. Each row's own plan is then
            ' used for the dedup key and for the reload.
            Dim StrSQLQuery As String = "SELECT DISTINCT CODICE,PIANO,SEZCONTO FROM vl_contiriepge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            If VisualSoloAttivi = True Then
                StrSQLQuery += " AND (STATO IS NULL OR STATO='')"
            End If
            StrSQLQuery += " AND CODCONTORIEPPADRE=?"
            StrSQLQuery += " AND  (SEZCONTO=" & -1 & " OR SEZCONTO=" & SezConto & ")"
            ' Level 0 filters only on LIVELLORICL=0, across all plans. Level n with configured
            ' plan p≠0 gives "PIANO=p AND LIVELLORICL=n". Plan 0 gives PIANO=0 plus the same
            ' either-or clause on CONTORIEPILOGOAn as the plan-based overload.
            If LivelloRiclassificato = 0 Then
                StrSQLQuery += " AND LIVELLORICL=0"
            Else
                StrSQLQuery += " AND PIANO=" & PianoRiclCorrente
                If PianoRiclCorrente = 0 Then 'Riclassificato
                    StrSQLQuery += " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    StrSQLQuery += " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If
            StrSQLQuery += " ORDER BY CODICE"
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DBcommand.Parameters.AddWithValue("@CODCONTORIEPPADRE", If(CodContoRiepPadre, ""))
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBDataTable As New DataTable
            DBAdapter.Fill(DBDataTable)
            For Each row As DataRow In DBDataTable.Rows
                If (row("SEZCONTO") & "").Trim = FunzioniAnagraficheCoge.SezConto.Nessuno Then
                    ' The nested check gets the three plan numbers passed in, so it resolves the
                    ' level exactly as this query did.
                    If PresenzaContiRiepFigliDaSezConto(DBdata, DBdataTran, (row("CODICE") & "").Trim, VisualSoloAttivi, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3) = True Then
                        ' For code "A10" in plan 2 the key is "A10-2". A later row with the same
                        ' code and plan, for instance one with section -1, is skipped.
                        If Controllo.Contains((row("CODICE") & "").Trim & "-" & (row("PIANO") & "").Trim) = False Then
                            ' The row's own PIANO value is passed on as it stands, so the reload
                            ' uses the plan the row came from.
                            RetArr.Add(RecuperaContoRiepilogo(DBdata, DBdataTran, (row("CODICE") & "").Trim, row("PIANO")))
                            Controllo.Add((row("CODICE") & "").Trim & "-" & (row("PIANO") & "").Trim)
                        End If
                    End If
                Else
                    If Controllo.Contains((row("CODICE") & "").Trim & "-" & (row("PIANO") & "").Trim) = False Then
                        ' This branch differs from the one above only by skipping the child check,
                        ' because the row's section is not Nessuno.
                        RetArr.Add(RecuperaContoRiepilogo(DBdata, DBdataTran, (row("CODICE") & "").Trim, row("PIANO")))
                        Controllo.Add((row("CODICE") & "").Trim & "-" & (row("PIANO") & "").Trim)
                    End If
                End If
            Next
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' As in the other list functions, Nothing on error lets callers tell a failure from an
            ' empty result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigli(ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As System.Collections.ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetArr As System.Collections.ArrayList
            RetArr = RecuperaContiRiepFigli(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi)

            DBdata.Close()
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigli(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As System.Collections.ArrayList
        Try

            Return RecuperaContiRiepFigli(DBdata, Nothing, CodContoRiepPadre, Piano, VisualSoloAttivi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un ArrayList CCStruct con tutti i conti riepilogo figli
    ''' </summary>
    Public Function RecuperaContiRiepFigli(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiepPadre As String, ByVal Piano As Integer, ByVal VisualSoloAttivi As Boolean) As System.Collections.ArrayList
        Try
            Dim RetArr As New System.Collections.ArrayList

            ' The full row is selected so RiempiStrutturaContoRiepilogo can build each entry
            ' without a second query. This list is not filtered by section or level and skips the
            ' child check.
            Dim StrSQLQuery As String = "SELECT * FROM an_contiriep WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            If VisualSoloAttivi = True Then
                StrSQLQuery += " AND (STATO IS NULL OR STATO='')"
            End If
            StrSQLQuery += " AND CODCONTORIEPPADRE=?"
            ' The plan is fixed by the caller, so only direct children within that single plan are
            ' returned.
            StrSQLQuery += " AND PIANO=" & Piano
            StrSQLQuery += " ORDER BY CODICE"
            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DBcommand.Parameters.AddWithValue("@CODCONTORIEPPADRE", If(CodContoRiepPadre, ""))
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBDataTable As New DataTable
            DBAdapter.Fill(DBDataTable)
            For Each row As DataRow In DBDataTable.Rows
                ' Each row is turned into its structure in CODICE order; an empty result gives an
                ' empty list, not Nothing.
                RetArr.Add(RiempiStrutturaContoRiepilogo(row))
            Next
            Return RetArr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera lo stato del conto riepilogo identificato da CodiceConto
    ''' Valori di ritorno:
    ''' -1 in caso di errore
    ''' "" se il conto e lo stato sono stati trovati  e sono validi (si crede valido una stringa vuota o A)
    ''' "E" se il conto è stato trovato ma lo stato è di ELIMINATO
    ''' </summary>
    Public Function RecuperaStatoContoRiepilogo(ByVal CodiceConto As String, ByVal Piano As Integer) As String
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Stato As String
            Stato = RecuperaStatoContoRiepilogo(DBdata, Nothing, CodiceConto, Piano)

            DBdata.Close()
            Return Stato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "-1"
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera lo stato del conto riepilogo identificato da CodiceConto
    ''' Valori di ritorno:
    ''' -1 in caso di errore
    ''' "" se il conto e lo stato sono stati trovati  e sono validi (si crede valido una stringa vuota o A)
    ''' "E" se il conto è stato trovato ma lo stato è di ELIMINATO
    ''' </summary>
    Public Function RecuperaStatoContoRiepilogo(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceConto As String, ByVal Piano As Integer) As String
        Try

            Return RecuperaStatoContoRiepilogo(DBData, Nothing, CodiceConto, Piano)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "-1"
        End Try
    End Function

    ''' <summary>
    ''' Recupera lo stato del conto riepilogo identificato da CodiceConto
    ''' Valori di ritorno:
    ''' -1 in caso di errore
    ''' "" se il conto e lo stato sono stati trovati  e sono validi (si crede valido una stringa vuota o A)
    ''' "E" se il conto è stato trovato ma lo stato è di ELIMINATO
    ''' </summary>
    Public Function RecuperaStatoContoRiepilogo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceConto As String, ByVal Piano As Integer) As String
        Try

            ' Starting from "" means an unknown code returns the same value as an account with an
            ' empty state.
            Dim Stato As String = ""
            ' No STATO filter is applied, because the state itself is what this query returns.
            Dim StrSQLQuery As String = "SELECT STATO FROM an_contiriep WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            StrSQLQuery += " AND CODICE = ?"
            StrSQLQuery += " AND PIANO=" & Piano
            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StrSQLQuery, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DBcommand.Parameters.AddWithValue("@CODICE", If(CodiceConto, ""))
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBDataTable As New DataTable
            DBAdapter.Fill(DBDataTable)
            For Each row As DataRow In DBDataTable.Rows
                ' Concatenating "" turns a DBNull state into "". If several rows match, for
                ' example one with an empty DITTA and one for the company, the last row read wins.
                Stato = row("STATO") & ""
            Next
            Return Stato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error sentinel is the string "-1", which callers must compare as text.
            Return "-1"
        End Try
    End Function

End Class
