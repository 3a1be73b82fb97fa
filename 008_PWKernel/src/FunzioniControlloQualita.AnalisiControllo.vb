' Keeps quality-control data in ODBC tables: serial and lot rows in dt_lotti_sn, analysis
' definitions in an_coq_analisi, and record locks on dt_captco. Most operations come in pairs. A
' public overload opens a connection from Login.DBAziendaString, begins a transaction and calls
' the overload that takes an open connection and transaction, then commits or rolls back. The
' inner overload runs the SQL and signals failure by logging and returning False, -1 or Nothing
' instead of throwing. Statements are built by concatenation, with caller text passed through
' Utility.ValidateString, and Login session values fill the audit columns and the company filter.
Imports Siberix
Imports Siberix.Report
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniControlloQualita

#Region " Lotti S/N"

    ''' <summary>
    ''' Inserts one serial row on the caller's connection and transaction and returns its new key,
    ''' or -1 on any failure. Committing is left to the caller. The key is computed inside the
    ''' INSERT itself. For example, if the table holds keys 1 to 7, the new row gets 8, and the
    ''' follow-up SELECT then returns 8.
    ''' </summary>
    Public Function InserisciTestataSerialeLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Seriale As String, DataSeriale As Integer, TipoOrigine As FunzioniControlloQualita.TipoLotto, ChiaveOrigine As Integer, CodiceProdotto As String, ChiaveTestataLotto As Integer, StatoSeriale As FunzioniControlloQualita.StatoSeriale) As Integer
        Try
            Dim sql As String = ""
            Dim cmd As OdbcCommand = Nothing
            sql = "INSERT INTO dt_lotti_sn (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sql &= "CHIAVE,SERIALE,DATASERIALE,TIPOORIGINE,CHIAVEORIGINE,CODICEPRODOTTO,CHIAVETESTATALOTTO,STATOSERIALE)"
            ' USERINUSE is stamped with the session ID, and the key lookup after the insert
            ' depends on that stamp. INUSE is 0, while PRGINUSE and STATO are empty strings.
            sql &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The subquery, aliased NEWK, reads the maximum across the whole table, not only this
            ' company's rows. On an empty table COALESCE yields 1.
            sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_sn AS NEWK),"
            sql &= "'" & Utility.ValidateString(Seriale, MatchType.SQLString) & "',"
            sql &= DataSeriale & ","
            ' Both enums here are stored as their integer values, unlike the analysis table, which
            ' stores letter codes.
            sql &= CInt(TipoOrigine) & ","
            sql &= ChiaveOrigine & ","
            sql &= "'" & Utility.ValidateString(CodiceProdotto, MatchType.SQLString) & "',"
            sql &= ChiaveTestataLotto & ","
            sql &= CInt(StatoSeriale)
            sql &= ")"
            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            Dim righeInserite As Integer = cmd.ExecuteNonQuery()
            ' Any count other than exactly one row is turned into an exception, so the caller
            ' receives -1.
            If Not righeInserite = 1 Then Throw New Exception("er_dt_lotti_sn")
            Dim nuovaChiave As Integer = 0
            ' The new row took the table-wide maximum plus one, so inside this transaction it is
            ' also the highest key carrying this session ID.
            sql = "SELECT MAX(CHIAVE) FROM dt_lotti_sn WHERE USERINUSE='" & Login.SessionID & "'"
            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Appending "" turns a null scalar into an empty string. In that case the parse is
            ' skipped and 0 is returned.
            Dim valore As String = CStr(cmd.ExecuteScalar() & "")
            If valore <> "" Then nuovaChiave = Integer.Parse(valore)
            Return nuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 tells failure apart from the 0 returned when the lookup finds nothing.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload: it runs the state change in its own transaction and commits only when
    ''' the inner overload reports success. The inner overload also logs its own failures, so a
    ''' failure is logged twice.
    ''' </summary>
    Public Function AggiornaStatoSeriale(Chiave As Integer, Esito As FunzioniControlloQualita.StatoSeriale) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not AggiornaStatoSeriale(DBdata, DBdataTran, Chiave, Esito) Then Throw New Exception("er_AggiornaStatoSeriale_" & Chiave & " " & CInt(Esito))
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only if one was actually started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths, which skip the explicit Close after
            ' Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes Esito into STATOSERIALE of the row whose CHIAVE matches, through Utility.SetFlag. The
    ''' count that call returns must be exactly 1. Otherwise the method logs and returns False, and
    ''' the caller decides whether to roll back.
    ''' </summary>
    Public Function AggiornaStatoSeriale(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, Esito As FunzioniControlloQualita.StatoSeriale) As Boolean
        Try
            If Not Utility.SetFlag(DBData, DBDataTran, "dt_lotti_sn", Esito, "STATOSERIALE", New StringCollection From {"CHIAVE=" & Chiave}) = 1 Then Throw New Exception("er_AggiornaStatoSeriale_" & Chiave & " " & CInt(Esito))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Funzioni Private LottoMateriale"

