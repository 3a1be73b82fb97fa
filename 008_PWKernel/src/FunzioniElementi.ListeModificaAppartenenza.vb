' Keeps the membership of the lists stored in dt_entilist, which hold comma-separated element
' codes in ELEMENTIAGGIUNTI (added) and ELEMENTIESCLUSI (excluded), along with their filter rows
' in dt_entilist_fil, linked by CHIAVELISTA. Most methods run on a connection and transaction
' owned by the caller, and on error they log and return False or Nothing instead of throwing. The
' key-only overloads of AnnullaLista and RipristinaLista open their own connection, call the
' transactional overload, then commit or roll back. Membership lookups either rebuild each active
' list through CalcolaArrayElementiDaListe or read the precomputed rows in dt_entilist_calc.
Imports System.Data.Odbc
Imports System.Collections.Specialized


Partial Public Class FunzioniElementi


    ''' <summary>
    ''' A code that is currently excluded is only removed from ELEMENTIESCLUSI. Any other code is
    ''' appended to ELEMENTIAGGIUNTI, so undoing an exclusion takes priority over adding.
    ''' </summary>
    Public Function AggiungiALista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByVal CodiceEntita As String) As Boolean
        Try
            ' Commas on both sides make LIKE match whole entries only. For code "B", ",A,B,C,"
            ' matches "%,B,%", while a stored "AB" does not match.
            Dim SQL As String = "SELECT ELEMENTIESCLUSI FROM  dt_entilist WHERE CHIAVE=" & ChiaveLista & " AND CONCAT(',',ELEMENTIESCLUSI,',') LIKE ?"
            Dim dbCMD As New OdbcCommand(SQL, DBdata, DBdataTran)
            dbCMD.Parameters.AddWithValue("CODICE", "%," & CodiceEntita & ",%")
            Dim Ris As String = dbCMD.ExecuteScalar()

            ' When no row matches, ExecuteScalar gives Nothing, which VB treats as equal to "". So
            ' both "not excluded" and "unknown key" take the append branch.
            If Ris <> "" Then
                'tolgo l'elemento dagli elementi esclusi
                Ris = ("," & Ris & ",").Replace("," & CodiceEntita & ",", ",").Trim(","c)
                ' Empty entries left in the stored text are collapsed, e.g. "A,,C" becomes "A,C".
                Ris = Ris.Replace(",,", ",")
                ' Trace: stored "A,B,C" with code "B" becomes ",A,B,C,", then ",A,C,", and after
                ' trimming it is stored as "A,C".
                SQL = "UPDATE dt_entilist SET  ELEMENTIESCLUSI =? WHERE CHIAVE=" & ChiaveLista
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
                dbCMD.Parameters.AddWithValue("ELEMENTIESCLUSI", Ris)
                dbCMD.ExecuteNonQuery()
            Else
                'aggiungo l'elemento agli elementi aggiunti 
                SQL = "UPDATE dt_entilist SET  ELEMENTIAGGIUNTI = CONCAT(ELEMENTIAGGIUNTI,',',?) WHERE CHIAVE=" & ChiaveLista
                ' Nothing checks for duplicates here, and an empty column gains a leading comma,
                ' for example "" becomes ",B". An UPDATE that matches no key still ends in True.
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
                dbCMD.Parameters.AddWithValue("CODICE", If(CodiceEntita, ""))
                dbCMD.ExecuteNonQuery()
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites both lists in full. Nothing is treated as "", and each value goes through
    ''' Utility.ValidateString before being placed inside the quoted literals. If no row is updated,
    ''' the method throws and the caller gets False.
    ''' </summary>
    Public Function ModificaLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ElementiEsclusi As String, ByVal ElementiAggiunti As String) As Boolean
        Try

            Dim SQL As String = "UPDATE dt_entilist SET"
            SQL &= " ELEMENTIAGGIUNTI='" & Utility.ValidateString(If(ElementiAggiunti, ""), TelnoVan.TelnoVan.MatchType.Login) & "',"
            SQL &= " ELEMENTIESCLUSI='" & Utility.ValidateString(If(ElementiEsclusi, ""), TelnoVan.TelnoVan.MatchType.Login) & "'"
            SQL &= " WHERE CHIAVE=" & Chiave
            Dim dbCMD As New OdbcCommand(SQL, DBdata, DBdataTran)
            If dbCMD.ExecuteNonQuery() <= 0 Then Throw New Exception("er_modificalista")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns the whole unit of work: it opens a connection on Login.DBAziendaString, starts a
    ''' transaction, and commits only if the transactional overload succeeds. A False from that
    ''' overload is turned into an exception so that the rollback below runs.
    ''' </summary>
    Public Function AnnullaLista(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If AnnullaLista(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_AnnullaLista_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so a rollback is only
            ' attempted when a transaction actually exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State is a ConnectionState converted to Boolean. Closed is 0, so any other state
            ' closes the connection, including after the Return above.
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to "A" on the list and on all its filter rows inside the caller's transaction.
    ''' Only the list update has to touch a row; a list with no filters is still valid, so the
    ''' second count is ignored.
    ''' </summary>
    Public Function AnnullaLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim WhereCondictions As New StringCollection
            WhereCondictions.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_entilist", "A", "STATO", WhereCondictions) <= 0 Then Throw New Exception("er_annullalistadi")

            WhereCondictions = New StringCollection
            WhereCondictions.Add("CHIAVELISTA=" & Chiave)
            Utility.SetFlag(DBdata, DBdataTran, "dt_entilist_fil", "A", "STATO", WhereCondictions)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the key-only AnnullaLista: it opens its own connection and transaction, commits on
    ''' success, and rolls back and logs on failure.
    ''' </summary>
    Public Function RipristinaLista(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If RipristinaLista(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_RipristinaLista_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restores STATO to "" on the list and its filters. That value, like NULL, is what the
    ''' membership queries below accept as active. As before, only the list row must exist.
    ''' </summary>
    Public Function RipristinaLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim WhereCondictions As New StringCollection
            WhereCondictions.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_entilist", "", "STATO", WhereCondictions) <= 0 Then Throw New Exception("er_annullalistadi")

            WhereCondictions = New StringCollection
            WhereCondictions.Add("CHIAVELISTA=" & Chiave)
            Utility.SetFlag(DBdata, DBdataTran, "dt_entilist_fil", "", "STATO", WhereCondictions)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Merges NuoviElementi into ELEMENTIAGGIUNTI without duplicates. It works with or without a
    ''' transaction, since the caller may pass Nothing. Passing Nothing for NuoviElementi makes
    ''' Split throw, and the method returns False.
    ''' </summary>
    Public Function AggiungiElementiALista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal NuoviElementi As String) As Boolean
        Try
            Dim Elementi As String = ""

            Dim SQL As String = "SELECT ELEMENTIAGGIUNTI FROM dt_entilist WHERE CHIAVE=" & Chiave
            Dim dbCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCMD = New OdbcCommand(SQL, DBdata)
            Else
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If

            ' The trailing comma closes the last stored entry for the search below. An empty
            ' stored value becomes ",", so the result keeps a leading comma, for example ",C".
            Elementi = dbCMD.ExecuteScalar() & ","

            Dim Str() As String = NuoviElementi.Split(",")
            For Each el As String In Str
                ' The added leading comma bounds the first entry as well. Codes appended during
                ' this loop are found too, so repeats inside NuoviElementi are skipped. Trace:
                ' stored "A,B" with new "B,C,,D" becomes "A,B,C,D,".
                If el <> "" AndAlso ("," & Elementi).IndexOf("," & el & ",") = -1 Then
                    Elementi &= el & ","
                End If
            Next

            ' TrimEnd strips every trailing comma, so the traced value is stored as "A,B,C,D".
            If Elementi.EndsWith(",") Then Elementi = Elementi.TrimEnd(",")
            SQL = "UPDATE dt_entilist SET ELEMENTIAGGIUNTI =? WHERE CHIAVE=" & Chiave
            If DBdataTran Is Nothing Then
                dbCMD = New OdbcCommand(SQL, DBdata)
            Else
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            dbCMD.Parameters.AddWithValue("ELEMENTIAGGIUNTI", Elementi)
            dbCMD.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Filtri Parametri EntiListe"

    ''' <summary>
    ''' Same query without a transaction; the command is built on the connection alone.
    ''' </summary>
    Public Function CaricaConfigurazioneParametriAggiuntiviElementiXFiltri(ByRef DBdata As OdbcConnection, Optional ByVal WhereCondictions As StringCollection = Nothing) As IEnumerator
        Try

            Return CaricaConfigurazioneParametriAggiuntiviElementiXFiltri(DBdata, Nothing, WhereCondictions)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CaricaConfigurazioneParametriAggiuntiviElementiXFiltri(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Optional ByVal WhereCondictions As StringCollection = Nothing) As IEnumerator
        Try
            ' Only active parameter configurations of the current company with USAFILTRO 'true'
            ' are returned. Each extra condition is appended as raw SQL joined with AND.
            Dim SQL = "SELECT * FROM pw_enti_confpagg WHERE STATO='' AND DITTA=? AND USAFILTRO='true'"

            If WhereCondictions IsNot Nothing Then
                For Each WhereCondiction As String In WhereCondictions
                    SQL &= " AND " & WhereCondiction
                Next
            End If

            Dim dbCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCMD = New OdbcCommand(SQL, DBdata)
            Else
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            dbCMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            Dim dbDAP As New OdbcDataAdapter(dbCMD)
            Dim dt As New DataTable
            dbDAP.Fill(dt)

            ' The DataTable is filled and detached, so the returned enumerator over its DataRows
            ' does not need the connection to stay open.
            Dim I As IEnumerator = dt.Rows.GetEnumerator
            Return I
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The new filter row starts with the lock and audit columns zeroed or empty, and with STATO ""
    ''' so it counts as active. ODBC "?" placeholders are positional, so the AddWithValue calls must
    ''' stay in the same order as the columns: DITTA, TIPOFILTRO, DB, TABELLA, CAMPO, VALORE.
    ''' </summary>
    Public Function InserisciFiltriLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByVal TipoFiltro As String, ByVal DB As String, ByVal Tabella As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        Try

            Dim SQL As String = "INSERT INTO dt_entilist_fil (INUSE,USERINUSE,PRGINUSE,PWPROGRAMMA,PWUTENTE,STATO,DITTA,CHIAVELISTA,TIPOFILTRO,DB,TABELLA,CAMPO,VALORE)"
            SQL &= " VALUES(0,'','','','','',?,"
            SQL &= ChiaveLista & ","
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?)"
            Dim dbCMD As New OdbcCommand(SQL, DBdata, DBdataTran)
            dbCMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            dbCMD.Parameters.AddWithValue("TIPOFILTRO", If(TipoFiltro, ""))
            dbCMD.Parameters.AddWithValue("DB", If(DB, ""))
            dbCMD.Parameters.AddWithValue("TABELLA", If(Tabella, ""))
            dbCMD.Parameters.AddWithValue("CAMPO", If(Campo, ""))
            dbCMD.Parameters.AddWithValue("VALORE", If(Valore, ""))
            If dbCMD.ExecuteNonQuery() <= 0 Then Throw New Exception("er_inseriscilistadi_filtri")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deleting zero rows is not a failure here, so a list without filters can safely be cleared
    ''' before filters are re-inserted.
    ''' </summary>
    Public Function EliminaFiltriLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Boolean
        Try
            Dim SQL As String = "DELETE FROM dt_entilist_fil WHERE CHIAVELISTA=" & ChiaveLista
            Dim dbCMD As New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim Righe As Integer = dbCMD.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Scans every active list, for all companies, and rebuilds each list's effective elements. The
    ''' element code is compared only against that result, so the stored columns are never parsed
    ''' here. This costs one calculation per list, on the same connection without a transaction.
    ''' </summary>
    Public Function RecuperaListeAppartenenza(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String) As ArrayList
        Try
            Dim Risultato As New ArrayList

            'Query per ottenere tutte le liste
            Dim SQL = "SELECT CHIAVE,ELEMENTIESCLUSI,ELEMENTIAGGIUNTI FROM dt_entilist WHERE (STATO='' OR STATO IS NULL)"
            Dim dbCMD As New OdbcCommand(SQL, DBdata)
            Dim dbDAP As New OdbcDataAdapter(dbCMD)
            Dim dt As New DataTable
            dbDAP.Fill(dt)

            For Each ListaRow As DataRow In dt.Rows

                'Ricavo gli elementi xché potrebbero essere anche delle liste di invio 
                Dim EleAppartenenzaVera As New ArrayList
                Dim PresenzaFiltri As Boolean = False
                ' PresenzaFiltri is reset for each list. True asks for excluded elements to be
                ' filtered out. If the calculation returns Nothing, Contains throws and the whole
                ' lookup returns Nothing.
                EleAppartenenzaVera = CalcolaArrayElementiDaListe(DBdata, ListaRow("CHIAVE"), PresenzaFiltri, True)


                If EleAppartenenzaVera.Contains(CodiceElemento) Then
                    ' The key is added as the raw column value, unlike
                    ' RecuperaListeAppartenenzaCalcolate, which adds strings.
                    Risultato.Add(ListaRow("CHIAVE"))
                End If
            Next

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "CalcoloEntiLista"

    ''' <summary>
    ''' Delegates with a Nothing transaction; the query then runs on the connection alone.
    ''' </summary>
    Public Function RecuperaListeAppartenenzaCalcolate(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String) As ArrayList
        Try
            Return RecuperaListeAppartenenzaCalcolate(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the precomputed memberships instead of recalculating them. Rows whose DITTA is empty
    ''' or NULL match every company. An empty CodiceElemento drops the ELEMENTO condition, so the
    ''' keys of all active rows come back.
    ''' </summary>
    Public Function RecuperaListeAppartenenzaCalcolate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef CodiceElemento As String) As ArrayList
        Try
            Dim Risultato As New ArrayList

            'Query per ottenere tutte le liste
            Dim SQL = "SELECT CHIAVE FROM dt_entilist_calc WHERE (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            If CodiceElemento <> "" Then SQL &= " AND ELEMENTO=?"
            Dim dbCMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCMD = New OdbcCommand(SQL, DBdata)
            Else
                dbCMD = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            dbCMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The ELEMENTO parameter is added only together with its placeholder, so the
            ' positional order DITTA then ELEMENTO always matches the SQL.
            If CodiceElemento <> "" Then dbCMD.Parameters.AddWithValue("ELEMENTO", CodiceElemento)
            Dim dbDAP As New OdbcDataAdapter(dbCMD)
            Dim dt As New DataTable
            dbDAP.Fill(dt)

            For Each ListaRow As DataRow In dt.Rows
                Risultato.Add(ListaRow("CHIAVE").ToString)
            Next

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Opens a short-lived connection with no transaction. The Finally block closes it after the
    ''' delegated result has been produced.
    ''' </summary>
    Public Function CalcolaArrayElementiDaListe(ByVal ListeDiInvio As String, ByRef PresenzaFiltri As Boolean, ByVal FiltraEleEsclusi As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Return CalcolaArrayElementiDaListe(DBdata, DBdataTran, ListeDiInvio, PresenzaFiltri, FiltraEleEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection and passes a Nothing transaction to the full overload.
    ''' </summary>
    Public Function CalcolaArrayElementiDaListe(ByRef DBdata As OdbcConnection, ByVal ListeDiInvio As String, ByRef PresenzaFiltri As Boolean, ByVal FiltraEleEsclusi As Boolean) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return CalcolaArrayElementiDaListe(DBdata, DBdataTran, ListeDiInvio, PresenzaFiltri, FiltraEleEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
