' Keeps the device and site master tables of the access-control area (an_accessi_dispositivi,
' an_accessi_sedi) together with their linked detail rows, through ODBC with SQL built by string
' concatenation. Most operations come in pairs: a public wrapper opens a connection from
' Login.DBAziendaString, begins a transaction, calls the overload that takes a connection and
' transaction, and commits only when that overload returns True. Any other outcome is rolled back
' and logged. The inner overloads never throw; they log and return False, Nothing or an error
' code, so callers can chain several of them inside one transaction. Site reads are not
' transactional: their wrappers pass a Nothing transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniGestioneAccessiHR
    ''' <summary>
    ''' Session context shared by every method: it supplies the connection string, the company code
    ''' used in the DITTA filters, the user and application written to the audit columns, the
    ''' license flag, and the IDLogin and SessionID values that mark locks.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper object used by every method for escaping input (ValidateString), flag updates
    ''' (SetFlag), record locking (DBRecordLock, IsDBRecordLock) and error logging (LogRecord).
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

#Region "Funzioni di gestione dei record dispositivo"
    ''' <summary>
    ''' Clears the device's STATO and that of its zone links; it has no wrapper, so the caller must
    ''' supply an open connection and transaction and commit or roll back itself. Unlike the site
    ''' methods, there is no DITTA filter here, so the match is by CODICE alone.
    ''' </summary>
    Function RipristinaAnagraficaDispositivo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Dim numrec As Integer
        Dim WhereCondition As New System.Collections.Specialized.StringCollection

        Try

            WhereCondition.Add("CODICE='" & Utility.ValidateString(Codice) & "'")

            'Riporto a zero lo stato del dispositivo
            numrec = Utility.SetFlag(DBData, DBDataTran, "an_accessi_dispositivi", "", "STATO", WhereCondition)
            ' The master update must hit exactly one row; zero (unknown code) or two or more
            ' (duplicate codes) aborts before any detail row is touched.
            If numrec <> 1 Then
                Throw New Exception("er_RipristinaAnagraficaDispsitivo_" & Codice)
            End If
            WhereCondition.Clear()

            ' The detail table links the device through CODICEDISPOSITIVO, not CODICE, so the
            ' condition list is cleared and rebuilt.
            WhereCondition.Add("CODICEDISPOSITIVO='" & Utility.ValidateString(Codice) & "'")

            'Riporto a zero lo stato dei profili associati al dispositivo
            numrec = Utility.SetFlag(DBData, DBDataTran, "dt_accessi_zonedispositivi", "", "STATO", WhereCondition)
            ' A device may have no zone links, so a count of zero is accepted; only a negative
            ' return from SetFlag counts as failure.
            If numrec < 0 Then
                Throw New Exception("er_RipristinaAbilitazioneDispositivo" & Codice)
            End If
            Return True
        Catch ex As Exception
            ' A False return leaves any update already made inside the caller's transaction, which
            ' is why the caller must roll back when this returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the release overload; SbloccaInteroLogin and SessionID are passed
    ''' through unchanged.
    ''' </summary>
    Public Function SbloccaRecordDispositivo(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload reports failure by returning False, so it is turned into an
            ' exception here to reach the rollback in the Catch block.
            If Not SbloccaRecordDispositivo(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordMagazzino")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connection is already closed; this covers the exception
            ' paths so the connection is never left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Calls DBRecordLock with False on the device table, restricted to rows marked as held by this
    ''' program and by the chosen session or login. The condition list is combined by DBRecordLock,
    ''' so both entries apply to the same call.
    ''' </summary>
    Public Function SbloccaRecordDispositivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, _
                                             Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim WhereFields As New System.Collections.Specialized.StringCollection

        Try

            ' With SbloccaInteroLogin the match is a prefix: USERINUSE LIKE '<IDLogin>%' catches
            ' every session value that begins with the login id, so all sessions of that login are
            ' covered at once.
            If SbloccaInteroLogin Then
                WhereFields.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' "SessionID" is the optional parameter's default and works as a sentinel: when
                ' the caller omits it, the current Login.SessionID is used. For example, a call
                ' with False and no second argument yields USERINUSE='<Login.SessionID>' AND
                ' PRGINUSE='GestioneAccessiHR'.
                If SessionID = "SessionID" Then
                    WhereFields.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    WhereFields.Add("USERINUSE='" & Utility.ValidateString(SessionID) & "'")
                End If
            End If

            ' Limits the release to rows whose PRGINUSE is this program's name, so markers written
            ' by other programs are not matched.
            WhereFields.Add("PRGINUSE='GestioneAccessiHR'")

            ' Here the program name is in the sixth argument and the seventh is left empty, the
            ' reverse of the lock call in BloccaRecordDispositivo; keep these optional slots in
            ' place when editing.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_dispositivi", WhereFields, False, "GestioneAccessiHR", , True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper that opens its own connection and commits the lock taken by the inner
    ''' overload.
    ''' </summary>
    Public Function BloccaRecordDispositivo(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not BloccaRecordDispositivo(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_BloccaRecord")
            End If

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
    ''' Locks one device by CODICE. If IsDBRecordLock already reports it locked, nothing is written
    ''' and True is still returned, so a caller cannot tell from the result alone whether this call
    ''' took the lock.
    ''' </summary>
    Public Function BloccaRecordDispositivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Dim WhereFields As New System.Collections.Specialized.StringCollection
        Try

            WhereFields.Add("CODICE='" & Utility.ValidateString(Codice) & "'")

            ' The check and the lock run in the same transaction, and only when isLock is False.
            ' DBRecordLock is called with True and the program name in the seventh argument, while
            ' the release call puts it in the sixth.
            If Not (Utility.IsDBRecordLock(DBdata, DBdataTran, WhereFields, "an_accessi_dispositivi", True)).isLock Then
                'se non è già lockato, lock the record 
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_dispositivi", WhereFields, True, , "GestioneAccessiHR", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region
#Region "Funzioni di gestione dei record sede"


    ''' <summary>
    ''' Copies one DataRow, reached through the enumerator's Current property, into a SedeAccesso by
    ''' column name. Current is typed Object, so the column lookup is resolved late, at run time.
    ''' </summary>
    Private Function RiempiStrutturaSediAccesso(ByVal RigheDati As System.Collections.IEnumerator) As SedeAccesso
        Dim StrutturaSede As New SedeAccesso
        Try
            ' A missing column or a value that cannot be assigned to the target field raises an
            ' exception here, which is handled by the Catch block below.
            StrutturaSede.Codice = RigheDati.Current("CODICE")
            StrutturaSede.Descrizione = RigheDati.Current("DESCRIZIONE")
            StrutturaSede.Provincia = RigheDati.Current("PROVINCIA")
            StrutturaSede.Regione = RigheDati.Current("REGIONE")
            StrutturaSede.CodiceArgomento = RigheDati.Current("CODICEARGOMENTO")
            StrutturaSede.CodiceTipologia = RigheDati.Current("CODICETIPOLOGIA")
            StrutturaSede.ListaApprovatori = RigheDati.Current("LISTAAPPROVATORI")

            Return StrutturaSede
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing instead of throwing means RecuperaSedeAccesso passes that Nothing
            ' on as its own result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a site without a transaction: it opens its own connection and passes a Nothing
    ''' transaction to the three-argument overload.
    ''' </summary>
    Public Function RecuperaSedeAccesso(ByVal Codice As String) As SedeAccesso
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Left as Nothing on purpose so the called overload builds its command without a
            ' transaction.
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim tmp As SedeAccesso

            tmp = RecuperaSedeAccesso(DBData, DBDataTran, Codice)

            DBData.Close()

            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is
    ''' neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaSedeAccesso(ByRef DBdata As OdbcConnection, ByVal Codice As String) As SedeAccesso
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            Return RecuperaSedeAccesso(DBdata, DBDataTran, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the site whose CODICE matches, limited to rows shared by all companies (DITTA null
    ''' or empty) or owned by Login.Azienda. An unmatched code yields an empty SedeAccesso, not
    ''' Nothing; Nothing means a query or mapping error.
    ''' </summary>
    Public Function RecuperaSedeAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As SedeAccesso
        Dim sqlstring As String
        Dim DBRecord As OdbcCommand
        Dim DBAdapter As OdbcDataAdapter
        Dim DBtable As DataTable
        Dim RigheDati As System.Collections.IEnumerator

        Dim tmpStrutturaSede As SedeAccesso

        Try

            ' The DITTA condition is in parentheses so that the CODICE condition added next is
            ' combined with AND against all three alternatives together, not just the last OR.
            sqlstring = "SELECT * FROM an_accessi_sedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"   'TUTTE le tabelle anagrafiche saranno legate solo alla ditta
            sqlstring = sqlstring & " AND CODICE = '" & Utility.ValidateString(Codice) & "'"
            'Anche per le procedure di lettura uso la transazione perchè effettuo 

            DBRecord = Nothing
            ' Under ADO.NET rules, a command on a connection with a pending local transaction must
            ' be enrolled in it or it fails on execution, so the constructor is chosen by whether
            ' a transaction was passed.
            If DBDataTran Is Nothing Then
                DBRecord = New OdbcCommand(sqlstring, DBData)

            Else
                DBRecord = New OdbcCommand(sqlstring, DBData, DBDataTran)

            End If
            DBAdapter = New OdbcDataAdapter(DBRecord)
            DBtable = New DataTable

            ' Fill opens and closes the connection itself only when it is closed; here it is
            ' already open, so it is left open for the caller.
            DBAdapter.Fill(DBtable)

            tmpStrutturaSede = New SedeAccesso

            ' Every matching row overwrites the result, so if a code matches both a shared row and
            ' a company row, the last row returned wins.
            RigheDati = DBtable.Rows.GetEnumerator()
            While (RigheDati.MoveNext())
                tmpStrutturaSede = RiempiStrutturaSediAccesso(RigheDati)
            End While

            ' With zero rows this is the empty SedeAccesso created before the loop.
            Return tmpStrutturaSede

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the sites with the given code on a connection of its own; on any exception the result
    ''' is stResult.er_Transazione rather than OK or no.
    ''' </summary>
    Public Function ControllaCodiceSedeUnivoco(ByVal Codice As String) As stResult
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim tmp As stResult

            tmp = ControllaCodiceSedeUnivoco(DBData, DBDataTran, Codice)

            DBData.Close()

            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_Transazione
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for an already open connection; it passes a Nothing transaction on, the same way
    ''' the read overloads do.
    ''' </summary>
    Public Function ControllaCodiceSedeUnivoco(ByRef DBdata As OdbcConnection, ByVal Codice As String) As stResult
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            Return ControllaCodiceSedeUnivoco(DBdata, DBDataTran, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_Transazione
        End Try
    End Function


    ''' <summary>
    ''' Uses the same DITTA and CODICE filter as RecuperaSedeAccesso, but asks only for COUNT(*).
    ''' </summary>
    Public Function ControllaCodiceSedeUnivoco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As stResult
        Dim sqlstring As String
        Dim DBRecord As OdbcCommand

        Try

            sqlstring = "SELECT COUNT(*) FROM an_accessi_sedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "  'TUTTE le tabelle anagrafiche saranno legate solo alla ditta

            sqlstring = sqlstring & " AND CODICE = '" & Utility.ValidateString(Codice) & "'"
            'Anche per le procedure di lettura uso la transazione perchè effettuo 


            DBRecord = Nothing
            If DBDataTran Is Nothing Then
                DBRecord = New OdbcCommand(sqlstring, DBData)

            Else
                DBRecord = New OdbcCommand(sqlstring, DBData, DBDataTran)

            End If

            ' ExecuteScalar returns an Object, and the comparison with 0 is resolved at run time.
            ' A count of 1 or more, such as 2 when both a shared row and a company row carry the
            ' code, gives stResult.OK; a count of 0 gives stResult.no.
            If DBRecord.ExecuteScalar > 0 Then
                Return stResult.OK
            Else
                Return stResult.no
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_Transazione
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for inserting a site; the exception text carries code, description,
    ''' province and region for the log.
    ''' </summary>
    Public Function InserisciSedeAccesso(ByVal Codice As String, ByVal Descrizione As String, ByVal Provincia As String, ByVal Regione As String, _
                                         ByVal CodiceArgomento As String, ByVal CodiceTipologia As String, ByVal ListaApprovatori As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner insert returns False after logging its own error; throwing here turns that
            ' into the rollback below.
            If Not InserisciSedeAccesso(DBData, DBDataTran, Codice, Descrizione, Provincia, Regione, CodiceArgomento, CodiceTipologia, ListaApprovatori) Then
                Throw New Exception("er_InserisciZonaAccesso_" & Codice & "_" & Descrizione & "_" & Provincia & "_" & Regione)
            End If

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
    ''' Inserts one site row inside the caller's transaction. The license is checked first, so
    ''' nothing is written without a valid license.
    ''' </summary>
    Public Function InserisciSedeAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal Provincia As String, _
                                         ByVal Regione As String, ByVal CodiceArgomento As String, ByVal CodiceTipologia As String, ByVal ListaApprovatori As String) As Boolean
        Dim StringaInserimento As String
        Dim DBRecord As OdbcCommand
        Dim numrec As Integer

        Try
            ' The license check sits only in the insert and modify paths; cancel, restore and the
            ' lock methods do not check it.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            ' The column list and the values appended below must stay in the same order; there are
            ' 15 of each.
            StringaInserimento = "INSERT INTO an_accessi_sedi(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, DESCRIZIONE, PROVINCIA, REGIONE, CODICEARGOMENTO, CODICETIPOLOGIA, LISTAAPPROVATORI) VALUES"
            ' The row starts unlocked (INUSE 0 and empty USERINUSE and PRGINUSE), active (empty
            ' STATO) and owned by Login.Azienda, with the creation time, user and application in
            ' the PW audit columns.
            StringaInserimento = StringaInserimento & " (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(Codice) & "', "
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(Descrizione) & "', "
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(Provincia) & "', "
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(Regione) & "',"
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(CodiceArgomento) & "',"
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(CodiceTipologia) & "',"
            StringaInserimento = StringaInserimento & " '" & Utility.ValidateString(ListaApprovatori) & "'"
            StringaInserimento = StringaInserimento & ")"

            DBRecord = New OdbcCommand(StringaInserimento, DBData, DBDataTran)
            numrec = DBRecord.ExecuteNonQuery()

            ' An insert statement reports one affected row; any other count is treated as a
            ' failure so that the wrapper rolls back.
            If numrec <> 1 Then Throw New Exception("er_InserisciSedeAccesso_" & Codice & "_" & Descrizione & "_" & Provincia & "_" & Regione)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for updating a site; the update commits only if the inner overload
    ''' returns True.
    ''' </summary>
    Public Function ModificaSedeAccesso(ByVal Codice As String, ByVal Descrizione As String, ByVal Provincia As String, ByVal Regione As String, _
                                        ByVal CodiceArgomento As String, ByVal CodiceTipologia As String, ByVal ListaApprovatori As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaSedeAccesso(DBData, DBDataTran, Codice, Descrizione, Provincia, Regione, CodiceArgomento, CodiceTipologia, ListaApprovatori) Then
                Throw New Exception("er_ModificaSedeAccesso_" & Codice & "_" & Descrizione & "_" & Provincia & "_" & Regione)
            End If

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
    ''' Rewrites the descriptive fields and the audit columns of one site. CODICE, DITTA, STATO and
    ''' the lock columns are left as they are, so this method cannot change them.
    ''' </summary>
    Public Function ModificaSedeAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                        ByVal Codice As String, ByVal Descrizione As String, ByVal Provincia As String, ByVal Regione As String, _
                                        ByVal CodiceArgomento As String, ByVal CodiceTipologia As String, ByVal ListaApprovatori As String) As Boolean
        Dim StringaUpdate As String
        Dim DBRecord As OdbcCommand
        Dim numrec As Integer
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If
            ' Each fragment starts with a space and all but the last end with a comma, so the
            ' final SET list has no trailing comma before WHERE.
            StringaUpdate = "UPDATE an_accessi_sedi SET"
            StringaUpdate = StringaUpdate & " PWDATA=CURRENT_TIMESTAMP,"
            StringaUpdate = StringaUpdate & " PWUTENTE='" & Login.Utente & "',"
            StringaUpdate = StringaUpdate & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            StringaUpdate = StringaUpdate & " DESCRIZIONE= '" & Utility.ValidateString(Descrizione) & "', "
            StringaUpdate = StringaUpdate & " PROVINCIA= '" & Utility.ValidateString(Provincia) & "', "
            StringaUpdate = StringaUpdate & " REGIONE= '" & Utility.ValidateString(Regione) & "',"
            StringaUpdate = StringaUpdate & " CODICEARGOMENTO= '" & Utility.ValidateString(CodiceArgomento) & "',"
            StringaUpdate = StringaUpdate & " CODICETIPOLOGIA= '" & Utility.ValidateString(CodiceTipologia) & "',"
            StringaUpdate = StringaUpdate & " LISTAAPPROVATORI= '" & Utility.ValidateString(ListaApprovatori) & "'"

            ' The match is by CODICE, with the same DITTA filter used by the reads.
            StringaUpdate = StringaUpdate & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            StringaUpdate = StringaUpdate & " AND CODICE = '" & Utility.ValidateString(Codice) & "'"
            DBRecord = New OdbcCommand(StringaUpdate, DBData, DBDataTran)
            numrec = DBRecord.ExecuteNonQuery()

            ' Exactly one row must change. An unknown code gives 0 and a code present both as a
            ' shared row and as a company row gives 2; both abort and the wrapper rolls back.
            If numrec <> 1 Then Throw New Exception("er_ModificaSedeAccesso_" & Codice & "_" & Descrizione & "_" & Provincia & "_" & Regione)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Transactional wrapper: the site and its zone links are marked cancelled together or not at
    ''' all.
    ''' </summary>
    Public Function AnnullaSedeAccesso(ByVal Codice As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaSedeAccesso(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_AnnullaZonaAccesso_" & Codice)
            End If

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
    ''' Sets STATO to "A" on the site and then on its rows in dt_accessi_sedizone, all in the
    ''' caller's transaction; if the second step fails after the first succeeded, the caller must
    ''' roll back.
    ''' </summary>
    Public Function AnnullaSedeAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Dim WhereCondition As New System.Collections.Specialized.StringCollection
        Dim numrec As Integer

        Try

            ' Both updates use the same DITTA filter as the site reads, so a site can only be
            ' cancelled if it is visible to the current company.
            WhereCondition.Add("CODICE='" & Utility.ValidateString(Codice) & "'")
            WhereCondition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

            'Se annulla la sede devo annullare anche le zone che le appartengono
            numrec = Utility.SetFlag(DBData, DBDataTran, "an_accessi_sedi", "A", "STATO", WhereCondition)
            ' The site update must touch exactly one row. For example, a site with three zones
            ' gives 1 here and 3 in the next step, so the result is True; a duplicated code gives
            ' 2 here and nothing else is updated.
            If numrec <> 1 Then
                Throw New Exception("er_AnnullaSedeAccesso_" & Codice)
            End If
            WhereCondition.Clear()

            WhereCondition.Add("CODICESEDE='" & Utility.ValidateString(Codice) & "'")
            WhereCondition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

            'Anche le zone che saranno associate a quella sede
            numrec = Utility.SetFlag(DBData, DBDataTran, "dt_accessi_sedizone", "A", "STATO", WhereCondition)
            ' A site with no zones gives 0 here, which is accepted.
            If numrec < 0 Then
                Throw New Exception("er_AnnullaSedeZona_" & Codice)
            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that undoes AnnullaSedeAccesso for one site and its zone links.
    ''' </summary>
    Public Function RipristinaSedeAccesso(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RipristinaSedeAccesso(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_RipristinaSedeAccesso_" & Codice)
            End If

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
    ''' Mirrors AnnullaSedeAccesso but writes an empty STATO, with the same DITTA filter and the
    ''' same row-count rules.
    ''' </summary>
    Public Function RipristinaSedeAccesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Dim WhereCondition As New System.Collections.Specialized.StringCollection
        Dim numrec As Integer

        Try

            WhereCondition.Add("CODICE='" & Utility.ValidateString(Codice) & "'")
            WhereCondition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

            ' Exactly one site row must be restored; otherwise nothing more is done and False is
            ' returned.
            numrec = Utility.SetFlag(DBData, DBDataTran, "an_accessi_sedi", "", "STATO", WhereCondition)
            If numrec <> 1 Then
                Throw New Exception("er_RipristinaZonaAccesso_" & Codice)
            End If
            WhereCondition.Clear()

            WhereCondition.Add("CODICESEDE='" & Utility.ValidateString(Codice) & "'")
            WhereCondition.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

            'Anche le zone che saranno associate a quella sede
            numrec = Utility.SetFlag(DBData, DBDataTran, "dt_accessi_sedizone", "", "STATO", WhereCondition)
            ' Zone links are restored by CODICESEDE, and a site without zones, which gives 0,
            ' still succeeds.
            If numrec < 0 Then
                Throw New Exception("er_RipristinasedeZona_" & Codice)
            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for releasing site locks; it behaves like SbloccaRecordDispositivo but
    ''' works on an_accessi_sedi.
    ''' </summary>
    Public Function SbloccaRecordSede(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SbloccaRecordSede(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordMagazzino")
            End If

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
    ''' Builds the same session or login condition as the device release, combined with
    ''' PRGINUSE='GestioneAccessiHR', and passes it to DBRecordLock with False on the site table.
    ''' </summary>
    Public Function SbloccaRecordSede(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                      ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim WhereFields As New System.Collections.Specialized.StringCollection

        Try

            If SbloccaInteroLogin Then
                WhereFields.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    WhereFields.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    WhereFields.Add("USERINUSE='" & Utility.ValidateString(SessionID) & "'")
                End If
            End If

            WhereFields.Add("PRGINUSE='GestioneAccessiHR'")

            ' The argument layout matches the device release: the program name in the sixth slot
            ' and False as the lock flag.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_sedi", WhereFields, False, "GestioneAccessiHR", , True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper for locking one site by code.
    ''' </summary>
    Public Function BloccaRecordSedi(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not BloccaRecordSedi(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_BloccaRecord")
            End If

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
    ''' Locks a site by CODICE only, with no DITTA condition, unlike the site reads and updates. If
    ''' the site is already locked, it returns True without writing anything.
    ''' </summary>
    Public Function BloccaRecordSedi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Dim WhereFields As New System.Collections.Specialized.StringCollection
        Try

            WhereFields.Add("CODICE='" & Utility.ValidateString(Codice) & "'")

            ' The same check-then-lock order as for devices: IsDBRecordLock and DBRecordLock run
            ' in the same transaction, and the lock is taken only when isLock is False.
            If Not (Utility.IsDBRecordLock(DBdata, DBdataTran, WhereFields, "an_accessi_sedi", True)).isLock Then
                'se non è già lockato, lock the record 
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_sedi", WhereFields, True, , "GestioneAccessiHR", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

End Class