#End Region

#Region " Analisi di controllo"

    ''' <summary>
    ''' Reads one analysis definition on a fresh connection without a transaction. The connection is
    ''' closed in Finally whether the read succeeds or fails.
    ''' </summary>
    Public Function RecuperaAnalisiControllo(CodiceAnalisi As String) As FunzioniControlloQualita.AnalisiControllo
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Passing a Nothing transaction makes the three-argument overload build a command
            ' without one.
            Return RecuperaAnalisiControllo(DBdata, DBdataTran, CodiceAnalisi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves that connection
    ''' open.
    ''' </summary>
    Public Function RecuperaAnalisiControllo(ByRef DBdata As OdbcConnection, CodiceAnalisi As String) As FunzioniControlloQualita.AnalisiControllo
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAnalisiControllo(DBdata, DBdataTran, CodiceAnalisi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters by the session company and the code. With no matching row it returns an empty
    ''' AnalisiControllo rather than Nothing. With several rows the last one read wins. It returns
    ''' Nothing if the query fails or if the row mapping fails.
    ''' </summary>
    Public Function RecuperaAnalisiControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceAnalisi As String) As FunzioniControlloQualita.AnalisiControllo
        Try
            Dim analisi As New FunzioniControlloQualita.AnalisiControllo
            Dim sql As String = "SELECT * FROM an_coq_analisi WHERE DITTA='" & Login.Azienda & "'"
            sql &= " AND CODICE='" & Utility.ValidateString(CodiceAnalisi & "", MatchType.SQLString) & "'"
            Dim cmd As OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with a pending local transaction to be
            ' enlisted in it. The transaction is therefore attached only when one was supplied.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata)
            Else
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim tabella As New DataTable
            adapter.Fill(tabella)
            ' The enumerator itself is handed to the mapping function, which reads whichever row
            ' is current at each MoveNext.
            Dim righe As IEnumerator = tabella.Rows.GetEnumerator()
            While righe.MoveNext()
                analisi = RiempiStrutturaAnalisiControllo(righe)
            End While
            Return analisi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert: it wraps the inner overload in its own transaction and rolls back if that
    ''' overload returns False.
    ''' </summary>
    Public Function InserisciAnalisiControllo(Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, TipoConfronto As FunzioniControlloQualita.TipoConfronto, UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, Note As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim esito As Boolean = InserisciAnalisiControllo(DBdata, DBdataTran, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note)
            If Not esito Then Throw New Exception("er_InserisciAnalisiControllo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one analysis definition on the caller's transaction. Unlike the update, it leaves
    ''' PWDATA unset and PWPROGRAMMA empty. An enum value outside the listed cases appends nothing,
    ''' so the value count no longer matches the column list, the statement fails and False is
    ''' returned.
    ''' </summary>
    Public Function InserisciAnalisiControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, TipoConfronto As FunzioniControlloQualita.TipoConfronto, UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, Note As String) As Boolean
        Try
            Dim sql As String = "INSERT INTO an_coq_analisi (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sql &= "CODICE,DESCRIZIONE,TIPOANALISI,TIPORILEVAZIONE,TIPOCONFRONTO,UM,NUMERODECIMALI,VALORIPREDEFINITI,LABORATORIO,STRUMENTO,LIVELLOANALISI,NOTE)"
            ' Only PWUTENTE and DITTA come from the session. INUSE is 0, and USERINUSE, PRGINUSE
            ' and STATO are empty.
            sql &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            sql &= "'" & Utility.ValidateString(Codice, MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(Descrizione, MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(TipoAnalisi, MatchType.SQLString) & "',"
            ' These letters (D, B, S, N, T) must stay identical to the ones
            ' RiempiStrutturaAnalisiControllo maps back when reading.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva
                    sql &= "'D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana
                    sql &= "'B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione
                    sql &= "'S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica
                    sql &= "'N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale
                    sql &= "'T',"
            End Select
            ' Comparison types are stored as '=', '>', '<' or 'C', the same codes the reader
            ' expects.
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale
                    sql &= "'=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore
                    sql &= "'>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore
                    sql &= "'<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra
                    sql &= "'C',"
            End Select
            ' Appending "" turns Nothing into an empty string before validation. Codice,
            ' Descrizione and TipoAnalisi are passed without it.
            sql &= "'" & Utility.ValidateString(UM & "", MatchType.SQLString) & "',"
            sql &= NumeroDecimali & ","
            sql &= "'" & Utility.ValidateString(ValoriPredefiniti & "", MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(Laboratorio & "", MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(Strumento & "", MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(LivelloAnalisi & "", MatchType.SQLString) & "',"
            sql &= "'" & Utility.ValidateString(Note & "", MatchType.SQLString) & "')"
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim righeInserite As Integer = cmd.ExecuteNonQuery()
            ' Exactly one inserted row counts as success. Anything else becomes an exception and a
            ' False result.
            If Not righeInserite = 1 Then Throw New Exception("er_AnalisiLaboratorio")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update: it uses its own transaction and commits only when the inner overload
    ''' changed exactly one row.
    ''' </summary>
    Public Function ModificaAnalisiControllo(Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, TipoConfronto As FunzioniControlloQualita.TipoConfronto, UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, Note As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim esito As Boolean = ModificaAnalisiControllo(DBdata, DBdataTran, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note)
            If Not esito Then Throw New Exception("er_ModificaAnalisiControllo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every descriptive column of one analysis and stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA from the session. If no row matches the company and code, the affected count is
    ''' 0 and the method returns False.
    ''' </summary>
    Public Function ModificaAnalisiControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, TipoConfronto As FunzioniControlloQualita.TipoConfronto, UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, Note As String) As Boolean
        Try
            Dim sql As String = "UPDATE an_coq_analisi"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE='" & Login.Utente & "',"
            sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.SQLString) & "',"
            sql &= " TIPOANALISI='" & Utility.ValidateString(TipoAnalisi, MatchType.SQLString) & "',"
            ' An enum value outside these cases adds no SET clause, so TIPORILEVAZIONE keeps its
            ' stored value. The same holds for TIPOCONFRONTO below.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva
                    sql &= " TIPORILEVAZIONE='D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana
                    sql &= " TIPORILEVAZIONE='B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione
                    sql &= " TIPORILEVAZIONE='S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica
                    sql &= " TIPORILEVAZIONE='N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale
                    sql &= " TIPORILEVAZIONE='T',"
            End Select
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale
                    sql &= " TIPOCONFRONTO='=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore
                    sql &= " TIPOCONFRONTO='>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore
                    sql &= " TIPOCONFRONTO='<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra
                    sql &= " TIPOCONFRONTO='C',"
            End Select
            sql &= " UM='" & Utility.ValidateString(UM & "", MatchType.SQLString) & "',"
            sql &= " NUMERODECIMALI=" & NumeroDecimali & ","
            sql &= " VALORIPREDEFINITI='" & Utility.ValidateString(ValoriPredefiniti & "", MatchType.SQLString) & "',"
            sql &= " LABORATORIO='" & Utility.ValidateString(Laboratorio & "", MatchType.SQLString) & "',"
            sql &= " STRUMENTO='" & Utility.ValidateString(Strumento & "", MatchType.SQLString) & "',"
            sql &= " LIVELLOANALISI='" & Utility.ValidateString(LivelloAnalisi & "", MatchType.SQLString) & "',"
            sql &= " NOTE='" & Utility.ValidateString(Note & "", MatchType.SQLString) & "'"
            ' The row is matched on the company and CODICE, and CODICE itself is never rewritten,
            ' so a code cannot be renamed through this method.
            sql &= " WHERE DITTA='" & Login.Azienda & "'"
            sql &= " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.SQLString) & "'"
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim righeModificate As Integer = cmd.ExecuteNonQuery()
            ' A count other than one, including zero for an unknown code, becomes an exception and
            ' a False result.
            If Not righeModificate = 1 Then Throw New Exception("er_ModificaAnalisiLaboratorio")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete: the deletion is committed only when exactly one row was removed.
    ''' Otherwise it is rolled back.
    ''' </summary>
    Public Function EliminaAnalisiControllo(CodiceAnalisi As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaAnalisiControllo(DBdata, DBdataTran, CodiceAnalisi) Then Throw New Exception("er_EliminaAnalisiControllo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the analysis whose CODICE matches, through Utility.DeleteRecord. The condition list
    ''' built here carries no DITTA filter. Success requires exactly one deleted row, so an unknown
    ''' code returns False.
    ''' </summary>
    Public Function EliminaAnalisiControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceAnalisi As String) As Boolean
        Try
            Dim condizioni As New StringCollection
            condizioni.Add("CODICE='" & Utility.ValidateString(CodiceAnalisi & "", MatchType.SQLString) & "'")
            Dim righeEliminate As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_coq_analisi", condizioni, True)
            If Not righeEliminate = 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region " Funzioni Private AnalisiControllo"

    ''' <summary>
    ''' Builds an AnalisiControllo from the row the enumerator currently points at. A stored letter
    ''' outside the cases leaves that enum at its default value. A null in any column read with CStr
    ''' or CInt throws, and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAnalisiControllo(RigheDati As IEnumerator) As FunzioniControlloQualita.AnalisiControllo
        Try
            Dim analisi As New FunzioniControlloQualita.AnalisiControllo
            analisi.Codice = CStr(RigheDati.Current("CODICE"))
            analisi.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))
            analisi.TipoAnalisi = CStr(RigheDati.Current("TIPOANALISI"))
            ' The column value is compared with the string literals, so only the exact letters
            ' written by the insert and update methods are recognised.
            Select Case RigheDati.Current("TIPORILEVAZIONE")
                Case "D"
                    analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Descrittiva
                Case "B"
                    analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Booleana
                Case "S"
                    analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Selezione
                Case "N"
                    analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Numerica
                Case "T"
                    analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Temporale
            End Select
            Select Case RigheDati.Current("TIPOCONFRONTO")
                Case "="
                    analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Uguale
                Case ">"
                    analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Maggiore
                Case "<"
                    analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Minore
                Case "C"
                    analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.CompresoTra
            End Select
            analisi.UM = CStr(RigheDati.Current("UM"))
            ' NUMERODECIMALI is converted with CInt, so a stored value that cannot be converted
            ' sends the method to its Catch and a Nothing result.
            analisi.NumeroDecimali = CInt(RigheDati.Current("NUMERODECIMALI"))
            analisi.ValoriPredefiniti = CStr(RigheDati.Current("VALORIPREDEFINITI"))
            analisi.Laboratorio = CStr(RigheDati.Current("LABORATORIO"))
            analisi.Strumento = CStr(RigheDati.Current("STRUMENTO"))
            analisi.LivelloAnalisi = CStr(RigheDati.Current("LIVELLOANALISI"))
            analisi.Note = CStr(RigheDati.Current("NOTE"))
            Return analisi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#End Region

