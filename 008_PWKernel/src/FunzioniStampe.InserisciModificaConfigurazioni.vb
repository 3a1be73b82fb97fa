' Reads, inserts, updates, cancels and deletes print configuration rows in pw_config_xstampa, and
' reads printer mappings from pw_config_xstampa_prt, all over ODBC. Each operation comes as a
' chain of overloads. The shortest one opens a connection from Login.DBAziendaString, the next
' takes the caller's connection, and the longest takes a connection plus a transaction (which may
' be Nothing) and runs the SQL; shorter overloads pass Nothing down for the missing pieces. Rows
' with STATO null or empty count as active, and AnnullaConfig sets STATO to 'A'. Failures are
' logged through Utility.LogRecord and returned as a sentinel (Nothing, "", -1 or False), never
' rethrown, so callers must test the return value.
Imports System.Data.Odbc
Partial Public Class FunzioniStampe

#Region "Configurazione Stampe"
    ''' <summary>
    ''' Runs the lookup outside any transaction. The inner overload catches its own errors and
    ''' returns "", so this catch only sees failures of the call itself, and then returns Nothing.
    ''' </summary>
    Public Function RecuperaStampanteOri(ByRef DBdata As OdbcConnection, Utente As String, Stampante As String) As String
        Try
            Return RecuperaStampanteOri(DBdata, Nothing, Utente, Stampante)
        Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

    ''' <summary>
    ''' Finds the STAMPANTEORI mapped to a user and printer pair. Both rows for the current company
    ''' and rows with an empty or null DITTA match. When several rows match, the loop keeps the last
    ''' one the reader returns; when none match, the result stays "".
    ''' </summary>
    Public Function RecuperaStampanteOri(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Utente As String, Stampante As String) As String
        Try
            Dim StampanteOri As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim StrSql As String
            ' ODBC binds '?' placeholders by position, so the parameters below must be added in
            ' the order DITTA, UTENTE, STAMPANTE; the @names are only labels.
            StrSql = "SELECT STAMPANTEORI FROM pw_config_xstampa_prt WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                StrSql &= " AND  UTENTE=?"
                StrSql &= " AND STAMPANTE=?"
                If DBDataTran Is Nothing Then
                    Cmd = New OdbcCommand(StrSql, DBdata)
                Else
                    Cmd = New OdbcCommand(StrSql, DBdata, DBDataTran)
                End If
                Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
                Cmd.Parameters.AddWithValue("@UTENTE", If(Utente, ""))
                ' The printer name is trimmed but the user is not, so a Utente with trailing
                ' spaces must match the stored value exactly.
                Cmd.Parameters.AddWithValue("@STAMPANTE", If(Stampante, "").Trim)
                Dim AdpTemp As New OdbcDataAdapter(Cmd)
                Dim DTTemp As New DataTable
                AdpTemp.Fill(DTTemp)
                For Each DRow In DTTemp.Rows
                    ' DRow is late-bound Object. A NULL STAMPANTEORI cannot convert to String, so
                    ' it lands in the catch and the method returns "".
                    StampanteOri = DRow("STAMPANTEORI")
                Next
                Return StampanteOri
            Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Opens and closes its own connection. The Finally block closes it whenever State is not 0
	''' (Closed), so an exception after Open() cannot leave it open. Nothing means either that the
	''' connection failed or that the inner query failed.
	''' </summary>
	Public Function RecuperaConfigurazioniProdotto(Prodotto As String) As ArrayList
        Dim ConnV7 As New OdbcConnection
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            Dim Lista As ArrayList = RecuperaConfigurazioniProdotto(ConnV7, Nothing, Prodotto)
            ConnV7.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction; the caller keeps ownership and must have
    ''' opened it.
    ''' </summary>
    Public Function RecuperaConfigurazioniProdotto(ByRef DBdata As OdbcConnection, Prodotto As String) As ArrayList
        Try
            Return RecuperaConfigurazioniProdotto(DBdata, Nothing, Prodotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one list entry per active row for the product, each made by
    ''' RiempiStrutturaConfigurazioneEtichetta from the row. No match gives an empty list, while an
    ''' error gives Nothing. In the DITTA DESC ordering a non-empty company code sorts ahead of '',
    ''' so company-specific rows come before shared ones. Where NULL DITTA rows fall depends on the
    ''' database's NULL ordering.
    ''' </summary>
    Public Function RecuperaConfigurazioniProdotto(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Prodotto As String) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim ConfigTemp As ArrayList = Nothing
            Dim StrSql As String
            StrSql = "SELECT * FROM pw_config_xstampa  WHERE " _
                & "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND " _
                & "(STATO IS NULL OR STATO='')"
            StrSql &= " AND  PRODOTTO=?"
            StrSql &= " ORDER BY DITTA DESC, PRODOTTO DESC"
            Dim Cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSql, DBdata, DBDataTran)
            Else
                Cmd = New OdbcCommand(StrSql, DBdata)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            ' A null Prodotto becomes "", which only matches rows whose PRODOTTO is stored as an
            ' empty string.
            Cmd.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            Dim AdpTemp As New OdbcDataAdapter(Cmd)
            Dim DTTemp As New DataTable
            AdpTemp.Fill(DTTemp)
            For Each DRow In DTTemp.Rows
                Lista.Add(RiempiStrutturaConfigurazioneEtichetta(DRow))
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns how many active configurations apply to a document type and user. The error value is
    ''' -1, so callers can tell "none" (0) apart from a failed query.
    ''' </summary>
    Public Function VerificaPresenzaConfigurazione(TipologiaDoc As Tipologia, Utente As String) As Integer
        Dim ConnV7 As New OdbcConnection
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            Dim Risultato As Integer = VerificaPresenzaConfigurazione(ConnV7, Nothing, TipologiaDoc, Utente)
            ConnV7.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same count on the caller's connection, with no transaction.
    ''' </summary>
    Public Function VerificaPresenzaConfigurazione(ByRef DBdata As OdbcConnection, TipologiaDoc As Tipologia, Utente As String) As Integer
        Try
            Return VerificaPresenzaConfigurazione(DBdata, Nothing, TipologiaDoc, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' A result of 0 or more is a row count, and -1 means failure.
    ''' </summary>
    Public Function VerificaPresenzaConfigurazione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, TipologiaDoc As Tipologia, Utente As String) As Integer
        Try
            Dim DBRitorno As Integer = 0
            Dim StrSql As String
            StrSql = "SELECT COUNT(*) FROM pw_config_xstampa  WHERE " _
                & "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND " _
                & "(STATO IS NULL OR STATO='')"
            ' TIPOLOGIA is written into the SQL as a number rather than as a parameter, and NULL
            ' or 0 marks a configuration valid for every type. Example: TipologiaDoc = 5 gives
            ' "AND (TIPOLOGIA IS NULL OR TIPOLOGIA=0 OR TIPOLOGIA=5)". TipologiaDoc = 0 keeps only
            ' the generic clause, so no duplicate "=0" test is added.
            StrSql &= " AND (TIPOLOGIA IS NULL OR TIPOLOGIA=" & 0
            If TipologiaDoc <> 0 Then
                StrSql &= " OR TIPOLOGIA=" & TipologiaDoc
            End If
            StrSql &= ")"
            ' Rows with a null or empty UTENTE apply to every user. A blank or null Utente counts
            ' only those rows, while a real user adds "OR UTENTE=?" to also count that user's own
            ' rows.
            StrSql &= " AND (UTENTE IS NULL OR UTENTE=''"
            If If(Utente, "").Trim <> "" Then
                StrSql &= " OR UTENTE=?"
            End If
            StrSql &= ")"
            Dim Cmd As OdbcCommand = Nothing
		If DBDataTran Is Nothing Then
			Cmd = New OdbcCommand(StrSql, DBdata)
		Else
			Cmd = New OdbcCommand(StrSql, DBdata, DBDataTran)
		End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            ' This test must stay identical to the one that added the UTENTE placeholder above, or
            ' the number of parameters will no longer match the number of '?' marks. The value
            ' bound is the untrimmed Utente.
            If If(Utente, "").Trim <> "" Then
                Cmd.Parameters.AddWithValue("@UTENTE", Utente)
            End If
            ' CInt converts whatever integer type the driver returns for COUNT(*); a count above
            ' Integer.MaxValue would overflow and return -1 through the catch.
            DBRitorno = CInt(Cmd.ExecuteScalar)
            Return DBRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Maps a document type code to the table of reasons it uses. For example, 1, 4, 7 and 12 give
    ''' an_causaliacq, and 2, 3, 5, 6, 9, 10 and 11 give an_causaliven. Codes 0 and 8 and values
    ''' above 12 fall through and return "" without logging. A negative code throws, is logged, and
    ''' also returns "".
    ''' </summary>
    Public Function recuperaTabellaCausaleDaTipologia(Tipo As Integer) As String
        Try
            Dim tab As String = ""
            If Tipo < 0 Then
                Throw New Exception("er_TipologiaNonValida")
            End If
            Select Case Tipo
                Case 1, 4, 7, 12
                    tab = "an_causaliacq"
                Case 2, 3, 5, 6, 9, 10, 11
                    tab = "an_causaliven"
            End Select
            Return tab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Loads one printer configuration by its CHIAVE, opening its own connection and closing it in
    ''' Finally on every path.
    ''' </summary>
    Public Function RecuperaConfigurazioneStampante(Chiave As String) As ConfigurazioneStampante
        Dim ConnV7 As New OdbcConnection
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            Dim ConfStampante As ConfigurazioneStampante = RecuperaConfigurazioneStampante(ConnV7, Chiave)
            ConnV7.Close()
            Return ConfStampante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    Public Function RecuperaConfigurazioneStampante(ByRef DBdata As OdbcConnection, Chiave As String) As ConfigurazioneStampante
        Try
            Return RecuperaConfigurazioneStampante(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other reads, this query filters neither by company nor by STATO, so a cancelled
    ''' row is still returned.
    ''' </summary>
    Public Function RecuperaConfigurazioneStampante(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As String) As ConfigurazioneStampante
        Try
            ' Starts from a new empty object, so a key with no row gives an empty
            ' ConfigurazioneStampante. Nothing is returned only when an error occurs.
            Dim ConfigStampa As New ConfigurazioneStampante
		Dim StrSql As String
		StrSql = "SELECT * FROM pw_config_xstampa_prt WHERE  CHIAVE=?"
		' The command is first built without the transaction and rebuilt with it when one is
		' supplied; only the second instance is used then.
		Dim Cmd As OdbcCommand = New OdbcCommand(StrSql, DBdata)
		If DBDataTran IsNot Nothing Then
			Cmd = New OdbcCommand(StrSql, DBdata, DBDataTran)
		End If
		Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
		Dim AdpTemp As New OdbcDataAdapter(Cmd)
            Dim DTTemp As New DataTable
            AdpTemp.Fill(DTTemp)
            ' RiempiStrutturaConfigurazioneStampante receives the enumerator positioned on the
            ' current row, not the row itself. If several rows share the key, the object from the
            ' last row is returned.
            Dim RigheDati As IEnumerator = DTTemp.Rows.GetEnumerator
            While RigheDati.MoveNext
                ConfigStampa = RiempiStrutturaConfigurazioneStampante(RigheDati)
            End While
            Return ConfigStampa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new configuration on its own connection and returns False on any failure,
    ''' including a failure to open.
    ''' </summary>
    Public Function InserisciConfigurazione(Causale As String, Tipologia As Tipologia, Prodotto As String, Formato As String, Stampante As String, Loghi As String, Nazione As Integer, Elemento As String, Copie As Integer, Utente As String, ModCopie As enumModalitaCopie, Sovrascrivi As SovrascriviDefault, AutoStampa As EnumAutoStampa, CodaStampa As String, IncrementaEtich As Boolean, UtilizzaPalletID As Boolean, RichiediElemento As Boolean) As Boolean
        Dim ConnV7 As New OdbcConnection
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            Dim Risultato As Boolean = InserisciConfigurazione(ConnV7, Causale, Tipologia, Prodotto, Formato, Stampante, Loghi, Nazione, Elemento, Copie, Utente, ModCopie, Sovrascrivi, AutoStampa, CodaStampa, IncrementaEtich, UtilizzaPalletID, RichiediElemento)
            ConnV7.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    Public Function InserisciConfigurazione(ByRef DBData As OdbcConnection, Causale As String, Tipologia As Tipologia, Prodotto As String, Formato As String, Stampante As String, Loghi As String, Nazione As Integer, Elemento As String, Copie As Integer, Utente As String, ModCopie As enumModalitaCopie, Sovrascrivi As SovrascriviDefault, AutoStampa As EnumAutoStampa, CodaStampa As String, IncrementaEtich As Boolean, UtilizzaPalletID As Boolean, RichiediElemento As Boolean) As Boolean
        Try
            Return InserisciConfigurazione(DBData, Nothing, Causale, Tipologia, Prodotto, Formato, Stampante, Loghi, Nazione, Elemento, Copie, Utente, ModCopie, Sovrascrivi, AutoStampa, CodaStampa, IncrementaEtich, UtilizzaPalletID, RichiediElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one active row for the current company and stamps it with the session ID, user, program
    ''' and current time. Null strings are stored as "", and the new row's key is computed by the
    ''' database.
    ''' </summary>
    Public Function InserisciConfigurazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Causale As String, Tipologia As Tipologia, Prodotto As String, Formato As String, Stampante As String, Loghi As String, Nazione As Integer, Elemento As String, Copie As Integer, Utente As String, ModCopie As enumModalitaCopie, Sovrascrivi As SovrascriviDefault, AutoStampa As EnumAutoStampa, CodaStampa As String, IncrementaEtich As Boolean, UtilizzaPalletID As Boolean, RichiediElemento As Boolean) As Boolean
        Try
            ' The fixed columns are set as literals: INUSE = 0, PRGINUSE = '', and STATO = '' so
            ' the row is active at once; PWDATA comes from CURRENT_TIMESTAMP.
            Dim StrSql As String = "INSERT INTO pw_config_xstampa (INUSE,USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CAUSALE, TIPOLOGIA, PRODOTTO, FORMATO, STAMPANTE, LOGHI, "
            StrSql &= "NAZIONE,ELEMENTO, COPIE, UTENTE, MODCOPIE, SOVRASCRIVI,AUTOSTAMPA,CODASTAMPA,INCREMENTAETICH,UTILIZZAPALLETID,RICHIEDIELEMENTO) VALUES "
            ' CHIAVE is the highest existing key plus 1, or 1 in an empty table, computed inside
            ' the INSERT itself. Existing keys 3 and 7, for example, give 8. The alias NEWK lets
            ' the subquery read the same table being inserted into.
            StrSql &= "(0,?,'',CURRENT_TIMESTAMP, ?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_config_xstampa AS NEWK),"
            ' These 17 placeholders cover CAUSALE through RICHIEDIELEMENTO. Together with the 4
            ' above they make 21, which must equal the number of parameters added below, in the
            ' same order.
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?,"
            StrSql &= "?)"
            Dim Cmd As OdbcCommand
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSql, DBData)
            Else
                Cmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            ' Parameters are bound in placeholder order: USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA,
            ' then the 17 configuration fields.
            Cmd.Parameters.AddWithValue("@USERINUSE", CStr(Login.SessionID))
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Cmd.Parameters.AddWithValue("@CAUSALE", If(Causale, ""))
            ' Enum arguments are stored as their integer values, and Boolean flags go through
            ' Utility.Convert_BooleanToInt before binding.
            Cmd.Parameters.AddWithValue("@TIPOLOGIA", CInt(Tipologia))
            Cmd.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            Cmd.Parameters.AddWithValue("@FORMATO", If(Formato, ""))
            Cmd.Parameters.AddWithValue("@STAMPANTE", If(Stampante, ""))
            Cmd.Parameters.AddWithValue("@LOGHI", If(Loghi, ""))
            Cmd.Parameters.AddWithValue("@NAZIONE", Nazione)
            Cmd.Parameters.AddWithValue("@ELEMENTO", If(Elemento, ""))
            Cmd.Parameters.AddWithValue("@COPIE", Copie)
            Cmd.Parameters.AddWithValue("@UTENTE", If(Utente, ""))
            Cmd.Parameters.AddWithValue("@MODCOPIE", CInt(ModCopie))
            Cmd.Parameters.AddWithValue("@SOVRASCRIVI", CInt(Sovrascrivi))
            Cmd.Parameters.AddWithValue("@AUTOSTAMPA", CInt(AutoStampa))
            Cmd.Parameters.AddWithValue("@CODASTAMPA", If(CodaStampa, ""))
            Cmd.Parameters.AddWithValue("@INCREMENTAETICH", Utility.Convert_BooleanToInt(IncrementaEtich))
            Cmd.Parameters.AddWithValue("@UTILIZZAPALLETID", Utility.Convert_BooleanToInt(UtilizzaPalletID))
            Cmd.Parameters.AddWithValue("@RICHIEDIELEMENTO", Utility.Convert_BooleanToInt(RichiediElemento))
            ' Zero affected rows is turned into an exception, so the catch logs it and the method
            ' returns False like any other failure.
            If Cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciConfigurazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the editable fields of the row with the given key using the values in ObjConfig,
    ''' on a connection this method opens and closes itself.
    ''' </summary>
    Public Function ModificaConfigurazione(Chiave As Integer, ObjConfig As ConfigurazioneStampa) As Boolean
        Dim ConnV7 As New OdbcConnection
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            Dim Risultato As Boolean = ModificaConfigurazione(ConnV7, Chiave, ObjConfig)
            ConnV7.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    Public Function ModificaConfigurazione(ByRef DBData As OdbcConnection, Chiave As Integer, ObjConfig As ConfigurazioneStampa) As Boolean
        Try
            Return ModificaConfigurazione(DBData, Nothing, Chiave, ObjConfig)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' DITTA, STATO, CHIAVE and the INUSE columns are left untouched, and the WHERE clause checks
    ''' only CHIAVE, not the company.
    ''' </summary>
    Public Function ModificaConfigurazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, ObjConfig As ConfigurazioneStampa) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE pw_config_xstampa SET "
            StrSql &= "PWDATA = CURRENT_TIMESTAMP,"
            StrSql &= "PWPROGRAMMA=?,"
            StrSql &= "PWUTENTE=?,"
            StrSql &= "CAUSALE = ?,"
            StrSql &= "TIPOLOGIA = ?,"
            StrSql &= "PRODOTTO = ?,"
            StrSql &= "FORMATO = ?,"
            StrSql &= "STAMPANTE = ?,"
            StrSql &= "LOGHI = ?,"
            StrSql &= "NAZIONE=?,"
            StrSql &= "ELEMENTO = ?,"
            StrSql &= "COPIE = ?,"
            StrSql &= "UTENTE = ?,"
            StrSql &= "MODCOPIE = ?,"
            StrSql &= "SOVRASCRIVI = ?,"
            StrSql &= "AUTOSTAMPA = ?,"
            StrSql &= "CODASTAMPA = ?,"
            StrSql &= "INCREMENTAETICH = ?,"
            StrSql &= "UTILIZZAPALLETID = ?,"
            StrSql &= "RICHIEDIELEMENTO = ?"
            StrSql &= " WHERE CHIAVE = ?"
            Dim Cmd As OdbcCommand
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSql, DBData)
            Else
                Cmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            ' The order here, PWPROGRAMMA then PWUTENTE, follows the SET clause, which is the
            ' reverse of the INSERT's order. CHIAVE must stay last to match the WHERE placeholder.
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            Cmd.Parameters.AddWithValue("@CAUSALE", If(ObjConfig.Causale, ""))
            Cmd.Parameters.AddWithValue("@TIPOLOGIA", CInt(ObjConfig.Tipologia))
            Cmd.Parameters.AddWithValue("@PRODOTTO", If(ObjConfig.Prodotto, ""))
            Cmd.Parameters.AddWithValue("@FORMATO", If(ObjConfig.Formato, ""))
            Cmd.Parameters.AddWithValue("@STAMPANTE", If(ObjConfig.Stampante, ""))
            Cmd.Parameters.AddWithValue("@LOGHI", If(ObjConfig.Loghi, ""))
            Cmd.Parameters.AddWithValue("@NAZIONE", ObjConfig.Nazione)
            Cmd.Parameters.AddWithValue("@ELEMENTO", If(ObjConfig.Elemento, ""))
            Cmd.Parameters.AddWithValue("@COPIE", ObjConfig.Copie)
            Cmd.Parameters.AddWithValue("@UTENTE", If(ObjConfig.utente, ""))
            Cmd.Parameters.AddWithValue("@MODCOPIE", CInt(ObjConfig.modCopie))
            Cmd.Parameters.AddWithValue("@SOVRASCRIVI", CInt(ObjConfig.Sovrascrivi))
            Cmd.Parameters.AddWithValue("@AUTOSTAMPA", CInt(ObjConfig.AutoStampa))
            Cmd.Parameters.AddWithValue("@CODASTAMPA", If(ObjConfig.CodaStampa, ""))
            Cmd.Parameters.AddWithValue("@INCREMENTAETICH", Utility.Convert_BooleanToInt(ObjConfig.IncrementaEtich))
            Cmd.Parameters.AddWithValue("@UTILIZZAPALLETID", Utility.Convert_BooleanToInt(ObjConfig.UtilizzaPalletID))
            Cmd.Parameters.AddWithValue("@RICHIEDIELEMENTO", Utility.Convert_BooleanToInt(ObjConfig.RichiediElemento))
            Cmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            ' Exactly one updated row counts as success; both 0 (unknown key) and more than one
            ' row return False. Without a transaction, rows already changed stay changed even
            ' though False is returned.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaConfigurazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cancels a configuration inside its own transaction: it commits when the inner call returns
    ''' True and rolls back when it returns False.
    ''' </summary>
    Public Function AnnullaConfig(ChiaveConfig As String) As Boolean
        Dim ConnV7 As New OdbcConnection
        Dim TranV7 As OdbcTransaction = Nothing
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            TranV7 = ConnV7.BeginTransaction
            Dim BRet As Boolean
            BRet = AnnullaConfig(ConnV7, TranV7, ChiaveConfig)
            If BRet Then
                TranV7.Commit()
            Else
                TranV7.Rollback()
            End If
            ConnV7.Close()
            Return BRet
        Catch ex As Exception
            ' Undoes partial work if the commit or the inner call throws. Errors here are logged
            ' under "PWNET", not under the current user.
            If TranV7 IsNot Nothing Then TranV7.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    ''' <summary>
    ''' Soft-deletes the row by setting STATO = 'A', which hides it from every read above that
    ''' requires STATO to be null or empty. DITTA must equal the current company exactly, so shared
    ''' rows with an empty DITTA are not matched. The transaction goes straight into the command,
    ''' whether or not it is Nothing.
    ''' </summary>
    Public Function AnnullaConfig(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ChiaveConfig As String) As Boolean
        Try
            Dim StrSql As String
            StrSql = "UPDATE pw_config_xstampa"
            StrSql &= " SET PWUTENTE=?,"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWPROGRAMMA=?,"
            StrSql &= " STATO='A'"
            StrSql &= " WHERE DITTA=?"
            StrSql &= " AND CHIAVE=?"
            Dim Cmd As OdbcCommand
            Cmd = New OdbcCommand(StrSql, DBdata, DBTrann)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Cmd.Parameters.AddWithValue("@CHIAVE", ChiaveConfig)
            ' No matching row, because of a wrong key or another company's row, is reported as
            ' failure and leads the caller to roll back.
            If Cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_AnnullaConfig")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Physically removes a configuration inside its own transaction, committing only when the
    ''' inner call succeeds.
    ''' </summary>
    Public Function EliminaConfig(ChiaveConfig As String) As Boolean
        Dim ConnV7 As New OdbcConnection
        Dim TranV7 As OdbcTransaction = Nothing
        Try
            ConnV7.ConnectionString = Login.DBAziendaString
            ConnV7.Open()
            TranV7 = ConnV7.BeginTransaction
            Dim BRet As Boolean
            BRet = EliminaConfig(ConnV7, TranV7, ChiaveConfig)
            If BRet Then
                TranV7.Commit()
            Else
                TranV7.Rollback()
            End If
            ConnV7.Close()
            Return BRet
        Catch ex As Exception
            If TranV7 IsNot Nothing Then TranV7.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If ConnV7.State <> 0 Then ConnV7.Close()
        End Try
    End Function
    Public Function EliminaConfig(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ChiaveConfig As String) As Boolean
        Try
            ' Each filter is an SQL text fragment that Utility.DeleteRecord combines, with CHIAVE
            ' compared as a quoted string literal. Only ChiaveConfig passes through
            ' Utility.ValidateString, and the company code is inserted as it is.
            Dim FilterCollection As New Specialized.StringCollection
            FilterCollection.Add("DITTA='" & Login.Azienda & "'")
            FilterCollection.Add("CHIAVE='" & Utility.ValidateString(ChiaveConfig, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            ' A result of zero or less from Utility.DeleteRecord, meaning nothing deleted, is
            ' turned into an exception, so the method returns False and the calling overload rolls
            ' back.
            If Utility.DeleteRecord(DBdata, DBTrann, "pw_config_xstampa", FilterCollection, True) <= 0 Then Throw New Exception("er_EliminaConfig")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
#End Region
End Class
