' Looks up Enasarco rows and manages the order delivery date settings kept in pw_setdtconsord, as
' part of the shared FunzioniAnagrafiche class. Most operations come in three overloads: one opens
' its own connection from Login.DBAziendaString (and, for writes, its own transaction that it
' commits or rolls back), one takes an open connection, and one also takes a transaction. The
' first two delegate to the third, which builds and runs the SQL. Each method catches its errors,
' logs them through Utility.LogRecord with the current user, and returns Nothing, False or -1, so
' callers must check the return value instead of expecting exceptions.
Imports System.Web
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region " Enasarco "
    ''' <summary>
    ''' Ritorna la struttura di una singola riga di enasarco
    ''' serve a popolare le strutture di questo file
    ''' </summary>
    ''' <param name="DBdata">Tabella contenente Enasarco</param>
    ''' <returns>una struttura Enasarco</returns>
    Public Function RecuperaEnasarcoDaCodice(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Enasarco
        Try
            ' Passing Nothing for the transaction makes the worker build a command bound only to
            ' the connection.
            Return RecuperaEnasarcoDaCodice(DBdata, Nothing, Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' The worker already catches its own errors, so this path is reached only if the call
            ' itself fails; Nothing here means error, not "not found".
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la struttura di una singola riga di enasarco
    ''' serve a popolare le strutture di questo file
    ''' </summary>
    ''' <param name="DBdata">Tabella contenente Enasarco</param>
    ''' <returns>una struttura Enasarco</returns>
    Public Function RecuperaEnasarcoDaCodice(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Codice As String) As Enasarco
        Try
            ' The result starts as a new, empty Enasarco, so a code with no matching row yields an
            ' empty structure rather than Nothing; only an error returns Nothing.
            Dim Enasarco As New Enasarco
            Dim Sql As String

            ' Rows with a NULL or empty DITTA are shared by every company, while the rest match
            ' only the company in Login.Azienda.
            Sql = "SELECT * FROM an_enasarco WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Sql &= " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.Specific) & "'"

            Dim Comando As Odbc.OdbcCommand = Nothing
            ' A command run on a connection with an open transaction must be enlisted in it, so
            ' the transaction is attached only when one was passed.
            If DBTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBTran)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            End If

            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim DTdata As New DataTable

            Adattatore.Fill(DTdata)

            ' The filled table is read through a data reader because RiempiStrutturaEnasarco maps
            ' the row from an IDataReader.
            Dim RigheDati As IDataReader = DTdata.CreateDataReader()
            ' If several rows match, for example a shared row and a company row with the same
            ' code, each one overwrites the previous result and the last row read is returned.
            While RigheDati.Read
                Enasarco = RiempiStrutturaEnasarco(RigheDati)
            End While
            RigheDati.Close()

            ' Reaching this line with no rows read returns the empty structure created at the
            ' start.
            Return Enasarco
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la struttura di una singola riga di enasarco
    ''' serve a popolare le strutture di questo file
    ''' </summary>
    ''' <returns>una struttura Enasarco</returns>
    Public Function RecuperaEnasarcoDaPercentualeCausalePag(ByVal Percentuale As Decimal, ByVal CausalePag As String) As Enasarco
        Dim Enasarco As Enasarco
        ' The connection is created outside Try so that Finally can close it when Open or the
        ' lookup fails before the explicit Close.
        Dim dbdata As New Odbc.OdbcConnection
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()

            Enasarco = RecuperaEnasarcoDaPercentualeCausalePag(dbdata, Nothing, Percentuale, CausalePag)

            dbdata.Close()

            Return Enasarco
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            ' On success the connection is already closed, so this only acts on the error path.
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la struttura di una singola riga di enasarco
    ''' serve a popolare le strutture di questo file
    ''' </summary>
    ''' <param name="DBdata">Tabella contenente Enasarco</param>
    ''' <returns>una struttura Enasarco</returns>
    Public Function RecuperaEnasarcoDaPercentualeCausalePag(ByRef DBdata As Odbc.OdbcConnection, ByVal Percentuale As Decimal, ByVal CausalePag As String) As Enasarco
        Try
            ' Same lookup on the caller's connection, with no transaction.
            Return RecuperaEnasarcoDaPercentualeCausalePag(DBdata, Nothing, Percentuale, CausalePag)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura di una singola riga di enasarco
    ''' serve a popolare le strutture di questo file
    ''' </summary>
    ''' <param name="DBdata">Tabella contenente Enasarco</param>
    ''' <returns>una struttura Enasarco</returns>
    Public Function RecuperaEnasarcoDaPercentualeCausalePag(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Percentuale As Decimal, ByVal CausalePag As String) As Enasarco
        Try
            Dim Enasarco As New Enasarco
            Dim Sql As String

            Sql = "SELECT * FROM an_enasarco WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The percentage is rounded to six decimals and any comma is swapped for a dot, so the
            ' literal is a valid SQL number under a culture with a comma separator; for example
            ' 4.1234567 rounds to 4.123457, prints as "4,123457" under an Italian culture and is
            ' sent as 4.123457.
            Sql &= " AND PERCENTUALE=" & System.Math.Round(Percentuale, 6).ToString.Replace(",", ".")
            ' The payment reason is trimmed before the comparison, so " 01 " looks for '01', and a
            ' Nothing value becomes an empty string through the & "" concatenation.
            Sql &= " AND  CAUSALEPAG='" & Utility.ValidateString((CausalePag & "").Trim, MatchType.Specific) & "'"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBTran)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim DTdata As New DataTable

            Adattatore.Fill(DTdata)

            Dim RigheDati As IDataReader = DTdata.CreateDataReader()
            ' As in the lookup by code, the last matching row wins and no match returns an empty
            ' structure.
            While RigheDati.Read
                Enasarco = RiempiStrutturaEnasarco(RigheDati)
            End While
            RigheDati.Close()

            Return Enasarco
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region "DataConsegnaOrdini"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a DataConsegnaOrdini, reading each
    ''' column late-bound through Current, so the caller must have called MoveNext first. CInt and
    ''' CStr cannot convert DBNull, so a NULL in any mapped column makes the method log and return
    ''' Nothing for the whole row.
    ''' </summary>
    Private Function RiempiStrutturaDataConsegnaOrdini(RigheDati As System.Collections.IEnumerator) As DataConsegnaOrdini
        Dim DataConsegnaOrdini As DataConsegnaOrdini
        Try
            DataConsegnaOrdini = New DataConsegnaOrdini

            DataConsegnaOrdini.Chiave = CInt(RigheDati.Current("CHIAVE"))
            DataConsegnaOrdini.NomeTabella = CStr(RigheDati.Current("NOMETABELLA"))
            DataConsegnaOrdini.Ordine = CInt(RigheDati.Current("ORDINE"))
            DataConsegnaOrdini.Formula = CStr(RigheDati.Current("FORMULA"))
            DataConsegnaOrdini.GGDAAGG = CInt(RigheDati.Current("GGDAAGG"))
            DataConsegnaOrdini.FiltroCategProd = CStr(RigheDati.Current("FILTROCATEGPROD"))
            DataConsegnaOrdini.AlertProdMaga = CStr(RigheDati.Current("ALERTPRODMAGA"))
            DataConsegnaOrdini.CheckDispComp = CStr(RigheDati.Current("CHECKDISPCOMP"))
            ' The stored integer is cast to TipoCalcoloPrimaDisponibilita without checking that it
            ' is a defined member of the enum.
            DataConsegnaOrdini.TipoCalcDisp = CType(CInt(RigheDati.Current("CALCDISPONIBILITA")), FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita)
            ' CBool turns any non-zero stored value into True; the write methods store this flag
            ' as an integer produced by Utility.Convert_BooleanToInt.
            DataConsegnaOrdini.ControllaQta = CBool(RigheDati.Current("CONTROLLAQTA"))
            DataConsegnaOrdini.DataInizioDef = CInt(RigheDati.Current("DATAINIZIODEFAULT"))

            Return DataConsegnaOrdini
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single read; no transaction is used.
    ''' </summary>
    Public Function RecuperaDataConsegnaOrdini(ByVal Chiave As Integer) As DataConsegnaOrdini
        Dim DBData As New Odbc.OdbcConnection
        Try
            Dim DataConsegnaOrdini As DataConsegnaOrdini

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DataConsegnaOrdini = RecuperaDataConsegnaOrdini(DBData, Nothing, Chiave)

            DBData.Close()

            Return DataConsegnaOrdini
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As DataConsegnaOrdini
        Try
            Return RecuperaDataConsegnaOrdini(DBdata, Nothing, Chiave)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up by key only: unlike the Enasarco queries there is no DITTA filter, so any company's
    ''' row with this key is returned.
    ''' </summary>
    Public Function RecuperaDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As DataConsegnaOrdini
        Try
            ' Chiave is an Integer, so the concatenation always produces a plain numeric literal.
            Dim Sql As String = "SELECT * FROM pw_setdtconsord WHERE CHIAVE =" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Dim DTdata As New DataTable

            Adattatore.Fill(DTdata)
            Dim DataConsegnaOrdini As DataConsegnaOrdini
            ' Starting from Nothing means a missing key returns Nothing, the same value returned
            ' on error, so callers cannot tell the two cases apart.
            DataConsegnaOrdini = Nothing
            Dim RigheDati As System.Collections.IEnumerator = DTdata.Rows.GetEnumerator
            ' MoveNext must run before the mapper reads Current; with one row per key the loop
            ' body runs once.
            While RigheDati.MoveNext
                DataConsegnaOrdini = RiempiStrutturaDataConsegnaOrdini(RigheDati)
            End While
            Return DataConsegnaOrdini
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one settings row in its own transaction and returns the new key, or -1 if anything
    ''' fails.
    ''' </summary>
    Public Function InserisciDataConsegnaOrdini(ByVal NomeTabella As String,
                                                ByVal Ordine As Integer,
                                                ByVal Formula As String,
                                                ByVal GGDAAGG As Integer,
                                                ByVal FiltroCategProd As String,
                                                ByVal AlertProdMaga As String,
                                                ByVal CheckDispComp As String,
                                                ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                                ByVal ControllaQta As Boolean,
                                                ByVal DtInizioDef As Integer) As Integer

        Dim DBData As New Odbc.OdbcConnection
        ' Tran stays Nothing until BeginTransaction succeeds, which the rollback below relies on.
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Try
            Dim Inseriti As Integer

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Tran = DBData.BeginTransaction()
            Inseriti = InserisciDataConsegnaOrdini(DBData, Tran, NomeTabella, Ordine, Formula, GGDAAGG, FiltroCategProd, AlertProdMaga, CheckDispComp, TipoCalcDisp, ControllaQta, DtInizioDef)

            ' The worker reports failure by returning -1 instead of throwing, so this check turns
            ' that into an exception that reaches the rollback.
            If Inseriti <= 0 Then Throw New Exception("er_InserisciDataConsegnaOrdini")
            Tran.Commit()
            DBData.Close()

            Return Inseriti
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' If Open or BeginTransaction failed there is no transaction to undo, so the rollback
            ' runs only once Tran exists.
            If Tran IsNot Nothing Then Tran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts on the caller's connection with Nothing as the transaction, so nothing here can be
    ''' rolled back if a later step fails.
    ''' </summary>
    Public Function InserisciDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection,
                                                ByVal NomeTabella As String,
                                                ByVal Ordine As Integer,
                                                ByVal Formula As String,
                                                ByVal GGDAAGG As Integer,
                                                ByVal FiltroCategProd As String,
                                                ByVal AlertProdMaga As String,
                                                ByVal CheckDispComp As String,
                                                ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                                ByVal ControllaQta As Boolean,
                                                ByVal DtInizioDef As Integer) As Integer
        Try
            Return InserisciDataConsegnaOrdini(DBdata, Nothing, NomeTabella, Ordine, Formula, GGDAAGG, FiltroCategProd, AlertProdMaga, CheckDispComp, TipoCalcDisp, ControllaQta, DtInizioDef)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function InserisciDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection,
                                                ByRef DBdataTran As Odbc.OdbcTransaction,
                                                ByVal NomeTabella As String,
                                                ByVal Ordine As Integer,
                                                ByVal Formula As String,
                                                ByVal GGDAAGG As Integer,
                                                ByVal FiltroCategProd As String,
                                                ByVal AlertProdMaga As String,
                                                ByVal CheckDispComp As String,
                                                ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                                ByVal ControllaQta As Boolean,
                                                ByVal DtInizioDef As Integer) As Integer

        ' This value is returned when the read-back below finds no key.
        Dim IDRegistrazione As Integer = 1
        Try
            ' Inserts are refused without a valid license; the exception is logged and -1 is
            ' returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Sql As String
            Dim cmd As Odbc.OdbcCommand

            Sql = "INSERT INTO pw_setdtconsord (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, NOMETABELLA, ORDINE, FORMULA, GGDAAGG, FILTROCATEGPROD, ALERTPRODMAGA, CHECKDISPCOMP, CALCDISPONIBILITA, CONTROLLAQTA, DATAINIZIODEFAULT) VALUES"
            ' INUSE starts at 0, USERINUSE receives the session ID (used below to find the row
            ' again), PWDATA, PWUTENTE and PWPROGRAMMA record the time, user and program, DITTA is
            ' the current company and STATO starts empty.
            Sql &= "(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Utility.ValidateString(Login.Azienda, MatchType.Specific) & "','',"
            ' The key is computed inside the INSERT as the highest existing CHIAVE plus one, or 1
            ' on an empty table where MAX yields NULL; with keys 1 to 7 already present the new
            ' row gets 8.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_setdtconsord AS NEWK),"
            Sql &= "'" & Utility.ValidateString(NomeTabella, MatchType.Specific) & "',"
            Sql &= Ordine & ","
            Sql &= "'" & Utility.ValidateString(Formula, MatchType.Specific) & "',"
            Sql &= GGDAAGG & ","
            Sql &= "'" & Utility.ValidateString(FiltroCategProd, MatchType.Specific) & "',"
            Sql &= "'" & Utility.ValidateString(AlertProdMaga, MatchType.Specific) & "',"
            Sql &= "'" & Utility.ValidateString(CheckDispComp, MatchType.Specific) & "',"
            ' The enum is stored as its integer value, which RiempiStrutturaDataConsegnaOrdini
            ' casts back to the same enum.
            Sql &= CInt(TipoCalcDisp) & ","
            Sql &= Utility.Convert_BooleanToInt(ControllaQta) & ","
            Sql &= DtInizioDef & ")"
            cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' Exactly one inserted row is required; any other count is treated as failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciDataConsegnaOrdini")

            'recupera l'id di inserimento
            Sql = "SELECT MAX(CHIAVE) FROM pw_setdtconsord WHERE USERINUSE = '" & Login.SessionID & "'"
            ' The read-back runs on the same connection and transaction, so it can see the row
            ' inserted above before it is committed.
            cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns a Nothing result into an empty string, in which case the default
            ' of 1 is returned.
            Dim retValS As String = cmd.ExecuteScalar & ""
            If retValS <> "" Then IDRegistrazione = Integer.Parse(retValS)

            Return IDRegistrazione
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one row in its own transaction; it returns True only when the worker changed exactly
    ''' one row and the commit went through.
    ''' </summary>
    Public Function ModificaDataConsegnaOrdini(ByVal Chiave As Integer,
                                               ByVal NomeTabella As String,
                                               ByVal Ordine As Integer,
                                               ByVal Formula As String,
                                               ByVal GGDAAGG As Integer,
                                               ByVal FiltroCategProd As String,
                                               ByVal AlertProdMaga As String,
                                               ByVal CheckDispComp As String,
                                               ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                               ByVal ControllaQta As Boolean,
                                               ByVal DtInizioDef As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()
            ' The worker returns False instead of throwing, so this turns a failed update into an
            ' exception that reaches the rollback.
            If Not ModificaDataConsegnaOrdini(DBData, DBTran, Chiave, NomeTabella, Ordine, Formula, GGDAAGG, FiltroCategProd, AlertProdMaga, CheckDispComp, TipoCalcDisp, ControllaQta, DtInizioDef) Then Throw New Exception("er_ModificaDataConsegnaOrdini")
            DBTran.Commit()
            DBData.Close()

            Return True
        Catch Err As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, so the rollback runs
            ' only when a transaction was started.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates on the caller's connection with no transaction, rethrowing a False result only to
    ''' log it.
    ''' </summary>
    Public Function ModificaDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection,
                                               ByVal Chiave As Integer,
                                               ByVal NomeTabella As String,
                                               ByVal Ordine As Integer,
                                               ByVal Formula As String,
                                               ByVal GGDAAGG As Integer,
                                               ByVal FiltroCategProd As String,
                                               ByVal AlertProdMaga As String,
                                               ByVal CheckDispComp As String,
                                               ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                               ByVal ControllaQta As Boolean,
                                               ByVal DtInizioDef As Integer) As Boolean
        Try
            If Not ModificaDataConsegnaOrdini(DBdata, Nothing, Chiave, NomeTabella, Ordine, Formula, GGDAAGG, FiltroCategProd, AlertProdMaga, CheckDispComp, TipoCalcDisp, ControllaQta, DtInizioDef) Then Throw New Exception("er_ModificaDataConsegnaOrdini")

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaDataConsegnaOrdini(ByRef DBdata As Odbc.OdbcConnection,
                                               ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByVal Chiave As Integer,
                                               ByVal NomeTabella As String,
                                               ByVal Ordine As Integer,
                                               ByVal Formula As String,
                                               ByVal GGDAAGG As Integer,
                                               ByVal FiltroCategProd As String,
                                               ByVal AlertProdMaga As String,
                                               ByVal CheckDispComp As String,
                                               ByVal TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita,
                                               ByVal ControllaQta As Boolean,
                                               ByVal DtInizioDef As Integer) As Boolean
        Try
            ' Updates are refused without a valid license, returning False.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Sql As String
            Dim Comando As Odbc.OdbcCommand

            ' The audit columns and the editable fields are rewritten; DITTA, STATO, INUSE,
            ' USERINUSE and CHIAVE are not in the SET list, so they keep the values written at
            ' insert.
            Sql = "UPDATE pw_setdtconsord SET"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE= '" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " NOMETABELLA = '" & Utility.ValidateString(NomeTabella, MatchType.Specific) & "',"
            Sql &= " ORDINE = " & Ordine & ","
            Sql &= " FORMULA = '" & Utility.ValidateString(Formula, MatchType.Specific) & "',"
            Sql &= " GGDAAGG = " & GGDAAGG & ","
            Sql &= " FILTROCATEGPROD = '" & Utility.ValidateString(FiltroCategProd, MatchType.Specific) & "',"
            Sql &= " ALERTPRODMAGA = '" & Utility.ValidateString(AlertProdMaga, MatchType.Specific) & "',"
            Sql &= " CHECKDISPCOMP = '" & Utility.ValidateString(CheckDispComp, MatchType.Specific) & "',"
            Sql &= " CALCDISPONIBILITA = " & CInt(TipoCalcDisp) & ","
            Sql &= " CONTROLLAQTA = " & Utility.Convert_BooleanToInt(ControllaQta) & ","
            Sql &= " DATAINIZIODEFAULT = '" & DtInizioDef & "'"
            Sql &= " WHERE CHIAVE = " & Chiave

            Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' A key that matches no row updates zero rows and so returns False, the same as any
            ' error.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaDataConsegnaOrdini")

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' controlla che se esiste già l'ordine (indicato) all'interno della tabella
    ''' </summary>
    ''' <param name="Chiave">chiave da escludere dalla ricerca, 0 per includere tutti i record</param>
    ''' <param name="Ordine">ordine da controllare per capire se è univoco</param>
    ''' <param name="Tabella">tabella sulla quale controllare l'ordine</param>
    ''' <returns>true se non è gia esistente, false se è già esistente</returns>
    Public Function ControllaNumeroOrdineUnivoco(ByVal Chiave As Integer,
                                                 ByVal Ordine As Integer,
                                                 ByVal Tabella As String) As Boolean

        ' Opens its own connection and returns True when the order number is still free for the
        ' given table.
        Dim DBData As New Odbc.OdbcConnection
        Try
            Dim TrovatoValore As Boolean

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            TrovatoValore = ControllaNumeroOrdineUnivoco(DBData, Chiave, Ordine, Tabella)

            DBData.Close()

            Return TrovatoValore
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' An error returns False, which reads the same as "order number already used".
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' controlla che se esiste già l'ordine (indicato) all'interno della tabella
    ''' </summary>
    ''' <param name="Chiave">chiave da escludere dalla ricerca, 0 per includere tutti i record</param>
    ''' <param name="Ordine">ordine da controllare per capire se è univoco</param>
    ''' <param name="Tabella">tabella sulla quale controllare l'ordine</param>
    ''' <returns>true se non è gia esistente, false se è già esistente</returns>
    Public Function ControllaNumeroOrdineUnivoco(ByRef DBdata As Odbc.OdbcConnection,
                                                 ByVal Chiave As Integer,
                                                 ByVal Ordine As Integer,
                                                 ByVal Tabella As String) As Boolean
        Try
            ' Runs the check on the caller's connection without a transaction.
            Return ControllaNumeroOrdineUnivoco(DBdata, Nothing, Chiave, Ordine, Tabella)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' controlla che se esiste già l'ordine (indicato) all'interno della tabella
    ''' </summary>
    ''' <param name="Chiave">chiave da escludere dalla ricerca, 0 per includere tutti i record</param>
    ''' <param name="Ordine">ordine da controllare per capire se è univoco</param>
    ''' <param name="Tabella">tabella sulla quale controllare l'ordine</param>
    ''' <returns>true se non è gia esistente, false se è già esistente</returns>
    Public Function ControllaNumeroOrdineUnivoco(ByRef DBdata As Odbc.OdbcConnection,
                                                 ByRef DBdataTran As Odbc.OdbcTransaction,
                                                 ByVal Chiave As Integer,
                                                 ByVal Ordine As Integer,
                                                 ByVal Tabella As String) As Boolean

        Try
            Dim Sql As String
            Dim Comando As Odbc.OdbcCommand = Nothing
            Dim Trovato As Integer

            ' Counts rows of the same table name that share this order number; STATO and DITTA are
            ' not filtered, so rows that AnnullaDataConsegnaOrdini has marked, and rows of other
            ' companies, still count.
            Sql = "SELECT count(*) FROM pw_setdtconsord WHERE ORDINE = '" & Ordine & "' AND NOMETABELLA = ?"
            ' A non-zero key leaves the record being edited out of the count; editing key 5 with
            ' order 3 returns True unless a different row already has order 3 for that table,
            ' while 0 checks against every row, as for a new record.
            If Chiave <> 0 Then Sql &= " AND CHIAVE <> " & Chiave

            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position to the ? marker, so the name "@NOMETABELLA" plays
            ' no part in matching, and a Nothing table name becomes an empty string.
            Comando.Parameters.AddWithValue("@NOMETABELLA", Tabella & "")
            Trovato = CInt(Comando.ExecuteScalar)
            ' Only a count of zero means the number is free.
            If Trovato = 0 Then Return True

            Return False
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' On error the result is False, indistinguishable from finding a duplicate.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Chiave arrives as a string and is converted with CInt after the transaction has started;
    ''' text that is not a number throws, and the error is logged, rolled back and returned as
    ''' False.
    ''' </summary>
    Public Function AnnullaDataConsegnaOrdini(ByVal Chiave As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            If Not AnnullaDataConsegnaOrdini(DBdata, DBTran, CInt(Chiave)) Then Throw New Exception("er_AnnullaDataConsegnaOrdini_" & Chiave)
            DBTran.Commit()
            DBdata.Close()

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks a settings row by asking Utility.SetFlag to write "A" into the STATO column of
    ''' pw_setdtconsord for the given key, within the caller's transaction.
    ''' </summary>
    Public Function AnnullaDataConsegnaOrdini(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Where As New System.Collections.Specialized.StringCollection

            ' The condition list holds a single entry, CHIAVE equal to the key.
            Where.Add("CHIAVE=" & Chiave)

            ' Any result other than 1 is treated as failure and turned into an exception so the
            ' method returns False.
            If Utility.SetFlag(DBData, DBDataTran, "pw_setdtconsord", "A", "STATO", Where) <> 1 Then Throw New Exception("er_AnnullaDataConsegnaOrdini_" & Chiave)

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