#Region " Capitolati di controllo"

    ''' <summary>
    ''' Standalone lock: it takes the lock on the dt_captco row inside its own transaction and
    ''' commits it when the inner overload succeeds.
    ''' </summary>
    Public Function BloccaRecordCapitolatoControllo(ChiaveCapitolato As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not BloccaRecordCapitolatoControllo(DBdata, DBdataTran, ChiaveCapitolato) Then Throw New Exception("er_BloccaRecordCapitolatoControllo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Locks the dt_captco row whose CHIAVE matches. It first asks Utility.IsDBRecordLock whether
    ''' the row is already locked. If so, it returns True without calling Utility.DBRecordLock, so a
    ''' True result does not show which session holds the lock.
    ''' </summary>
    Public Function BloccaRecordCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCapitolato As Integer) As Boolean
        Try
            Dim condizioni As New StringCollection
            condizioni.Add("CHIAVE=" & ChiaveCapitolato)
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, condizioni, "dt_captco", True).isLock Then
                ' The literal texts "SessionID" and "GestioneControlloQualita" are passed as they
                ' stand. An exception is raised only when Utility.DBRecordLock reports failure.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_captco", condizioni, True, "SessionID", "GestioneControlloQualita", True) Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases locks through the overload that takes a connection and transaction, committing when
    ''' it succeeds. SessionID defaults to the literal text "SessionID", the same text that
    ''' BloccaRecordCapitolatoControllo passes when locking. SbloccaInteroLogin is forwarded
    ''' unchanged.
    ''' </summary>
    Public Function SbloccaRecordCapitolatoControllo(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not SbloccaRecordCapitolatoControllo(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordCapitolatoControllo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#Region " Funzioni Private CapitolatoControllo"

#End Region

#End Region

#Region " Autocontrolli"
#Region " Funzioni Private AutocontrolloProduzione"

#End Region

#End Region

#Region " Reso Materiale"


#End Region

End Class
