' Manages temporary production-cycle phases and their specifications in the tm_prz_cicli and
' tm_prz_cicli_spec tables over ODBC, and declares the phase, specification and attachment
' structures they use. Most operations come as overload sets. A parameterless entry opens its own
' connection from Login.DBAziendaString, and for writes also a transaction that it commits or
' rolls back. The overloads taking a connection and an optional transaction do the actual work, so
' several steps can share one transaction. Reads turn each result row into a structure through
' RiempiStrutturaSpecificaCicloProduzioneTemp, and every database method logs exceptions with
' Utility.LogRecord and reports failure through its return value instead of throwing.
Imports System.Data.Odbc

Partial Public Class FunzioniCicliProduzione

#Region "Fasi Cicli Temp"

#Region "Funzioni Appoggio"

    ''' <summary>
    ''' Wraps the transactional overload in a connection and transaction of its own, so the phase
    ''' and all its specifications are removed together or not at all; returns False after rolling
    ''' back on any failure.
    ''' </summary>
    Public Function EliminaFaseCicloTemp(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'apro la connessione e inizio la transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'elimino la fase
            If Not EliminaFaseCicloTemp(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("impossibile eliminare fase")
            End If

            'termino positivamente
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            'annullo la transazione
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False

        Finally

            'chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Deletes a phase inside the caller's connection and transaction, removing the specifications
    ''' first and then the phase row, so no specification is left pointing at a removed phase. It
    ''' never commits or rolls back; on False the deletes already done stay pending and the caller
    ''' decides what happens to them.
    ''' </summary>
    Public Function EliminaFaseCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try

            'recupero la fase
            Dim Fase As FaseCicloProduzioneTemp = RecuperaFaseCicloProdottoTemp(DBdata, DBdataTran, Chiave)
            ' A key not above zero means the phase lookup found no row.
            If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFaseCicloProdotto")

            'recupero le specifiche
            Dim ListaSpecifiche As List(Of SpecificaCicloProduzioneTemp) = RecuperaSpecificheDaFaseTemp(DBdata, DBdataTran, Fase.Chiave)
            ' Nothing signals a read error, while an empty list means the phase has no
            ' specifications and the loop below simply does nothing.
            If ListaSpecifiche Is Nothing Then Throw New Exception("er_RecuperaSpecificheDaFase_" & Fase.Chiave)

            'elimino le specifiche
            For Each Specifica As SpecificaCicloProduzioneTemp In ListaSpecifiche
                ' Each delete re-reads the specification first and fails if it is no longer
                ' visible through the company and STATO filters.
                If (Not EliminaSpecificaCicloTemp(DBdata, DBdataTran, Specifica.Chiave)) Then Throw New Exception("er_EliminaSpecificaCiclo_")
            Next

            'elimino la fase
            Dim CriteriSql As New Specialized.StringCollection
            ' CInt throws on a non-numeric key, which the Catch below turns into False.
            CriteriSql.Add("CHIAVE=" & CInt(Chiave))
            ' Utility.DeleteRecord reporting zero or fewer rows is treated as a failure to delete
            ' the phase.
            If (Utility.DeleteRecord(DBdata, DBdataTran, "tm_prz_cicli", CriteriSql, True) <= 0) Then Throw New Exception("er_EliminaFase")

            'termino positivamente
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#End Region

#Region "Specifiche Cicli Temp"

#Region "Funzioni Appoggio"

    ''' <summary>
    ''' Copies the eight columns of the row the enumerator currently points at, so callers must have
    ''' called MoveNext first. If any column fails to convert, for example a database null into a
    ''' String field, it logs and returns Nothing, which for a structure is an all-default value
    ''' with an empty key.
    ''' </summary>
    Private Function RiempiStrutturaSpecificaCicloProduzioneTemp(ByVal RigheDati As IEnumerator) As SpecificaCicloProduzioneTemp
        Try

            Dim StrutturaSpecificaCicloProduzione As SpecificaCicloProduzioneTemp
            StrutturaSpecificaCicloProduzione.Chiave = RigheDati.Current("CHIAVE")
            StrutturaSpecificaCicloProduzione.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            StrutturaSpecificaCicloProduzione.CodiceSpecifica = RigheDati.Current("CODICESPECIFICA")
            StrutturaSpecificaCicloProduzione.Formula = RigheDati.Current("FORMULA")
            StrutturaSpecificaCicloProduzione.Valore = RigheDati.Current("VALORE")
            StrutturaSpecificaCicloProduzione.Sequenza = RigheDati.Current("SEQUENZA")
            StrutturaSpecificaCicloProduzione.Master = RigheDati.Current("MASTER")
            StrutturaSpecificaCicloProduzione.Segnalazione = RigheDati.Current("SEGNALAZIONE")

            Return StrutturaSpecificaCicloProduzione

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

#End Region

#Region "recupera temp"

    ''' <summary>
    ''' Opens a connection without a transaction for a single read and closes it in Finally whatever
    ''' the outcome.
    ''' </summary>
    Public Function RecuperaSpecificaTemp(Chiave As Integer) As SpecificaCicloProduzioneTemp
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaSpecificaTemp(DBdata, DBdataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but have no transaction.
    ''' </summary>
    Public Function RecuperaSpecificaTemp(ByRef DBdata As OdbcConnection, Chiave As Integer) As SpecificaCicloProduzioneTemp
        Try
            Return RecuperaSpecificaTemp(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one specification by key, limited to rows whose DITTA is null, empty or the current
    ''' company and whose STATO is null or empty. With no matching row it returns a structure with
    ''' an empty key, which callers detect through Chiave &lt;= 0. If several rows match, each
    ''' overwrites the previous one and the last is returned.
    ''' </summary>
    Public Function RecuperaSpecificaTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As SpecificaCicloProduzioneTemp
        Try

            Dim Specifica As New SpecificaCicloProduzioneTemp

            Dim Sql As String = "SELECT * FROM tm_prz_cicli_spec WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO='')"
            ' The integer key is turned into text, passed through Utility.ValidateString and
            ' compared as a quoted literal.
            Sql &= " AND CHIAVE='" & Utility.ValidateString(Chiave & "", TelnoVan.TelnoVan.MatchType.Sql) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the transaction-aware constructor is used only when one is supplied.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DatiLetti As New DataTable
            DBAdapter.Fill(DatiLetti)

            Dim RigheDati As IEnumerator = DatiLetti.Rows.GetEnumerator

            ' Assigns on every row instead of returning the first one, so the result is the last
            ' row read.
            While RigheDati.MoveNext = True
                Specifica = RiempiStrutturaSpecificaCicloProduzioneTemp(RigheDati)
            End While

            Return Specifica

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "recupera specifiche temp"

    ''' <summary>
    ''' Opens a private connection without a transaction and always closes it in Finally.
    ''' </summary>
    Public Function RecuperaSpecificheDaFaseTemp(ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzioneTemp)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaSpecificheDaFaseTemp(DBdata, DBdataTran, ChiaveFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaSpecificheDaFaseTemp(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzioneTemp)
        Try
            Return RecuperaSpecificheDaFaseTemp(DBdata, Nothing, ChiaveFase)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every visible specification of a phase ordered by SEQUENZA: an empty list when the
    ''' phase has none, and Nothing on error. EliminaFaseCicloTemp relies on this difference to tell
    ''' "nothing to delete" from "read failed".
    ''' </summary>
    Public Function RecuperaSpecificheDaFaseTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzioneTemp)
        Try

            Dim ListaSpecifiche As New List(Of SpecificaCicloProduzioneTemp)

            Dim Sql As String = "SELECT * FROM tm_prz_cicli_spec WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CHIAVEFASE='" & Utility.ValidateString(ChiaveFase & "", TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Sql &= " ORDER BY SEQUENZA"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DatiLetti As New DataTable
            DBAdapter.Fill(DatiLetti)

            Dim RigheDati As IEnumerator = DatiLetti.Rows.GetEnumerator

            While RigheDati.MoveNext = True
                ' One entry per row, keeping the SEQUENZA order of the query.
                ListaSpecifiche.Add(RiempiStrutturaSpecificaCicloProduzioneTemp(RigheDati))
            End While

            Return ListaSpecifiche

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "recupera specifiche temp da prodotto temp"

    ''' <summary> Recupero delle specifiche dalla distinta di un prodotto </summary>
    ''' <param name="CodiceProdotto"> Codice del prodotto </param>
    ''' <param name="CodiceSpecifica"> Codice della specifica </param>
    Public Function RecuperaSpecificheDaSpecificheProdottoTemp(ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String) As List(Of SpecificaCicloProduzioneTemp)
        ' Opens a connection of its own without a transaction and closes it in Finally on both
        ' success and failure.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaSpecificheDaSpecificheProdottoTemp(DBdata, DBdataTran, CodiceProdotto, CodiceSpecifica)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Recupero delle specifiche dalla distinta di un prodotto </summary>
    ''' <param name="CodiceProdotto"> Codice del prodotto </param>
    ''' <param name="CodiceSpecifica"> Codice della specifica </param>
    Public Function RecuperaSpecificheDaSpecificheProdottoTemp(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String) As List(Of SpecificaCicloProduzioneTemp)
        Try
            Return RecuperaSpecificheDaSpecificheProdottoTemp(DBdata, Nothing, CodiceProdotto, CodiceSpecifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> Recupero delle specifiche dalla distinta di un prodotto </summary>
    ''' <param name="CodiceProdotto"> Codice del prodotto </param>
    ''' <param name="CodiceSpecifica"> Codice della specifica </param>
    Public Function RecuperaSpecificheDaSpecificheProdottoTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String) As List(Of SpecificaCicloProduzioneTemp)
        ' Reads from the view vl_prz_cicli_spec_tm rather than the table, matching both product
        ' code and specification code under the same company and STATO filter. There is no ORDER
        ' BY, so the list order is whatever the database returns.
        Try

            Dim ListaSpecifiche As New List(Of SpecificaCicloProduzioneTemp)

            Dim Sql As String = "SELECT * FROM vl_prz_cicli_spec_tm WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO='')"
            Sql &= " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Sql &= " AND CODICESPECIFICA='" & Utility.ValidateString(CodiceSpecifica & "", TelnoVan.TelnoVan.MatchType.Sql) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DatiLetti As New DataTable
            DBAdapter.Fill(DatiLetti)

            Dim RigheDati As IEnumerator = DatiLetti.Rows.GetEnumerator

            ' Each row becomes one list entry; a row that fails to convert is added as a default
            ' structure instead of stopping the read.
            While RigheDati.MoveNext = True
                ListaSpecifiche.Add(RiempiStrutturaSpecificaCicloProduzioneTemp(RigheDati))
            End While

            Return ListaSpecifiche

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "aggiungi temp"

    ''' <summary> Aggiungo una specifica temp </summary>
    Public Function AggiungiSpecificaCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal ChiaveFase As String, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String,
                                           ByVal Sequenza As Integer, ByVal Master As Boolean) As Integer
        ' Inserts one specification inside the caller's transaction and returns its new key, or -1
        ' when any step fails.
        Try

            'recupero la chiave
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM tm_prz_cicli_spec"
            ' The new key is one above the current maximum over the whole table, whatever the
            ' company.
            Dim DBCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' On an empty table MAX yields a database null, which & "" turns into an empty string,
            ' so the key starts at 1; with a current maximum of 41 the new key is 42.
            Dim Chiave As String = DBCommand.ExecuteScalar & ""
            Dim ChiaveDecimal As Integer = 1
            If Chiave <> "" Then

                ChiaveDecimal = Integer.Parse(Chiave) + 1

            End If

            ' INUSE, USERINUSE, PRGINUSE and PWPROGRAMMA start as 0 or empty, PWUTENTE and DITTA
            ' take the current user and company, and STATO and SEGNALAZIONE start empty, so the
            ' new row passes the read filters used above.
            Sql = "INSERT INTO tm_prz_cicli_spec(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,CHIAVEFASE,CODICESPECIFICA,FORMULA,VALORE,SEQUENZA,MASTER,SEGNALAZIONE)"
            Sql &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            Sql &= ChiaveDecimal & ","
            ' CInt throws on a non-numeric phase key, which ends in the -1 result.
            Sql &= CInt(ChiaveFase) & ","
            Sql &= "'" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(Formula, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= Sequenza & ","
            ' Master is stored as an integer produced by Utility.Convert_BooleanToInt, matching
            ' the UPDATE in ModificaSpecificaCicloTemp.
            Sql &= Utility.Convert_BooleanToInt(Master) & ","
            Sql &= "''"
            Sql &= ")"

            DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success; any other count is treated as a failure.
            If (DBCommand.ExecuteNonQuery() <> 1) Then Throw New Exception("er_inser_spec_temp")

            Return ChiaveDecimal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "modifica temp"

    ''' <summary>
    ''' Runs the update in a transaction of its own, committing on success and rolling back when the
    ''' inner overload returns False or anything else throws.
    ''' </summary>
    Public Function ModificaSpecificaCicloTemp(ByVal Chiave As Integer, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String,
                                           ByVal Sequenza As Integer, ByVal Master As Boolean, ByVal Segnalazione As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'apro la connessione e inizio la transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'modifico la specifica
            If Not ModificaSpecificaCicloTemp(DBdata, DBdataTran, Chiave, CodiceSpecifica, Formula, Valore, Sequenza, Master, Segnalazione) Then
                Throw New Exception("er_ModificaSpecificaCiclo_" & Chiave)
            End If

            'termino positivamente
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            'annullo la transazione
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False

        Finally

            'chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Rewrites the six editable columns of an existing specification inside the caller's
    ''' transaction. The existence check goes through RecuperaSpecificaTemp, so a row of another
    ''' company or with STATO set counts as missing, even though the UPDATE itself filters only by
    ''' CHIAVE.
    ''' </summary>
    Public Function ModificaSpecificaCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String,
                                           ByVal Sequenza As Integer, ByVal Master As Boolean, ByVal Segnalazione As String) As Boolean

        Try

            'recupero la specifica
            Dim Specifica As SpecificaCicloProduzioneTemp = RecuperaSpecificaTemp(DBdata, DBdataTran, Chiave)
            If Specifica.Chiave <= 0 Then Throw New Exception("er_RecuperaSpecifica_" & Chiave)

            'aggiorno la specifica
            Dim Sql As String
            Sql = "UPDATE tm_prz_cicli_spec SET "
            Sql &= " CODICESPECIFICA ='" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= " FORMULA = '" & Utility.ValidateString(Formula, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= " VALORE = '" & Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= " SEGNALAZIONE = '" & Utility.ValidateString(Segnalazione, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            Sql &= " SEQUENZA = " & Sequenza & ","
            Sql &= " MASTER=" & Utility.Convert_BooleanToInt(Master)
            ' Only CHIAVE selects the row; columns not listed, such as CHIAVEFASE, DITTA, STATO
            ' and the user columns, keep their values.
            Sql &= " WHERE CHIAVE=" & Chiave

            Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)

            ' Exactly one updated row counts as success, so a key matching no row, or several
            ' rows, returns False.
            If (DBCommand.ExecuteNonQuery() <> 1) Then Throw New Exception("er_ModificaFase_" & Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region

#Region "utility"

    ''' <summary>
    ''' Looks up the VALORE of a specification code for a product in the view vl_prz_cicli_spec_tm,
    ''' without the company and STATO filters used elsewhere. The value goes into the ByRef Valore.
    ''' When several rows match, the last one wins; when none match, Valore keeps the caller's value
    ''' and the function still returns True, so False means only that an exception was logged.
    ''' </summary>
    Private Function RecuperaValoreSpecificaTempDaCodiceSpecifica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceSpecifica As String, ByVal CodiceProdotto As String, ByRef Valore As String) As Boolean

        Try

            Dim Sql As String = ""
            Sql &= "SELECT
                                        S.*
                                    FROM
                                        vl_prz_cicli_spec_tm S                                     
                                    WHERE
                                        S.CODICESPECIFICA = '" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Sql) & "'
                                        AND S.CODICEPRODOTTO = '" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Sql) & "'"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DatiLetti As New DataTable
            DBAdapter.Fill(DatiLetti)

            ' Walks the already filled table through a reader; the connection is not used again
            ' after Fill.
            Dim Reader As IDataReader = DatiLetti.CreateDataReader()

            While Reader.Read()

                Valore = Reader("VALORE")

            End While

            ' The reader is closed only on the success path; an exception skips this line and goes
            ' straight to the log.
            Reader.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region

#Region "elimina temp"

    ''' <summary>
    ''' Deletes a single specification in a transaction of its own, rolling back and returning False
    ''' on any failure.
    ''' </summary>
    Public Function EliminaSpecificaCicloTemp(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'apro la connessione e inizio la transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'elimino la specifica
            If Not EliminaSpecificaCicloTemp(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaSpecificaCicloTemp_" & Chiave)
            End If

            'termino positivamente
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            'annullo la transazione
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False

        Finally

            'chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Deletes one specification inside the caller's transaction after confirming it is visible
    ''' through RecuperaSpecificaTemp; CInt makes a non-numeric key fail with False before anything
    ''' is deleted.
    ''' </summary>
    Public Function EliminaSpecificaCicloTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try

            'recupero la specifica
            Dim Specifica As SpecificaCicloProduzioneTemp = RecuperaSpecificaTemp(DBdata, DBdataTran, CInt(Chiave))
            If Specifica.Chiave <= 0 Then Throw New Exception("er_RecuperaSpecifica_" & Chiave)

            'elimino la specifica
            Dim CriteriSql As New Specialized.StringCollection
            ' The key goes into the criterion as the caller's text, already shown to convert to an
            ' integer by the lookup above.
            CriteriSql.Add("CHIAVE=" & Chiave)
            ' Utility.DeleteRecord reporting zero or fewer rows is treated as a failure.
            If (Utility.DeleteRecord(DBdata, DBdataTran, "tm_prz_cicli_spec", CriteriSql, True) <= 0) Then Throw New Exception("er_EliminaSpecificaCicloTemp_" & Chiave)

            'termino positivamente
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#End Region

#Region "Fasi Cicli"

    ''' <summary>
    ''' Holds a production-cycle phase with its product, work centre, times, counts, sequence and
    ''' warehouses; TempoTotale is its only computation.
    ''' </summary>
    Public Structure FaseCicloProduzione
        Public Chiave As String
        Public CodiceProdotto As String
        Public FaseProduzione As String
        Public CentroDiLavoro As String
        Public TempoAttrezzaggio As Decimal
        Public TempoManodopera As Decimal
        Public NumeroAddetti As Decimal
        Public TempoMacchina As Decimal
        Public NumeroMacchine As Decimal
        Public QuantitaBase As Decimal
        Public TempoSovrapposizione As Decimal
        Public OperazioneEsterna As Boolean
        Public CodiceAttrezzo As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public Sequenza As Integer
        Public MagazzinoPrelievo As String
        Public MagazzinoVersamento As String
        Public SoggettaRilevazione As Boolean
        Public AutoProgramma As Boolean
        Public Famiglia As String
        Public Master As Boolean
        Public CondizioneEreditato As String

        ''' <summary>
        ''' Setup time counts once, while machine, labour and overlap times are per QuantitaBase
        ''' units and scale with Quantita. For example setup 10, machine 2, labour 3, overlap 1,
        ''' QuantitaBase 1 and Quantita 5 give 10 + 10 + 15 + 5 = 40. A QuantitaBase of zero makes
        ''' the Decimal division throw DivideByZeroException.
        ''' </summary>
        Public Function TempoTotale(Optional ByVal Quantita As Decimal = 1D) As Decimal
            Return TempoAttrezzaggio + (TempoMacchina * Quantita / QuantitaBase) + (TempoManodopera * Quantita / QuantitaBase) + (TempoSovrapposizione * Quantita / QuantitaBase)
        End Function
    End Structure

    ''' <summary>
    ''' Describes a document linked to a cycle through ChiaveCiclo and to a stored document through
    ''' CodiceDocumento.
    ''' </summary>
    Public Structure AllegatoFaseCiclo
        Public Chiave As Integer
        Public ChiaveCiclo As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
        Public TipoImmagine As String
        Public Predefinito As Boolean
    End Structure

#End Region

#Region "Fasi Cicli Temp"

    ''' <summary>
    ''' Has the same fields as FaseCicloProduzione, without CondizioneEreditato and TempoTotale.
    ''' EliminaFaseCicloTemp reads its Chiave, where a value not above zero means the phase was not
    ''' found.
    ''' </summary>
    Public Structure FaseCicloProduzioneTemp
        Public Chiave As String
        Public CodiceProdotto As String
        Public FaseProduzione As String
        Public CentroDiLavoro As String
        Public TempoAttrezzaggio As Decimal
        Public TempoManodopera As Decimal
        Public NumeroAddetti As Decimal
        Public TempoMacchina As Decimal
        Public NumeroMacchine As Decimal
        Public QuantitaBase As Decimal
        Public TempoSovrapposizione As Decimal
        Public OperazioneEsterna As Boolean
        Public CodiceAttrezzo As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public Sequenza As Integer
        Public MagazzinoPrelievo As String
        Public MagazzinoVersamento As String
        Public SoggettaRilevazione As Boolean
        Public AutoProgramma As Boolean
        Public Famiglia As String
        Public Master As Boolean
    End Structure

#End Region

#Region "Specifiche Cicli"

    ''' <summary>
    ''' Has the same fields as SpecificaCicloProduzioneTemp except Segnalazione.
    ''' </summary>
    Public Structure SpecificaCicloProduzione
        Public Chiave As String
        Public ChiaveFase As String
        Public CodiceSpecifica As String
        Public Formula As String
        Public Valore As String
        Public Sequenza As Integer
        Public Master As Boolean
    End Structure

    ''' <summary>
    ''' Matches a tm_prz_cicli_spec row as filled by RiempiStrutturaSpecificaCicloProduzioneTemp.
    ''' Chiave and ChiaveFase are strings here, although the queries above build them from integers.
    ''' Segnalazione is written only by ModificaSpecificaCicloTemp and starts empty on insert.
    ''' </summary>
    Public Structure SpecificaCicloProduzioneTemp
        Public Chiave As String
        Public ChiaveFase As String
        Public CodiceSpecifica As String
        Public Formula As String
        Public Valore As String
        Public Sequenza As Integer
        Public Master As Boolean
        Public Segnalazione As String
    End Structure

    ''' <summary>
    ''' The explicit values 0 and 1 fix the integer each member converts to.
    ''' </summary>
    Public Enum TipoCodice
        Prodotto = 0
        Famiglia = 1
    End Enum

#End Region

End Class
