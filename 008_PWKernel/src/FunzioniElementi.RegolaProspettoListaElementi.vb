' Reads and writes prospect rules (table an_enti_regprospe) and element lists (table dt_entilist)
' over ODBC for the company in Login.Azienda. Most operations come in two layers. A wrapper opens
' its own connection from Login.DBAziendaString, and for writes starts a transaction. It then
' hands off to an overload that works on the caller's connection and optional transaction. On
' success the wrapper commits and closes; on failure it rolls back. Every method catches its own
' exceptions, logs them through Utility.LogRecord and returns Nothing, False or 0 instead of
' rethrowing. For that reason an inner False is turned back into an exception so the wrapper rolls
' back. Rule enums are stored as one-character codes, and the read and write paths must use the
' same codes.
Imports TelnoVan
Imports System.Data.Odbc


Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Copies the DataRow the enumerator is on into a RegolaProspetto, so the caller must already
    ''' have called MoveNext. A code that matches no Case leaves that field unassigned. Any
    ''' conversion error, such as DBNull in a typed field, makes the whole row come back as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRegolaProspetto(ByVal RigheDati As System.Collections.IEnumerator) As RegolaProspetto
        Try
            Dim cc As RegolaProspetto = Nothing

            cc.Inuse = RigheDati.Current("INUSE")   ' indica la riga in modifica
            cc.UserInuse = RigheDati.Current("USERINUSE")   ' indica l'utente che utilizza la riga
            cc.PrgInuse = RigheDati.Current("PRGINUSE")     ' indica il programma con il quale è
            'bloccata la riga
            cc.PWData = RigheDati.Current("PWDATA")
            cc.PWUtente = RigheDati.Current("PWUTENTE")
            cc.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            cc.Stato = RigheDati.Current("STATO")

            cc.Chiave = RigheDati.Current("CHIAVE")
            cc.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            ' These letters must match what InserisciRegola and ModificaRegola write: 'O' is
            ' TotaleInOrdine and 'D' is DataConsegna.
            Select Case RigheDati.Current("TIPOCONTROLLO")
                Case "O"
                    cc.TipoControllo = TipoControllo.TotaleInOrdine
                Case "D"
                    cc.TipoControllo = TipoControllo.DataConsegna
            End Select

            Select Case RigheDati.Current("TIPOCONFRONTO")
                Case "0"
                    cc.TipoConfronto = TipoConfronto.Minore
                Case "1"
                    cc.TipoConfronto = TipoConfronto.Maggiore
            End Select

            cc.ValoreConfronto = RigheDati.Current("VALORECONFRONTO")
            cc.DataConsegna = RigheDati.Current("DATACONSEGNA")

            Select Case RigheDati.Current("COMPORTAMENTO")
                Case "X"
                    cc.Comportamento = Comportamento.NonSpedire
                Case "N"
                    cc.Comportamento = Comportamento.Nota
            End Select

            cc.Nota = RigheDati.Current("NOTA")
            ' Boolean.Parse ignores case, so it reads back the lowercase 'true' or 'false' that
            ' the writers store. Any other text throws, and the row yields Nothing.
            cc.Attiva = Boolean.Parse(RigheDati.Current("ATTIVA"))

            Return cc
        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is assigned to the function name, and Exit Try moves on to Finally, so the
    ''' connection is closed on both the success and the error path.
    ''' </summary>
    Public Function PrelevaRegolaProspetto(ByVal Chiave As Integer) As RegolaProspetto
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing Nothing as the transaction makes the inner overload create its command
            ' without one.
            PrelevaRegolaProspetto = PrelevaRegolaProspetto(DBData, Nothing, Chiave)

            DBData.Close()

            Exit Try

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        Finally
            ' The State check skips a second Close after the normal close. It still closes the
            ' connection when Open or the query failed part way.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For a caller that already holds an open connection and has no transaction. It neither opens
    ''' nor closes the connection.
    ''' </summary>
    Public Function PrelevaRegolaProspetto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RegolaProspetto
        Try
            Return PrelevaRegolaProspetto(DBdata, Nothing, Chiave)

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the rule with the given CHIAVE for the current company. Passing a transaction lets
    ''' the read see rows changed but not yet committed in that transaction.
    ''' </summary>
    Public Function PrelevaRegolaProspetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As RegolaProspetto

        Try
            Dim SelectRegola As RegolaProspetto
            Dim sSQL As String
            Dim DataCmd As Odbc.OdbcCommand

            SelectRegola = Nothing

            sSQL = "SELECT * FROM an_enti_regprospe WHERE DITTA=?"
            ' The integer key is turned into text and quoted in the SQL, while DITTA goes through
            ' the ? placeholder.
            sSQL = sSQL + " AND CHIAVE='" & Utility.ValidateString(Chiave & "", TelnoVan.TelnoVan.MatchType.Generic_Text) & "' "

            If (DBdataTran Is Nothing) Then
                DataCmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                DataCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, so the "@Ditta" name has no effect; only the
            ' order of AddWithValue calls counts.
            DataCmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")

            Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(DataCmd)
            Dim tabReg As New DataTable

            DataAdapter.Fill(tabReg)

            ' If several rows match, each overwrites the previous one and the last row wins. With
            ' no rows the result stays Nothing.
            If tabReg.Rows.Count > 0 Then
                Dim RigheDati As System.Collections.IEnumerator = tabReg.Rows.GetEnumerator()
                While RigheDati.MoveNext()
                    SelectRegola = RiempiStrutturaRegolaProspetto(RigheDati)
                End While
            End If
            Return SelectRegola

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            ' A second log entry records which operation failed and in which application, next to
            ' the exception itself.
            Utility.LogRecord("PrelevaRegolaProspetto", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Errors, "PWNET")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the connection-and-transaction overload inside a new transaction and commits only if it
    ''' returns True. The Catch has no Return, so on failure the function ends and yields Boolean's
    ''' default, False.
    ''' </summary>
    Public Function InserisciRegola(ByVal CodiceElemento As String, ByVal TipoControllo As TipoControllo, ByVal TipoConfronto As TipoConfronto, ByVal ValoreConfronto As Decimal, ByVal DataConsegna As Integer, ByVal Comportamento As Comportamento, ByVal Nota As String, ByVal Attiva As Boolean) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciRegola(DBdata, DBdataTran, CodiceElemento, TipoControllo, TipoConfronto, ValoreConfronto, DataConsegna, Comportamento, Nota, Attiva) Then
                ' The inner overload reports failure as False rather than throwing, so this Throw
                ' is what reaches the Catch and triggers the rollback.
                Throw New Exception("er_InserisciRegola")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch exc As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(exc, Login.Utente)

        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds one INSERT and runs it on the caller's connection and transaction. Committing is left
    ''' to the caller.
    ''' </summary>
    Public Function InserisciRegola(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoControllo As TipoControllo, ByVal TipoConfronto As TipoConfronto, ByVal ValoreConfronto As Decimal, ByVal DataConsegna As Integer, ByVal Comportamento As Comportamento, ByVal Nota As String, ByVal Attiva As Boolean) As Boolean
        Try
            Dim sSQL As String

            sSQL = "INSERT INTO an_enti_regprospe (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            sSQL = sSQL & "CODICEELEMENTO,TIPOCONTROLLO,TIPOCONFRONTO,VALORECONFRONTO,DATACONSEGNA,COMPORTAMENTO,NOTA,ATTIVA) "

            ' The lock columns start empty and PWDATA takes the server time. The two ?
            ' placeholders are PWUTENTE and PWPROGRAMMA, bound in that order further down.
            sSQL = sSQL & "" &
                "VALUES(0,'','',CURRENT_TIMESTAMP,?,?," &
                "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Generic_Text) & "'," &
                "''," &
                "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_enti_regprospe AS NEWK)," &
                "'" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.Generic_Text) & "',"

            ' Each Select must add exactly one value. An enum value with no matching Case leaves
            ' the list shorter than the 17 columns, and the statement then fails.
            Select Case TipoControllo
                Case TipoControllo.TotaleInOrdine
                    sSQL = sSQL & "'O',"
                Case TipoControllo.DataConsegna
                    sSQL = sSQL & "'D',"
            End Select

            Select Case TipoConfronto
                Case TipoConfronto.Minore
                    sSQL = sSQL & "'0',"
                Case TipoConfronto.Maggiore
                    sSQL = sSQL & "'1',"
            End Select

            ' Math.Round on a Decimal rounds half to even, so 12.345 becomes 12.34 and 12.355
            ' becomes 12.36. Under a comma-decimal culture 12.34 prints as "12,34", and Replace
            ' turns it into "12.34" for SQL.
            sSQL = sSQL & Math.Round(ValoreConfronto, 2).ToString.Replace(",", ".") & ","
            sSQL = sSQL & DataConsegna & ","

            Select Case Comportamento
                Case Comportamento.NonSpedire
                    sSQL = sSQL & "'X',"
                Case Comportamento.Nota
                    sSQL = sSQL & "'N',"
            End Select

            sSQL = sSQL & "'" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.Generic_Text) & "',"
            ' Boolean.ToString gives "True" or "False", which is stored lowercased as 'true' or
            ' 'false'.
            sSQL = sSQL & "'" & Attiva.ToString.ToLower & "'"

            sSQL = sSQL & ")"

            Dim DTcmd As New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            DTcmd.Parameters.AddWithValue("@PWUtente", Login.Utente & "")
            DTcmd.Parameters.AddWithValue("@PWProgramma", Login.ApplicazioneDelTab & "")
            Dim iRet As Integer = DTcmd.ExecuteNonQuery

            ' Anything other than exactly one inserted row counts as failure and returns False.
            If iRet <> 1 Then
                Throw New Exception("er_InserisciRegola")
            End If

            Return True
        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same commit and rollback pattern as InserisciRegola. CODICEELEMENTO is not among the
    ''' parameters, so an update cannot change it.
    ''' </summary>
    Public Function ModificaRegola(ByVal Chiave As Integer, ByVal TipoControllo As TipoControllo, ByVal TipoConfronto As TipoConfronto, ByVal ValoreConfronto As Decimal, ByVal DataConsegna As Integer, ByVal Comportamento As Comportamento, ByVal Nota As String, ByVal Attiva As Boolean) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaRegola(DBdata, DBdataTran, Chiave, TipoControllo, TipoConfronto, ValoreConfronto, DataConsegna, Comportamento, Nota, Attiva) Then
                Throw New Exception("er_ModificaRegola")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch exc As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(exc, Login.Utente)

        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the control fields, the note and the active flag of the rule with this CHIAVE. Only
    ''' PWUTENTE is bound as a ? parameter. PWPROGRAMMA and the lock columns are left as they are.
    ''' </summary>
    Public Function ModificaRegola(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal TipoControllo As TipoControllo, ByVal TipoConfronto As TipoConfronto, ByVal ValoreConfronto As Decimal, ByVal DataConsegna As Integer, ByVal Comportamento As Comportamento, ByVal Nota As String, ByVal Attiva As Boolean) As Boolean
        Try
            Dim sSQL As String

            sSQL = "UPDATE an_enti_regprospe "
            sSQL = sSQL & "SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?,"

            Select Case TipoControllo
                Case TipoControllo.TotaleInOrdine
                    sSQL = sSQL & "TIPOCONTROLLO='O',"
                Case TipoControllo.DataConsegna
                    sSQL = sSQL & "TIPOCONTROLLO='D',"
            End Select

            Select Case TipoConfronto
                Case TipoConfronto.Minore
                    sSQL = sSQL & "TIPOCONFRONTO='0',"
                Case TipoConfronto.Maggiore
                    sSQL = sSQL & "TIPOCONFRONTO='1',"
            End Select

            ' Uses the same rounding and comma-to-dot conversion as the insert, so both paths
            ' store the same value text.
            sSQL = sSQL & "VALORECONFRONTO = " & Math.Round(ValoreConfronto, 2).ToString.Replace(",", ".") & ","
            sSQL = sSQL & "DATACONSEGNA = " & DataConsegna & ","

            Select Case Comportamento
                Case Comportamento.NonSpedire
                    sSQL = sSQL & "COMPORTAMENTO='X',"
                Case Comportamento.Nota
                    sSQL = sSQL & "COMPORTAMENTO='N',"
            End Select

            sSQL = sSQL & "NOTA = '" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.Generic_Text) & "',"
            sSQL = sSQL & "ATTIVA='" & Attiva.ToString.ToLower & "'"

            ' The row is matched on CHIAVE alone, without DITTA, which fits InserisciRegola
            ' allocating keys over the whole table.
            sSQL = sSQL & " WHERE CHIAVE=" & Chiave

            Dim DTcmd As New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            DTcmd.Parameters.AddWithValue("@PWUtente", Login.Utente & "")

            Dim iRet As Integer = DTcmd.ExecuteNonQuery
            ' An unknown key updates zero rows and returns False, so the wrapper rolls back.
            If iRet <> 1 Then
                Throw New Exception("er_ModificaRegola")
            End If

            Return True

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the delete in its own transaction and puts the key in the logged error message.
    ''' </summary>
    Public Function EliminaRegola(ByVal Chiave As Integer)
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRegola(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaRegola_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch exc As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(exc, Login.Utente)

            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes the DITTA and CHIAVE conditions to Utility.DeleteRecord. A returned count of zero or
    ''' less counts as failure.
    ''' </summary>
    Public Function EliminaRegola(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer)
        Try
            Dim Condizione As New Collections.Specialized.StringCollection()

            Condizione.Add("DITTA='" & Login.Azienda & "'")
            Condizione.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_regprospe", Condizione, True) <= 0 Then
                Throw New Exception("er_EliminaRegola")
            End If

            Return True
        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies the current row into a ListaElementi. The added and excluded elements are
    ''' comma-separated code lists kept as text.
    ''' </summary>
    Private Function RiempiStrutturaListaElementi(ByVal RigheDati As System.Collections.IEnumerator) As ListaElementi
        Try

            Dim cc As New ListaElementi
            cc.Chiave = RigheDati.Current("CHIAVE")
            cc.Descrizione = RigheDati.Current("DESCRIZIONE")
            cc.ElementiAggiunti = RigheDati.Current("ELEMENTIAGGIUNTI")
            cc.ElementiEsclusi = RigheDati.Current("ELEMENTIESCLUSI")

            Return cc

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads with no transaction and always closes the connection in
    ''' Finally.
    ''' </summary>
    Public Function RecuperaListaElementi(ByVal chiave As Integer) As ListaElementi
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaElementi = RecuperaListaElementi(DBData, Nothing, chiave)

            DBData.Close()

            Exit Try

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For a caller that already has an open connection. It passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaElementi(ByRef DBdata As Odbc.OdbcConnection, ByVal chiave As Integer) As ListaElementi
        Try
            Return RecuperaListaElementi(DBdata, Nothing, chiave)

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaElementi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal chiave As Integer) As ListaElementi
        Try
            Dim sSQL As String
            Dim DataCmd As Odbc.OdbcCommand
            Dim SelectListaElementi As ListaElementi = Nothing

            ' Lists are selected by CHIAVE only, with no DITTA condition.
            sSQL = "SELECT * FROM dt_entilist WHERE CHIAVE=" & chiave

            If (DBdataTran Is Nothing) Then
                DataCmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                DataCmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(DataCmd)

            Dim tabReg As New DataTable
            DataAdapter.Fill(tabReg)

            ' With no rows the loop never runs and Nothing is returned. If several rows match, the
            ' last one wins.
            Dim RigheDati As System.Collections.IEnumerator = tabReg.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                SelectListaElementi = RiempiStrutturaListaElementi(RigheDati)
            End While
            Return SelectListaElementi

        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a list with the given description and no elements, and returns its new key. A return
    ''' of 0 means failure.
    ''' </summary>
    Public Function InserisciLista(ByVal Descrizione As String) As Integer

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim sSQL As String

            sSQL = "INSERT INTO dt_entilist (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,STATO,DITTA,DESCRIZIONE,ELEMENTIAGGIUNTI,ELEMENTIESCLUSI)"
            ' Both element columns start as empty strings. DITTA and DESCRIZIONE are the two ?
            ' placeholders, bound in order.
            sSQL = sSQL + " VALUES(0,'','','','','',?,?,'','')"

            Dim DTCmd As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            DTCmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            DTCmd.Parameters.AddWithValue("@Descrizione", Descrizione & "")

            If DTCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_inseriscilistadi")
            End If

            ' The new list's key is the CHIAVE this connection generated for the INSERT, so a
            ' list that another user adds meanwhile is not read.
            sSQL = "SELECT LAST_INSERT_ID()"
            DTCmd = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)

            Dim Chiave As Integer = DTCmd.ExecuteScalar()

            ' A key of zero or less is rejected, which keeps 0 free to mean failure to callers.
            If Chiave <= 0 Then
                Throw New Exception("er_inseriscilistadi")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return Chiave

        Catch exc As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(exc, Login.Utente)

            Return 0
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function EliminaDaLista(ByVal ChiaveLista As Integer, ByVal CodiceEntita As String) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaDaLista(DBdata, DBdataTran, ChiaveLista, CodiceEntita) Then
                Throw New Exception("er_EliminaDaLista_" & ChiaveLista & "_" & CodiceEntita)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch exc As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(exc, Login.Utente)

            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes a code from a list. If the code is among the added elements it is taken out of them;
    ''' otherwise it is appended to the excluded elements.
    ''' </summary>
    Public Function EliminaDaLista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveLista As Integer, ByVal CodiceEntita As String) As Boolean
        Try
            Dim sSQL As String
            Dim DTCmd As System.Data.Odbc.OdbcCommand

            'verifico che l'elemento da eliminare non sia stato precedentemente aggiunto: se lo è lo elimino dalla lista 
            'degli aggiunti altrimenti lo metto nella lista degli esclusi
            sSQL = "SELECT ELEMENTIAGGIUNTI FROM  dt_entilist WHERE CHIAVE=" & ChiaveLista & " AND CONCAT(',',ELEMENTIAGGIUNTI,',')" & " LIKE CONCAT('%,',?,',%')"
            ' Wrapping both the stored text and the code in commas makes the match work on whole
            ' items. For code 12, "5,112" becomes ",5,112," and does not contain ",12,", but
            ' "5,12" does.
            DTCmd = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            DTCmd.Parameters.AddWithValue("@CodiceEntita", CodiceEntita & "")
            ' When no row matches, ExecuteScalar returns Nothing, and in VB Nothing <> "" is
            ' False, so the code goes to the exclusion branch. That also happens when the list key
            ' does not exist, and the UPDATE then changes no row.
            Dim Elenco As String = DTCmd.ExecuteScalar()

            If Elenco <> "" Then
                ' Removal is by list item. With code 12, "5,12,7" becomes "5,7" and "12,5"
                ' becomes "5".
                Elenco = ("," & Elenco & ",").Replace("," & CodiceEntita & ",", ",").Trim(","c)
                ' A single pass collapses doubled commas left by empty items, so "5,,7" becomes
                ' "5,7". A run such as ",,," only shrinks to ",,".
                Elenco = Elenco.Replace(",,", ",")
                sSQL = "UPDATE dt_entilist SET  ELEMENTIAGGIUNTI =? WHERE CHIAVE=" & ChiaveLista
                DTCmd = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                DTCmd.Parameters.AddWithValue("@Elenco", Elenco)
                DTCmd.ExecuteNonQuery()
            Else
                ' The code is appended after a comma with no duplicate check. Starting from '' the
                ' result is ",12", "3" becomes "3,12", and excluding 12 twice gives "3,12,12".
                sSQL = "UPDATE dt_entilist SET  ELEMENTIESCLUSI = CONCAT(ELEMENTIESCLUSI,',',?) WHERE CHIAVE=" & ChiaveLista
                DTCmd = New System.Data.Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                DTCmd.Parameters.AddWithValue("@CodiceEntita", CodiceEntita & "")
                DTCmd.ExecuteNonQuery()
            End If

            ' Returns True whether or not any row was updated, so a missing list key does not
            ' count as failure.
            Return True
        Catch exc As Exception
            Utility.LogRecord(exc, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the connection-and-transaction overload of AggiungiALista in a new transaction. It
    ''' commits on True and rolls back, logging the list key and code, on False or on an exception.
    ''' </summary>
    Public Function AggiungiALista(ByVal ChiaveLista As Integer, ByVal CodiceEntita As String) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AggiungiALista(DBdata, DBdataTran, ChiaveLista, CodiceEntita) Then
                Throw New Exception("er_AggiungiALista_" & ChiaveLista & "_" & CodiceEntita)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch exc As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(exc, Login.Utente)

            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
