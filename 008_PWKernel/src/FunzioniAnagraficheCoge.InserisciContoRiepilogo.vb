' Reads and writes summary accounts in an_contiriep and the general-ledger accounts linked to them
' through the view vl_contiriepge, for the company in Login.Azienda. Several operations come as a
' chain of overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and one takes a connection plus an optional transaction and does the work. The outer
' overloads only delegate and close what they opened. SQL is built by concatenation, with code
' values passed through Utility.ValidateString. Where the company filter is written out, a row
' with a null or empty DITTA counts as shared by all companies. Failures are logged with
' Login.Utente and turned into a sentinel result (Nothing, -1 or False) rather than rethrown.
Option Strict Off
Option Explicit On

Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Returns one Conto per distinct row of ledger accounts under summary code CodContoRiep,
    ''' ordered by CODCONTOGE. LivelloRiclassificato 0 reads the base classification. Levels 1 to 3
    ''' take their plan number from PianoRicl1, PianoRicl2 or PianoRicl3. Any error, including a
    ''' null SEZCONTO or TIPOCONTO that cannot be converted, yields Nothing rather than a partial
    ''' list.
    ''' </summary>
    Public Function RecuperaContiDaContoRiepilogo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer, Optional ByVal SoloAttivi As Boolean = False) As System.Collections.ArrayList

        Try
            Dim Conti As New System.Collections.ArrayList
            Dim Conto As Conto = Nothing
            Dim Piano As Integer = 0
            If LivelloRiclassificato <> 0 Then
                Select Case LivelloRiclassificato
                    Case 1
                        Piano = PianoRicl1
                    Case 2
                        Piano = PianoRicl2
                    Case 3
                        Piano = PianoRicl3
                End Select
            End If

            ' DISTINCT makes an account that the view returns several times with the same selected
            ' values appear once in the result.
            Dim sSQL As String = "SELECT DISTINCT STATOCONTO,CODCONTOGE,DESCRIZIONEGE,SEZCONTO,TIPOCONTO,ORIGINE,USAANALITICA FROM vl_contiriepge WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Active means STATO null or empty, the same rule the other queries in this class
            ' apply unconditionally.
            If SoloAttivi = True Then
                sSQL = sSQL & " AND (STATO IS NULL OR STATO='')"
            End If
            ' Appending "" turns a Nothing code into an empty string before validation, so a
            ' missing code simply matches rows with an empty CODICE.
            sSQL = sSQL & " AND CODICE='" & Utility.ValidateString(CodContoRiep & "", MatchType.SimpleMatch) & "'"
            ' SezConto.Nessuno means no section filter. Any other enum value is appended as its
            ' underlying number.
            If SezConto <> FunzioniAnagraficheCoge.SezConto.Nessuno Then
                sSQL = sSQL & " AND SEZCONTO=" & SezConto
            End If
            ' Level 0 restricts the result to rows of the base, non-reclassified chart.
            If LivelloRiclassificato = 0 Then
                sSQL = sSQL & " AND LIVELLORICL=0"
            Else
                ' A level outside 1 to 3 matches no case, so Piano stays 0 and the query takes the
                ' Piano = 0 branch below.
                Select Case LivelloRiclassificato
                    Case 1
                        Piano = PianoRicl1
                    Case 2
                        Piano = PianoRicl2
                    Case 3
                        Piano = PianoRicl3
                End Select
                sSQL = sSQL & " AND PIANO=" & Piano
                ' With no plan configured for the level, rows of that level count only if they
                ' carry a summary link for it; base rows count only if they do not. Example: level
                ' 2 with PianoRicl2 = 0 appends "AND PIANO=0 AND ((LIVELLORICL=2 AND
                ' CONTORIEPILOGOA2<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA2=''))".
                If Piano = 0 Then
                    sSQL = sSQL & " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'') OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    ' A configured plan already separates the reclassified rows, so only the level
                    ' tag is checked.
                    sSQL = sSQL & " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If
            sSQL = sSQL & " ORDER BY CODCONTOGE"

            Dim oDbCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' The transaction is attached only when the caller passed one, so the query runs
            ' inside the caller's pending work rather than beside it.
            If DBdataTran Is Nothing Then
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata)
            Else
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim oDbDataAdapter As New System.Data.Odbc.OdbcDataAdapter(oDbCommand)
            Dim oDataTable As New System.Data.DataTable

            oDbDataAdapter.Fill(oDataTable)

            For Each myDataRow In oDataTable.Rows

                Conto = New Conto
                ' Concatenating "" turns a DBNull column into an empty string before Trim, so text
                ' fields never throw on null.
                Conto.Stato = (myDataRow("STATOCONTO") & "").Trim
                Conto.Codice = (myDataRow("CODCONTOGE") & "").Trim
                Conto.Descrizione = (myDataRow("DESCRIZIONEGE") & "").Trim
                ' Unlike the text fields, these conversions throw on DBNull, and the Catch then
                ' discards the whole list.
                Conto.SezConto = CType(myDataRow("SEZCONTO"), Integer)
                Conto.TipoConto = CType(myDataRow("TIPOCONTO"), Integer)
                Conto.UsaAnalitica = Utility.Convert_IntToBoolean(CInt(myDataRow("USAANALITICA")))
                ' ORIGINE "G" maps to Generico and "E" to Elemento. Any other value, including
                ' empty or null, maps to Nessuno.
                If (myDataRow("ORIGINE") & "").Trim = "G" Then
                    Conto.OrigineConto = OrigineConto.Generico
                ElseIf (myDataRow("ORIGINE") & "").Trim = "E" Then
                    Conto.OrigineConto = OrigineConto.Elemento
                Else
                    Conto.OrigineConto = OrigineConto.Nessuno
                End If
                Conti.Add(Conto)
            Next

            Return Conti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera la lista delle info dei conti ge des  di un conto riepilogo sezionati per la sezione conto
    ''' </summary>
    ''' <param name="CodContoRiep">codice del conto riepilogo</param>
    ''' <param name="Piano">piano da cui leggerlo</param>
    ''' <param name="SezConto">eventuale sezione del conto da filtrare</param>
    ''' <param name="LivelloRicl">livello della riclassificazione</param>
    ''' <returns>Elenco dei conti ge sezionati per sezione conto
    ''' Formato SortedList (codice,descrizione)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaInfoContiGeDaContoRiepilogo(ByVal CodContoRiep As String, ByVal Piano As Integer, ByVal SezConto As SezConto, ByVal LivelloRicl As Integer) As SortedList


        ' Owns its connection. It is closed on the success path and again in Finally, so an
        ' exception during Open or the query cannot leave it open.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing as the transaction, so the worker overload creates its command
            ' without one.
            Dim ris As SortedList = RecuperaInfoContiGeDaContoRiepilogo(DBdata, Nothing, CodContoRiep, Piano, SezConto, LivelloRicl)

            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Recupera la lista delle info dei conti ge  di un conto riepilogo sezionati per la sezione conto
    ''' </summary>
    ''' <param name="CodContoRiep">codice del conto riepilogo</param>
    ''' <param name="Piano">piano da cui leggerlo</param>
    ''' <param name="SezConto">eventuale sezione del conto da filtrare</param>
    ''' <param name="LivelloRicl">livello della riclassificazione</param>
    ''' <returns>Elenco dei conti ge sezionati per sezione conto
    ''' Formato SortedList (codice,descrizione)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaInfoContiGeDaContoRiepilogo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodContoRiep As String, ByVal Piano As Integer, ByVal SezConto As SezConto, ByVal LivelloRicl As Integer) As SortedList

        Try

            ' Same as the self-connecting overload, but the caller keeps ownership of the open
            ' connection and its lifetime.
            Return RecuperaInfoContiGeDaContoRiepilogo(DBdata, Nothing, CodContoRiep, Piano, SezConto, LivelloRicl)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Builds a SortedList from ledger code to description for the accounts mapped to CodContoRiep.
    ''' SortedList orders entries by key, so the result is always sorted by code, and each code
    ''' appears at most once. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaInfoContiGeDaContoRiepilogo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal Piano As Integer, ByVal SezConto As SezConto, ByVal LivelloRicl As Integer) As SortedList

        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim Elenco As New SortedList
            Dim hContext As Hashtable = Funzioni.RecuperaHashValoriDefConta(DBdata, DBdataTran), PianoRicl1 As Integer = 0, PianoRicl2 As Integer = 0, PianoRicl3 As Integer = 0
            If hContext.ContainsKey("PIANORICL1") AndAlso hContext("PIANORICL1").ToString.IsNotEmpty Then PianoRicl1 = hContext("PIANORICL1")
            If hContext.ContainsKey("PIANORICL2") AndAlso hContext("PIANORICL2").ToString.IsNotEmpty Then PianoRicl2 = hContext("PIANORICL2")
            If hContext.ContainsKey("PIANORICL3") AndAlso hContext("PIANORICL3").ToString.IsNotEmpty Then PianoRicl3 = hContext("PIANORICL3")

            Dim sSQL As String
            Dim CodContoRiep2 = ""

            ' Utility.SQL_DittaStato supplies the opening condition of the WHERE clause, so every
            ' later filter is appended with AND.
            sSQL = "SELECT CODCONTOGE,DESCRIZIONEGE " &
                "FROM vl_contiriepge WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")

            ' Piano 0 with LivelloRicl 0 matches the direct summary link in CONTORIEPILOGO.
            If Piano = 0 Then
                If LivelloRicl = 0 Then
                    sSQL = sSQL & " AND CONTORIEPILOGO ='" & Utility.ValidateString(CodContoRiep & "", MatchType.SimpleMatch) & "'"
                Else
                    ' For a reclassification level n, a row matches whether it is tagged with
                    ' level n or with level 0, as long as its CONTORIEPILOGOAn equals the code.
                    ' Example: level 1 and code R01 accepts LIVELLORICL 1 or 0 rows whose
                    ' CONTORIEPILOGOA1 is R01.
                    sSQL = sSQL & " AND ((LIVELLORICL=" & LivelloRicl & " AND CONTORIEPILOGOA" & LivelloRicl & "='" & Utility.ValidateString(CodContoRiep & "", MatchType.SimpleMatch) & "')" &
                        " OR (LIVELLORICL=0 AND CONTORIEPILOGOA" & LivelloRicl & "='" & Utility.ValidateString(CodContoRiep & "", MatchType.SimpleMatch) & "'))"
                End If
            Else
                sSQL = sSQL & " AND CONTORIEPILOGOA" & LivelloRicl & "='" & Utility.ValidateString(CodContoRiep & "", MatchType.SimpleMatch) & "'"
                ' Here the plan is bound as a positional ODBC parameter instead of being
                ' concatenated.
                sSQL = sSQL & " AND PIANO=?"
            End If

            If SezConto <> FunzioniAnagraficheCoge.SezConto.Nessuno Then
                sSQL = sSQL & " AND SEZCONTO=" & SezConto
            End If

            sSQL = sSQL & " ORDER BY CODCONTOGE"
            Dim oDbCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata)
            Else
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' The parameter is added only in the branch that wrote the "?" placeholder, keeping
            ' the parameter count equal to the placeholder count. ODBC binds by position, so the
            ' name "@PIANO" does not affect binding.
            If Piano <> 0 Then oDbCommand.Parameters.AddWithValue("@PIANO", Piano)
            Dim oDbDataAdapter As New System.Data.Odbc.OdbcDataAdapter(oDbCommand)
            Dim oDataTable As New System.Data.DataTable

            oDbDataAdapter.Fill(oDataTable)

            For Each myDataRow In oDataTable.Rows
                ' SortedList.Add throws on a duplicate key. This check keeps the first description
                ' met for a code and skips later rows with the same code.
                If Not Elenco.ContainsKey((myDataRow("CODCONTOGE") & "").Trim) Then
                    Elenco.Add((myDataRow("CODCONTOGE") & "").Trim, (myDataRow("DESCRIZIONEGE") & "").Trim)
                End If
            Next

            Return Elenco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ritornail Livello del Piano 
    ''' </summary>
    ''' <param name="CodConto"></param>
    ''' <param name="Piano"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloConto(ByVal CodConto As String, ByVal Piano As Integer) As Integer
        ' Opens a connection only for this lookup. Returns -1 if opening or the query fails.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As Integer = RecuperaLivelloConto(DBdata, Nothing, CodConto, Piano)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritornail Livello del Piano 
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodConto"></param>
    ''' <param name="Piano"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloConto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodConto As String, ByVal Piano As Integer) As Integer
        Try

            Return RecuperaLivelloConto(DBdata, Nothing, CodConto, Piano)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Ritornail Livello del Piano 
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodConto"></param>
    ''' <param name="Piano"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloConto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodConto As String, ByVal Piano As Integer) As Integer
        ' Reads LIVELLO of the active summary account CodConto in plan Piano for the current or
        ' shared company. When no row matches, ExecuteScalar returns Nothing, which CType turns
        ' into 0, so 0 can mean either level 0 or not found. Errors, including a null LIVELLO that
        ' fails conversion, return -1.
        Try
            Dim ris As Integer = 0
            Dim sSQL As String = "SELECT LIVELLO FROM an_contiriep WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            sSQL = sSQL & " AND (STATO IS NULL OR STATO='')"
            sSQL = sSQL & " AND CODICE='" & Utility.ValidateString(CodConto & "", MatchType.SimpleMatch) & "'"
            sSQL = sSQL & " AND PIANO=" & Piano


            Dim oDbCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata)
            Else
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' If several rows match, ExecuteScalar returns the LIVELLO of the first row returned.
            ris = CType(oDbCommand.ExecuteScalar, Integer)
            Return ris


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Ritorna il padre del conto di riepilogo 
    ''' </summary>
    ''' <param name="CodConto"></param>
    ''' <param name="Piano"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaContoRiepPadreOri(ByVal CodConto As String, ByVal Piano As Integer) As ContoRiepilogo
        ' Opens a connection only for this lookup. Returns Nothing if opening or the lookup fails.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As ContoRiepilogo = RecuperaContoRiepPadreOri(DBdata, Nothing, CodConto, Piano)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna il padre del conto di riepilogo 
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodConto"></param>
    ''' <param name="Piano"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaContoRiepPadreOri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodConto As String, ByVal Piano As Integer) As ContoRiepilogo
        Try

            Return RecuperaContoRiepPadreOri(DBdata, Nothing, CodConto, Piano)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows CODCONTORIEPPADRE upward and returns the topmost ancestor, the first active row with
    ''' an empty parent code, filled by RiempiStrutturaContoRiepilogo. Example: C has parent B and B
    ''' has parent A with no parent, so the call for C returns A. If no active row matches, the
    ''' result is a new, empty ContoRiepilogo, not Nothing.
    ''' </summary>
    Public Function RecuperaContoRiepPadreOri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodConto As String, ByVal Piano As Integer) As ContoRiepilogo
        Try
            Dim myContoRiepilogo As New ContoRiepilogo
            Dim sSQL As String = "SELECT * FROM an_contiriep WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sSQL = sSQL & " AND CODICE='" & Utility.ValidateString(CodConto & "", MatchType.SimpleMatch) & "'"
            sSQL = sSQL & " AND PIANO=" & Piano

            Dim oDbCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata)
            Else
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim oDbDataAdapter As New System.Data.Odbc.OdbcDataAdapter(oDbCommand)
            Dim oDataTable As New System.Data.DataTable
            oDbDataAdapter.Fill(oDataTable)
            ' When several rows match, each one overwrites myContoRiepilogo, so the result comes
            ' from the last row returned.
            For Each myDataRow In oDataTable.Rows
                If (myDataRow("CODCONTORIEPPADRE") & "").Trim <> "" Then
                    ' Recurses on the same connection and transaction. It passes the row's PIANO,
                    ' which the filter above has already made equal to Piano, so the whole chain
                    ' stays within one plan.
                    myContoRiepilogo = RecuperaContoRiepPadreOri(DBdata, DBdataTran,
                                                              (myDataRow("CODCONTORIEPPADRE") & "").Trim(), CType(myDataRow("PIANO"), Integer))
                Else
                    myContoRiepilogo = RiempiStrutturaContoRiepilogo(myDataRow)
                End If
            Next

            Return myContoRiepilogo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla se esiste già un conto di riepilogo con lo stesso codice
    ''' </summary>
    ''' <param name="CodiceConto">Codice Conto</param>
    ''' <param name="Piano">Tipo del piano</param>
    ''' <returns>TRUE se il codice non è ancora usato altrimenti FALSE </returns>
    ''' <remarks></remarks>
    Public Function ControllaCodiceContoRiepilogo(ByVal CodiceConto As String, ByVal Piano As Integer) As Boolean
        ' Closes the connection in Catch rather than in a Finally block.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As Boolean = ControllaCodiceContoRiepilogo(DBdata, Nothing, CodiceConto, Piano)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            DBdata.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se esiste già un conto di riepilogo con lo stesso codice
    ''' </summary>
    ''' <param name="CodiceConto">Codice Conto</param>
    ''' <param name="DBData">Riferimento al database </param>
    ''' <param name="Piano">Tipo del piano</param>
    ''' <returns>TRUE se il codice non è ancora usato altrimenti FALSE </returns>
    ''' <remarks></remarks>
    Public Function ControllaCodiceContoRiepilogo(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal CodiceConto As String, ByVal Piano As Integer) As Boolean
        Try

            Return ControllaCodiceContoRiepilogo(DBData, Nothing, CodiceConto, Piano)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se esiste già un conto di riepilogo con lo stesso codice
    ''' </summary>
    ''' <param name="CodiceConto">Codice Conto</param>
    ''' <param name="DBData">Riferimento al database </param>
    ''' <param name="Piano">Tipo del piano</param>
    ''' <returns>TRUE se il codice non è ancora usato altrimenti FALSE </returns>
    ''' <remarks></remarks>
    Public Function ControllaCodiceContoRiepilogo(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceConto As String, ByVal Piano As Integer) As Boolean
        ' Returns True when the trimmed code is unused in plan Piano. The count has no DITTA or
        ' STATO filter, so rows of any company and any status make the code count as used.
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM an_contiriep WHERE CODICE = '" & Utility.ValidateString((CodiceConto & "").Trim(), MatchType.SimpleMatch) & "'"
            sSQL = sSQL & " AND PIANO=" & Piano

            Dim oDbCommand As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBData)
            Else
                oDbCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' Under Option Strict Off, the Object returned by ExecuteScalar is compared with 0
            ' through late binding.
            If oDbCommand.ExecuteScalar = 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error returns False, so a caller that inserts only when this returns True will
            ' not insert after a failed check.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire i dati di un conto di riepilogo
    ''' </summary>
    ''' <param name="CodiceConto">Codice del conto</param>
    ''' <param name="Piano">Tipo del piano</param>
    ''' <param name="Descrizione">Descrizione del conto</param>
    ''' <param name="TipoConto">Tipo del conto</param>
    ''' <returns>TRUE o FALSE</returns>
    ''' <remarks></remarks>
    Public Function InserisciContoRiepilogo(ByVal CodiceConto As String, ByVal Piano As Integer, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal Livello As Integer, ByVal CodContoRiepPadre As String) As Boolean
        ' Wraps the insert in its own transaction, so the row is committed only when the worker
        ' overload reports success.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            ' Turns the worker's False into an exception to reach the rollback path. The worker
            ' has already logged its own failure, so one failure produces two log records.
            If InserisciContoRiepilogo(DBdata, DBDataTran, CodiceConto, Piano, Descrizione, TipoConto, Livello, CodContoRiepPadre) = False Then Throw New Exception("er_InserisciContoRiepilogo")
            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is attempted only if BeginTransaction succeeded and set DBDataTran.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Permette di inserire i dati di un conto di riepilogo
    ''' </summary>
    ''' <param name="DBData">Riferimento al database </param>
    ''' <param name="CodiceConto">Codice del conto</param>
    ''' <param name="Piano">Tipo del piano</param>
    ''' <param name="Descrizione">Descrizione del conto</param>
    ''' <param name="TipoConto">Tipo del conto</param>
    ''' <returns>TRUE o FALSE</returns>
    ''' <remarks></remarks>
    Public Function InserisciContoRiepilogo(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceConto As String, ByVal Piano As Integer, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal Livello As Integer, ByVal CodContoRiepPadre As String) As Boolean
        ' Inserts one active row into an_contiriep under the current company, with audit columns
        ' taken from Login. It does not itself check for an existing code;
        ' ControllaCodiceContoRiepilogo performs that check. Returns False, after logging, on an
        ' invalid license, a database error, or an affected-row count other than 1.
        Try
            ' Without a valid license, nothing is written.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim sSQL As String = "INSERT INTO an_contiriep(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE,DESCRIZIONE,TIPOCONTO,"
            sSQL = sSQL & "LIVELLO,CODCONTORIEPPADRE,PIANO) VALUES"
            ' INUSE is set to 0 and USERINUSE/PRGINUSE to empty. PWDATA takes the database
            ' server's CURRENT_TIMESTAMP. STATO is stored as empty, which the read queries in this
            ' class treat as active.
            sSQL = sSQL & "(0, '','',CURRENT_TIMESTAMP,'" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceConto & "", MatchType.SimpleMatch) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Descrizione & "", MatchType.SimpleMatch) & "',"
            ' The enum is written as its integer value.
            sSQL = sSQL & CType(TipoConto, Integer) & ","
            sSQL = sSQL & Livello & ","
            sSQL = sSQL & "'" & Utility.ValidateString(CodContoRiepPadre & "", MatchType.SimpleMatch) & "',"
            sSQL = sSQL & Piano & ")"


            Dim oDbCommand As New System.Data.Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            ' Anything other than exactly one inserted row is treated as failure, and the owning
            ' transaction is rolled back by the caller.
            If oDbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO an_contiriep")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Permette di modificare i dati di un conto di riepilogo
    ''' </summary>
    ''' <param name="CodiceConto"></param>
    ''' <param name="Piano"></param>
    ''' <param name="Descrizione"></param>
    ''' <param name="TipoConto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaContoRiepilogo(ByVal CodiceConto As String, ByVal Piano As Integer, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal Livello As Integer, ByVal CodContoRiepPadre As String) As Boolean
        ' Runs the update in its own transaction, committed only on success and rolled back when
        ' the worker overload returns False or throws.
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            ' A False result becomes an exception so that control reaches the Catch block and its
            ' rollback.
            If ModificaContoRiepilogo(DBdata, DBDataTran, CodiceConto, Piano, Descrizione, TipoConto, Livello, CodContoRiepPadre) = False Then Throw New Exception("er_ModificaContoRiepilogo")
            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
