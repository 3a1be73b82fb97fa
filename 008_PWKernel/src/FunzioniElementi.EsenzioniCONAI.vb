' Reads, inserts, edits, cancels, restores and deletes CONAI exemption rows in an_enti_esenconai
' for one element, and checks date ranges for overlaps before saving. Each operation comes as a
' set of overloads: one opens its own connection from Login.DBAziendaString, one reuses a caller's
' connection, and one also takes a transaction. The last one holds the SQL, and the others
' delegate to it. Write wrappers begin a transaction, commit when the inner call returns True and
' roll back otherwise. Read queries skip rows whose STATO is set, so cancelling a row with STATO
' 'A' hides it and restoring it with '' shows it again.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

#Region " Dichiarazione Variabili Globali "

#End Region

    ''' <summary>
    ''' Opens a private connection, runs the transaction-aware overload with no transaction, and
    ''' returns its list, or Nothing after logging any failure.
    ''' </summary>
    Public Function RecuperaEsenzioniCONAIDaElemento(ByVal Elemento As String) As ArrayList
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Valore As ArrayList = Nothing

            Valore = RecuperaEsenzioniCONAIDaElemento(DBData, Nothing, Elemento)

            ' The inner overload returns Nothing only after it has logged an error, so a Nothing
            ' result is raised here and logged again under this method's own message.
            If Valore Is Nothing Then Throw New Exception("er_RecuperaEsenzioniCONAIDaElemento_" & Elemento)

            DBData.Close()
            Return Valore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs when an exception skipped the Close above, so the connection is never left
            ' open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses a connection the caller has already opened and leaves closing it to the caller. It
    ''' passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaEsenzioniCONAIDaElemento(ByRef DBData As OdbcConnection, ByVal Elemento As String) As ArrayList
        Try

            Return RecuperaEsenzioniCONAIDaElemento(DBData, Nothing, Elemento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a list of every active exemption for the element in the current company. An element
    ''' with no rows gives an empty list, and only a failure gives Nothing.
    ''' </summary>
    Public Function RecuperaEsenzioniCONAIDaElemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Elemento As String) As ArrayList
        Try

            ' Rows with a NULL or empty DITTA belong to every company. Rows with any STATO value,
            ' such as 'A' from AnnullaEsenzioneCONAI, are excluded.
            Dim Quary As String = "SELECT * FROM an_enti_esenconai WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' Appending "" turns a Nothing argument into an empty string before Trim, which avoids
            ' a null reference.
            Quary &= " AND ELEMENTO = '" & Utility.ValidateString((Elemento & "").Trim(), MatchType.SQLString) & "'"

            ' Puts the exemption with the latest end date first.
            Quary &= " ORDER BY DATAFINE DESC"

            ' Utility.GetIEnumerator returns Nothing on failure, and that is turned into a logged
            ' exception.
            Dim DBRead As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, Quary, Nothing)

            If DBRead Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Quary)
            Dim Valore As New ArrayList
            ' RiempiStrutturaEsenzioneCONAI builds each row's structure while the enumerator
            ' points at that row.
            While DBRead.MoveNext
                Valore.Add(RiempiStrutturaEsenzioneCONAI(DBRead))
            End While

            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'funzione di RECUPERO delle Esenzioni delle Aziende Dipendenti
    Public Function RecuperaEsenzioniCONAIDisponibili(ByVal Elemento As String, ByVal ClasseConai As String, ByVal Data As Int32) As ArrayList
        ' Same connection handling as the retrieval wrapper above. Unlike that wrapper, it does
        ' not check the result, so a Nothing from the inner call reaches the caller unchanged.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Valore As ArrayList = Nothing

            Valore = RecuperaEsenzioniCONAIDisponibili(DBData, Nothing, Elemento, ClasseConai, Data)

            DBData.Close()
            Return Valore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller-owned connection without a transaction.
    ''' </summary>
    Public Function RecuperaEsenzioniCONAIDisponibili(ByRef DBdata As OdbcConnection, ByVal Elemento As String, ByVal ClasseConai As String, ByVal Data As Int32) As ArrayList
        Try

            Return RecuperaEsenzioniCONAIDisponibili(DBdata, Nothing, Elemento, ClasseConai, Data)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active exemptions of the element that are valid on Data and that either have no
    ''' CONAI class or have the given class.
    ''' </summary>
    Public Function RecuperaEsenzioniCONAIDisponibili(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, ByVal ClasseConai As String, ByVal Data As Int32) As ArrayList
        Try

            Dim Quary As String = "SELECT * FROM an_enti_esenconai WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Quary &= " AND ELEMENTO = '" & Utility.ValidateString((Elemento & "").Trim(), MatchType.SQLString) & "'"
            ' Both bounds are inclusive. With Data 5, a row running from 5 to 10 and a row running
            ' from 1 to 5 are both returned, and a row running from 6 to 10 is not.
            Quary &= " AND DATAINIZIO <= " & Data
            Quary &= " AND DATAFINE >= " & Data

            'questa è importante perchè la classificazione priorità ti premia per CLASSECONAI, se lo trova
            'se non lo trova, sarebbe rimasto un campo vuoto e si fa il controllo successivamente.
            Quary &= " AND (CLASSECONAI = '' OR CLASSECONAI = '" & Utility.ValidateString((ClasseConai & "").Trim(), MatchType.SQLString) & "')"

            ' An empty CLASSECONAI sorts before any non-empty value, so descending order puts the
            ' row matching the class ahead of the classless rows. Within each group, the latest
            ' end date comes first.
            Quary &= " ORDER BY CLASSECONAI DESC, DATAFINE DESC"

            Dim DBRead As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, Quary, Nothing)

            If DBRead Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Quary)
            Dim Valore As New ArrayList
            While DBRead.MoveNext
                Valore.Add(RiempiStrutturaEsenzioneCONAI(DBRead))
            End While

            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'funzione di INSERIMENTO delle Esenzioni delle Aziende Dipendenti
    Public Function InserisciEsenzioneCONAI(ByVal Elemento As String, ByVal TipoElemento As String, ByVal ClasseConai As String, ByVal NumeroDich As String, ByVal DataDich As Int32, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal PercEsen As Decimal) As Boolean
        ' Wraps the insert in its own connection and transaction. It returns True only after the
        ' commit.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False, so that result is raised here
            ' to reach the Rollback in the Catch.
            If Not InserisciEsenzioneCONAI(DBData, DBDataTran, Elemento, TipoElemento, ClasseConai, NumeroDich, DataDich, DataInizio, DataFine, PercEsen) Then Throw New Exception("er_InserisciEsenzioneCONAI_" & Elemento)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one exemption under the caller's transaction. It returns False after logging if the
    ''' license check, the SQL or the row count fails.
    ''' </summary>
    Public Function InserisciEsenzioneCONAI(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Elemento As String, ByVal TipoElemento As String, ByVal ClasseConai As String, ByVal NumeroDich As String, ByVal DataDich As Int32, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal PercEsen As Decimal) As Boolean
        Try

            ' Every write path refuses to run unless Login.validLicense is set.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Quary As String = "INSERT INTO an_enti_esenconai(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ELEMENTO,TIPOELEMENTO,NUMERODICH,DATADICH,DATAINIZIO,DATAFINE,PERCESEN,CLASSECONAI)"
            ' New rows start with INUSE 0, empty in-use user and program fields, the current
            ' company, and an empty STATO, which makes them visible to the retrieval queries
            ' straight away.
            Quary &= " VALUES (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', "
            ' The key is one more than the highest CHIAVE across all companies. On an empty table
            ' COALESCE gives 1, and with a current maximum of 41 the new row gets 42.
            Quary &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_enti_esenconai AS NEWK),"
            Quary &= " '" & Utility.ValidateString((Elemento & "").Trim(), MatchType.SQLString) & "',"
            Quary &= " '" & Utility.ValidateString((TipoElemento & "").Trim(), MatchType.SQLString) & "',"
            Quary &= " '" & Utility.ValidateString((NumeroDich & "").Trim(), MatchType.SQLString) & "',"
            Quary &= DataDich & ","
            Quary &= DataInizio & ","
            Quary &= DataFine & ","
            ' Keeps six decimals and forces a dot separator. For example, 12.3456785 rounds away
            ' from zero to 12.345679, and under a comma-decimal culture "12,345679" becomes
            ' "12.345679".
            Quary &= Math.Round(PercEsen, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Quary &= "'" & Utility.ValidateString((ClasseConai & "").Trim(), MatchType.SQLString) & "'"
            Quary &= ")"

            ' Binding the command to the caller's transaction makes the insert commit or roll back
            ' together with the caller's other work.
            Dim DBCommand As New OdbcCommand(Quary, DBData, DBDataTran)

            ' Any result other than at least one affected row counts as a failed insert.
            If Not DBCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_InserisciEsenzioneCONAI_" & Elemento)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'funzione di MODIFICA delle Esenzioni delle Aziende Dipendenti
    Public Function ModificaEsenzioneCONAI(ByVal Chiave As Int32, ByVal ClasseConai As String, ByVal NumeroDich As String, ByVal DataDich As Int32, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal PercEsen As Decimal) As Boolean
        ' Wraps the update in its own connection and transaction, with the same commit and
        ' rollback handling as the insert wrapper.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not ModificaEsenzioneCONAI(DBData, DBDataTran, Chiave, ClasseConai, NumeroDich, DataDich, DataInizio, DataFine, PercEsen) Then Throw New Exception("er_ModificaEsenzioneCONAI_" & Chiave)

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
    ''' Rewrites the declaration fields, dates, percentage and CONAI class of the row with the given
    ''' key, and stamps the user and program. ELEMENTO, TIPOELEMENTO, DITTA and STATO stay
    ''' unchanged.
    ''' </summary>
    Public Function ModificaEsenzioneCONAI(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Int32, ByVal ClasseConai As String, ByVal NumeroDich As String, ByVal DataDich As Int32, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal PercEsen As Decimal) As Boolean
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Quary As String = "UPDATE an_enti_esenconai SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            Quary &= " NUMERODICH = '" & Utility.ValidateString((NumeroDich & "").Trim(), MatchType.SQLString) & "',"
            Quary &= " DATADICH = " & DataDich & ","
            Quary &= " DATAINIZIO = " & DataInizio & ","
            Quary &= " DATAFINE = " & DataFine & ","
            Quary &= " PERCESEN = " & Math.Round(PercEsen, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Quary &= " CLASSECONAI = '" & Utility.ValidateString((ClasseConai & "").Trim(), MatchType.SQLString) & "'"
            ' The row is matched by CHIAVE alone, so the current company and STATO have no effect
            ' on which row is updated.
            Quary &= " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New OdbcCommand(Quary, DBData, DBDataTran)

            ' A key that matches no row updates zero rows and so makes the method return False.
            If Not DBCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_ModificaEsenzioneCONAI_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'funzione di ANNULLAMENTO delle Esenzioni delle Aziende Dipendenti
    Public Function AnnullaEsenzioneCONAI(ByVal Chiave As Integer)
        ' Wraps the cancellation in its own connection and transaction.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not AnnullaEsenzioneCONAI(DBData, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaEsenzioneCONAI_" & Chiave)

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
    ''' Cancels an exemption without removing it, by setting STATO to 'A'. The row then drops out of
    ''' both retrieval queries.
    ''' </summary>
    Public Function AnnullaEsenzioneCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer)
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim WhereClause As New Collections.Specialized.StringCollection : WhereClause.Add("CHIAVE=" & Chiave)

            ' Utility.SetFlag must report exactly one row changed. Zero rows, or more than one,
            ' triggers the logged failure path.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_esenconai", "A", "STATO", WhereClause) <> 1 Then Throw New Exception("er_AnnullaEsenzioneCONAI_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'funzione di RIPRISTINO SQuadra delle Esenzioni delle Aziende Dipendenti
    Public Function RipristinaEsenzioneCONAI(ByVal Chiave As Integer)
        ' Wraps the restore in its own connection and transaction.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RipristinaEsenzioneCONAI(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaEsenzioneCONAI_" & Chiave)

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
    ''' Reverses AnnullaEsenzioneCONAI by setting STATO back to an empty string, which makes the row
    ''' visible to the retrieval queries again. It requires exactly one affected row.
    ''' </summary>
    Public Function RipristinaEsenzioneCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer)
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim WhereClause As New Collections.Specialized.StringCollection : WhereClause.Add("CHIAVE=" & Chiave)

            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_esenconai", "", "STATO", WhereClause) <> 1 Then Throw New Exception("er_RipristinaEsenzioneCONAI_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'funzione di CANCELLAZIONE delle Esenzioni delle Aziende Dipendenti
    Public Function EliminaEsenzioneCONAI(ByVal Chiave As Integer)
        ' Wraps the physical delete in its own connection and transaction.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaEsenzioneCONAI(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaEsenzioneCONAI_" & Chiave)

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
    ''' Removes the row from the table, unlike AnnullaEsenzioneCONAI, which only flags it. The call
    ''' succeeds only when Utility.DeleteRecord reports exactly one row.
    ''' </summary>
    Public Function EliminaEsenzioneCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer)
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim WhereClause As New Collections.Specialized.StringCollection : WhereClause.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_esenconai", WhereClause, True) <> 1 Then Throw New Exception("er_EliminaEsenzioneCONAI_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Controlla che non vi siano sovrapposizioni di date per esenzioni su stesso Cliente/Fornitore, con stesso elemento e stessa classe CONAI
    Public Function ControllaSovrapposizioneDateCONAI(ByVal Elemento As String, ByVal TipoElemento As String, ByVal ClasseConai As String, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal KDaEscludere As Integer) As Boolean
        ' Any exception, including a failed connection, gives False, so callers cannot tell a
        ' failure apart from a detected overlap.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Valore As Boolean

            Valore = ControllaSovrapposizioneDateCONAI(DBData, Nothing, Elemento, TipoElemento, ClasseConai, DataInizio, DataFine, KDaEscludere)

            DBData.Close()
            Return Valore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'Controlla che non vi siano sovrapposizioni di date per esenzioni su stesso Cliente/Fornitore, con stesso elemento
    Public Function ControllaSovrapposizioneDateCONAI(ByRef DBdata As OdbcConnection, ByVal Elemento As String, ByVal TipoElemento As String, ByVal ClasseConai As String, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal KDaEscludere As Integer) As Boolean
        ' Caller-owned connection, no transaction.
        Try

            Return ControllaSovrapposizioneDateCONAI(DBdata, Nothing, Elemento, TipoElemento, ClasseConai, DataInizio, DataFine, KDaEscludere)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Controlla che non vi siano sovrapposizioni di date per esenzioni su stesso Cliente/Fornitore, con stesso elemento e stessa classe CONAI
    Public Function ControllaSovrapposizioneDateCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, ByVal TipoElemento As String, ByVal ClasseConai As String, ByVal DataInizio As Int32, ByVal DataFine As Int32, ByVal KDaEscludere As Integer) As Boolean
        ' Returns True only when no other exemption with the same element, element type and CONAI
        ' class in the current company shares a day with the range from DataInizio to DataFine.
        Try
            ' An inverted range, such as a start of 10 and an end of 5, is rejected as if it
            ' overlapped, without querying.
            If DataInizio > DataFine Then Return False

            ' There is no STATO filter here, so cancelled rows still block new ranges.
            Dim Quary As String = "SELECT COUNT(*) FROM an_enti_esenconai WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            ' Unlike the retrieval queries, these values are not trimmed, so trailing spaces must
            ' match the stored text exactly.
            Quary &= " AND ELEMENTO='" & Utility.ValidateString(Elemento & "", MatchType.SQLString) & "' "
            Quary &= " AND TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", MatchType.SQLString) & "'"
            Quary &= " AND CLASSECONAI = '" & Utility.ValidateString(ClasseConai & "", MatchType.SQLString) & "'"
            ' This finds an existing range that shares at least one day with the new range. Both
            ' bounds are inclusive, so an existing range 1-10 and a new start of 10 count as overlapping.
            Quary &= " AND DATAINIZIO<=" & DataFine
            Quary &= " AND DATAFINE>=" & DataInizio

            ' When editing, pass the row's own key so that its current dates do not conflict with
            ' themselves. Pass 0 when inserting.
            If KDaEscludere > 0 Then
                Quary &= " AND CHIAVE<>" & KDaEscludere
            End If

            Dim DBCommand As OdbcCommand = Nothing

            ' Enlists the command in the transaction only when the caller supplied one.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Quary, DBdata)
            Else
                DBCommand = New OdbcCommand(Quary, DBdata, DBdataTran)
            End If

            ' With an existing range from 1 to 10, a new range from 8 to 15 passes DATAINIZIO
            ' 1<=15 and DATAFINE 10>=8, so the count is positive and the method returns False.
            If DBCommand.ExecuteScalar > 0 Then Return False

            ' Second count: an existing range that contains the new end date. With an existing
            ' range from 5 to 20 and a new end of 12, the test 5<=12 and 20>=12 matches.
            Quary = "SELECT COUNT(*) FROM an_enti_esenconai WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Quary &= " AND ELEMENTO='" & Utility.ValidateString(Elemento & "", MatchType.SQLString) & "' "
            Quary &= " AND TIPOELEMENTO='" & Utility.ValidateString(TipoElemento & "", MatchType.SQLString) & "'"
            Quary &= " AND CLASSECONAI = '" & Utility.ValidateString(ClasseConai & "", MatchType.SQLString) & "'"
            Quary &= " AND DATAINIZIO<=" & DataFine
            Quary &= " AND DATAFINE>=" & DataFine

            If KDaEscludere > 0 Then
                Quary &= " AND CHIAVE<>" & KDaEscludere
            End If

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Quary, DBdata)
            Else
                DBCommand = New OdbcCommand(Quary, DBdata, DBdataTran)
            End If

            ' Reaching True means neither count found a conflicting row.
            If DBCommand.ExecuteScalar > 0 Then Return False

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and returns the element record found by the transaction-aware
    ''' overload for the code and element type filter. It returns Nothing after logging any failure.
    ''' </summary>
    Public Overloads Function PrelevaAnagraficaElementiDipendenti(ByVal Codice As String, ByVal FiltroTipologiaElemento As FunzioniMagazzino.TipologiaElemento) As AnagraficaElementi
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Valore As AnagraficaElementi
            Valore = PrelevaAnagraficaElementiDipendenti(DBData, Nothing, Codice, FiltroTipologiaElemento)
            DBData.Close()
            Return Valore

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection and passes no transaction.
    ''' </summary>
    Public Overloads Function PrelevaAnagraficaElementiDipendenti(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByVal FiltroTipologiaElemento As FunzioniMagazzino.TipologiaElemento) As AnagraficaElementi
        Try

            Return PrelevaAnagraficaElementiDipendenti(DBdata, Nothing, Codice, FiltroTipologiaElemento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
