' Reads, inserts, updates and deletes the technical specifications attached to a product, kept in
' table an_prod_spetec, with a parallel insert path into an_prod_spetec_err. Each operation has an
' overload that opens its own ODBC connection from Login.DBAziendaString and an overload that
' works on a caller's connection and optional transaction, so several steps can share one commit.
' Reads turn rows into Prodotto_SpecificaTecnica through RiempiStrutturaProdotto_SpecificaTecnica.
' Writes first load the master specification through FunzioniAnagrafiche and copy its description,
' type, unit, decimals and flags into the product row. Failures are logged through
' Utility.LogRecord and reported as Nothing or False instead of being thrown.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan

Partial Public Class FunzioniProdotti
    'Variabili zona Dichiarazioni
#Region "FUNZIONI PER LA GESTIONE DELLE SPECIFICHE TECNICHE SU PRODOTTO"
    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. Any column that is missing or fails conversion ends in the Catch,
    ''' which logs it and returns Nothing instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaProdotto_SpecificaTecnica(ByVal RigheDati As IEnumerator(Of DataRow)) As Prodotto_SpecificaTecnica
        Try
            Dim Specifica As New Prodotto_SpecificaTecnica
            Specifica.Chiave = RigheDati.Current("CHIAVE")
            Specifica.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Specifica.CodiceSpecifica = RigheDati.Current("CODICESPECIFICA")
            Specifica.DescrizioneSpecificaTecnica = RigheDati.Current("DESCRIZIONESPECIFICA")
            Specifica.DescrizioneLungaSpecificaTecnica = RigheDati.Current("DESCRIZIONELUNGASPECIFICA")
            ' CInt and CDec throw on a DBNull value, so a NULL in any numeric column of the row
            ' makes the whole mapping return Nothing.
            Specifica.TipoSpecificaTecnica = CInt(RigheDati.Current("TIPOPARAMETRO"))
            Specifica.TipoConfrontoParametro = CInt(RigheDati.Current("TIPOCONFRONTOPARAMETRO"))
            Specifica.UM = RigheDati.Current("UM")
            Specifica.Decimali = CInt(RigheDati.Current("DECIMALI"))
            Specifica.ValoreTestuale = RigheDati.Current("VALORETESTUALE")
            Specifica.ValoreNumerico1 = CDec(RigheDati.Current("VALORENUMERICO1"))
            Specifica.ValoreNumerico2 = CDec(RigheDati.Current("VALORENUMERICO2"))
            Specifica.Tolleranza = CDec(RigheDati.Current("TOLLERANZA"))
            Specifica.TipoTolleranza = CInt(RigheDati.Current("TIPOTOLLERANZA"))
            Specifica.UtilizzaFiltro = False
            ' Appending "" turns both DBNull and Nothing into an empty string, so a blank flag
            ' reads as False. Otherwise Boolean.Parse accepts only "True" or "False" in any letter
            ' case, which is the form the insert methods below write through CStr.
            If RigheDati.Current("USAFILTRO") & "" <> "" Then Specifica.UtilizzaFiltro = Boolean.Parse(RigheDati.Current("USAFILTRO"))
            Specifica.VisualizzaWeb = False
            If RigheDati.Current("VISUALIZZAWEB") & "" <> "" Then Specifica.VisualizzaWeb = Boolean.Parse(RigheDati.Current("VISUALIZZAWEB"))
            Specifica.Ordinamento = CInt(RigheDati.Current("ORDINAMENTO"))
            Return Specifica
        Catch ex As Exception
            ' The error is logged with the current user and swallowed, and callers see only the
            ' Nothing result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates to the connection overload and closes again. An
    ''' exception during open or read is logged and yields Nothing.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica(ByVal Chiave As String) As Prodotto_SpecificaTecnica
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Assigning to the function name sets the return value, so Nothing from the inner
            ' overload is passed through unchanged.
            RecuperaProdotto_SpecificaTecnica = RecuperaProdotto_SpecificaTecnica(DBdata, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths, so the connection is closed even when Open or the inner call
            ' fails partway.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads outside any transaction by passing Nothing for the transaction argument.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As Prodotto_SpecificaTecnica
        Try
            RecuperaProdotto_SpecificaTecnica = RecuperaProdotto_SpecificaTecnica(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one product specification by CHIAVE within the current company. With no matching
    ''' row it returns a freshly constructed, empty Prodotto_SpecificaTecnica rather than Nothing,
    ''' so Nothing means only that an error occurred.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Prodotto_SpecificaTecnica
        Try
            ' The company code and key are embedded as quoted literals with each single quote
            ' doubled. For example, a key of 12 gives the condition CHIAVE='12'.
            Dim Cmd As String = "SELECT * FROM an_prod_spetec WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "' AND CHIAVE='" & Replace(Chiave, "'", "''") & "'"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Cmd, Nothing)
            ' Utility.GetIEnumerator signals failure by returning Nothing, and this is turned into
            ' an exception that carries the query text for the log.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Cmd)
            Dim Specifica As New Prodotto_SpecificaTecnica
            ' If several rows matched, each overwrites the previous one and the last row read is
            ' returned. If a row fails mapping, Specifica becomes Nothing.
            While RigheDati.MoveNext
                Specifica = RiempiStrutturaProdotto_SpecificaTecnica(RigheDati)
            End While
            Return Specifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every specification of a product as an ArrayList of Prodotto_SpecificaTecnica,
    ''' opening and closing its own connection.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica_DaProdotto(ByVal CodiceProdotto As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaProdotto_SpecificaTecnica_DaProdotto = RecuperaProdotto_SpecificaTecnica_DaProdotto(DBdata, CodiceProdotto)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, so the read is not enlisted in any pending
    ''' transaction.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica_DaProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            RecuperaProdotto_SpecificaTecnica_DaProdotto = RecuperaProdotto_SpecificaTecnica_DaProdotto(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list in ORDINAMENTO order within the current company. With no rows it returns an
    ''' empty list, while a query error gives Nothing.
    ''' </summary>
    Public Function RecuperaProdotto_SpecificaTecnica_DaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim Cmd As String = "SELECT * FROM an_prod_spetec WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "' AND CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "' ORDER BY ORDINAMENTO"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Cmd, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Cmd)
            Dim ListaPub As New ArrayList
            While RigheDati.MoveNext
                ' A row that fails mapping is still added, as a Nothing entry, so callers
                ' iterating the list must allow for Nothing items.
                ListaPub.Add(RiempiStrutturaProdotto_SpecificaTecnica(RigheDati))
            End While
            RecuperaProdotto_SpecificaTecnica_DaProdotto = ListaPub
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. The commit happens only when the inner overload
    ''' reports True, and any failure rolls everything back.
    ''' </summary>
    Public Function InserisciProdottoSpecificaTecnica(ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is passed down so that the MAX queries and the INSERT in the inner
            ' overload run inside it.
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciProdottoSpecificaTecnica(DBdata, DBdataTran, CodiceProdotto, CodiceSpecifica, ValoreTestuale, ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza) Then
                Throw New Exception("er_InserisciProdottoSpecificaTecnica")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is rolled back only if it was actually started, because a failure in
            ' Open leaves DBdataTran as Nothing. The inner overload has already logged its own
            ' error, so one failure produces two log entries.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds one specification row to a product within the caller's transaction and returns False on
    ''' any failure. The caller decides whether to commit or roll back.
    ''' </summary>
    Public Function InserisciProdottoSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Try
            Dim Progressivo As Integer = 1
            ' The new CHIAVE is the table-wide maximum plus one, with no company filter. On an
            ' empty table MAX returns NULL, which becomes "" after appending, so Progressivo stays
            ' 1. A maximum of 41 gives 42.
            Dim Cmd As String = "SELECT MAX(CHIAVE) FROM an_prod_spetec"
            Dim ExRes As Object = (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteScalar
            Dim Res As String = CStr(ExRes & "")
            If Res <> "" Then Progressivo = Integer.Parse(Res) + 1
            Dim Ordinamento As Integer = 1
            ' ORDINAMENTO continues the product's own sequence, with no company filter. If the
            ' product already has positions 1 to 3, the new row gets 4, and a product with no rows
            ' starts at 1.
            Cmd = "SELECT MAX(ORDINAMENTO) FROM an_prod_spetec WHERE CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'"
            ExRes = (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteScalar
            Res = CStr(ExRes & "")
            If Res <> "" Then Ordinamento = Integer.Parse(Res) + 1
            Dim Anagrafica As New FunzioniAnagrafiche(Login)
            ' The master specification supplies the description, type, comparison type, unit,
            ' decimals and flags copied below. If it comes back Nothing, reading its members
            ' throws and the method returns False.
            Dim Specifica As FunzioniAnagrafiche.SpecificaTecnica = Anagrafica.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceSpecifica)
            Cmd = "INSERT INTO an_prod_spetec (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Cmd &= "CHIAVE,CODICEPRODOTTO,CODICESPECIFICA,DESCRIZIONESPECIFICA,DESCRIZIONELUNGASPECIFICA,TIPOPARAMETRO,TIPOCONFRONTOPARAMETRO,UM,DECIMALI,VALORETESTUALE,VALORENUMERICO1,VALORENUMERICO2,TIPOTOLLERANZA,TOLLERANZA,USAFILTRO,VISUALIZZAWEB,ORDINAMENTO)"
            Cmd &= " VALUES(0,'','',"
            ' PWDATA, PWUTENTE and PWPROGRAMMA record when, by whom and from which application the
            ' row was written. INUSE, USERINUSE, PRGINUSE and STATO start out as 0 or empty.
            Cmd &= "CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            Cmd &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Filename) & "','',"
            Cmd &= Progressivo & ","
            Cmd &= "'" & Replace(CodiceProdotto, "'", "''") & "',"
            Cmd &= "'" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.Descrizione, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.DescrizioneLunga, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            ' The enum values are written as quoted integer strings.
            ' RiempiStrutturaProdotto_SpecificaTecnica reads them back with CInt.
            Cmd &= "'" & CInt(Specifica.Tipo) & "',"
            Cmd &= "'" & CInt(Specifica.TipoConfronto) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.Um, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= Specifica.Decimali & ","
            Cmd &= "'" & Utility.ValidateString(ValoreTestuale, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            ' The value is rounded to the specification's decimals and written with a dot
            ' separator, because ToString follows the current culture. Decimal Math.Round rounds
            ' halves to even: 12.345 with 2 decimals gives 12.34, which under a comma culture
            ' prints as "12,34" and is sent as 12.34. Decimals outside 0 to 28 make Math.Round
            ' throw.
            Cmd &= Math.Round(ValoreNumerico1, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= Math.Round(ValoreNumerico2, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= CInt(TipoTolleranza) & ","
            Cmd &= Math.Round(Tolleranza, Specifica.Decimali).ToString.Replace(",", ".") & ","
            ' CStr of a Boolean gives "True" or "False", the exact text that Boolean.Parse accepts
            ' when the row is read back.
            Cmd &= "'" & Utility.ValidateString(CStr(Specifica.UtilizzaComeFiltro), TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(CStr(Specifica.VisualizzaWeb), TelnoVan.TelnoVan.MatchType.Filename) & "'," & Ordinamento & ")"
            ' Exactly one inserted row counts as success, and any other count is raised as an
            ' error and reported as False.
            If (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciProdottoSpecificaTecnica")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transactional wrapper as InserisciProdottoSpecificaTecnica, but for the
    ''' an_prod_spetec_err table. Here the error is logged before the rollback.
    ''' </summary>
    Public Function InserisciProdottoSpecificaTecnica_err(ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciProdottoSpecificaTecnica_err(DBdata, DBdataTran, CodiceProdotto, CodiceSpecifica, ValoreTestuale, ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza) Then
                Throw New Exception("er_InserisciProdottoSpecificaTecnica")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the same set of columns as InserisciProdottoSpecificaTecnica, but into
    ''' an_prod_spetec_err, which has its own key and ordering sequences.
    ''' </summary>
    Public Function InserisciProdottoSpecificaTecnica_err(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Try
            Dim Progressivo As Integer = 1
            ' CHIAVE is counted separately in an_prod_spetec_err, so keys there are independent of
            ' those in an_prod_spetec.
            Dim Cmd As String = "SELECT MAX(CHIAVE) FROM an_prod_spetec_err"
            Dim ExRes As Object = (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteScalar
            Dim Res As String = CStr(ExRes & "")
            If Res <> "" Then Progressivo = Integer.Parse(Res) + 1
            Dim Ordinamento As Integer = 1
            ' The ordering sequence is also counted per product inside an_prod_spetec_err only.
            Cmd = "SELECT MAX(ORDINAMENTO) FROM an_prod_spetec_err WHERE CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'"
            ExRes = (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteScalar
            Res = CStr(ExRes & "")
            If Res <> "" Then Ordinamento = Integer.Parse(Res) + 1
            Dim Anagrafica As New FunzioniAnagrafiche(Login)
            Dim Specifica As FunzioniAnagrafiche.SpecificaTecnica = Anagrafica.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceSpecifica)
            Cmd = "INSERT INTO an_prod_spetec_err (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Cmd &= "CHIAVE,CODICEPRODOTTO,CODICESPECIFICA,DESCRIZIONESPECIFICA,DESCRIZIONELUNGASPECIFICA,TIPOPARAMETRO,TIPOCONFRONTOPARAMETRO,UM,DECIMALI,VALORETESTUALE,VALORENUMERICO1,VALORENUMERICO2,TIPOTOLLERANZA,TOLLERANZA,USAFILTRO,VISUALIZZAWEB,ORDINAMENTO)"
            Cmd &= " VALUES(0,'','',"
            Cmd &= "CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"
            Cmd &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Filename) & "','',"
            Cmd &= Progressivo & ","
            Cmd &= "'" & Replace(CodiceProdotto, "'", "''") & "',"
            Cmd &= "'" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.Descrizione, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.DescrizioneLunga, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & CInt(Specifica.Tipo) & "',"
            Cmd &= "'" & CInt(Specifica.TipoConfronto) & "',"
            Cmd &= "'" & Utility.ValidateString(Specifica.Um, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= Specifica.Decimali & ","
            ' Unlike the other text fields, ValoreTestuale is escaped here only by doubling single
            ' quotes, not passed through Utility.ValidateString, so it is stored exactly as given
            ' apart from that escaping.
            Cmd &= "'" & Replace(ValoreTestuale, "'", "''") & "',"
            Cmd &= Math.Round(ValoreNumerico1, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= Math.Round(ValoreNumerico2, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= CInt(TipoTolleranza) & ","
            Cmd &= Math.Round(Tolleranza, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= "'" & Utility.ValidateString(CStr(Specifica.UtilizzaComeFiltro), TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= "'" & Utility.ValidateString(CStr(Specifica.VisualizzaWeb), TelnoVan.TelnoVan.MatchType.Filename) & "'," & Ordinamento & ")"
            If (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciProdottoSpecificaTecnica_err")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the update. It commits only when exactly one row was changed and
    ''' rolls back otherwise.
    ''' </summary>
    Public Function ModificaProdottoSpecificaTecnica(ByVal ChiaveSpecifica As Integer, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaProdottoSpecificaTecnica(DBdata, DBdataTran, ChiaveSpecifica, CodiceSpecifica, ValoreTestuale, ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza) Then
                Throw New Exception("er_ModificaProdottoSpecificaTecnica")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the values of the row identified by ChiaveSpecifica and refreshes the data copied
    ''' from the master specification for CodiceSpecifica, which may differ from the current one.
    ''' CODICEPRODOTTO, USAFILTRO, VISUALIZZAWEB and ORDINAMENTO are left as they are.
    ''' </summary>
    Public Function ModificaProdottoSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSpecifica As Integer, ByVal CodiceSpecifica As String, ByVal ValoreTestuale As String, ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
        Try
            Dim Anagrafica As New FunzioniAnagrafiche(Login)
            ' Loading the master again means a changed description, unit or decimals in the master
            ' data is copied into this row on every update.
            Dim Specifica As FunzioniAnagrafiche.SpecificaTecnica = Anagrafica.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceSpecifica)
            Dim Cmd As String
            ' The numeric values are rounded to the specification's decimals and converted to dot
            ' separators, as on insert, so a stored value never has more decimals than the
            ' specification allows.
            Cmd = "UPDATE an_prod_spetec SET "
            Cmd &= " CODICESPECIFICA='" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= " DESCRIZIONESPECIFICA='" & Utility.ValidateString(Specifica.Descrizione, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= " DESCRIZIONELUNGASPECIFICA='" & Utility.ValidateString(Specifica.DescrizioneLunga, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= " TIPOPARAMETRO='" & CInt(Specifica.Tipo) & "',"
            Cmd &= " TIPOCONFRONTOPARAMETRO='" & CInt(Specifica.TipoConfronto) & "',"
            Cmd &= " UM='" & Utility.ValidateString(Specifica.Um, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= " DECIMALI=" & Specifica.Decimali & ","
            Cmd &= " VALORETESTUALE='" & Utility.ValidateString(ValoreTestuale, TelnoVan.TelnoVan.MatchType.Filename) & "',"
            Cmd &= " VALORENUMERICO1=" & Math.Round(ValoreNumerico1, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= " VALORENUMERICO2=" & Math.Round(ValoreNumerico2, Specifica.Decimali).ToString.Replace(",", ".") & ","
            Cmd &= " TIPOTOLLERANZA=" & CInt(TipoTolleranza) & ","
            Cmd &= " TOLLERANZA=" & Math.Round(Tolleranza, Specifica.Decimali).ToString.Replace(",", ".") & " "
            ' The key is an Integer and goes into the SQL without quotes. The condition has no
            ' company filter, so the key alone selects the row.
            Cmd &= " WHERE CHIAVE=" & ChiaveSpecifica
            ' An update matching no row, for example a key that has already been deleted, counts
            ' as failure, and the wrapper then rolls back.
            If (New OdbcCommand(Cmd, DBdata, DBdataTran)).ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaProdottoSpecificaTecnica")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one product specification in its own transaction, committing only when exactly one
    ''' row was removed.
    ''' </summary>
    Public Function EliminaProdottoSpecificaTecnica(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaProdottoSpecificaTecnica(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaProdottoSpecificaTecnica")
            End If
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
    ''' Deletes through Utility.DeleteRecord inside the caller's transaction. The filter is passed
    ''' as a collection of SQL conditions.
    ''' </summary>
    Public Function EliminaProdottoSpecificaTecnica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Filtro As New System.Collections.Specialized.StringCollection
            ' Appending "" turns a Nothing key into an empty string before validation, so the
            ' filter is always a well-formed condition.
            Filtro.Add("CHIAVE='" & Utility.ValidateString(Chiave & "", TelnoVan.TelnoVan.MatchType.Filename) & "'")
            ' Only a result of exactly 1 counts as success. Zero or several matching rows raise an
            ' error, which makes the wrapper roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_spetec", Filtro, True) <> 1 Then Throw New Exception("er_EliminaProdottoSpecificaTecnica")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
