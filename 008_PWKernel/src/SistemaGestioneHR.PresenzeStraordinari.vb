' Manages employee access-control records in the an_hr_dip_coac table and walks the reporting
' hierarchy in an_hr_dipendenti. Lookups find an active record by badge or by UUID. Write
' operations insert, update, set the UUID, cancel or restore a record through the STATO flag, or
' delete it. Most operations come as a pair: a public overload that opens its own connection and
' transaction, calls the overload taking a connection and transaction, and commits only on True or
' rolls back otherwise. Rows are scoped to the session company in Login.Azienda, and rows with a
' null or empty DITTA are visible to every company.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Strutture"

#End Region

#Region "Funzioni controllo accessi"

    'Ritorna dati controllo accessi da badge
    Public Function RecuperaDatiControlloAccessoDaBadge(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Badge As String) As DatiControlloAccessi
        Try

            'Normalizza badge
            Badge = Utility.ValidateString(If(Badge, "").Trim, MatchType.SQLString)

            'Costruisce query
            Dim SQL As String = "SELECT * FROM an_hr_dip_coac WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            SQL += " AND ("
            ' Containment is checked both ways. For input '234', a stored '12345' matches through
            ' the first LIKE; for input '0012345', a stored '12345' matches through the second.
            ' The BADGE1 <> '' guard is needed because an empty stored badge would produce the
            ' pattern '%%', which matches any input.
            SQL = SQL & " (BADGE1 <> '' AND (BADGE1 LIKE '%" & Badge & "%' OR '" & Badge & "' LIKE CONCAT('%', BADGE1, '%')))"
            ' Same two-way containment test on the second badge, guarded the same way against an
            ' empty stored value.
            SQL = SQL & " OR (BADGE2 <> '' AND (BADGE2 LIKE '%" & Badge & "%' OR '" & Badge & "' LIKE CONCAT('%', BADGE2, '%')))"
            SQL += " )"

            'Recupera i dati
            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            ' A missing enumerator becomes an exception. The Catch then logs it and returns
            ' Nothing, so a query failure looks to the caller exactly like no match.
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            'Elaborazione dati
            Dim Dati As DatiControlloAccessi = Nothing
            ' If several active rows match, the first row whose badge equals the input wins, else the
            ' last row read. If none match, the result is
            ' Nothing. With an empty input, LIKE '%%' matches every row that has a non-empty
            ' badge.
            Dim Esatto As Boolean = False
            While IEnum.MoveNext
                ' Once an exact match is latched, Dati is no longer replaced. Later rows are still
                ' enumerated but ignored.
                If Not Esatto Then Dati = RiempiStrutturaDatiControlloAccessi(IEnum)
                ' Because Dati stays frozen after an exact hit, recomputing this test keeps Esatto
                ' True. For input '12345' with rows '1234' and then '12345', the first row loads
                ' and is not exact, then the second replaces it and latches. In the reverse order,
                ' the first row latches at once, so both orders return the '12345' row.
                Esatto = Badge <> "" AndAlso (Dati.Badge1 = Badge OrElse Dati.Badge2 = Badge)
            End While

            ' Nothing when no row matched.
            Return Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Ritorna dati controllo accessi da UUID
    Public Function RecuperaDatiControlloAccessoDaUUID(CodiceUUID As String) As DatiControlloAccessi
        ' Owns its connection to the company database and uses no transaction. The connection is
        ' closed on both the success path and the failure path.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Dati As DatiControlloAccessi = RecuperaDatiControlloAccessoDaUUID(DBData, Nothing, CodiceUUID)

            DBData.Close()
            Return Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the case where an exception is thrown after Open and before the explicit
            ' Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction. The caller keeps ownership of
    ''' that connection and must close it.
    ''' </summary>
    Public Function RecuperaDatiControlloAccessoDaUUID(ByRef DBData As Odbc.OdbcConnection, CodiceUUID As String) As DatiControlloAccessi
        Try
            Return RecuperaDatiControlloAccessoDaUUID(DBData, Nothing, CodiceUUID)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaDatiControlloAccessoDaUUID(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceUUID As String) As DatiControlloAccessi
        Try

            'Costruisce query
            Dim SQL As String = "SELECT * FROM an_hr_dip_coac WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND UUID <> '' AND UUID = '" & Utility.ValidateString(If(CodiceUUID, "").Trim, MatchType.SQLString) & "'"

            'Recupera i dati
            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            'Elaborazione dati
            Dim Dati As DatiControlloAccessi = Nothing
            ' If several active rows share the UUID, the last row read is returned.
            While IEnum.MoveNext
                Dati = RiempiStrutturaDatiControlloAccessi(IEnum)
            End While

            Return Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Inserisce dati controllo accessi
    Public Function InserisciDatiControlloAccessi(CodDipendente As String, Squadra As String, Badge1 As String, Badge2 As String, ResponsabileSede As Boolean, ListaSedi As String) As Boolean
        ' Owns both the connection and the transaction. The inner overload's False is turned into
        ' an exception so that the Catch rolls back instead of committing a partial write.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciDatiControlloAccessi(DBData, DBDataTran, CodDipendente, Squadra, Badge1, Badge2, ResponsabileSede, ListaSedi) Then Throw New Exception("er_InserisciDatiControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' The Nothing check covers failures raised before BeginTransaction ran, for example
            ' when Open fails.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back itself. On False, the
    ''' caller is responsible for rolling back.
    ''' </summary>
    Public Function InserisciDatiControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String, Squadra As String, Badge1 As String, Badge2 As String, ResponsabileSede As Boolean, ListaSedi As String) As Boolean
        Try

            'Calcola badge esadecimali
            Dim BadgeHex1 As String = If(If(Badge1, "").Trim <> "", Integer.Parse(Badge1).ToString("X"), "")
            ' Same conversion for the second badge. An empty or null badge stores an empty hex
            ' value.
            Dim BadgeHex2 As String = If(If(Badge2, "").Trim <> "", Integer.Parse(Badge2).ToString("X"), "")

            'Costruisce query
            Dim SQL As String = "INSERT INTO an_hr_dip_coac(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODDIPENDENTE,SQUADRA,BADGE1,BADGE2,BADGEHEX1,BADGEHEX2, UUID,"
            SQL += "RESPONSABILESEDE,LISTASEDI) VALUES"
            ' The audit columns take the current timestamp, the session user and the calling
            ' application. DITTA is always the session company.
            SQL = SQL & " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            SQL = SQL & "'" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(Squadra, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(Badge1, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(Badge2, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(BadgeHex1, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(BadgeHex2, "").Trim, MatchType.SQLString) & "',"
            SQL += "'',"
            ' The boolean is stored unquoted as the integer returned by Convert_BooleanToInt.
            SQL = SQL & CStr(Utility.Convert_BooleanToInt(ResponsabileSede)) & ","
            SQL = SQL & "'" & Utility.ValidateString(If(ListaSedi, "").Trim, MatchType.SQLString) & "'"
            SQL += ");"

            'Esegue inserimento
            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Anything other than exactly one inserted row counts as failure, so the caller's
            ' transaction is rolled back.
            If Not (Cmd.ExecuteNonQuery = 1) Then Throw New Exception("er_InserisciDatiControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Modifica dati controllo accessi
    Public Function ModificaDatiControlloAccessi(CodDipendente As String, Squadra As String, Badge1 As String, Badge2 As String, ResponsabileSede As Boolean, ListaSedi As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaDatiControlloAccessi(DBData, DBDataTran, CodDipendente, Squadra, Badge1, Badge2, ResponsabileSede, ListaSedi) Then Throw New Exception("er_ModificaDatiControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable field with the values given. Hex badges are recomputed from the
    ''' decimal ones so both stay consistent, and passing an empty badge clears both its decimal and
    ''' hex columns.
    ''' </summary>
    Public Function ModificaDatiControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String, Squadra As String, Badge1 As String, Badge2 As String, ResponsabileSede As Boolean, ListaSedi As String) As Boolean
        Try

            'Calcola badge esadecimali
            Dim BadgeHex1 As String = If(If(Badge1, "").Trim <> "", Integer.Parse(Badge1).ToString("X"), "")
            Dim BadgeHex2 As String = If(If(Badge2, "").Trim <> "", Integer.Parse(Badge2).ToString("X"), "")

            'Costruisce query
            Dim SQL As String = "UPDATE an_hr_dip_coac SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & " SQUADRA = '" & Utility.ValidateString(If(Squadra, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & " BADGE1 = '" & Utility.ValidateString(If(Badge1, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & " BADGE2 = '" & Utility.ValidateString(If(Badge2, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & " BADGEHEX1 = '" & Utility.ValidateString(If(BadgeHex1, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & " BADGEHEX2 = '" & Utility.ValidateString(If(BadgeHex2, "").Trim, MatchType.SQLString) & "',"
            SQL = SQL & " RESPONSABILESEDE =" & CStr(Utility.Convert_BooleanToInt(ResponsabileSede)) & ","
            SQL = SQL & " LISTASEDI = '" & Utility.ValidateString(If(ListaSedi, "").Trim, MatchType.SQLString) & "'"
            ' Only active rows of the company or shared rows are updated. A cancelled record must
            ' be restored with RipristinaDatiControlloAccessi before it can be modified.
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CODDIPENDENTE = '" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "'"

            'Esegue modifica
            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Exactly one affected row is required. Zero rows (unknown or cancelled employee) or
            ' two active rows for the same code both fail, and the wrapper rolls back.
            If Not (Cmd.ExecuteNonQuery = 1) Then Throw New Exception("er_ModificaDatiControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Modifica UUID controllo accessi
    Public Function ModificaUUIDControlloAccessi(CodDipendente As String, CodiceUUID As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaUUIDControlloAccessi(DBData, DBDataTran, CodDipendente, CodiceUUID) Then Throw New Exception("er_ModificaUUIDControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets only the UUID and the audit columns. An empty input clears the UUID, which makes the
    ''' record unreachable by UUID lookup.
    ''' </summary>
    Public Function ModificaUUIDControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String, CodiceUUID As String) As Boolean
        Try

            'Costruisce query
            Dim SQL As String = "UPDATE an_hr_dip_coac SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & " UUID = '" & Utility.ValidateString(If(CodiceUUID, "").Trim, MatchType.SQLString) & "'"
            ' Unlike ModificaDatiControlloAccessi, this condition has no STATO filter, so the UUID
            ' can also be set on a cancelled record.
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODDIPENDENTE = '" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "'"

            'Esegue modifica
            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            If Not (Cmd.ExecuteNonQuery = 1) Then Throw New Exception("er_ModificaUUIDControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Annulla dati controllo accessi
    Public Function AnnullaDatiControlloAccessi(CodDipendente As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaDatiControlloAccessi(DBData, DBDataTran, CodDipendente) Then Throw New Exception("er_AnnullaDatiControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Soft cancel. The row stays in the table with STATO set to 'A', which the badge and UUID
    ''' lookups and ModificaDatiControlloAccessi then skip.
    ''' </summary>
    Public Function AnnullaDatiControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String) As Boolean
        Try

            ' Restricts the update to company or shared rows for the given employee code. No STATO
            ' condition is added, so an already cancelled record still matches.
            Dim Condizioni As New StringCollection From {
                "(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')",
                "CODDIPENDENTE = '" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "'"
            }

            ' SetFlag's return value is compared to 1. Any other count, including zero for an
            ' unknown employee, makes the method return False.
            If Not (Utility.SetFlag(DBData, DBDataTran, "an_hr_dip_coac", "A", "STATO", Condizioni) = 1) Then Throw New Exception("er_AnnullaDatiControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Ripristina dati controllo accessi
    Public Function RipristinaDatiControlloAccessi(CodDipendente As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RipristinaDatiControlloAccessi(DBData, DBDataTran, CodDipendente) Then Throw New Exception("er_RipristinaDatiControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaDatiControlloAccessi by clearing STATO, which makes the record visible again
    ''' to the lookups and to updates.
    ''' </summary>
    Public Function RipristinaDatiControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String) As Boolean
        Try

            Dim Condizioni As New StringCollection From {
                "(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')",
                "CODDIPENDENTE = '" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "'"
            }

            ' Writing an empty STATO is what the lookups treat as active.
            If Not (Utility.SetFlag(DBData, DBDataTran, "an_hr_dip_coac", "", "STATO", Condizioni) = 1) Then Throw New Exception("er_RipristinaDatiControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Elimina dati controllo accessi
    Public Function EliminaDatiControlloAccessi(CodDipendente As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaDatiControlloAccessi(DBData, DBDataTran, CodDipendente) Then Throw New Exception("er_EliminaDatiControlloAccessi_" & CodDipendente)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row itself rather than flagging it. Because there is no STATO condition, active
    ''' and cancelled records are deleted alike.
    ''' </summary>
    Public Function EliminaDatiControlloAccessi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodDipendente As String) As Boolean
        Try

            Dim Condizioni As New StringCollection From {
                "(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')",
                "CODDIPENDENTE = '" & Utility.ValidateString(If(CodDipendente, "").Trim, MatchType.SQLString) & "'"
            }

            ' Exactly one removed row is required, otherwise the wrapper rolls back.
            If Not (Utility.DeleteRecord(DBData, DBDataTran, "an_hr_dip_coac", Condizioni, True) = 1) Then Throw New Exception("er_EliminaDatiControlloAccessi_" & CodDipendente)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni albero dipendenti"

    'Compila albero dei dipendenti sottoposti
    Public Function CompilaAlberoDipendenti(CodiceDipendente As String) As AlberoResponsabile
        ' Owns its connection and passes no transaction to the recursive overload.
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()

            Dim Albero As AlberoResponsabile = CompilaAlberoDipendenti(DBData, Nothing, CodiceDipendente)

            DBData.Close()
            Return Albero

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function CompilaAlberoDipendenti(ByRef DBData As Odbc.OdbcConnection, CodiceDipendente As String) As AlberoResponsabile
        Try
            Return CompilaAlberoDipendenti(DBData, Nothing, CodiceDipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a nested tree by depth. Each call loads the direct reports of one employee and
    ''' recurses into each of them on the same connection and transaction, stopping at employees
    ''' with no reports. No visited set is kept here, unlike the flat list further below, so the
    ''' RESPONSABILE links are expected to form a tree.
    ''' </summary>
    Public Function CompilaAlberoDipendenti(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceDipendente As String) As AlberoResponsabile
        Try

            'Recupera i dipendenti diretti
            Dim SQL As String = "SELECT CODICE FROM an_hr_dipendenti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND RESPONSABILE = '" & Utility.ValidateString(CodiceDipendente, MatchType.SQLString) & "'"
            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            Dim Adapter As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            ' All rows are loaded into a DataTable before any recursion starts. The loop therefore
            ' holds no open reader on the connection that the nested queries reuse.
            Adapter.Fill(Tabella)

            Dim IEnum As IEnumerator(Of DataRow) = CType(Tabella.Rows.GetEnumerator, IEnumerator(Of DataRow))

            'Compila ricorsivamente i sottoposti
            Dim Albero As New AlberoResponsabile(CodiceDipendente)
            While IEnum.MoveNext
                ' A failing nested call logs its error and returns Nothing. That Nothing is added
                ' as a child, so the tree can contain empty entries instead of the whole call
                ' failing.
                Albero.Sottoposti.Add(CompilaAlberoDipendenti(DBData, DBDataTran, CStr(IEnum.Current("CODICE"))))
            End While

            Return Albero

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Ritorna elenco completo dei dipendenti sottoposti al responsabile
    Public Function RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(CodiceResponsabile As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As ArrayList = RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, Nothing, CodiceResponsabile)

            DBData.Close()
            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(ByRef DBData As Odbc.OdbcConnection, CodiceResponsabile As String) As ArrayList
        Try
            Return RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, Nothing, CodiceResponsabile)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the codes of every direct and indirect report as a flat list without duplicates. The
    ''' result is in depth-first order, because the recursive helper appends each code before
    ''' descending into that employee's reports.
    ''' </summary>
    Public Function RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceResponsabile As String) As ArrayList
        Try

            Dim ListaCodici As New ArrayList
            Dim StrElencoCodiciUtente As String = ""

            'Recupera i dipendenti diretti
            Dim ListaDipendenti As ArrayList = RecuperaListaDipendentiSottopostiDaResponsabile(DBData, DBDataTran, CodiceResponsabile, False)
            ' The helper is always started from the manager's own code. After the first pass every
            ' reachable code is already in the string, so later passes add nothing. With no direct
            ' reports the helper never runs and the list stays empty.
            For Each Dipendente As Object In ListaDipendenti
                RecuperaElencoSottopostiDaResponsabile(DBData, DBDataTran, CodiceResponsabile, StrElencoCodiciUtente)
            Next

            'Costruisce elenco senza duplicati
            If If(StrElencoCodiciUtente, "").Trim <> "" Then
                StrElencoCodiciUtente = StrElencoCodiciUtente.TrimEnd(","c)
                Dim Codici() As String = StrElencoCodiciUtente.Split(","c)
                For Each Codice As String In Codici
                    If If(Codice, "").Trim <> "" Then
                        ' A second duplicate check on the list itself, on top of the visited test
                        ' in the helper.
                        If Not ListaCodici.Contains(Codice) Then ListaCodici.Add(Codice)
                    End If
                Next
            End If

            Return ListaCodici

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Aggiunge ricorsivamente i codici dei sottoposti all'elenco
    Private Sub RecuperaElencoSottopostiDaResponsabile(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceUtenteResponsabile As String, ByRef StrElencoCodiciUtente As String)
        Try

            Dim ListaDipendenti As ArrayList = RecuperaListaDipendentiSottopostiDaResponsabile(DBData, DBDataTran, CodiceUtenteResponsabile, False)
            For Each CodiceUtente As String In ListaDipendenti
                ' Prefixing a comma and wrapping the code in commas makes the test exact. With the
                ' string 'E1,E2,', the search for 'E1' looks for ',E1,' in ',E1,E2,' and finds it,
                ' while 'E12' looks for ',E12,' and is not confused with E1.
                If ("," & StrElencoCodiciUtente).Contains("," & CodiceUtente & ",") Then Continue For
                ' The code is recorded before descending, which both gives pre-order output and
                ' marks the employee as visited before its own reports are processed.
                StrElencoCodiciUtente = StrElencoCodiciUtente & CodiceUtente & ","
                RecuperaElencoSottopostiDaResponsabile(DBData, DBDataTran, CodiceUtente, StrElencoCodiciUtente)
            Next

        Catch ex As Exception
            ' Errors are logged and rethrown, so the caller does not return a partial list.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
