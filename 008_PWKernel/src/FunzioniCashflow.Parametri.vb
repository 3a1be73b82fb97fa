' Manages the rows of an_liquid_param: it lists the calculation types in use, loads the parameters
' of one type, inserts and edits a parameter, cancels and restores it through the STATO flag,
' deletes it, and gets the exclusions for a parameter. Most operations come as a pair of
' overloads. The outer one opens its own connection from Login.DBAziendaString, begins a
' transaction when it writes, calls the inner overload that takes a connection and transaction,
' and commits on success or rolls back on failure. The inner overloads log errors and report
' failure as -1, False or Nothing rather than throwing. Every query is limited to the current
' company (Login.Azienda) or to rows with a NULL or empty DITTA, and most treat a row as active
' only when STATO is NULL or empty.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCashflow

#Region " Metodi Pubblici "

    ''' <summary>
    ''' Recupera la lista dei Tipi Calcolo da effettuare
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCalcoliDaEffettuare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As List(Of TipoCalc)
        ' Any failure is logged and Nothing is returned, so callers must tell Nothing (an error)
        ' apart from an empty list (no active parameters).
        Try
            ' DISTINCT gives one entry per calculation type found among the active rows that are
            ' shared or belong to the current company; the order of the types is whatever the
            ' database returns.
            Dim sSQL As String = "SELECT DISTINCT(TIPOCALC) AS CALC FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            Dim DBCommand As OdbcCommand = Nothing
            ' Passing a transaction enlists the command in it, so the read runs inside the
            ' caller's unit of work; with Nothing the query runs directly on the connection.
            If Not DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            Else
                DBCommand = New OdbcCommand(sSQL, DBData)
            End If

            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim dTable As DataTable = New DataTable()
            ' Fill loads every matching row into memory before the loop, so the list is built from
            ' a complete snapshot of the query result.
            DBAdapter.Fill(dTable)
            Dim dTableEnum As IEnumerator(Of DataRow) = dTable.Rows.GetEnumerator
            Dim lstCalc As New List(Of TipoCalc)

            ' Each CALC value goes through CInt and is stored as a TipoCalc. A NULL TIPOCALC on an
            ' active row would fail CInt, so the whole call would end in the Catch and return
            ' Nothing.
            While dTableEnum.MoveNext
                lstCalc.Add(CInt(dTableEnum.Current("CALC")))
            End While
            Return lstCalc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Recupera l'elenco dei parametri presenti per un dato Tipo Calc
    ''' </summary>
    ''' <param name="TipoCalc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaParametriDaTipoCalc(ByVal TipoCalc As TipoCalc) As List(Of Parametro)
        ' The connection is created before the Try so that the Finally block can check and close
        ' it on every path.
        Dim DBData As New OdbcConnection
        Try
            ' The connection string comes from the login context, so this overload always reads
            ' the current company's database.
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            Dim lstParam As List(Of Parametro)
            ' Goes through the two-argument overload, which passes Nothing as the transaction, so
            ' this read never joins a transaction.
            lstParam = RecuperaListaParametriDaTipoCalc(DBData, TipoCalc)
            ' Closed here on success; the Finally block covers the paths where Open or the query
            ' threw.
            DBData.Close()
            Return lstParam
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection only if it is still open. This happens when an exception
            ' skipped the explicit Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recupera l'elenco dei parametri presenti per un dato Tipo Calc
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="TipoCalc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaParametriDaTipoCalc(ByRef DBData As OdbcConnection, ByVal TipoCalc As TipoCalc) As List(Of Parametro)
        Try
            ' Nothing as the transaction makes the three-argument overload build its command
            ' without one.
            Return RecuperaListaParametriDaTipoCalc(DBData, Nothing, TipoCalc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco dei parametri presenti per un dato Tipo Calc
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="TipoCalc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaParametriDaTipoCalc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoCalc As TipoCalc) As List(Of Parametro)
        Try
            ' The calculation type is concatenated as a numeric literal. The company and STATO
            ' filters match those of RecuperaListaCalcoliDaEffettuare, so every type it returns
            ' has at least one row here.
            Dim sSQL As String = "SELECT * FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND TIPOCALC = " & TipoCalc
            ' CalcolaOrdinamentoParametri supplies the ORDER BY column list, so the order of the
            ' returned parameters is set entirely by that method's text.
            sSQL &= " ORDER BY " & CalcolaOrdinamentoParametri()

            Dim DBCommand As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            Else
                DBCommand = New OdbcCommand(sSQL, DBData)
            End If

            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim dTable As DataTable = New DataTable()
            DBAdapter.Fill(dTable)
            ' A non-generic enumerator is handed to RiempiStrutturaParametro, which builds one
            ' Parametro from the row the enumerator currently points at.
            Dim dTableEnum As IEnumerator = dTable.Rows.GetEnumerator
            Dim lstParam As New List(Of Parametro)

            While dTableEnum.MoveNext
                ' One Parametro per row, added in query order, so the list keeps the ordering from
                ' CalcolaOrdinamentoParametri.
                lstParam.Add(RiempiStrutturaParametro(dTableEnum))
            End While

            Return lstParam

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Ritorna la chiave del parametro inserito e -1 in caso d'errore.
    ''' </summary>
    ''' <param name="TipoCalc"></param>
    ''' <param name="CodGruppo"></param>
    ''' <param name="Segno"></param>
    ''' <param name="TipoPostScad"></param>
    ''' <param name="PostScad"></param>
    ''' <param name="PercRisc"></param>
    ''' <param name="CodGruppoIva"></param>
    ''' <param name="ModalitaTipoModPag"></param>
    ''' <param name="TipoModPag"></param>
    ''' <param name="ModalitaCausali"></param>
    ''' <param name="Causali"></param>
    ''' <param name="ModalitaBanche"></param>
    ''' <param name="Banche"></param>
    ''' <param name="ModalitaContiRiepilogo"></param>
    ''' <param name="ContiRiepilogo"></param>
    ''' <param name="ModalitaCategorie"></param>
    ''' <param name="Categorie"></param>
    ''' <returns></returns>
    Public Function InserisciParametro(ByVal TipoCalc As TipoCalc, _
    ByVal CodGruppo As String, _
    ByVal Segno As Segno, _
    ByVal TipoPostScad As TipoPosticipoScadenze, _
    ByVal PostScad As Integer, _
    ByVal PercRisc As Decimal, _
    ByVal CodGruppoIva As String, _
    ByVal ModalitaTipoModPag As ModalitaFiltro, _
    ByVal TipoModPag As String, _
    ByVal ModalitaCausali As ModalitaFiltro, _
    ByVal Causali As String, _
    ByVal ModalitaBanche As ModalitaFiltro, _
    ByVal Banche As String, _
    ByVal ModalitaContiRiepilogo As ModalitaFiltro, _
    ByVal ContiRiepilogo As String, _
    ByVal ModalitaCategorie As ModalitaFiltro, _
    ByVal Categorie As String) As Integer

        ' Connection and transaction are declared outside the Try so the Catch can roll back and
        ' the Finally can close.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            ' A transaction wraps the insert and the key read-back, so both see the same state and
            ' a failure undoes the insert.
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveParam As Integer = InserisciParametro(DBData, DBDataTran, _
                                          TipoCalc, _
                                          CodGruppo, _
                                          Segno, _
                                          TipoPostScad, _
                                          PostScad, _
                                          PercRisc, _
                                          CodGruppoIva, _
                                          ModalitaTipoModPag, TipoModPag, _
                                          ModalitaCausali, Causali, _
                                          ModalitaBanche, Banche, _
                                          ModalitaContiRiepilogo, ContiRiepilogo, _
                                          ModalitaCategorie, Categorie)

            ' The inner overload signals failure with -1. Throwing here sends control to the
            ' Catch, which rolls back and returns -1. A key of 0 or more passes and is committed.
            If Not ChiaveParam > -1 Then Throw New Exception("er_InserisciParametro")
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveParam
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only when the transaction was started. If Open failed, DBDataTran
            ' is still Nothing and there is nothing to undo.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Ritorna la chiave del parametro inserito e -1 in caso d'errore.
    ''' </summary>
    ''' <param name="TipoCalc"></param>
    ''' <param name="CodGruppo"></param>
    ''' <param name="Segno"></param>
    ''' <param name="TipoPostScad"></param>
    ''' <param name="PostScad"></param>
    ''' <param name="PercRisc"></param>
    ''' <param name="CodGruppoIva"></param>
    ''' <param name="ModalitaTipoModPag"></param>
    ''' <param name="TipoModPag"></param>
    ''' <param name="ModalitaCausali"></param>
    ''' <param name="Causali"></param>
    ''' <param name="ModalitaBanche"></param>
    ''' <param name="Banche"></param>
    ''' <param name="ModalitaContiRiepilogo"></param>
    ''' <param name="ContiRiepilogo"></param>
    ''' <param name="ModalitaCategorie"></param>
    ''' <param name="Categorie"></param>
    ''' <returns></returns>
    Public Function InserisciParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                      ByVal TipoCalc As TipoCalc, _
                                      ByVal CodGruppo As String, _
                                      ByVal Segno As Segno, _
                                      ByVal TipoPostScad As TipoPosticipoScadenze, _
                                      ByVal PostScad As Integer, _
                                      ByVal PercRisc As Decimal, _
                                      ByVal CodGruppoIva As String, _
                                      ByVal ModalitaTipoModPag As ModalitaFiltro, _
                                      ByVal TipoModPag As String, _
                                      ByVal ModalitaCausali As ModalitaFiltro, _
                                      ByVal Causali As String, _
                                      ByVal ModalitaBanche As ModalitaFiltro, _
                                      ByVal Banche As String, _
                                      ByVal ModalitaContiRiepilogo As ModalitaFiltro, _
                                      ByVal ContiRiepilogo As String, _
                                      ByVal ModalitaCategorie As ModalitaFiltro, _
                                      ByVal Categorie As String) As Integer
        Try
            ' The license check comes before any SQL. Without a valid license the method logs and
            ' returns -1 with no change to the database.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The column list here and the VALUES list below hold 26 entries in the same order. A
            ' new column must be added at the same position in both, or the values shift into the
            ' wrong columns.
            Dim sSQL As String = "INSERT INTO an_liquid_param (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, TIPOCALC, CODGRUPPO, SEGNO, TIPOPOSTSCAD, POSTSCAD, PERCRISC, CODGRUPPOIVA,"
            sSQL &= " MODALITAMODPAG, TIPOMODPAG,  MODALITACAUSALI, CAUSALI,  MODALITABANCHE, BANCHE, MODALITACONTIRIEPILOGO, CONTIRIEPILOGO, MODALITACATEGORIE, CATEGORIE) VALUES"
            ' INUSE is 0, PRGINUSE and STATO are empty, and PWDATA, PWUTENTE, PWPROGRAMMA and
            ' DITTA record when, by whom, from which program and for which company the row was
            ' written. USERINUSE stores the session ID, which the key read-back below relies on.
            ' The empty STATO makes the new row active at once.
            sSQL &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the INSERT as one more than the largest CHIAVE in the
            ' whole table, across all companies, and is 1 when the table is empty. For example,
            ' with existing keys 3 and 7 the new row gets 8.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_liquid_param AS NEWK),"
            ' Enumeration values such as TipoCalc, Segno and TipoPostScad are written as their
            ' numbers, so these columns hold the integer codes.
            sSQL &= TipoCalc & ","
            ' Appending "" turns a Nothing argument into an empty string before Trim, which would
            ' otherwise throw. The trimmed text then goes through Utility.ValidateString before it
            ' is quoted into the statement. Every string field below follows the same pattern.
            sSQL &= "'" & Utility.ValidateString((CodGruppo & "").Trim(), MatchType.Generico) & "',"
            sSQL &= Segno & ","
            sSQL &= TipoPostScad & ","
            sSQL &= PostScad & ","
            ' PercRisc is rounded to 6 decimals with midpoints away from zero. Any comma is then
            ' replaced with a dot, so a culture with a decimal comma still produces a SQL numeric
            ' literal. For example, 12.3456785 becomes 12.345679, and "12,345679" from an Italian
            ' culture becomes "12.345679".
            sSQL &= Math.Round(PercRisc, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL &= "'" & Utility.ValidateString((CodGruppoIva & "").Trim(), MatchType.Generico) & "',"
            sSQL &= ModalitaTipoModPag & ", '" & Utility.ValidateString((TipoModPag & "").Trim(), MatchType.Generico) & "',"
            sSQL &= ModalitaCausali & ", '" & Utility.ValidateString((Causali & "").Trim(), MatchType.Generico) & "',"
            sSQL &= ModalitaBanche & ", '" & Utility.ValidateString((Banche & "").Trim(), MatchType.Generico) & "',"
            sSQL &= ModalitaContiRiepilogo & ", '" & Utility.ValidateString((ContiRiepilogo & "").Trim(), MatchType.Generico) & "',"
            sSQL &= ModalitaCategorie & ", '" & Utility.ValidateString((Categorie & "").Trim(), MatchType.Generico) & "'"
            sSQL &= ");"

            Dim DBCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Zero affected rows means nothing was inserted. The exception turns this into the -1
            ' return through the Catch.
            If Not DBCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_InserisciParametro")

            'recupero la chiave inserita
            sSQL = "SELECT MAX(CHIAVE) FROM an_liquid_param WHERE USERINUSE = '" & Login.SessionID & "';"
            ' Reads back the highest CHIAVE among rows whose USERINUSE holds this session's ID.
            ' The insert gave the new row one more than the table's maximum, and it runs in the
            ' same transaction, so this is the key just written.
            DBCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            Dim ChiaveParam As Integer = -1
            ' A NULL or missing scalar concatenates to an empty string, which leaves ChiaveParam
            ' at -1. Otherwise the text is parsed as an Integer.
            Dim res As String = DBCommand.ExecuteScalar & ""
            If res <> "" Then ChiaveParam = Integer.Parse(res)

            Return ChiaveParam

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Ritorna True se la modifica avviene con successo.
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <param name="TipoCalc"></param>
    ''' <param name="CodGruppo"></param>
    ''' <param name="Segno"></param>
    ''' <param name="TipoPostScad"></param>
    ''' <param name="PostScad"></param>
    ''' <param name="PercRisc"></param>
    ''' <param name="CodGruppoIva"></param>
    ''' <param name="ModalitaTipoModPag"></param>
    ''' <param name="TipoModPag"></param>
    ''' <param name="ModalitaCausali"></param>
    ''' <param name="Causali"></param>
    ''' <param name="ModalitaBanche"></param>
    ''' <param name="Banche"></param>
    ''' <param name="ModalitaContiRiepilogo"></param>
    ''' <param name="ContiRiepilogo"></param>
    ''' <param name="ModalitaCategorie"></param>
    ''' <param name="Categorie"></param>
    ''' <returns></returns>
    Public Function ModificaParametro(ByVal Chiave As Integer,
                                      ByVal TipoCalc As TipoCalc, _
                                      ByVal CodGruppo As String, _
                                      ByVal Segno As Segno, _
                                      ByVal TipoPostScad As TipoPosticipoScadenze, _
                                      ByVal PostScad As Integer, _
                                      ByVal PercRisc As Decimal, _
                                      ByVal CodGruppoIva As String, _
                                      ByVal ModalitaTipoModPag As ModalitaFiltro, _
                                      ByVal TipoModPag As String, _
                                      ByVal ModalitaCausali As ModalitaFiltro, _
                                      ByVal Causali As String, _
                                      ByVal ModalitaBanche As ModalitaFiltro, _
                                      ByVal Banche As String, _
                                      ByVal ModalitaContiRiepilogo As ModalitaFiltro, _
                                      ByVal ContiRiepilogo As String, _
                                      ByVal ModalitaCategorie As ModalitaFiltro, _
                                      ByVal Categorie As String) As Boolean
        ' Same structure as the outer InserisciParametro: its own connection and transaction,
        ' commit on success, rollback on failure.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False result from the inner overload is turned into an exception carrying the key.
            ' It is logged, the transaction is rolled back, and False is returned.
            If Not ModificaParametro(DBData, DBDataTran, Chiave, _
                                     TipoCalc, _
                                     CodGruppo, _
                                     Segno, _
                                     TipoPostScad, _
                                     PostScad, _
                                     PercRisc, _
                                     CodGruppoIva, _
                                     ModalitaTipoModPag, TipoModPag, _
                                     ModalitaCausali, Causali, _
                                     ModalitaBanche, Banche, _
                                     ModalitaContiRiepilogo, ContiRiepilogo, _
                                     ModalitaCategorie, Categorie) Then Throw New Exception("er_ModificaParametro_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna True se la modifica avviene con successo.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <param name="TipoCalc"></param>
    ''' <param name="CodGruppo"></param>
    ''' <param name="Segno"></param>
    ''' <param name="TipoPostScad"></param>
    ''' <param name="PostScad"></param>
    ''' <param name="PercRisc"></param>
    ''' <param name="CodGruppoIva"></param>
    ''' <param name="ModalitaTipoModPag"></param>
    ''' <param name="TipoModPag"></param>
    ''' <param name="ModalitaCausali"></param>
    ''' <param name="Causali"></param>
    ''' <param name="ModalitaBanche"></param>
    ''' <param name="Banche"></param>
    ''' <param name="ModalitaContiRiepilogo"></param>
    ''' <param name="ContiRiepilogo"></param>
    ''' <param name="ModalitaCategorie"></param>
    ''' <param name="Categorie"></param>
    ''' <returns></returns>
    Public Function ModificaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                      ByVal Chiave As Integer, _
                                      ByVal TipoCalc As TipoCalc, _
                                      ByVal CodGruppo As String, _
                                      ByVal Segno As Segno, _
                                      ByVal TipoPostScad As TipoPosticipoScadenze, _
                                      ByVal PostScad As Integer, _
                                      ByVal PercRisc As Decimal, _
                                      ByVal CodGruppoIva As String, _
                                      ByVal ModalitaTipoModPag As ModalitaFiltro, _
                                      ByVal TipoModPag As String, _
                                      ByVal ModalitaCausali As ModalitaFiltro, _
                                      ByVal Causali As String, _
                                      ByVal ModalitaBanche As ModalitaFiltro, _
                                      ByVal Banche As String, _
                                      ByVal ModalitaContiRiepilogo As ModalitaFiltro, _
                                      ByVal ContiRiepilogo As String, _
                                      ByVal ModalitaCategorie As ModalitaFiltro, _
                                      ByVal Categorie As String) As Boolean
        Try
            ' Without a valid license nothing is sent to the database and the method returns
            ' False.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The UPDATE rewrites every editable column, not only the changed ones, so callers
            ' must pass the full current values. The audit columns are set to now, the current
            ' user and the current program.
            Dim sSQL As String = "UPDATE an_liquid_param "
            sSQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE = '" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', "
            ' DITTA is always set to the current company. A shared row with NULL or empty DITTA
            ' that is edited here therefore becomes owned by this company and no longer appears as
            ' shared.
            sSQL &= " DITTA = '" & Login.Azienda & "', "
            ' STATO is reset to empty. Because the WHERE clause already requires an active row,
            ' this keeps the row active.
            sSQL &= " STATO = '',"
            sSQL &= " TIPOCALC = " & TipoCalc & ","
            ' CodGruppo, CodGruppoIva and TipoModPag get the same Trim and Nothing-to-empty step
            ' that the other strings get here and in the insert.
            sSQL &= " CODGRUPPO = '" & Utility.ValidateString((CodGruppo & "").Trim(), MatchType.Generico) & "',"
            ' Segno, TipoPostScad and PostScad are written as plain numbers, the same way the
            ' insert writes them.
            sSQL &= " SEGNO = " & Segno & ","
            sSQL &= " TIPOPOSTSCAD = " & TipoPostScad & ","
            sSQL &= " POSTSCAD = " & PostScad & ","
            ' Same rounding and decimal-separator handling as the insert, so an edited percentage
            ' is stored with the same precision as a new one.
            sSQL &= " PERCRISC = " & Math.Round(PercRisc, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL &= " CODGRUPPOIVA = '" & Utility.ValidateString((CodGruppoIva & "").Trim(), MatchType.Generico) & "',"
            ' Each filter mode is written as its numeric code, right before the string list it
            ' goes with, in the same pairs as the insert.
            sSQL &= " MODALITAMODPAG = " & ModalitaTipoModPag & ","
            sSQL &= " TIPOMODPAG = '" & Utility.ValidateString((TipoModPag & "").Trim(), MatchType.Generico) & "',"
            sSQL &= " MODALITACAUSALI = " & ModalitaCausali & ","
            sSQL &= " CAUSALI = '" & Utility.ValidateString((Causali & "").Trim(), MatchType.Generico) & "',"
            sSQL &= " MODALITABANCHE = " & ModalitaBanche & ","
            sSQL &= " BANCHE = '" & Utility.ValidateString((Banche & "").Trim(), MatchType.Generico) & "',"
            sSQL &= " MODALITACONTIRIEPILOGO = " & ModalitaContiRiepilogo & ","
            sSQL &= " CONTIRIEPILOGO = '" & Utility.ValidateString((ContiRiepilogo & "").Trim(), MatchType.Generico) & "',"
            sSQL &= " MODALITACATEGORIE = " & ModalitaCategorie & ","
            sSQL &= " CATEGORIE = '" & Utility.ValidateString((Categorie & "").Trim(), MatchType.Generico) & "'"
            ' Only an active row in the company's scope with this key can be edited. A cancelled
            ' row (STATO 'A') does not match and must be restored first.
            sSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave
            Dim DBCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Exactly one affected row counts as success. Zero, when the key is missing, cancelled
            ' or belongs to another company, and any count above one both lead to False.
            If Not DBCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaParametro_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna true se l'annullamento avviene con successo (SETSTATO = A).
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function AnnullaParametro(ByVal Chiave As Integer) As Boolean
        ' Connection and transaction are owned by this overload and closed in the Finally on every
        ' path.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A failed flag change becomes an exception carrying the key, so the Catch rolls back
            ' and returns False.
            If Not AnnullaParametro(DBData, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaParametro_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Rolls back before logging. The transaction exists only if Open and BeginTransaction
            ' both succeeded.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna true se l'annullamento avviene con successo (SETSTATO = A).
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function AnnullaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' Without a valid license the STATO flag is left alone and the method returns False.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' The conditions handed to Utility.SetFlag select the row by company scope, active
            ' state and key.
            Dim AndArr As New Collections.Specialized.StringCollection
            AndArr.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            ' Requiring an empty or NULL STATO stops an already cancelled row from matching, so
            ' cancelling the same key twice fails the second time.
            AndArr.Add("(STATO IS NULL OR STATO = '')")
            AndArr.Add("CHIAVE = " & Chiave)

            ' Writes "A" into STATO. Only a result of exactly 1 counts as success; any other
            ' result throws and returns False. Once cancelled, the row no longer appears in the
            ' list queries, which filter on an empty STATO.
            If Not Utility.SetFlag(DBData, DBDataTran, "an_liquid_param", "A", "STATO", AndArr) = 1 Then
                Throw New Exception("er_Utility.SetFlag_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Ritorna True se il ripristino avviene con successo (SETSTATO blank).
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function RipristinaParametro(ByVal Chiave As Integer) As Boolean
        ' Mirrors AnnullaParametro: opens its own connection and transaction around the inner
        ' restore.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A failed restore is turned into an exception with the key, so the Catch rolls back
            ' and returns False.
            If Not RipristinaParametro(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaParametro_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna True se il ripristino avviene con successo (SETSTATO blank).
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function RipristinaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' Without a valid license no flag is cleared and the method returns False.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim AndArr As New Collections.Specialized.StringCollection
            AndArr.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            ' Only a row currently flagged 'A' matches, so restoring an active row fails instead
            ' of silently succeeding.
            AndArr.Add("STATO = 'A'")
            AndArr.Add("CHIAVE = " & Chiave)

            ' Clears STATO to an empty string, which makes the row active again and visible to the
            ' list and edit queries. The result must be exactly 1.
            If Not Utility.SetFlag(DBData, DBDataTran, "an_liquid_param", "", "STATO", AndArr) = 1 Then
                Throw New Exception("er_Utility.SetFlag_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna True se l'eliminazione avviene con successo.
    ''' </summary>
    ''' <param name="ChiaveParam"></param>
    ''' <returns></returns>
    Public Function EliminaParametro(ByVal ChiaveParam As Integer) As Boolean
        ' Owns the connection and transaction for one delete and rolls back if the inner call
        ' fails.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' False from the inner delete becomes an exception with the key, which leads to
            ' rollback and a False return.
            If Not EliminaParametro(DBData, DBDataTran, ChiaveParam) Then Throw New Exception("er_EliminaParametro_" & ChiaveParam)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna True se l'eliminazione avviene con successo.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveParam"></param>
    ''' <returns></returns>
    Public Function EliminaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveParam As Integer) As Boolean
        Try
            ' Without a valid license nothing is deleted and the method returns False.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim AndArr As New Collections.Specialized.StringCollection
            ' Deletion checks the company scope and the key but not STATO, so both active and
            ' cancelled rows can be deleted.
            AndArr.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            AndArr.Add("CHIAVE =" & ChiaveParam)
            ' Utility.DeleteRecord must report exactly one row. Any other result throws and is
            ' returned as False, which makes the outer overload roll back.
            If Not Utility.DeleteRecord(DBData, DBDataTran, "an_liquid_param", AndArr, True) = 1 Then Throw New Exception("er_EliminaParametro_" & ChiaveParam)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle posizioni escluse dal calcolo di liquidazione per il parametro specificato.
    ''' Ritorna Nothing in caso si verifichi un errore.
    ''' </summary>
    ''' <param name="objParam"></param>
    ''' <returns></returns>
    Public Function CalcolaEsclusioniDaParametro(ByVal objParam As Parametro) As List(Of Parametro)
        ' Runs the exclusion computation on its own connection with no transaction, then closes
        ' it.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()

            'in lstPosExcl verranno salvati i progressivi relativi alle posizioni da escludere dal calcolo
            Dim lstPosExcl As List(Of Parametro) = CalcolaEsclusioniDaParametro(DBData, Nothing, objParam)
            ' Nothing from the inner call becomes an exception that names the parameter key, so
            ' the failure is logged here before Nothing is returned.
            If lstPosExcl Is Nothing Then Throw New Exception("er_CalcolaEsclusioniDaParametro_" & objParam.Chiave)

            DBData.Close()

            Return lstPosExcl
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la lista delle posizioni escluse dal calcolo di liquidazione per il parametro specificato.
    ''' Ritorna Nothing in caso si verifichi un errore.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="objParam"></param>
    ''' <returns></returns>
    Public Function CalcolaEsclusioniDaParametro(ByRef DBData As OdbcConnection, ByVal objParam As Parametro) As List(Of Parametro)
        Try
            ' Passes Nothing as the transaction, so the computation runs directly on the caller's
            ' connection without joining a transaction.
            Return CalcolaEsclusioniDaParametro(DBData, Nothing, objParam)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
