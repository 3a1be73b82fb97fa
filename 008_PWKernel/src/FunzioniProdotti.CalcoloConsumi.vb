' Reads and writes rows in four tables through ODBC, with SQL text built in code: stock-import
' staging rows (tm_impscorte), daily consumption rows (dt_calcconsumi), weekly consumption
' statistics (st_consumi) and product history rows (an_prod_sto). Most writes come in pairs. A
' public overload opens its own connection from Login.DBAziendaString, begins a transaction and
' calls the overload that takes a connection and transaction. It then commits, or rolls back on
' failure, and always closes the connection, so callers that already hold a transaction can call
' the inner overload and share one commit across several writes. Reads follow the same chain
' without a transaction: each overload delegates to the one with a transaction, which gets rows
' from Utility.GetIEnumerator and fills a structure with a private Riempi helper. No catch block
' rethrows; each logs through Utility.LogRecord with Login.Utente and returns False, 0 or Nothing,
' so callers must check the return value.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniProdotti

#Region "Tabella Importazione Scorte - TM_IMPSCORTE"
    ''' <summary>
    ''' Mirrors one row of tm_impscorte. The first group of fields matches the bookkeeping columns
    ''' that every insert here fills (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA,
    ''' DITTA, STATO), and the rest are the imported values. UtilizzaMultipliLotto corresponds to
    ''' column UTILIZMULTIPLOLOTTO and rigaFile to RIGAFILE.
    ''' </summary>
    Public Structure StrutturaTMScorte
        Public InUse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As DateTime
        Public PWUtente As String
        Public PWProgramma As String
        Public Ditta As String
        Public Stato As String
        '---------------------------------
        Public Chiave As Integer
        '---------------------------------
        Public Magazzino As String
        Public Prodotto As String
        Public ScortaManuale As Decimal
        Public ScortaForzata As Integer
        Public PeriodoScorta As Integer
        Public reorderPointCalc As Integer
        Public reorderPointMan As Decimal
        Public reorderPointFor As Integer
        Public LottoMinimo As Integer
        Public UtilizzaMultipliLotto As Integer
        Public rigaFile As Integer
        Public Esito As String
    End Structure

    ''' <summary>
    ''' Self-contained entry point that owns its connection and transaction, so the row is committed
    ''' on its own. NrRiga is stored in RIGAFILE and Esito in ESITO.
    ''' </summary>
    Public Function InserisciTMScorta(ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaManuale As Decimal, ByVal ScortaForzata As FunzioniProdotti.ScortaForzata, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As FunzioniProdotti.CalcPuntoRiordino, ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer, ByVal UtilizzaMultipliLotto As Boolean, ByVal NrRiga As Integer, ByVal Esito As String) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' One transaction covers both the key lookup and the insert done by the inner
            ' overload, so both run on this connection and share one commit.
            DBdataTran = DBdata.BeginTransaction()
            If Not InserisciTMScorta(DBdata, DBdataTran, Magazzino, Prodotto, ScortaManuale, ScortaForzata, PeriodoScorta, reorderPointCalc, reorderPoinMan, reorderPointFor, LottoMinimo, UtilizzaMultipliLotto, NrRiga, Esito) Then
                ' Throwing sends the failure into the Catch, so rollback and logging happen in one
                ' place. The inner overload has already logged its own exception, so a failed
                ' insert produces two log entries.
                Throw New Exception("er_InserisciTMScorta_PRodotto_" & Prodotto & "_Maga_" & Magazzino)
            End If
            DBdataTran.Commit()
            ' The connection is closed on success here; Finally checks State and closes it only if
            ' it is still open, which covers the failure path.
            DBdata.Close()
            Return True
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            If DBdataTran IsNot Nothing Then
                ' DBdataTran is still Nothing only when Open or BeginTransaction failed, and then
                ' there is nothing to roll back.
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inner insert for callers that manage the connection and transaction; it neither commits nor
    ''' closes. Returns True only when exactly one row was inserted.
    ''' </summary>
    Public Function InserisciTMScorta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal ScortaManuale As Decimal, ByVal ScortaForzata As FunzioniProdotti.ScortaForzata, ByVal PeriodoScorta As Integer, ByVal reorderPointCalc As FunzioniProdotti.CalcPuntoRiordino, ByVal reorderPoinMan As Decimal, ByVal reorderPointFor As Boolean, ByVal LottoMinimo As Integer, ByVal UtilizzaMultipliLotto As Boolean, ByVal NrRiga As Integer, ByVal Esito As String) As Boolean
        Dim MySql As String
        Try
            ' Checked before any SQL runs, so an unlicensed session writes nothing and the caller
            ' gets False.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If
            Dim id As Integer = 0
            ' Computes the next key by hand. With keys 1 to 7 present the query yields 8; on an
            ' empty table MAX is NULL, NULL+1 stays NULL and COALESCE turns it into 1.
            MySql = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_impscorte  "
            Dim comm As OdbcCommand = Nothing
            ' The command gets the transaction only when one is supplied. ADO.NET requires a
            ' command on a connection with a pending local transaction to carry that transaction.
            If DBdataTran Is Nothing Then
                comm = New OdbcCommand(MySql, DBdata)
            Else
                comm = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            ' Appending "" turns a Nothing result into an empty string. In that case id keeps its
            ' initial 0 instead of Integer.Parse failing.
            Dim result As String = comm.ExecuteScalar & ""

            If result <> "" Then id = Integer.Parse(result)
            ' Bookkeeping columns get fixed values: INUSE 0 with empty user and program, PWDATA
            ' from the database clock, user and program through the two ? parameters, the current
            ' company in DITTA and an empty STATO.
            MySql = "INSERT INTO tm_impscorte (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            MySql &= "MAGAZZINO,PRODOTTO,SCORTAMANUALE,SCORTAFORZATA,PERIODOSCORTA,REORDERPOINTCALC,REORDERPOINTMAN,REORDERPOINTFOR,LOTTOMINIMO,UTILIZMULTIPLOLOTTO,RIGAFILE,ESITO)"
            MySql = MySql & " VALUES(0,'','',"
            MySql = MySql & "CURRENT_TIMESTAMP,?,?,"
            ' Text values pass through Utility.ValidateString with MatchType.CM and are then
            ' wrapped in single quotes, because they are concatenated into the statement rather
            ' than bound as parameters.
            MySql = MySql & "'" & Utility.ValidateString(Login.Azienda, MatchType.CM) & "','',"
            MySql = MySql & id & ","
            MySql = MySql & "'" & Utility.ValidateString(Magazzino, MatchType.CM) & "',"
            MySql = MySql & "'" & Utility.ValidateString(Prodotto, MatchType.CM) & "',"

            ' Rounded to six decimals, with any comma replaced by a dot, so that a comma decimal
            ' separator cannot split the VALUES list. For example, 12.3456789 becomes 12.345679,
            ' which an Italian culture prints as "12,345679"; the Replace turns it back into
            ' 12.345679.
            MySql = MySql & Math.Round(ScortaManuale, 6).ToString.Replace(",", ".") & ","
            ' ScortaForzata and reorderPointCalc are appended directly in the SCORTAFORZATA and
            ' REORDERPOINTCALC positions, so their string form must be a valid SQL literal for
            ' those columns.
            MySql = MySql & ScortaForzata & ","
            MySql = MySql & PeriodoScorta & ","
            MySql = MySql & reorderPointCalc & ","
            MySql = MySql & Math.Round(reorderPoinMan, 6).ToString.Replace(",", ".") & ","
            ' Both Boolean arguments are stored through Utility.Convert_BooleanToInt rather than
            ' as text.
            MySql = MySql & Utility.Convert_BooleanToInt(reorderPointFor) & ","
            MySql = MySql & LottoMinimo & ","
            MySql = MySql & Utility.Convert_BooleanToInt(UtilizzaMultipliLotto) & ","
            MySql = MySql & NrRiga & ","
            MySql = MySql & "'" & Utility.ValidateString(Esito, MatchType.CM) & "')"

            comm = New OdbcCommand(MySql, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name, so these two additions must stay
            ' in this order: the first fills PWUTENTE and the second PWPROGRAMMA. Appending ""
            ' passes an empty string when the Login value is Nothing.
            comm.Parameters.AddWithValue("@Utente", Login.Utente & "")
            comm.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            ' Any row count other than one counts as failure, which the outer overload turns into
            ' a rollback.
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciScortaTM_" & Prodotto & "_" & Magazzino)
            End If
            Return True
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes tm_impscorte rows in its own transaction, using the same open, commit, rollback and
    ''' close shape as the outer InserisciTMScorta.
    ''' </summary>
    Public Function EliminaRigheTempScorta() As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaRigheTempScorta(DBdata, DBdataTran) Then
                Throw New Exception("er_EliminaRigheTempScorta")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inner delete that runs inside the caller's connection and transaction and does not commit.
    ''' </summary>
    Public Function EliminaRigheTempScorta(ByRef DBData As OdbcConnection, _
                                           ByRef DBDataTran As OdbcTransaction) As Boolean

        Try
            'se lo strumento non è validato esco senza effettuare la convalida
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If


            ' Passes no condition list, and only a negative count is treated as failure. A table
            ' with nothing to delete (0 rows) therefore still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_impscorte", Nothing, True) < 0 Then
                Throw New Exception("er_EliminaRigheTempScorta")
            End If


            Return True
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Calcolo Consumi Giornalieri (Tabella DT_CALCCONSUMI)"
    ''' <summary>
    ''' Holds one dt_calcconsumi row as RecuperaCalcoloConsumi reads it back. DataCalcolo and
    ''' DataInizioCalcolo are Decimal here but InserisciCalcoloConsumi writes them from Integer
    ''' arguments. NUMSETT, ANNO and SETT are inserted but are not mapped into this structure.
    ''' </summary>
    Structure CalcoloConsumi
        Public Chiave As Integer
        Public Magazzino As String
        Public Prodotto As String
        Public DataCalcolo As Decimal
        Public DataInizioCalcolo As Decimal
        Public Qta As Decimal
        Public QtaNoOrdEscl As Decimal
        Public ConsumoSett As Decimal
        Public ConsumoSettNoOrdEscl As Decimal
    End Structure

    ''' <summary>
    ''' Copies the row the enumerator currently points at, so the caller must call MoveNext first.
    ''' Each field relies on implicit conversion from the column object, so a DBNull that cannot
    ''' convert throws and is logged. Because CalcoloConsumi is a structure, Return Nothing then
    ''' gives a default instance (Chiave 0, strings Nothing), not a null reference.
    ''' </summary>
    Private Function RiempiStrutturaCalcoloConsumi(ByRef RigheDati As IEnumerator(Of DataRow)) As CalcoloConsumi
        Dim Result As New CalcoloConsumi
        Try
            Result = New CalcoloConsumi
            With Result
                .Chiave = RigheDati.Current("CHIAVE")
                .Magazzino = RigheDati.Current("MAGAZZINO")
                .Prodotto = RigheDati.Current("PRODOTTO")
                .DataCalcolo = RigheDati.Current("DATACALCOLO")
                .DataInizioCalcolo = RigheDati.Current("DATAINIZIOCALCOLO")
                .Qta = RigheDati.Current("QTA")
                .QtaNoOrdEscl = RigheDati.Current("QTANOORDESCL")
                .ConsumoSett = RigheDati.Current("CONSUMOSETT")
                .ConsumoSettNoOrdEscl = RigheDati.Current("CONSUMOSETTNOORDESCL")
            End With
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction for a single read, and closes it on both the success
    ''' and the failure path.
    ''' </summary>
    Public Function RecuperaCalcoloConsumi(ByVal Chiave As Integer) As CalcoloConsumi
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As CalcoloConsumi = RecuperaCalcoloConsumi(DBData, Nothing, Chiave)
            DBData.Close()
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that has an open connection but no transaction; it passes Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaCalcoloConsumi(ByRef DBdata As Odbc.OdbcConnection, _
                                           ByVal Chiave As Integer) As CalcoloConsumi
        Try
            Return RecuperaCalcoloConsumi(DBdata, Nothing, Chiave)
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads rows by key and keeps the last one the loop sees. With no match Result stays the
    ''' default structure (Chiave 0); a structure is never Nothing, so callers must test the fields.
    ''' </summary>
    Public Function RecuperaCalcoloConsumi(ByRef DBdata As Odbc.OdbcConnection, _
                                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                                           ByVal Chiave As Integer) As CalcoloConsumi
        Try
            Dim SqlStr As String = "SELECT * FROM dt_calcconsumi WHERE " & _
                                                "CHIAVE=" & Chiave

            Dim Cicla As IEnumerator(Of DataRow)
            Cicla = Utility.GetIEnumerator(DBdata, DBdataTran, SqlStr, Nothing)
            ' A Nothing enumerator is treated as a failed query, and the SQL text goes into the
            ' exception message so it appears in the log.
            If Cicla Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SqlStr)
            End If

            Dim Result As CalcoloConsumi = Nothing
            Do While Cicla.MoveNext
                Result = RiempiStrutturaCalcoloConsumi(Cicla)
            Loop
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Commits a single dt_calcconsumi row in its own transaction.
    ''' </summary>
    Public Function InserisciCalcoloConsumi(ByVal Magazzino As String, _
                                            ByVal Prodotto As String, _
                                            ByVal DataCalcolo As Integer, _
                                            ByVal DataInizioCalcolo As Integer, _
                                            ByVal NumSett As Integer, _
                                            ByVal Anno As Integer, _
                                            ByVal Sett As Integer, _
                                            ByVal Qta As Decimal, _
                                            ByVal QtaNoOrdEscl As Decimal, _
                                            ByVal ConsumoSett As Decimal, _
                                            ByVal ConsumoSettNoOrdEscl As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload returns an Integer: -1 on success and 0 on failure. Not applied
            ' to an Integer is bitwise, so Not -1 = 0 (False, no throw) and Not 0 = -1 (True,
            ' throw). A success value of 1 would break this test, because Not 1 = -2, which is
            ' True.
            If Not InserisciCalcoloConsumi(DBData, DBDataTran, Magazzino, Prodotto, DataCalcolo, DataInizioCalcolo, NumSett, Anno, Sett, Qta, QtaNoOrdEscl, ConsumoSett, ConsumoSettNoOrdEscl) Then
                Throw New Exception("er_InserisciCalcoloConsumi")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch tryEx As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inner insert that runs in the caller's transaction. It returns Integer -1 or 0 rather than a
    ''' Boolean, for the reason traced in the outer overload. Unlike the tm_impscorte insert, it
    ''' does not compute or write CHIAVE.
    ''' </summary>
    Public Function InserisciCalcoloConsumi(ByRef DBdata As Odbc.OdbcConnection, _
                                            ByRef DBdataTran As Odbc.OdbcTransaction, _
                                            ByVal Magazzino As String, _
                                            ByVal Prodotto As String, _
                                            ByVal DataCalcolo As Integer, _
                                            ByVal DataInizioCalcolo As Integer, _
                                            ByVal NumSett As Integer, _
                                            ByVal Anno As Integer, _
                                            ByVal Sett As Integer, _
                                            ByVal Qta As Decimal, _
                                            ByVal QtaNoOrdEscl As Decimal, _
                                            ByVal ConsumoSett As Decimal, _
                                            ByVal ConsumoSettNoOrdEscl As Decimal) As Integer
        Try
            Dim MySql As String = "INSERT INTO dt_calcconsumi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql &= "MAGAZZINO,PRODOTTO,DATACALCOLO,DATAINIZIOCALCOLO,NUMSETT,ANNO,SETT,QTA,QTANOORDESCL,CONSUMOSETT,CONSUMOSETTNOORDESCL)"
            MySql &= " VALUES(0,'','',"
            MySql = MySql & "CURRENT_TIMESTAMP,?,?,"
            MySql = MySql & "'" & Utility.ValidateString(Login.Azienda, MatchType.CM) & "','',"
            MySql = MySql & "'" & Utility.ValidateString(Magazzino, MatchType.CM) & "',"
            MySql = MySql & "'" & Utility.ValidateString(Prodotto, MatchType.CM) & "',"
            ' The date and week values are Integers and go in as plain digits without quotes.
            MySql = MySql & DataCalcolo & ","
            MySql = MySql & DataInizioCalcolo & ","
            MySql = MySql & NumSett & ","
            MySql = MySql & Anno & ","
            MySql = MySql & Sett & ","
            ' The same six-decimal rounding and comma-to-dot replacement as in InserisciTMScorta
            ' keeps each amount a single valid literal.
            MySql = MySql & Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & Math.Round(QtaNoOrdEscl, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & Math.Round(ConsumoSett, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & Math.Round(ConsumoSettNoOrdEscl, 6).ToString.Replace(",", ".") & ")"

            Dim comm As OdbcCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            ' Positional binding again: the first parameter fills PWUTENTE and the second
            ' PWPROGRAMMA.
            comm.Parameters.AddWithValue("@Utente", Login.Utente & "")
            comm.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCalcoloConsumi")
            End If
            ' The success value must be -1, not 1, for the Not test in the outer overload to work.
            Return -1
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dt_calcconsumi rows for one calculation date inside its own transaction, and
    ''' rolls back if the inner delete reports failure.
    ''' </summary>
    Public Function EliminaCalcoloConsumi(ByVal DataCalcolo As Integer) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaCalcoloConsumi(DBdata, DBdataTran, DataCalcolo) Then
                Throw New Exception("er_EliminaCalcoloConsumi_" & DataCalcolo)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch tryEx As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


    Public Function EliminaCalcoloConsumi(ByRef DBdata As Odbc.OdbcConnection, _
                                          ByRef DBdataTran As Odbc.OdbcTransaction, _
                                          ByVal DataCalcolo As Integer) As Boolean

        Try
            Dim SqlFrom As New Specialized.StringCollection()
            SqlFrom.Add("DATACALCOLO=" & DataCalcolo)
            ' The condition is passed as a StringCollection entry made of "DATACALCOLO=" and the
            ' integer. Unlike EliminaRigheTempScorta, a count of 0 also counts as failure here.
            ' Calling this for a date with no stored rows therefore logs an error, and the outer
            ' overload rolls back and returns False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_calcconsumi", SqlFrom, False) <= 0 Then
                Throw New Exception("er_EliminaCalcoloConsumi_" & DataCalcolo)
            End If
            Return True


        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one weekly statistics row to st_consumi in its own transaction.
    ''' </summary>
    Public Function InserisciRigaStatConsumi(ByVal Magazzino As String, _
                                             ByVal Prodotto As String, _
                                             ByVal Anno As Integer, _
                                             ByVal Sett As Integer, _
                                             ByVal Media As Decimal, _
                                             ByVal MediaNoOrdEscl As Decimal, _
                                             ByVal DataInizioCalcolo As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' Comparing the result with False has the same effect as Not on this Boolean result.
            If InserisciRigaStatConsumi(DBData, DBDataTran, Magazzino, Prodotto, Anno, Sett, Media, MediaNoOrdEscl, DataInizioCalcolo) = False Then
                Throw New Exception("er_InserisciRigaStatConsumi")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inner insert into st_consumi that runs in the caller's transaction. Media and MediaNoOrdEscl
    ''' get six-decimal, dot-separated formatting, while Anno, Sett and DataInizioCalcolo go in as
    ''' plain integers. Exactly one inserted row counts as success.
    ''' </summary>
    Public Function InserisciRigaStatConsumi(ByRef DBdata As Odbc.OdbcConnection, _
                                            ByRef DBdataTran As Odbc.OdbcTransaction, _
                                            ByVal Magazzino As String, _
                                            ByVal Prodotto As String, _
                                            ByVal Anno As Integer, _
                                            ByVal Sett As Integer, _
                                            ByVal Media As Decimal, _
                                            ByVal MediaNoOrdEscl As Decimal, _
                                            ByVal DataInizioCalcolo As Integer) As Boolean


        Try
            Dim MySql As String = "INSERT INTO st_consumi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql &= "MAGAZZINO,PRODOTTO,ANNO,SETT,MEDIA,MEDIANOORDESCL,DATAINIZIOCALCOLO)"
            MySql &= " VALUES(0,'','',"
            MySql = MySql & "CURRENT_TIMESTAMP,?,?,"
            MySql = MySql & "'" & Utility.ValidateString(Login.Azienda, MatchType.CM) & "','',"
            MySql = MySql & "'" & Utility.ValidateString(Magazzino, MatchType.CM) & "',"
            MySql = MySql & "'" & Utility.ValidateString(Prodotto, MatchType.CM) & "',"
            MySql = MySql & Anno & ","
            MySql = MySql & Sett & ","
            MySql = MySql & Math.Round(Media, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & Math.Round(MediaNoOrdEscl, 6).ToString.Replace(",", ".") & ","
            MySql = MySql & DataInizioCalcolo & ")"

            Dim comm As OdbcCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            ' The ? placeholders bind in this order: user first, then program.
            comm.Parameters.AddWithValue("@Utente", Login.Utente & "")
            comm.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaStatConsumi")
            End If
            Return True
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "STORICO PRODOTTO"
    ''' <summary>
    ''' Maps the current an_prod_sto row, so the caller must advance the enumerator first. DITTA is
    ''' read by the query filter but not copied into the result. A failed column conversion is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaStoricoProdotto(ByVal RigheDati As IEnumerator(Of DataRow)) As StoricoProdotto
        Dim Result As New StoricoProdotto
        Try
            Result = New StoricoProdotto
            With Result
                .Inuse = RigheDati.Current("INUSE")
                .UserInuse = RigheDati.Current("USERINUSE")
                .PrgInuse = RigheDati.Current("PRGINUSE")
                .PWData = RigheDati.Current("PWDATA")
                .PWUtente = RigheDati.Current("PWUTENTE")
                .PWProgramma = RigheDati.Current("PWPROGRAMMA")
                .Stato = RigheDati.Current("STATO")
                '---------------------------------
                .Chiave = RigheDati.Current("CHIAVE")
                .Data = RigheDati.Current("DATA")
                .Utente = RigheDati.Current("UTENTE")
                .Origine = RigheDati.Current("ORIGINE")
                .Nuovo = RigheDati.Current("NUOVO")
                .Ultimo = RigheDati.Current("ULTIMO")
            End With
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection for a single read by key, with no transaction.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdotto(ByVal Chiave As Integer) As StoricoProdotto
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As StoricoProdotto = RecuperaStrutturaStoricoProdotto(DBData, Nothing, Chiave)
            DBData.Close()
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction for a caller that already has an open connection.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdotto(ByRef DBdata As Odbc.OdbcConnection, _
                                                   ByVal Chiave As Integer) As StoricoProdotto
        Try
            Return RecuperaStrutturaStoricoProdotto(DBdata, Nothing, Chiave)
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only rows with an empty or NULL STATO are considered, and the row must match CHIAVE. If
    ''' several rows qualify, the last one read is returned; if none do, Nothing is returned.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdotto(ByRef DBdata As Odbc.OdbcConnection, _
                                                   ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                   ByVal Chiave As Integer) As StoricoProdotto
        Try
            Dim SqlStr As String = "SELECT * FROM an_prod_sto WHERE"

            SqlStr = SqlStr & " (STATO='' OR STATO IS NULL)"
            ' Accepts rows whose DITTA is empty or NULL as well as rows of the current company,
            ' which is passed through ValidateString because it is concatenated into the text.
            SqlStr = SqlStr & " AND (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.CM) & "')"
            SqlStr = SqlStr & " AND CHIAVE=" & Chiave

            Dim Cicla As IEnumerator(Of DataRow)
            Cicla = Utility.GetIEnumerator(DBdata, DBdataTran, SqlStr, Nothing)
            If Cicla Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SqlStr)
            End If

            Dim Result As StoricoProdotto = Nothing
            Do While Cicla.MoveNext
                Result = RiempiStrutturaStoricoProdotto(Cicla)
            Loop
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection for a single read by Origine, with no transaction.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdottoDaOrigine(ByVal Origine As String) As StoricoProdotto
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As StoricoProdotto = RecuperaStrutturaStoricoProdottoDaOrigine(DBData, Nothing, Origine)
            DBData.Close()
            Return Result

        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction for a caller that already has an open connection.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoProdottoDaOrigine(ByRef DBdata As Odbc.OdbcConnection, _
                                                   ByVal Origine As String) As StoricoProdotto
        Try
            Return RecuperaStrutturaStoricoProdottoDaOrigine(DBdata, Nothing, Origine)
        Catch tryEx As Exception
            Utility.LogRecord(tryEx, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
