' Reads and writes two tables over ODBC: links between a plant code and an employee code in
' an_prz_impianti_daut, and expense items in an_vocidispesa. Each operation has a standalone
' overload that opens its own connection from Login.DBAziendaString, starts a transaction where it
' writes, and calls an overload that takes a caller's connection and transaction. It then commits
' or rolls back and closes the connection in Finally. Errors are logged with Utility.LogRecord and
' reported as False or Nothing rather than thrown. Both readers map rows through
' RiempiStrutturaVoceDiSpesa and see shared rows with a blank DITTA alongside the rows of
' Login.Azienda.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniAnagrafiche

#Region "Gestione Dipendenti Impianti"

    '-----------------------------------
    'inserimento DipendentiImpianti
    '-----------------------------------
    Public Function InserisciDipendentiImpianti(ByVal Impianto As String, ByVal Dipendente As String) As Boolean
        'creo gli oggetti di connessione
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        ' Declared before Try so the Catch can roll back only when BeginTransaction was reached;
        ' if Open fails it is still Nothing and no rollback is tried.
        Dim tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'begin transaction
            tran = DBDataProgr.BeginTransaction

            'esecuzione
            Dim ok As Boolean = InserisciDipendentiImpianti(DBDataProgr, tran, Impianto, Dipendente)

            'esito
            If ok Then
                'commit
                tran.Commit()
            Else
                'rollback
                tran.Rollback()
            End If

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return ok

        Catch ex As Exception
            'annullo la transazione e ritorno false
            If tran IsNot Nothing Then tran.Rollback()
            ' The inner overload logs its own errors and returns False, so a failed insert is
            ' rolled back by the If above; this block handles exceptions from Open,
            ' BeginTransaction or Commit.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    '-----------------------------------------------------------------------
    'inserimento con la connessione e la transazione inviate dall'esterno
    '-----------------------------------------------------------------------
    Public Function InserisciDipendentiImpianti(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Dipendente As String) As Boolean
        'inizializzo
        Dim str As String = ""

        ' Works on the caller's connection and transaction and neither commits nor closes, so the
        ' outcome is left to the caller.
        Try
            'inserimento della riga di dati
            str = "INSERT INTO an_prz_impianti_daut"
            str += " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICECENTRODILAVORO,CODICEDIPENDENTE)"
            str += " VALUES(0,'','',"
            str += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' ODBC placeholders are positional: the two ? markers take the parameters in the order
            ' of the AddWithValue calls, and the names given there play no part.
            str += "?,"
            str += "?)"

            ' Both branches build the same command, because the else branch passes Nothing, which
            ' is what DBDataTran holds there anyway.
            Dim CmdWr As System.Data.Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                CmdWr = New Odbc.OdbcCommand(str, DBData, DBDataTran)
            Else
                CmdWr = New Odbc.OdbcCommand(str, DBData, Nothing)
            End If
            ' If(x, "") turns a Nothing code into an empty string so each parameter has a value;
            ' an empty code is inserted as it is, not rejected.
            CmdWr.Parameters.AddWithValue("@CODICECENTRODILAVORO", If(Impianto, ""))
            CmdWr.Parameters.AddWithValue("@CODICEDIPENDENTE", If(Dipendente, ""))
            ' Exactly one inserted row counts as success; any other count becomes an exception
            ' carrying both codes, which the Catch logs before returning False.
            If CmdWr.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciDipendentiImpianti_" & Impianto & "_" & Dipendente)

            'ritorno
            Return True

        Catch ex As Exception
            'ritorno un falso per dire che qualcosa non ha funzionato
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    '--------------------------------------
    'modifica DipendentiImpianti
    '--------------------------------------
    'Nessuna modifica possibile


    '-----------------------------------
    'eliminazione DipendentiImpianti
    '-----------------------------------
    Public Function EliminaDipendentiImpianti(ByVal Impianto As String, ByVal Dipendente As String) As Boolean
        'creo gli oggetti di connessione
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        ' Same commit and rollback shape as the insert wrapper: a False from the inner delete,
        ' including when no row matched, rolls the transaction back.
        Dim tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'begin transaction
            tran = DBDataProgr.BeginTransaction

            'esecuzione
            Dim ok As Boolean = EliminaDipendentiImpianti(DBDataProgr, tran, Impianto, Dipendente)

            'esito
            If ok Then
                'commit
                tran.Commit()
            Else
                'rollback
                tran.Rollback()
            End If

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return ok

        Catch ex As Exception
            'annullo la transazione e ritorno false
            If tran IsNot Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    '-----------------------------------------------------------------------
    'eliminazione con la connessione e la transazione inviate dall'esterno
    '-----------------------------------------------------------------------
    Public Function EliminaDipendentiImpianti(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Impianto As String, ByVal Dipendente As String) As Boolean
        Dim str As String = ""

        Try
            'elimino 
            Dim NumRec As Integer = 0
            ' Each entry is one column condition handed to Utility.DeleteRecord; the plant
            ' condition is always present.
            Dim Key As New Collections.Specialized.StringCollection
            ' Single quotes are doubled before the value is placed between quotes, so a code A'1
            ' becomes the literal 'A''1'.
            Key.Add("CODICECENTRODILAVORO='" & Replace(Impianto, "'", "''") & "'")
            ' The value "ALL" drops the employee condition: Impianto "P1" with Dipendente "ALL"
            ' removes every employee link of P1, while Dipendente "D7" removes only the P1 and D7
            ' link.
            If Dipendente <> "ALL" Then Key.Add("CODICEDIPENDENTE='" & Replace(Dipendente, "'", "''") & "'")

            'cancellazione
            If DBDataTran IsNot Nothing Then
                NumRec = Utility.DeleteRecord(DBData, DBDataTran, "an_prz_impianti_daut", Key, True)
            Else
                NumRec = Utility.DeleteRecord(DBData, Nothing, "an_prz_impianti_daut", Key, True)
            End If

            ' Deleting nothing counts as failure: with no matching row NumRec is 0, the exception
            ' is logged and False is returned. With "ALL", any count from 1 upward is accepted.
            If NumRec < 1 Then Throw New Exception("Er_EliminaDipendentiImpianti_" & Impianto & "_" & Dipendente)

            Return True

        Catch ex As Exception
            'ritorno un falso per dire che qualcosa non ha funzionato
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Gestione Voci di Spesa"

    ''' <summary>
    ''' Maps the current row of an IDataReader to a new VoceDiSpesa; both readers here pass one
    ''' built by DataTable.CreateDataReader. On any read or conversion error it logs and returns
    ''' Nothing, and both callers store that result as it is.
    ''' </summary>
    Private Function RiempiStrutturaVoceDiSpesa(ByVal DBRead As System.Data.IDataReader) As VoceDiSpesa
        Try
            Dim tmp As New VoceDiSpesa
            tmp.Codice = DBRead.Item("CODICE")
            tmp.Descrizione = DBRead.Item("DESCRIZIONE")
            tmp.CentrodiCosto = DBRead.Item("CENTRODICOSTO")
            tmp.ContoStandardVendite = DBRead.Item("CONTOSTANDARDVENDITE")
            tmp.ContoStandardAcquisti = DBRead.Item("CONTOSTANDARDACQUISTI")
            ' & "" turns a DB null into empty text, so a null or blank column leaves
            ' ConsideraInStat as the new object holds it. Boolean.Parse accepts only True or False
            ' in any letter case: "true" gives True, while "1" throws and the whole row yields
            ' Nothing.
            If (DBRead.Item("CONSIDERAINSTATISTICHE") & "").trim <> "" Then tmp.ConsideraInStat = Boolean.Parse((DBRead.Item("CONSIDERAINSTATISTICHE") & "").trim)
            tmp.ClasseMerceologica = DBRead.Item("CLASSEMERCEOLOGICA")
            ' Unlike ConsideraInStat, appScontoPag is set to False first, so a null or blank
            ' APPSCONTOPAG reads as False.
            tmp.appScontoPag = False
            If (DBRead.Item("APPSCONTOPAG") & "").trim <> "" Then tmp.appScontoPag = Boolean.Parse((DBRead.Item("APPSCONTOPAG") & "").trim)
            ' These columns are assigned with no null check, so how a DB null is handled depends
            ' on the property types of VoceDiSpesa.
            tmp.AssoggettamentoIvaAcquisti = DBRead.Item("ASSOGGETTAMENTOIVA")
            tmp.AssoggettamentoIvaVendita = DBRead.Item("ASSOGGETTAMENTOIVAVENDITA")
            tmp.VoceDiCosto = DBRead.Item("VOCEDICOSTO")
            tmp.Famiglia = DBRead.Item("FAMIGLIA")
            tmp.SuddividiTarifDogana = DBRead.Item("SUDDIVIDITARIFDOGANA")
            tmp.TipoCessione = DBRead.Item("TIPOCESSIONE")
            tmp.VoceDiRicavo = DBRead.Item("VOCEDIRICAVO")
            tmp.TipoCessioneEDI = DBRead.Item("TIPOCESSEDI")
            tmp.ConsideraInStatAppr = DBRead.Item("CONSIDERAINSTATAPPR")
            tmp.ConsideraInCalcProvv = DBRead.Item("CONSIDERAINCALCOLOPROVV")

            ' TIPORICAVO is read here, but neither write method in this file sets it.
            tmp.TipoRicavo = DBRead.Item("TIPORICAVO")
            Return tmp

        Catch ex As Exception
            'ritorno un falso per dire che qualcosa non ha funzionato
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction and returns what the inner overload returns: an
    ''' empty VoceDiSpesa for an unknown code, Nothing only after an error.
    ''' </summary>
    Public Function RecuperaVoceDiSpesa(ByVal Codice As String) As VoceDiSpesa
        'creo gli oggetti di connessione
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'esecuzione
            Dim risultato As VoceDiSpesa = RecuperaVoceDiSpesa(DBDataProgr, Nothing, Codice)

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    ''' <summary>
    ''' Overload for callers holding a connection but no transaction; the inner overload already
    ''' catches its own errors.
    ''' </summary>
    Public Function RecuperaVoceDiSpesa(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Codice As String) As VoceDiSpesa
        'esecuzione
        Try
            Return RecuperaVoceDiSpesa(DBdata, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaVoceDiSpesa(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As VoceDiSpesa
        ' StrTmp starts as an empty VoceDiSpesa, so when no row matches, that empty object is
        ' returned rather than Nothing.
        Try
            'inizializzo il risultato
            Dim StrTmp As New VoceDiSpesa

            'lancio la query
            Dim Sql As String = "SELECT * FROM an_vocidispesa WHERE (DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Codice is passed through Utility.ValidateString with MatchType.Comune and placed
            ' between quotes; & "" turns a Nothing code into an empty one. Unlike
            ' RecuperaHashVociDiSPesa, this filter does not match rows whose DITTA is NULL.
            Sql += " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.Comune) & "'"

            Dim Cmd As Odbc.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBTran)
            Else
                Cmd = New Odbc.OdbcCommand(Sql, DBdata)
            End If

            'mi preparo a leggere
            Dim da As New System.Data.Odbc.OdbcDataAdapter(Cmd)
            'ed eseguo la query di lettura
            Dim dt As New DataTable
            ' Fill loads every matching row into the DataTable before reading starts; it opens a
            ' closed connection itself and closes it again, so the overload without a transaction
            ' also works on a closed connection.
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader

            'se c'è almeno un elemento allora ok
            Do While dr.Read
                ' Each row overwrites the previous one, so when a shared row and a company row
                ' share the code, the last row returned wins; the query has no ORDER BY, so that
                ' order is left to the database.
                StrTmp = RiempiStrutturaVoceDiSpesa(dr)
            Loop

            'chiudo tutto
            dr.Close()

            Return StrTmp

        Catch ex As Exception
            'ritorno un falso per dire che qualcosa non ha funzionato
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the expense items as a SortedList keyed by trimmed code, or Nothing after an error;
    ''' an empty table gives an empty list.
    ''' </summary>
    Public Function RecuperaHashVociDiSPesa() As SortedList
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'esecuzione
            Dim risultato As SortedList = RecuperaHashVociDiSPesa(DBDataProgr, Nothing)

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    ''' <summary>
    ''' Overload for callers holding a connection but no transaction, like the matching
    ''' RecuperaVoceDiSpesa overload.
    ''' </summary>
    Public Function RecuperaHashVociDiSPesa(ByRef DBdata As System.Data.Odbc.OdbcConnection) As SortedList
        'esecuzione
        Try
            Return RecuperaHashVociDiSPesa(DBdata, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashVociDiSPesa(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBTran As System.Data.Odbc.OdbcTransaction) As SortedList
        Try
            ' One query loads every item visible to the current company: shared rows with DITTA
            ' NULL or blank, and the rows whose DITTA is Login.Azienda.
            Dim risultato As New SortedList

            'lancio la query
            Dim Sql As String = "SELECT * FROM an_vocidispesa WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim Cmd As Odbc.OdbcCommand = Nothing

            If DBTran IsNot Nothing Then
                Cmd = New Odbc.OdbcCommand(Sql, DBdata, DBTran)
            Else
                Cmd = New Odbc.OdbcCommand(Sql, DBdata)
            End If

            'mi preparo a leggere
            Dim da As New System.Data.Odbc.OdbcDataAdapter(Cmd)
            'ed eseguo la query di lettura
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dr As IDataReader = dt.CreateDataReader

            'se c'è almeno un elemento allora ok
            Do While dr.Read
                ' & "" and Trim make null or padded codes comparable, so " V1 " and "V1" fall
                ' under the same key.
                If (dr.Item("CODICE") & "").Trim <> "" Then
                    ' When the same trimmed code appears twice, a company row takes the
                    ' place of a shared row, and a shared row never replaces an existing
                    ' entry. Rows with a blank code are skipped.
                    If Not risultato.ContainsKey((dr.Item("CODICE") & "").Trim) OrElse (dr.Item("DITTA") & "").Trim <> "" Then risultato((dr.Item("CODICE") & "").Trim) = RiempiStrutturaVoceDiSpesa(dr)
                End If
            Loop

            'chiudo tutto
            dr.Close()

            ' Example: shared V1 then company V1 leaves the company entry, and company V1 then
            ' shared V1 also keeps the company entry, so unlike the single-item read the result
            ' does not depend on row order. A value is Nothing if its row failed to map.
            Return risultato

        Catch ex As Exception
            'ritorno un falso per dire che qualcosa non ha funzionato
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the plant and employee wrappers, a False from the inner call is turned into an
    ''' exception, so logging and rollback both happen in the Catch.
    ''' </summary>
    Public Function InserisciVoceDiSpesa(ByVal Codice As String, ByVal Descrizione As String, ByVal CentroDiCosto As String, ByVal ContoStdVendite As String, ByVal ContoStdAcquisti As String, _
                                         ByVal ConsideraInStat As String, ByVal ClasseMerceologica As String, ByVal AppScontoPag As String, ByVal CodAssoggIva As String, ByVal CodAssoggIvaVendite As String, _
                                         ByVal VoceDiCosto As String, ByVal Famiglia As String, ByVal SuddividiTarifDogana As Boolean, ByVal TipoCessione As String, ByVal VoceDiRicavo As String, _
                                         ByVal TipoCessioneEDI As String, ByVal ConsideraInStatAppr As String, ByVal ConsideraInCalProvv As String) As Boolean
        'creo gli oggetti di connessione
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        Dim tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'begin transaction
            tran = DBDataProgr.BeginTransaction

            'esecuzione
            'inserimento dati su DB
            If Not (InserisciVoceDiSpesa(DBDataProgr, tran, Codice, Descrizione, CentroDiCosto, ContoStdVendite, ContoStdAcquisti, ConsideraInStat, ClasseMerceologica, AppScontoPag, CodAssoggIva, CodAssoggIvaVendite, VoceDiCosto, Famiglia, SuddividiTarifDogana, TipoCessione, VoceDiRicavo, TipoCessioneEDI, ConsideraInStatAppr, ConsideraInCalProvv)) Then
                Throw New Exception("er_InserisciVoceDiSpesa_" & Codice)
            End If

            'commit
            tran.Commit()

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return True

        Catch ex As Exception
            'annullo la transazione e ritorno false
            Utility.LogRecord(ex, Login.Utente)
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    Public Function InserisciVoceDiSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal CentroDiCosto As String, ByVal ContoStdVendite As String, ByVal ContoStdAcquisti As String, _
                                      ByVal ConsideraInStat As String, ByVal ClasseMerceologica As String, ByVal AppScontoPag As String, ByVal CodAssoggIva As String, ByVal CodAssoggIvaVendite As String, _
                                      ByVal VoceDiCosto As String, ByVal Famiglia As String, ByVal SuddividiTarifDogana As Boolean, ByVal TipoCessione As String, ByVal VoceDiRicavo As String, _
                                      ByVal TipoCessioneEDI As String, ByVal ConsideraInStatAppr As String, ByVal ConsideraInCalProvv As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "INSERT INTO an_vocidispesa(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, DESCRIZIONE, CENTRODICOSTO, CONTOSTANDARDVENDITE, CONTOSTANDARDACQUISTI, CONSIDERAINSTATISTICHE,"
            strSQL += " CLASSEMERCEOLOGICA, APPSCONTOPAG, ASSOGGETTAMENTOIVA, VOCEDICOSTO, FAMIGLIA, SUDDIVIDITARIFDOGANA, TIPOCESSIONE, VOCEDIRICAVO, TIPOCESSEDI, CONSIDERAINSTATAPPR, ASSOGGETTAMENTOIVAVENDITA, CONSIDERAINCALCOLOPROVV)VALUES"
            ' INSERT matches values to the 26 listed columns by position, so any column added to
            ' the list needs its value at the same place in this sequence.
            strSQL += "(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA is set to the current company, so an item inserted here is a company row,
            ' which RecuperaHashVociDiSPesa prefers over a shared row with the same code.
            strSQL += "'" & Utility.ValidateString(Login.Azienda, MatchType.Comune) & "',''," 'STATO!!
            strSQL += "'" & Utility.ValidateString(Codice, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(Descrizione, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(CentroDiCosto, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(ContoStdVendite, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(ContoStdAcquisti, MatchType.Comune) & "',"
            ' ConsideraInStat and AppScontoPag are stored as text and read back with
            ' Boolean.Parse, so only True, False or blank can be read again without the row
            ' mapping to Nothing.
            strSQL += "'" & Utility.ValidateString(ConsideraInStat, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(ClasseMerceologica, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(AppScontoPag, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(CodAssoggIva, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(VoceDiCosto, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(Famiglia, MatchType.Comune) & "',"
            ' The flag is written without quotes, as whatever Utility.Convert_BooleanToInt
            ' returns.
            strSQL += Utility.Convert_BooleanToInt(SuddividiTarifDogana) & ","
            strSQL += "'" & Utility.ValidateString(TipoCessione, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(VoceDiRicavo, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(TipoCessioneEDI, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(ConsideraInStatAppr, MatchType.Comune) & "',"
            ' CodAssoggIvaVendite is appended here, not next to CodAssoggIva, because
            ' ASSOGGETTAMENTOIVAVENDITA comes near the end of the column list.
            strSQL += "'" & Utility.ValidateString(CodAssoggIvaVendite, MatchType.Comune) & "',"
            strSQL += "'" & Utility.ValidateString(ConsideraInCalProvv, MatchType.Comune) & "'"
            strSQL += ")"

            ' DBdataTran is passed as it is, so a Nothing transaction runs the insert without one.
            Dim CmdWr As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success; otherwise the exception is logged and
            ' False is returned.
            If CmdWr.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciVoceDiSpesa_Dati")

            'ritorno positivo
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the InserisciVoceDiSpesa wrapper: a False from the inner call becomes an
    ''' exception, which is logged, rolls the transaction back and returns False.
    ''' </summary>
    Public Function ModificaVoceDiSpesa(ByVal Codice As String, ByVal Descrizione As String, ByVal CentroDiCosto As String, ByVal ContoStdVendite As String, ByVal ContoStdAcquisti As String, _
                                        ByVal ConsideraInStat As String, ByVal ClasseMerceologica As String, ByVal AppScontoPag As String, ByVal CodAssoggIva As String, ByVal CodAssoggIvaVendite As String, _
                                        ByVal VoceDiCosto As String, ByVal Famiglia As String, ByVal SuddividiTarifDogana As Boolean, ByVal TipoCessione As String, ByVal VoceDiRicavo As String, _
                                        ByVal TipoCessioneEDI As String, ByVal ConsideraInStatAppr As String, ByVal ConsideraInCalProvv As String) As Boolean
        'creo gli oggetti di connessione
        Dim DBDataProgr As New System.Data.Odbc.OdbcConnection
        Dim tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            'creo connessione
            DBDataProgr.ConnectionString = Login.DBAziendaString
            DBDataProgr.Open()

            'begin transaction
            tran = DBDataProgr.BeginTransaction

            'esecuzione
            'modifica dati su DB
            If Not (ModificaVoceDiSpesa(DBDataProgr, tran, Codice, Descrizione, CentroDiCosto, ContoStdVendite, ContoStdAcquisti, ConsideraInStat, ClasseMerceologica, AppScontoPag, CodAssoggIva, CodAssoggIvaVendite, VoceDiCosto, Famiglia, SuddividiTarifDogana, TipoCessione, VoceDiRicavo, TipoCessioneEDI, ConsideraInStatAppr, ConsideraInCalProvv)) Then
                Throw New Exception("er_ModificaVoceDiSpesa_" & Codice)
            End If

            'commit
            tran.Commit()

            'chiudo il db
            DBDataProgr.Close()

            'ritorno il risultato
            Return True

        Catch ex As Exception
            'annullo la transazione e ritorno false
            Utility.LogRecord(ex, Login.Utente)
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            'chiudo il db nel caso sia ancora connesso
            If DBDataProgr.State <> ConnectionState.Closed Then DBDataProgr.Close()

        End Try
    End Function

    Public Function ModificaVoceDiSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal CentroDiCosto As String, ByVal ContoStdVendite As String, ByVal ContoStdAcquisti As String, _
                                     ByVal ConsideraInStat As String, ByVal ClasseMerceologica As String, ByVal AppScontoPag As String, ByVal CodAssoggIva As String, ByVal CodAssoggIvaVendite As String, _
                                     ByVal VoceDiCosto As String, ByVal Famiglia As String, ByVal SuddividiTarifDogana As Boolean, ByVal TipoCessione As String, ByVal VoceDiRicavo As String, _
                                     ByVal TipoCessioneEDI As String, ByVal ConsideraInStatAppr As String, ByVal ConsideraInCalProvv As String) As Boolean
        Try
            Dim strSQL As String
            ' PWDATA, PWUTENTE and PWPROGRAMMA are refreshed on each update; INUSE, USERINUSE,
            ' PRGINUSE, STATO and TIPORICAVO are left as they are.
            strSQL = "UPDATE an_vocidispesa SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE= '" & Login.Utente & "',"
            strSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            strSQL += " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.Comune) & "',"
            strSQL += " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto, MatchType.Comune) & "',"
            strSQL += " CONTOSTANDARDVENDITE='" & Utility.ValidateString(ContoStdVendite, MatchType.Comune) & "',"
            strSQL += " CONTOSTANDARDACQUISTI='" & Utility.ValidateString(ContoStdAcquisti, MatchType.Comune) & "',"
            strSQL += " CONSIDERAINSTATISTICHE='" & Utility.ValidateString(ConsideraInStat, MatchType.Comune) & "',"
            strSQL += " CLASSEMERCEOLOGICA='" & Utility.ValidateString(ClasseMerceologica, MatchType.Comune) & "',"
            strSQL += " APPSCONTOPAG='" & Utility.ValidateString(AppScontoPag, MatchType.Comune) & "',"
            strSQL += " ASSOGGETTAMENTOIVA='" & Utility.ValidateString(CodAssoggIva, MatchType.Comune) & "',"
            strSQL += " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto, MatchType.Comune) & "',"
            strSQL += " FAMIGLIA='" & Utility.ValidateString(Famiglia, MatchType.Comune) & "',"
            strSQL += " SUDDIVIDITARIFDOGANA=" & Utility.Convert_BooleanToInt(SuddividiTarifDogana) & ","
            strSQL += " TIPOCESSIONE='" & Utility.ValidateString(TipoCessione, MatchType.Comune) & "',"
            strSQL += " VOCEDIRICAVO='" & Utility.ValidateString(VoceDiRicavo, MatchType.Comune) & "',"
            strSQL += " TIPOCESSEDI='" & Utility.ValidateString(TipoCessioneEDI, MatchType.Comune) & "',"
            strSQL += " CONSIDERAINSTATAPPR='" & Utility.ValidateString(ConsideraInStatAppr, MatchType.Comune) & "',"
            strSQL += " ASSOGGETTAMENTOIVAVENDITA='" & Utility.ValidateString(CodAssoggIvaVendite, MatchType.Comune) & "',"
            strSQL += " CONSIDERAINCALCOLOPROVV='" & Utility.ValidateString(ConsideraInCalProvv, MatchType.Comune) & "'"

            ' The row of the current company is updated. Only when it does not exist is the
            ' shared row (DITTA blank) updated. CODICE and DITTA themselves are never changed.
            Dim strWhere As String = " WHERE CODICE='" & Utility.ValidateString(Codice, MatchType.Comune) & "'"

            ' The company is bound to the positional ? marker; & "" turns a Nothing company into
            ' an empty one, in which case this first update already targets the blank-company row.
            Dim CmdWr As New Odbc.OdbcCommand(strSQL & strWhere & " AND DITTA=?", DBdata, DBdataTran)
            CmdWr.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim NumRec As Integer = CmdWr.ExecuteNonQuery
            ' The fallback runs only when the first update touched no row; it reuses the same SET
            ' and WHERE text and the same transaction.
            If NumRec = 0 Then NumRec = New Odbc.OdbcCommand(strSQL & strWhere & " AND (DITTA IS NULL OR DITTA='')", DBdata, DBdataTran).ExecuteNonQuery
            ' Worked cases: if a company row exists, the first update returns 1 and succeeds; with
            ' only a shared row it is 0 then 1, also success; with neither it is 0 then 0 and
            ' fails. Two matching rows give 2 and also fail, so the standalone wrapper rolls the
            ' change back.
            If NumRec <> 1 Then Throw New Exception()

            'ritorno positivo
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
