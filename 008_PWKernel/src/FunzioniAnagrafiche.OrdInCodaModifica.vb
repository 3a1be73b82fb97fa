' Keeps a production queue table (dt_prz_imp_queue) and reads production line records from
' an_prz_linee. Most queue operations come in pairs. A public wrapper opens its own connection
' from Login.DBAziendaString, begins a transaction and calls the overload that takes a connection
' and transaction. It commits when that overload succeeds and rolls back otherwise. The overload
' does the SQL work inside whatever transaction the caller passes, so several queue changes can be
' grouped atomically. No method lets an exception reach its caller: each logs through
' Utility.LogRecord and returns False or Nothing.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniAnagrafiche

#Region "Coda di produzione"

    ''' <summary>
    ''' Needs an already open connection and transaction from the caller. It inserts one pending
    ''' row: PRODSTATE DaProdurre, and INUSE, QTAORI, KRILEV and PLAYMANUALE set to 0. It returns
    ''' True only when the insert reports at least one affected row.
    ''' </summary>
    Public Function InserisciOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer, ByVal KOrd As Integer, ByVal CodImp As String, ByVal Qta As Decimal, ByVal Urg As Priorita) As Boolean
        Try
            Dim SQLString As String = "INSERT INTO dt_prz_imp_queue(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, KPRGPRZ, CODIMP, KORD, QTA, QTAORI, URG, PRODSTATE, INSTIME, ORDINE, KRILEV, PLAYMANUALE) VALUES"
            SQLString &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            SQLString &= KPrgPrz & ","
            SQLString &= "'" & Utility.ValidateString((CodImp & "").Trim, TelnoVan.TelnoVan.MatchType.StartsEqual) & "',"
            SQLString &= KOrd & ","
            SQLString &= "0,"
            ' Rounds to 6 decimals away from zero and swaps a decimal comma for a dot, so the
            ' literal parses in SQL whatever the current culture. For example, 12,3456789 becomes
            ' 12.345679.
            SQLString &= Math.Round(Qta, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLString &= Urg & ","
            SQLString &= StatoProduzione.DaProdurre & ","
            SQLString &= "CURRENT_TIMESTAMP,"
            ' Picks the queue position from two candidates. The first is the smallest ORDINE among
            ' pending rows of the same plant with URG not greater than the new one. The second is
            ' the plant's highest ORDINE plus 1, or 1 if the plant has no rows. The outer MIN
            ' takes the smaller. With pending rows ORDINE 3 (URG 2) and 4 (URG 1), highest ORDINE
            ' 5 and new URG 1, the candidates are 4 and 6, so the row gets 4. If no pending row
            ' qualifies, the first candidate is NULL and MIN yields 6. Other rows are not
            ' renumbered here.
            SQLString &= "(SELECT COALESCE(MIN(ORDINE), 1) FROM ("
            SQLString &= " SELECT MIN(ORDINE) AS ORDINE FROM dt_prz_imp_queue AS NEWORD_MIN WHERE CODIMP = ? AND PRODSTATE = " & StatoProduzione.DaProdurre & " AND URG <= " & Urg
            SQLString &= " UNION"
            SQLString &= " SELECT COALESCE(MAX(ORDINE)+1,1) AS ORDINE FROM dt_prz_imp_queue AS NEWORD_MAX WHERE CODIMP = ?"
            SQLString &= ") AS NEWORD),"
            SQLString &= "0,0)"

            Dim RecordCount As Integer = 0
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC binds "?" placeholders by position, not by name. The five values must be added
            ' in the order the marks appear: user, program, company, then CODIMP for the MIN
            ' subquery and again for the MAX subquery.
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("CODIMP_MIN", CodImp & "")
            DBCommand.Parameters.AddWithValue("CODIMP_MAX", CodImp & "")
            RecordCount = DBCommand.ExecuteNonQuery

            ' A zero row count counts as failure, so the Catch logs it and the method returns
            ' False.
            If RecordCount <= 0 Then Throw New Exception("er_InserisciOrdInCoda")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, so the status change is committed on its own.
    ''' </summary>
    Public Function AggiornaStatoOrdineInCoda(ByVal KPrgPrz As Integer, ByVal NewStato As StatoProduzione, ByVal KRilev As Integer, ByVal QtaProd As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            ' Turns a False from the inner overload into an exception so the Catch path rolls the
            ' transaction back.
            If Not AggiornaStatoOrdineInCoda(DBData, DBDataTran, KPrgPrz, NewStato, KRilev, QtaProd) Then Throw New Exception("er_AggiornaStatoOrdineInCoda_" & KPrgPrz & "_" & NewStato)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the new production state, the KRILEV value and the produced quantity onto the row
    ''' keyed by KPRGPRZ. QTA is overwritten with QtaProd, not added to it. The quantity uses the
    ''' same 6-decimal, dot-separated formatting as the insert.
    ''' </summary>
    Public Function AggiornaStatoOrdineInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer, ByVal NewStato As StatoProduzione, ByVal KRilev As Integer, ByVal QtaProd As Decimal) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_prz_imp_queue SET PWUTENTE = ?, PWDATA = CURRENT_TIMESTAMP, PWPROGRAMMA = ?,"
            SQLString &= " PRODSTATE = " & NewStato & ","
            SQLString &= " KRILEV = " & KRilev & ","
            SQLString &= " QTA = " & Math.Round(QtaProd, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            SQLString &= " WHERE KPRGPRZ = " & KPrgPrz

            Dim RecordCount As Integer = 0
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            RecordCount = DBCommand.ExecuteNonQuery

            ' Exactly one row must change. Zero means no row has that KPRGPRZ, and more than one
            ' means the key matched several rows. Either case fails, and the wrapper then rolls
            ' back.
            If RecordCount <> 1 Then Throw New Exception("er_AggiornaStatoOrdineInCoda_" & SQLString)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for changing a queued row's urgency and position, with the same
    ''' commit, rollback and close handling as the other wrappers.
    ''' </summary>
    Public Function ModificaOrdineInCoda(ByVal KPrgPrz As Integer, ByVal Urg As Priorita, ByVal Ordine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not ModificaOrdineInCoda(DBData, DBDataTran, KPrgPrz, Urg, Ordine) Then Throw New Exception("er_ModificaOrdineInCoda_" & KPrgPrz & "_" & Urg & "_" & Ordine)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets URG and ORDINE exactly as given on one row. It does not shift other rows, so keeping
    ''' ORDINE values consistent across the plant is up to the caller.
    ''' </summary>
    Public Function ModificaOrdineInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer, ByVal Urg As Priorita, ByVal Ordine As Integer) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_prz_imp_queue SET PWUTENTE = ?, PWDATA = CURRENT_TIMESTAMP, PWPROGRAMMA = ?,"
            SQLString &= " URG = " & Urg & ","
            SQLString &= " ORDINE = " & Ordine
            SQLString &= " WHERE KPRGPRZ = " & KPrgPrz

            Dim RecordCount As Integer = 0
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            RecordCount = DBCommand.ExecuteNonQuery

            ' Same exactly-one-row rule as the status update, so a missing or duplicated KPRGPRZ
            ' makes the call return False.
            If RecordCount <> 1 Then Throw New Exception("er_ModificaOrdineInCoda_" & SQLString)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that purges completed rows in a transaction of its own.
    ''' </summary>
    Public Function EliminaOrdCompletatiInCoda(ByVal CodImp As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not EliminaOrdCompletatiInCoda(DBData, DBDataTran, CodImp) Then Throw New Exception("er_EliminaOrdCompletatiInCoda_" & CodImp)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the delete conditions as text fragments for Utility.DeleteRecord.
    ''' </summary>
    public function EliminaOrdCompletatiInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodImp As String) As Boolean
        Try
            Dim KeyFields As New StringCollection

            ' A blank or Nothing plant code leaves out the CODIMP condition, so completed rows of
            ' every plant are deleted.
            If (CodImp & "").Trim <> "" Then KeyFields.Add("CODIMP='" & Utility.ValidateString((CodImp & "").Trim, TelnoVan.TelnoVan.MatchType.StartsEqual) & "'")
            KeyFields.Add("PRODSTATE=" & StatoProduzione.Completato)

            ' Only a negative result from DeleteRecord counts as failure, so finding no completed
            ' rows still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_prz_imp_queue", KeyFields, True) < 0 Then Throw New Exception("er_EliminaOrdCompletatiInCoda_" & CodImp)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that removes a single queue row in a transaction of its own.
    ''' </summary>
    Public Function EliminaOrdInCoda(ByVal KPrgPrz As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not EliminaOrdInCoda(DBData, DBDataTran, KPrgPrz) Then Throw New Exception("er_EliminaOrdInCoda_" & KPrgPrz)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row by KPRGPRZ whatever its PRODSTATE. A key that matches nothing is not an
    ''' error, because only a negative DeleteRecord result fails.
    ''' </summary>
    Public Function EliminaOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer) As Boolean
        Try
            Dim KeyFields As New StringCollection

            KeyFields.Add("KPRGPRZ=" & KPrgPrz)

            If Utility.DeleteRecord(DBData, DBDataTran, "dt_prz_imp_queue", KeyFields, True) < 0 Then Throw New Exception("er_EliminaOrdInCoda_" & KPrgPrz)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that sets or clears the PLAYMANUALE flag of one row in its own transaction.
    ''' </summary>
    Public Function PlayManualeOrdInCoda(ByVal KPrgPrz As Integer, ByVal Play As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not PlayManualeOrdInCoda(DBData, DBDataTran, KPrgPrz, Play) Then Throw New Exception("er_PlayManualeOrdInCoda_" & KPrgPrz)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function PlayManualeOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer, ByVal Play As Boolean) As Boolean
        Try
            Dim KeyFields As New StringCollection

            KeyFields.Add("KPRGPRZ=" & KPrgPrz)

            ' Utility.SetFlag receives the table, the Play value, the column name and the key
            ' condition. A negative result is treated as failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_prz_imp_queue", Play, "PLAYMANUALE", KeyFields) < 0 Then Throw New Exception("er_PlayManualeOrdInCoda_" & KPrgPrz)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Linee di produzione - Gestione anagrafiche"

    ''' <summary>
    ''' Maps the current reader row onto a LineaProduzione. Any conversion error ends in the Catch,
    ''' which logs it and returns Nothing for the whole record, so one bad column loses every field.
    ''' </summary>
    Private Function RiempiStrutturaLineaProduzione(ByVal DBRead As System.Data.IDataReader) As LineaProduzione
        Try
            Dim RetVal As LineaProduzione = Nothing

            ' Columns read without a blank check must hold values convertible to the field types.
            ' A NULL or mismatched value here raises an exception and sends control to the Catch.
            RetVal.Codice = DBRead("CODICE")
            RetVal.Descrizione = DBRead("DESCRIZIONE")
            RetVal.Stato = DBRead("STATO")
            RetVal.GiorniFissiProduzione = DBRead("GIORNIFISSIPRODUZIONE")
            RetVal.LottoStandard = DBRead("LOTTOSTANDARD")
            RetVal.TempoProdLottoStandard = DBRead("TEMPOPRODLOTTOSTANDARD")
            RetVal.GiorniAnticipo = DBRead("GIORNIANTICIPO")
            ' Concatenating with "" turns a NULL column into an empty string, so NULL or blank
            ' reads as False. Any other text must be "True" or "False", which Boolean.Parse
            ' accepts in any letter case. A value such as "1" makes Parse throw, and the record is
            ' lost.
            If (DBRead("GENERAPROPORDPARIFABISOGNO") & "").Trim <> "" Then
                RetVal.GeneraProposteOrdinePariFabbisogno = Boolean.Parse(DBRead("GENERAPROPORDPARIFABISOGNO"))
            Else
                RetVal.GeneraProposteOrdinePariFabbisogno = False
            End If
            If (DBRead("GENERAPROPORDQUANTITAFISSA") & "").Trim <> "" Then
                RetVal.GeneraProposteOrdineQuantitaFissa = Boolean.Parse(DBRead("GENERAPROPORDQUANTITAFISSA"))
            Else
                RetVal.GeneraProposteOrdineQuantitaFissa = False
            End If
            If (DBRead("GENERAPROPORDCONMINIMOQUANTITA") & "").Trim <> "" Then
                RetVal.GeneraProposteOrdineConMinimoQuantita = Boolean.Parse(DBRead("GENERAPROPORDCONMINIMOQUANTITA"))
            Else
                RetVal.GeneraProposteOrdineConMinimoQuantita = False
            End If
            RetVal.LottoMinimo = DBRead("LOTTOMINIMO")
            If (DBRead("UTILIZZASOLOMULTIPLILOTTO") & "").Trim <> "" Then
                RetVal.UtilizzaSoloMultipliLotto = Boolean.Parse(DBRead("UTILIZZASOLOMULTIPLILOTTO"))
            Else
                RetVal.UtilizzaSoloMultipliLotto = False
            End If
            If (DBRead("GENERAPROPORDCOPERTURAPERIODO") & "").Trim <> "" Then
                RetVal.GeneraProposteOrdineCoperturePeriodo = Boolean.Parse(DBRead("GENERAPROPORDCOPERTURAPERIODO"))
            Else
                RetVal.GeneraProposteOrdineCoperturePeriodo = False
            End If
            RetVal.PeriodoDiCopertura = DBRead("PERIODODICOPERTURA")
            ' Maps the one-letter line type codes A, P and T. Any other code leaves TipoLinea at
            ' the value it had from the Nothing initialisation.
            Select Case DBRead("TIPOLINEA")
                Case "A" : RetVal.TipoLinea = TipoLinea.Acquisto
                Case "P" : RetVal.TipoLinea = TipoLinea.ProduzioneInterna
                Case "T" : RetVal.TipoLinea = TipoLinea.ProduzioneEsterna
            End Select
            RetVal.Fornitore = DBRead("FORNITORE")
            If (DBRead("LINEAAUTOMATICA") & "").Trim <> "" Then
                RetVal.LineaAutomatica = Boolean.Parse(DBRead("LINEAAUTOMATICA"))
            Else
                RetVal.LineaAutomatica = False
            End If
            RetVal.TempiConsegna = DBRead("TEMPICONSEGNA")
            RetVal.Reparto = DBRead("REPARTO")
            If (DBRead("CONFERMAAUTOMATICAORDINI") & "").Trim <> "" Then
                RetVal.ConfermaAutomaticaOrdini = Boolean.Parse(DBRead("CONFERMAAUTOMATICAORDINI"))
            Else
                RetVal.ConfermaAutomaticaOrdini = False
            End If
            RetVal.ProdottoFinito = DBRead("PRODFINITO")
            RetVal.AutoProgramma = DBRead("AUTOPROGRAMMA")
            RetVal.MonteOreSett = DBRead("MONTEORESETT")
            RetVal.PezziConf = DBRead("PEZZICONF")
            RetVal.PezziPallet = DBRead("PEZZIPALLET")
            RetVal.OperazioneLinea = DBRead("OPERAZIONELINEA")
            RetVal.MagaOperazione = DBRead("MAGAOPERAZIONE")
            RetVal.FaseOperazione = DBRead("FASEOPERAZIONE")
            RetVal.NonAggiornareQuantitaCommessa = DBRead("NONAGGIORNARECOMMESSA")
            RetVal.PrelieviAutomaticiProduzione = DBRead("PRELIEVIAUTOMATICIPRODUZIONE")
            RetVal.MantieniLotto = DBRead("MANTIENILOTTO")
            RetVal.EliminaOrdineDaVendita = DBRead("ELIMINAORDINEDAVENDITA")

            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection just for this read and passes no transaction.
    ''' </summary>
    Public Function RecuperaLineaProduzione(ByVal Codice As String) As LineaProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ret As LineaProduzione = RecuperaLineaProduzione(DBData, Nothing, Codice)

            DBData.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaLineaProduzione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As LineaProduzione
        Try
            Return RecuperaLineaProduzione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one line by CODICE. The command joins the caller's transaction only when one is
    ''' passed; with Nothing it runs on the bare connection.
    ''' </summary>
    Public Function RecuperaLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As LineaProduzione
        Try
            Dim RetVal As LineaProduzione = Nothing

            Dim SQLString As String = "SELECT * FROM an_prz_linee WHERE CODICE='" & Utility.ValidateString((Codice & ""), TelnoVan.TelnoVan.MatchType.StartsEqual) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata, DBTran)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata)
            End If

            ' The rows are loaded into a DataTable before reading, so no ODBC data reader stays
            ' open on the shared connection while records are mapped.
            Dim DBDati As New OdbcDataAdapter(DBCommand)
            Dim DTDati As New DataTable

            DBDati.Fill(DTDati)
            Dim DBRead As System.Data.IDataReader = DTDati.CreateDataReader

            ' When several rows match, the last one read is returned. When none match, RetVal
            ' keeps its initial Nothing value.
            Do While DBRead.Read
                RetVal = RiempiStrutturaLineaProduzione(DBRead)
            Loop
            DBRead.Close()

            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and delegates to the two-argument overload with no transaction. It
    ''' returns Nothing if anything fails.
    ''' </summary>
    Public Function RecuperaListaLineeProduzione() As SortedList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As SortedList = RecuperaListaLineeProduzione(DBData, Nothing)

            DBData.Close()
            Return RetVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
