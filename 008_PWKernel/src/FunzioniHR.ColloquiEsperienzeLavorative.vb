' Maintains interview records in hr_dipendenti_coll and work-experience records in
' hr_dipendenti_cv_esplav, the latter tied to a CV code. Each write operation comes as a pair: a
' wrapper opens a connection from Login.DBAziendaString, starts a transaction and calls the
' overload that takes a connection and transaction, committing on True and rolling back otherwise.
' The inner overloads build the SQL, log any exception and return False or Nothing rather than
' throwing. Every statement is limited to rows of the current company (Login.Azienda) or rows with
' NULL or empty DITTA. Cancel and restore are logical, setting STATO to "A" or to empty through
' Utility.SetFlag, while delete removes the row through Utility.DeleteRecord.
Imports System.Net.Mail
Imports System
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Imports System.Security.Cryptography
Imports System.IO
Imports System.Data.Odbc

Partial Public Class FunzioniHR


    '********************************COLLOQUI***********************************
    Public Function ModificaDatiColloquio(ByVal Chiave As Integer, ByVal DataColloquio As Integer, ByVal Valutazione As Integer, ByVal Opinione As String) As Boolean

        ' The connection is created outside the Try so the Finally can close it on any path, and
        ' the transaction starts as Nothing so the Catch can tell whether BeginTransaction was
        ' reached.
        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            ' The inner overload logs its own error and returns False instead of throwing, so
            ' turning False into an exception here is what sends control to the Catch and its
            ' rollback; the key in the message identifies the record in the log.
            If ModificaDatiColloquio(DBAzienda, AziendaTran, Chiave, DataColloquio, Valutazione, Opinione) = False Then
                Throw New Exception("er_ModificaDatiColloquio_" & Chiave)
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            ' If Open or BeginTransaction failed, AziendaTran is still Nothing and there is
            ' nothing to roll back.
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close after Commit.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' The caller owns the connection and transaction: this overload neither commits nor closes, so
    ''' several changes can share one transaction and be rolled back together.
    ''' </summary>
    Public Function ModificaDatiColloquio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
               ByVal Chiave As Integer, ByVal DataColloquio As Integer, ByVal Valutazione As Integer, ByVal Opinione As String) As Boolean

        Try

            Dim sSQL As String

            sSQL = "UPDATE hr_dipendenti_coll"
            ' Audit columns are stamped with the current user, the server timestamp and the
            ' application; If(Login.Utente, "") writes an empty user when none is logged in.
            sSQL &= " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), MatchType.Domanda) & "',"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Numeric arguments are concatenated unquoted, while text values pass through
            ' Utility.ValidateString with a MatchType before being quoted.
            sSQL &= " DATACOLLOQUIO=" & DataColloquio & ","
            sSQL &= " VALUTAZIONE=" & Valutazione & ","
            sSQL &= " OPINIONE='" & Utility.ValidateString(Opinione, MatchType.testo) & "'"

            ' Example: with Login.Azienda = "X" and Chiave = 5 the filter reads (DITTA IS NULL OR
            ' DITTA = '' OR DITTA = 'X') AND CHIAVE = 5, so rows without a company are editable
            ' from any company.
            sSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CHIAVE = " & Chiave

            Dim myCmd As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)

            ' Zero affected rows, meaning no row with this CHIAVE visible to the current company,
            ' is treated as failure so the wrapper rolls back.
            If myCmd.ExecuteNonQuery < 1 Then Throw New Exception("er_ModificaDatiColloquio")

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Cancellation keeps the row and only marks it through STATO; RipristinaDatiColloquio undoes
    ''' it.
    ''' </summary>
    Public Function AnnullaDatiColloquio(ByVal Chiave As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            If AnnullaDatiColloquio(DBAzienda, AziendaTran, Chiave) = False Then
                Throw New Exception("er_AnnullaDatiColloquio_" & Chiave)
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function AnnullaDatiColloquio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
               ByVal Chiave As Integer) As Boolean

        Try

            ' The two conditions are passed as a collection to Utility.SetFlag, which builds the
            ' WHERE clause from them.
            Dim sWhere As New StringCollection

            sWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWhere.Add("CHIAVE = " & Chiave)

            ' Any result other than exactly 1 counts as failure, whether it is zero or more than
            ' one, so the caller's transaction is rolled back.
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_coll", "A", "STATO", sWhere) <> 1 Then Throw New Exception("er_AnnullaDatiColloquio")

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function


    Public Function RipristinaDatiColloquio(ByVal Chiave As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing



        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()


            If RipristinaDatiColloquio(DBAzienda, AziendaTran, Chiave) = False Then
                Throw New Exception("er_RipristinaDatiColloqui_" & Chiave)
            End If


            AziendaTran.Commit()

            DBAzienda.Close()


            Return True

        Catch excp As Exception

            ' Unlike the other wrappers, the error is logged before the rollback, so it is
            ' recorded even if Rollback itself throws.
            Utility.LogRecord(excp, Login.Utente)

            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()

            Return False

        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function


    Public Function RipristinaDatiColloquio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try


            Dim sWhere As New StringCollection
            sWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWhere.Add("CHIAVE = " & Chiave)

            ' Writing an empty string clears the "A" mark set by AnnullaDatiColloquio.
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_coll", "", "STATO", sWhere) <> 1 Then Throw New Exception("er_RipristinaDatiColloquio")

            Return True


        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A physical delete, unlike AnnullaDatiColloquio which only marks the row.
    ''' </summary>
    Public Function EliminaColloquio(ByVal Chiave As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            If EliminaColloquio(DBAzienda, AziendaTran, Chiave) = False Then
                Throw New Exception("er_EliminaColloquio_" & Chiave)
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function EliminaColloquio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
               ByVal Chiave As Integer) As Boolean
        Try

            Dim sWhere As New StringCollection

            sWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            sWhere.Add("CHIAVE = " & Chiave)

            ' Any positive result is success, so unlike SetFlag more than one matching row does
            ' not cause a failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "hr_dipendenti_coll", sWhere, True) <= 0 Then Throw New Exception("er_EliminaColloquio_" & Chiave)

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function

    ''*************************************************************************************************
    ''****************************************ESPERIENZE LAVORATIVE******************************************
    Private Function RiempiStrutturaEsperienzaLavorativa(ByVal RigheDati As IEnumerator) As EsperienzaLavorativa
        ' Copies the row at the enumerator's current position into a new EsperienzaLavorativa, so
        ' the caller must already have called MoveNext. Columns are read through late binding on
        ' Current, and any conversion error is logged and turned into Nothing.
        Try
            Dim Dato As New EsperienzaLavorativa
            With Dato
                .Inuse = RigheDati.Current("INUSE")
                .UserInuse = RigheDati.Current("USERINUSE")
                .PrgInuse = RigheDati.Current("PRGINUSE")
                .PWData = RigheDati.Current("PWDATA")
                .PWUtente = RigheDati.Current("PWUTENTE")
                .PWProgramma = RigheDati.Current("PWPROGRAMMA")

                .Stato = RigheDati.Current("STATO")

                .Ditta = RigheDati.Current("DITTA")
                .Chiave = RigheDati.Current("CHIAVE")

                .AziendaEspLavorativa = RigheDati.Current("AZIENDAESPLAV")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .DataInizioEspLavorativa = RigheDati.Current("DATAINIZIOESPLAV")
                .DataFineEspLavorativa = RigheDati.Current("DATAFINEESPLAV")
                .CodiceCV = RigheDati.Current("CODICECV")
            End With

            Return Dato
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads need no transaction, so this wrapper only opens the connection and closes it, in the
    ''' Finally if an error intervenes.
    ''' </summary>
    Public Function PrelevaEsperienzaLavorativa(ByVal Chiave As Integer) As EsperienzaLavorativa
        Dim DBAziende As New OdbcConnection

        Try

            DBAziende.ConnectionString = Login.DBAziendaString
            DBAziende.Open()

            Dim Ubicazioni As EsperienzaLavorativa = PrelevaEsperienzaLavorativa(DBAziende, Nothing, Chiave)

            DBAziende.Close()

            Return Ubicazioni

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If DBAziende.State <> ConnectionState.Closed Then DBAziende.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that have an open connection but no transaction; Nothing is passed as the
    ''' transaction.
    ''' </summary>
    Public Function PrelevaEsperienzaLavorativa(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As EsperienzaLavorativa
        Try

            Return PrelevaEsperienzaLavorativa(DBdata, Nothing, Chiave)

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function PrelevaEsperienzaLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As EsperienzaLavorativa
        Try


            Dim sSQL As String = "SELECT * FROM hr_dipendenti_cv_esplav WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE= " & Chiave

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
            ' A Nothing enumerator is treated as a failed query, and the SQL text goes into the
            ' message for the log.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            ' Dato starts as an empty object, so a CHIAVE with no visible row returns an empty
            ' EsperienzaLavorativa rather than Nothing, which only signals an error; if several
            ' rows matched, the last one read is returned.
            Dim Dato As New EsperienzaLavorativa
            While RigheDati.MoveNext = True
                Dato = RiempiStrutturaEsperienzaLavorativa(RigheDati)
            End While

            Return Dato

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaEsperienzeLavorativeDaCV(ByVal CodiceCV As String) As ArrayList
        Dim DBAziende As New OdbcConnection

        Try

            DBAziende.ConnectionString = Login.DBAziendaString
            DBAziende.Open()

            Dim ElencoEsperienze As ArrayList = RecuperaEsperienzeLavorativeDaCV(DBAziende, Nothing, CodiceCV)

            DBAziende.Close()

            Return ElencoEsperienze

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If DBAziende.State <> ConnectionState.Closed Then DBAziende.Close()
        End Try

    End Function


    Public Function RecuperaEsperienzeLavorativeDaCV(ByRef DBdata As OdbcConnection, ByVal CodiceCV As String) As ArrayList
        Try


            Return RecuperaEsperienzeLavorativeDaCV(DBdata, Nothing, CodiceCV)

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaEsperienzeLavorativeDaCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCV As String) As ArrayList
        Try


            ' CodiceCV is trimmed before being validated and quoted, so a code with surrounding
            ' spaces matches the stored code without them.
            Dim sSQL As String = "SELECT * FROM hr_dipendenti_cv_esplav WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODICECV='" & Utility.ValidateString(Trim(CodiceCV), MatchType.Domanda) & "'"
            ' Most recently inserted or modified first, because PWDATA is stamped with
            ' CURRENT_TIMESTAMP on both insert and update.
            sSQL &= " ORDER BY PWDATA DESC"


            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim EsperienzeLavorative As New ArrayList
            ' No rows gives an empty ArrayList, distinct from the Nothing returned on error; a row
            ' that fails mapping adds a Nothing entry instead of stopping the loop.
            While RigheDati.MoveNext = True
                EsperienzeLavorative.Add(RiempiStrutturaEsperienzaLavorativa(RigheDati))
            End While

            Return EsperienzeLavorative

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function InserisciDatiEspLavorativa(ByVal CodiceCV As String, ByVal AziendaEspLavorativa As String, ByVal Descrizione As String, ByVal DataInzioEspLavorativa As Integer, ByVal DataFineEspLavorativa As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            If InserisciDatiEspLavorativa(DBAzienda, AziendaTran, CodiceCV, AziendaEspLavorativa, Descrizione, DataInzioEspLavorativa, DataFineEspLavorativa) = False Then
                Throw New Exception("er_InserisciDatiEspLavorativa")
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function InserisciDatiEspLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
               ByVal CodiceCV As String, ByVal AziendaEspLavorativa As String, ByVal Descrizione As String, ByVal DataInzioEspLavorativa As Integer, ByVal DataFineEspLavorativa As Integer) As Boolean

        Try

            Dim sSQL As String

            ' CHIAVE is not in the column list, so the database supplies it, and the new key is
            ' not read back here.
            sSQL = "INSERT INTO hr_dipendenti_cv_esplav (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICECV,AZIENDAESPLAV,DESCRIZIONE,DATAINIZIOESPLAV,DATAFINEESPLAV)"
            ' The new row starts with INUSE 0 and empty USERINUSE and PRGINUSE, is stamped with
            ' the current company in DITTA, and gets an empty STATO, the same value
            ' RipristinaDatiEspLavorativa writes back.
            sSQL &= "VALUES(0" & ",'','',CURRENT_TIMESTAMP,'" & Utility.ValidateString(If(Login.Utente, ""), MatchType.Domanda) & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"

            ' If(CodiceCV, "") stores an empty code instead of failing when no CV code is given;
            ' the free-text fields below are validated with MatchType.testo.
            sSQL &= "'" & Utility.ValidateString(If(CodiceCV, ""), MatchType.Domanda) & "',"
            sSQL &= "'" & Utility.ValidateString(AziendaEspLavorativa, MatchType.testo) & "',"
            sSQL &= "'" & Utility.ValidateString(Descrizione, MatchType.testo) & "',"
            sSQL &= DataInzioEspLavorativa & ","
            sSQL &= DataFineEspLavorativa

            sSQL &= ")"

            Dim myCmd As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)

            If myCmd.ExecuteNonQuery < 1 Then Throw New Exception("er_InserisciDatiEspLavorativa")

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function

    Public Function ModificaDatiEspLavorativa(ByVal Chiave As Integer, ByVal Azienda As String, ByVal Descrizione As String, ByVal DataInizioEspLavorativa As Integer, ByVal DataFineEspLavorativa As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            If ModificaDatiEspLavorativa(DBAzienda, AziendaTran, Chiave, Azienda, Descrizione, DataInizioEspLavorativa, DataFineEspLavorativa) = False Then
                Throw New Exception("er_ModificaDatiEspLavorativa_" & Chiave)
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same contract as the other transactional overloads: the caller's transaction is used, not
    ''' committed, and failure comes back as False.
    ''' </summary>
    Public Function ModificaDatiEspLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Azienda As String, ByVal Descrizione As String, ByVal DataInizioEspLavorativa As Integer, ByVal DataFineEspLavorativa As Integer) As Boolean

        Try

            Dim sSQL As String

            sSQL = "UPDATE hr_dipendenti_cv_esplav"
            sSQL &= " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), MatchType.Domanda) & "',"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            ' Here the company name and description are validated with MatchType.Domanda, the same
            ' check the CV code gets, rather than the MatchType.testo check the insert applies to
            ' them.
            sSQL &= " AZIENDAESPLAV='" & Utility.ValidateString(Azienda, MatchType.Domanda) & "',"
            sSQL &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.Domanda) & "',"
            sSQL &= " DATAINIZIOESPLAV=" & DataInizioEspLavorativa & ","
            sSQL &= " DATAFINEESPLAV=" & DataFineEspLavorativa
            ' The company value is bound as a positional ODBC parameter rather than concatenated;
            ' the CHIAVE is still concatenated.
            sSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE=" & Chiave


            Dim myCmd As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC binds "?" markers by position, so the name passed here does not matter;
            ' appending "" turns a Nothing company into an empty string.
            myCmd.Parameters.AddWithValue("?", Login.Azienda & "")

            ' Zero affected rows, meaning no row with this CHIAVE for the current company, is treated as failure.
            If myCmd.ExecuteNonQuery < 1 Then Throw New Exception("er_ModificaDatiEspLavorativa_" & Chiave)

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function

    Public Function AnnullaDatiEspLavorativa(ByVal Chiave As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()

            ' False from the inner overload is converted into an exception so the Catch rolls back
            ' the transaction.
            If AnnullaDatiEspLavorativa(DBAzienda, AziendaTran, Chiave) = False Then
                Throw New Exception("er_AnnullaDatiEspLavorativa_" & Chiave)
            End If

            AziendaTran.Commit()
            DBAzienda.Close()

            Return True

        Catch excp As Exception
            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()
            Utility.LogRecord(excp, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function AnnullaDatiEspLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
               ByVal Chiave As Integer) As Boolean

        Try

            Dim sWhere As New StringCollection

            sWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWhere.Add("CHIAVE = " & Chiave)

            ' As with interviews, a result other than exactly 1 fails the operation and rolls back
            ' the caller's transaction.
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_cv_esplav", "A", "STATO", sWhere) <> 1 Then Throw New Exception("er_AnnullaDatiEspLavorativa_" & Chiave)

            Return True

        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function


    Public Function RipristinaDatiEspLavorativa(ByVal Chiave As Integer) As Boolean

        Dim DBAzienda As New OdbcConnection
        Dim AziendaTran As OdbcTransaction = Nothing

        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            AziendaTran = DBAzienda.BeginTransaction()


            If RipristinaDatiEspLavorativa(DBAzienda, AziendaTran, Chiave) = False Then
                Throw New Exception("er_RipristinaDatiEspLavorativa_" & Chiave)
            End If


            AziendaTran.Commit()

            DBAzienda.Close()


            Return True

        Catch excp As Exception

            ' Logging comes before the rollback, so the original error is recorded even if
            ' Rollback throws.
            Utility.LogRecord(excp, Login.Utente)

            If AziendaTran IsNot Nothing Then AziendaTran.Rollback()

            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function

    Public Function RipristinaDatiEspLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try


            Dim sWhere As New StringCollection
            sWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWhere.Add("CHIAVE = " & Chiave)

            ' An empty STATO matches the value set on insert, so a restored experience looks the
            ' same as one that was never cancelled.
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_cv_esplav", "", "STATO", sWhere) <> 1 Then Throw New Exception("er_RipristinaDatiEspLavorativa_" & Chiave)

            Return True


        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try

    End Function

End Class
