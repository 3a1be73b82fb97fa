' Keeps the default purchase causals stored in pw_causacq_def, with insert, update, delete and a
' duplicate check. It also lists the purchase causal codes flagged to be left out of MRP, and maps
' a reader row into a CausaleContabile. Each write operation comes as a pair: a public overload
' opens its own connection from Login.DBAziendaString, starts a transaction and calls the overload
' that takes a connection and transaction, then commits or rolls back. The inner overloads build
' the SQL, enlist the command in the transaction when one is given, and bind session values from
' Login to the ? placeholders. Failures are caught, passed to Utility.LogRecord and turned into
' False, an empty string or Nothing instead of being rethrown.
Imports PWKernel.FunzioniPiani
Imports PWKernel.FunzioniAziende
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche
#Region " Causali Acquisto Default "

    ''' <summary>
    ''' Runs the query outside any transaction on a connection the caller has already opened. An
    ''' empty result means either that no causal is flagged or that the lookup failed, since both
    ''' cases return "".
    ''' </summary>
    Public Function RecuperaListaCausaliAcqEscluseMRP(ByRef DBData As Odbc.OdbcConnection) As String
        Try
            Return RecuperaListaCausaliAcqEscluseMRP(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching codes as one comma-separated string, for example rows A1 and B2 give
    ''' "A1,B2". With no rows the result is "".
    ''' </summary>
    Public Function RecuperaListaCausaliAcqEscluseMRP(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As String
        Try
            Dim StrSql As String
            ' A row with a null or empty DITTA counts for every company, so the filter keeps
            ' shared rows as well as those of the current company. Only rows whose STATO is null
            ' or empty are taken.
            StrSql = "SELECT CODICE FROM an_causaliacq WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            StrSql += " AND ESCLUDIMRP = 1 "

            Dim DBAdapter As Odbc.OdbcCommand = Nothing

            ' A command on a connection with a pending local transaction must be given that
            ' transaction, or ADO.NET refuses to run it. The same branch recurs in every inner
            ' overload below.
            If DBdataTran Is Nothing Then
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so the order of AddWithValue
            ' calls must match the order of ? in the SQL. Appending "" turns a Nothing company
            ' into an empty string.
            DBAdapter.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Dim DBRead As New Odbc.OdbcDataAdapter(DBAdapter)

            Dim TabellaCausali As New DataTable
            Dim DBRow As IEnumerator
            DBRead.Fill(TabellaCausali)

            ' Each DataRow is read through a late-bound default indexer, because the enumerator
            ' yields Object.
            DBRow = TabellaCausali.Rows.GetEnumerator
            Dim Lista As String = ""
            Do While DBRow.MoveNext
                Lista &= DBRow.Current("CODICE") & ","
            Loop
            ' Only the separator left by the last pass of the loop is removed here. With no rows
            ' the string is already empty and stays so.
            If Lista.EndsWith(",") Then
                Lista = Lista.TrimEnd(","c)
            End If
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Owns the whole unit of work: it opens the connection, begins the transaction, inserts, then
    ''' commits. A False from the inner insert is turned into an exception so that control reaches
    ''' the rollback.
    ''' </summary>
    Public Function InserisciCausaleAcquistoDefault(LocaEst As LocaEst, Nazione As String, Causale As String, Sede As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If InserisciCausaleAcquistoDefault(DBdata, DBdataTran, LocaEst, Nazione, Causale, Sede, TipoOrdine, Cespite) = False Then
                ' Throwing here is what routes a failed insert into the Catch block, where the
                ' transaction is rolled back before False is returned.
                Throw New Exception("Er_InserisciCausaleAcquistoDefault_" & LocaEst & "_" & Nazione & "_" & Causale)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the failure paths, where the Close after Commit was skipped. On success the
            ' connection is already closed and this check does nothing.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row inside the caller's transaction and leaves commit, rollback and closing to
    ''' the caller. It returns False, after logging, unless exactly one row was written.
    ''' </summary>
    Public Function InserisciCausaleAcquistoDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, LocaEst As LocaEst, Nazione As String, Causale As String, Sede As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite) As Boolean
        Try

            Dim StrSql As String
            StrSql = "INSERT INTO pw_causacq_def (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,LOCAEST,NAZIONE,CAUSALE,TIPOORD,CESPITE,SEDE)"
            ' The three ? placeholders stand for PWUTENTE, PWPROGRAMMA and DITTA, in that order.
            ' The parameters at the end of this method are added in the same order.
            StrSql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',?,"
            ' The new key is one more than the current maximum, for example keys 3 and 7 give 8,
            ' and COALESCE makes it 1 when the table is empty.
            StrSql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_causacq_def AS NEWK),"
            ' The enum arguments LocaEst, TipoOrdine and Cespite are written into the SQL as their
            ' numeric values. The string arguments go through Utility.ValidateString and are
            ' quoted.
            StrSql += LocaEst & ","
            StrSql += "'" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.String) & "',"
            StrSql += "'" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.String) & "',"
            StrSql += TipoOrdine & ","
            StrSql += Cespite & ","
            StrSql += "'" & Utility.ValidateString(Sede, TelnoVan.TelnoVan.MatchType.String) & "'"
            StrSql += ")"

            Dim DBAdapter As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBAdapter.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DBAdapter.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            DBAdapter.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            ' Any count other than 1 raises an exception that is caught below, so the public
            ' overload sees False and rolls back.
            If DBAdapter.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCausaleAcquistoDefault")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, transaction, commit or rollback pattern as the insert, applied to the row
    ''' identified by Chiave.
    ''' </summary>
    Public Function ModificaCausaleAcquistoDefault(Chiave As Integer, LocaEst As LocaEst, Nazione As String, Causale As String, Sede As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If ModificaCausaleAcquistoDefault(DBdata, DBdataTran, Chiave, LocaEst, Nazione, Causale, Sede, TipoOrdine, Cespite) = False Then
                Throw New Exception("Er_ModificaCausaleAcquistoDefault_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row with key Chiave and refreshes the audit fields
    ''' PWDATA, PWUTENTE and PWPROGRAMMA. CHIAVE and DITTA are left as they are.
    ''' </summary>
    Public Function ModificaCausaleAcquistoDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Chiave As Integer, LocaEst As LocaEst, Nazione As String, Causale As String, Sede As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE pw_causacq_def SET "
            StrSql += " PWDATA=CURRENT_TIMESTAMP,"
            StrSql += " PWUTENTE=?,"
            StrSql += " PWPROGRAMMA=?,"
            ' The enum arguments are written as their numeric values. CType(Cespite, String) at
            ' the CESPITE line does the same thing explicitly.
            StrSql += " LOCAEST=" & LocaEst & ","
            StrSql += " NAZIONE='" & Utility.ValidateString(Nazione & "", TelnoVan.TelnoVan.MatchType.String) & "',"
            StrSql += " CAUSALE='" & Utility.ValidateString(Causale & "", TelnoVan.TelnoVan.MatchType.String) & "',"
            StrSql += " TIPOORD=" & TipoOrdine & ","
            StrSql += " CESPITE=" & CType(Cespite, String) & ","
            StrSql += " SEDE='" & Utility.ValidateString(Sede & "", TelnoVan.TelnoVan.MatchType.String) & "'"
            ' The row is found by key alone, with no DITTA filter, so only two ? placeholders are
            ' bound: user, then program.
            StrSql += " WHERE CHIAVE=" & Chiave

            Dim DBAdapter As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBAdapter.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DBAdapter.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            ' An unknown Chiave updates zero rows and therefore gives False.
            If DBAdapter.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaCausaleAcquistoDefault_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row in its own transaction. The transaction is rolled back unless exactly one
    ''' row was removed.
    ''' </summary>
    Public Function EliminaCausaleAcquistoDefault(Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If EliminaCausaleAcquistoDefault(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("Er_EliminaCausaleAcquistoDefault_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the condition list that Utility.DeleteRecord receives, with the single CHIAVE
    ''' equality. Success requires a count of exactly 1.
    ''' </summary>
    Public Function EliminaCausaleAcquistoDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Cond As New Specialized.StringCollection
            Cond.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "pw_causacq_def", Cond, True) <> 1 Then
                Throw New Exception("Er_EliminaCausaleAcquistoDefault_" & Chiave)
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns whether another default row already
    ''' uses the same combination. Errors are reported as False, which means absent.
    ''' </summary>
    Public Function PresenzaCausaleAcquistoDefault(LocaEst As LocaEst, Nazione As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite, Sede As String, Optional ByVal Chiave As Integer = 0) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As Boolean = PresenzaCausaleAcquistoDefault(DBData, Nothing, LocaEst, Nazione, TipoOrdine, Cespite, Sede, Chiave)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Variant for a caller that already holds an open connection. It passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function PresenzaCausaleAcquistoDefault(ByRef DBdata As Odbc.OdbcConnection, LocaEst As LocaEst, Nazione As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite, Sede As String, Optional ByVal Chiave As Integer = 0) As Boolean
        Try
            Return PresenzaCausaleAcquistoDefault(DBdata, Nothing, LocaEst, Nazione, TipoOrdine, Cespite, Sede, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks for rows of the current company, or shared rows, that match on LocaEst, Nazione,
    ''' TipoOrdine, Cespite and Sede. Causale is not part of the match, so two rows differing only
    ''' in causal count as duplicates.
    ''' </summary>
    Public Function PresenzaCausaleAcquistoDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, LocaEst As LocaEst, Nazione As String, TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Cespite As FunzioniAnagrafiche.UtilizzaCespite, Sede As String, Optional ByVal Chiave As Integer = 0) As Boolean
        Try
            Dim StrSql As String
            StrSql = "SELECT * FROM pw_causacq_def WHERE "
            StrSql += "(DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            StrSql += " AND LOCAEST=" & LocaEst
            StrSql += " AND NAZIONE='" & Utility.ValidateString(Nazione, TelnoVan.TelnoVan.MatchType.String) & "'"
            StrSql += " AND TIPOORD=" & TipoOrdine
            StrSql += " AND CESPITE=" & Cespite
            StrSql += " AND SEDE='" & Utility.ValidateString(Sede, TelnoVan.TelnoVan.MatchType.String) & "'"
            ' A nonzero Chiave leaves out the row being edited. For example, saving row 5 with
            ' unchanged values matches only row 5, which is excluded, so the count is 0 and the
            ' result is False. An insert passes 0, and no row is excluded.
            If Chiave <> 0 Then
                StrSql += " AND CHIAVE <> " & Chiave
            End If

            Dim DBAdapter As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DBAdapter = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            DBAdapter.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Dim DBRead As New Odbc.OdbcDataAdapter(DBAdapter)
            Dim TabellaCausali As New DataTable
            DBRead.Fill(TabellaCausali)

            ' One match means present and none means absent. Two or more matches are logged and
            ' reported as present.
            If TabellaCausali.Rows.Count = 1 Then
                Return True
            ElseIf TabellaCausali.Rows.Count = 0 Then
                Return False
            Else
                Utility.LogRecord(New Exception("er_presenzaCausaleAcquistoDefault_" & LocaEst & "_" & Nazione & "_" & TipoOrdine & "_" & Cespite & "_" & Sede), Login.Utente)
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "GestioneCausaliAcquisto"

    ''' <summary>
    ''' Reads the current row of an already positioned reader into a new CausaleContabile. Any
    ''' exception, such as an enum conversion that fails, is logged and makes the result Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCausaleFiscale(ByVal DBRead As IDataReader) As CausaleContabile
        Try
            Dim Causale As CausaleContabile
            Causale = New CausaleContabile
            ' Appending "" turns a DBNull column into an empty string before Trim is called.
            Causale.Codice = (DBRead("CODICE") & "").Trim
            Causale.Descrizione = (DBRead("DESCRIZIONE") & "").Trim
            ' CType turns the trimmed column text into the enum through its numeric value. An
            ' empty or non-numeric text throws, and the whole result becomes Nothing.
            Causale.TipoCausale = CType((DBRead("TIPO") & "").Trim, TipoCausaleContabile)
            Causale.Segno = CType((DBRead("SEGNO") & "").Trim, SegnoCausale)
            Causale.CodRegIva = (DBRead("CODREGIVA") & "").Trim
            Causale.ObbRegIvainRegi = (DBRead("OBBREGIVA") & "").Trim
            Causale.TipoDoc = (DBRead("TIPODOC") & "").Trim
            Causale.UtilizzaScadenze = (DBRead("UTILIZZASCADENZE") & "").Trim
            Causale.UtilizzaAssogIva = (DBRead("UTILIZZAASSOGIVA") & "").Trim
            Causale.DescRigaDefCont = (DBRead("DESCRIGADEFCONT") & "").Trim
            Causale.ScadenzaAutomatica = (DBRead("SCADAUTO") & "").Trim
            Causale.NumDocDef = (DBRead("NUMDOCDEF") & "").Trim
            Causale.TipoContNumDoc = CType((DBRead("TIPOCONTNUMDOC") & "").Trim, TipoContatore)
            Causale.CodRegIvaVenditeXIntra = (DBRead("CODREGIVAVENDXINTRA") & "").Trim
            Causale.CausaleFiscIntra = (DBRead("CAUSFISCINTRA") & "").Trim
            Causale.NumProtoDef = (DBRead("NUMPROTODEF") & "").Trim
            Causale.TipoContNumProto = CType((DBRead("TIPOCONTNUMPROTO") & "").Trim, TipoContatore)
            Causale.TipoContiTestata = CType((DBRead("TIPOCONTITEST") & "").Trim, FunzioniAnagraficheCoge.TipologiaConti)
            Causale.TipoContiContropart = CType((DBRead("TIPOCONTICONTRO") & "").Trim, FunzioniAnagraficheCoge.TipologiaConti)
            ' This column, and the ones from GESTVALUTA onward, are assigned straight from the
            ' reader without the "" and Trim step.
            Causale.EscludiAnalitica = DBRead("ESCLUDIANALITICA")
            Causale.CodContatoreNumProto = (DBRead("CODICECONTNUMPROTO") & "").Trim
            Causale.CodContatoreNumDoc = (DBRead("CODICECONTNUMDOC") & "").Trim
            Causale.ObbProtocollo = (DBRead("OBBPROTOCOLLO") & "").Trim
            Causale.ObbNumDoc = (DBRead("OBBNUMDOC") & "").Trim
            Causale.AutoFattExEU = (DBRead("AUTOFATTEXEU") & "").Trim
            Causale.GestValuta = DBRead("GESTVALUTA")
            Causale.NaturaTransazione = DBRead("NATURATRANSAZIONE")
            Causale.CondizioneConsegna = DBRead("CONDIZIONECONSEGNA")
            Causale.Esterometro = DBRead("ESTEROMETRO")
            Causale.EscludiCespiti = DBRead("ESCLUDICESPITI")
            Causale.InvertiImportoImposta = DBRead("INVERTIIMPORTOIMPOSTA")
            Causale.GestScadColl = DBRead("GESTSCADCOLL")
            Causale.Confidenziale = DBRead("CONFIDENZIALE")
            Return Causale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, then passes it with Nothing as the transaction to the overload taking
    ''' Codice. Any failure gives Nothing, and the Finally block closes the connection.
    ''' </summary>
    Public Function RecuperaCausaleContabile(Codice As String) As CausaleContabile
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As CausaleContabile = RecuperaCausaleContabile(DBData, Nothing, Codice)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
