' Maintains rows, keyed by CODICE, of a table whose name is passed in. It can insert, update,
' cancel by setting STATO, restore and delete a row, optionally scoped to the current company in
' DITTA. Per-language descriptions are kept in a companion table named by appending "_desc". Most
' operations come in pairs: the overload taking a connection string opens a connection and a
' transaction, calls the overload taking an open connection and transaction, and commits only when
' that overload returns True; the inner overload runs statements and leaves commit or rollback to
' its caller. Every method logs any exception and returns False, so callers must test the result.
' SettaTabellaInUso records and releases per-session table use in an_tabelle_use, while
' BloccaRecord and SbloccaRecord set and clear row in-use marks through Utility helpers.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche


    ''' <summary>
    ''' Builds one INSERT for Tabella in two passes over ArrayCampiAggiuntivi: the first appends
    ''' column names and the second the matching values. Both loops must therefore visit the list in
    ''' the same order and emit exactly one entry per element. Runs on the caller's connection and
    ''' transaction without committing. On any exception it logs the error and the SQL built so far
    ''' and returns False, leaving rollback to the caller.
    ''' </summary>
    Public Function Inserisci(ByRef DBdata As Odbc.OdbcConnection,
                              ByRef DBTran As Odbc.OdbcTransaction,
                              ByVal Tabella As String,
                              ByVal Codice As String,
                              ByVal Descrizione As String,
                              ByVal ArrayCampiAggiuntivi As ArrayList,
                              ByVal MultiLingua As Boolean,
                              ByVal ArrayDescrizioniInLingua As ArrayList,
                              ByVal UsaDitta As Boolean,
                              ByVal UsaCodiceDescrizione As Boolean
                              ) As Boolean
        '-------------------------------
        'Inserisce Una Nuova Tabella Generica
        'I Parametri Sono:
        '	Codice			Codice Della Riga
        '	Descrizione		Descrizione Della Riga
        'Ritorna
        '	FALSE				OPERAZIONE NON RIUSCITA
        '	TRUE				OPERAZIONE RIUSCITA
        'NOTE
        '	Questa Funzione Inserisce I Dati
        '-------------------------------
        Dim mySQL As String = ""
        Try

            ' The fixed columns line up with the fixed values appended after VALUES: nine columns
            ' here against 0,'','',CURRENT_TIMESTAMP,?,?,company,'',? further down.
            mySQL = "INSERT INTO " & Tabella
            '--- ZENMEFEN FIELDS ---
            mySQL += " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,"

            ' DESCRIZIONE is listed only when UsaCodiceDescrizione is set; the values pass adds
            ' its placeholder under the same condition, keeping column and value counts equal.
            If UsaCodiceDescrizione Then
                mySQL += "DESCRIZIONE,"
            End If

            '--- CAMPI AGGIUNTIVI ---
            For Each elem In ArrayCampiAggiuntivi
                ' CType throws InvalidCastException if an element is not a
                ' ConfigurazioneCampiAggiuntivoTabellaGenerica, which the Catch turns into a False
                ' result.
                Dim ConfigurazioneCampo As ConfigurazioneCampiAggiuntivoTabellaGenerica = CType(elem, ConfigurazioneCampiAggiuntivoTabellaGenerica)
                mySQL = mySQL & ConfigurazioneCampo.Campo & ","
            Next
            ' Drops the comma left by the last column. For example, with no extra fields and
            ' UsaCodiceDescrizione False, "...,STATO,CODICE," becomes "...,STATO,CODICE" before
            ' ")" is appended.
            If mySQL.EndsWith(",") Then mySQL = mySQL.Remove(mySQL.Length - 1, 1)
            mySQL = mySQL & ")"

            ' ODBC binds parameters by position, not by name. Each AddWithValue must therefore
            ' happen in the same order as its ? is appended to mySQL. The text is assigned to the
            ' command only after the whole statement is built.
            Dim Comando As New Odbc.OdbcCommand("", DBdata, DBTran)

            ' INUSE, USERINUSE and PRGINUSE get the literals 0, '' and '', and PWDATA takes the
            ' database's CURRENT_TIMESTAMP. User and program from Login become the first two
            ' parameters; appending "" turns a Nothing into an empty string.
            mySQL = mySQL & " VALUES(0,'','',"
            mySQL += "CURRENT_TIMESTAMP,?,?,"
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            '--- ZENMEFEN FIELDS ---
            If UsaDitta Then
                ' With UsaDitta the current company fills DITTA through a parameter. Otherwise an
                ' empty literal is written, a value the DITTA filters of the other methods accept
                ' alongside NULL.
                mySQL += "?,"
                Comando.Parameters.AddWithValue("DITTA", Utility.ValidateString(Login.Azienda, MatchType.Alfanumerico) & "")
            Else
                mySQL += "'',"
            End If
            ' STATO is always inserted as an empty literal, the same value Ripristina passes to
            ' SetFlag, whereas Annulla passes "A".
            mySQL += "'',"
            mySQL += "?,"
            Comando.Parameters.AddWithValue("CODICE", Utility.ValidateString(Codice, MatchType.Alfanumerico) & "")

            '--- Descrizione ---
            If UsaCodiceDescrizione Then
                mySQL += "?,"
                Comando.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(Descrizione, MatchType.Alfanumerico) & "")
            End If

            '--- CAMPI AGGIUNTIVI ---
            For Each elem In ArrayCampiAggiuntivi
                Dim ConfigurazioneCampo As ConfigurazioneCampiAggiuntivoTabellaGenerica = CType(elem, ConfigurazioneCampiAggiuntivoTabellaGenerica)
                ' Each branch must append exactly one value, either a ? with a matching
                ' AddWithValue or an inline literal, to stay aligned with the column list built in
                ' the first pass.
                Select Case ConfigurazioneCampo.TipologiaCampo
                    Case TipologiaCampo.Boolean
                        Dim myType As String = ""
                        ' For Boolean fields the declared type of the target column is looked up
                        ' in the current database. An empty answer aborts with an exception naming
                        ' the field, because the value format depends on that type.
                        myType = Utility.SQL_getColumnDataType(DBdata, DBTran, DBdata.Database, ConfigurazioneCampo.CodiceTabella, ConfigurazioneCampo.Campo)
                        If (myType & "").Trim = "" Then Throw New Exception("er_RecuperaTIpoCampo_" & ConfigurazioneCampo.Campo)
                        ' Any type containing "varchar", such as varchar or nvarchar, receives the
                        ' lowercased text as a parameter, so "True" is stored as "true". Other
                        ' types get the value parsed by Boolean.Parse, converted by
                        ' Convert_BooleanToInt and inlined. Boolean.Parse accepts only true or
                        ' false in any letter case, so any other input throws and the insert
                        ' returns False.
                        If Not (myType & "").Trim.ToLower.IndexOf("varchar") = -1 Then
                            mySQL += "?,"
                            Comando.Parameters.AddWithValue("VALORE", Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString.ToLower, MatchType.Alfanumerico) & "")
                        Else
                            mySQL += Utility.Convert_BooleanToInt(Boolean.Parse(ConfigurazioneCampo.ValoreInputato.ToString.ToLower)) & ","
                        End If
                    Case TipologiaCampo.Numerico
                        ' A blank value is written as 0. Otherwise Integer.Parse must succeed:
                        ' "42" becomes 42 and is inlined as text, while "4.2" or "abc" throws
                        ' FormatException and the method returns False.
                        If (ConfigurazioneCampo.ValoreInputato & "").trim <> "" Then
                            'Potrebbe non essere numerico
                            mySQL += Utility.ValidateString(Integer.Parse(ConfigurazioneCampo.ValoreInputato), MatchType.Alfanumerico) & ","
                        Else
                            mySQL += "0,"
                        End If
                    Case TipologiaCampo.NumericoDecimale, TipologiaCampo.Importo
                        ' Decimal and amount values are not parsed. Only commas are replaced by
                        ' dots, so "12,50" becomes 12.50, and the result goes through
                        ' ValidateString and is inlined. A blank value becomes 0.
                        If (ConfigurazioneCampo.ValoreInputato & "").trim <> "" Then
                            'Potrebbe non essere numerico
                            mySQL += Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString.Replace(",", "."), MatchType.Alfanumerico) & ","
                        Else
                            mySQL += "0,"
                        End If

                    Case Else
                        ' Every other type is bound as a text parameter. Repeating the name VALORE
                        ' does not matter because ODBC binds by position.
                        mySQL += "?,"
                        Comando.Parameters.AddWithValue("VALORE", Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString, MatchType.Alfanumerico) & "")
                End Select

            Next
            ' Closes the values list the same way as the column list: with no extra fields and
            ' UsaCodiceDescrizione False, "...,'',?," ends as "...,'',?)".
            If mySQL.EndsWith(",") Then mySQL = mySQL.Remove(mySQL.Length - 1, 1)
            mySQL += ")"

            Comando.CommandText = mySQL

            '--- Esegue la Insert ---
            If Not Comando.ExecuteNonQuery = 1 Then
                ' Exactly one inserted row counts as success; any other count is raised as an
                ' exception so the Catch logs it and returns False.
                Throw New Exception("er_Inserisci")
            End If


            '--- Se previste multilingua, esegue anche l'inserimento  ---
            If Not UsaCodiceDescrizione Then
            ElseIf MultiLingua Then
                ' The empty If branch means language descriptions are written only when
                ' UsaCodiceDescrizione is set and MultiLingua is True. They go to Tabella plus
                ' "_desc" inside the same transaction, so a failure there makes the whole insert
                ' return False for the caller to roll back.
                Dim MyFunLingue As New FunzioniLingue(Login)
                If Not MyFunLingue.InserisciValori(DBdata, DBTran, Tabella & "_desc", ArrayDescrizioniInLingua, UsaDitta) Then
                    Throw New Exception("er_Inserisci")
                End If
            End If

            Return True

        Catch ex As Exception
            ' Besides the exception, the SQL text built so far is logged under the key
            ' Anagrafiche_Insert_StrSql; the caller learns of the failure only through the False
            ' result.
            Utility.LogRecord(ex, Login.Utente)
            Utility.LogRecord("Anagrafiche_Insert_StrSql", mySQL, LogLevel.Errore, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the update in its own connection and transaction. It opens DBConnString, begins a
    ''' transaction, calls the overload that takes an open connection, and commits only when that
    ''' overload returns True.
    ''' </summary>
    Public Function Modifica(ByVal DBConnString As String,
                             ByVal Tabella As String,
                             ByVal Codice As String,
                             ByVal Descrizione As String,
                             ByVal ArrayCampiAggiuntivi As ArrayList,
                             ByVal MultiLingua As Boolean,
                             ByVal ArrayDescrizioniInLingua As ArrayList,
                             ByVal UsaDitta As Boolean,
                             ByVal UsaCodiceDescrizione As Boolean) As Boolean
        '----------------------------------------
        'Esegue La Modifica Della Tabella Generica
        'I Parametri Sono:
        '	Codice			Codice Della Riga
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        '----------------------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction was begun before the
        ' failure, for example when Open throws.
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try

            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBtran = DBaziendale.BeginTransaction

            ' A False result is raised as an exception so that one Catch handles rollback and
            ' logging for both a returned failure and a thrown one, undoing the rewritten language
            ' descriptions as well.
            If Not Modifica(DBaziendale, DBtran, Tabella, Codice, Descrizione, ArrayCampiAggiuntivi, MultiLingua, ArrayDescrizioniInLingua, UsaDitta, UsaCodiceDescrizione) Then
                Throw New Exception("er_Modifica")
            End If

            DBtran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path that did not already close it, including after a
            ' rollback.
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the row matching Codice, setting the audit fields, DESCRIZIONE when used, and each
    ''' extra field; CODICE itself is never changed. Nothing is committed or rolled back here.
    ''' Parameters are added in the order of their placeholders: PWUTENTE, PWPROGRAMMA, DESCRIZIONE
    ''' if used, the extra fields, then DITTA if used, and finally CODICE.
    ''' </summary>
    Public Function Modifica(ByRef DBdata As Odbc.OdbcConnection,
                             ByRef DBTran As Odbc.OdbcTransaction,
                             ByVal Tabella As String,
                             ByVal Codice As String,
                             ByVal Descrizione As String,
                             ByVal ArrayCampiAggiuntivi As ArrayList,
                             ByVal MultiLingua As Boolean,
                             ByVal ArrayDescrizioniInLingua As ArrayList,
                             ByVal UsaDitta As Boolean,
                             ByVal UsaCodiceDescrizione As Boolean) As Boolean
        '----------------------------------------
        'Esegue La Modifica Della Tabella Generica
        'I Parametri Sono:
        '	Codice			Codice Della Riga
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        '----------------------------------------
        Dim mySQL As String
        Try

            Dim Comando As New Odbc.OdbcCommand("", DBdata, DBTran)

            mySQL = "UPDATE " & Tabella
            '--- VECCHIO LAYOUT
            mySQL += " SET PWDATA = CURRENT_TIMESTAMP,"
            mySQL = mySQL & " PWUTENTE=?,"
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            mySQL = mySQL & " PWPROGRAMMA=?,"
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            If UsaCodiceDescrizione Then
                mySQL = mySQL & " DESCRIZIONE=?,"
                Comando.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(Descrizione, MatchType.Alfanumerico) & "")
            End If


            '--- CAMPI AGGIUNTIVI ---
            For Each elem In ArrayCampiAggiuntivi
                ' Each extra field is appended as Campo=value using the same value rules as
                ' Inserisci. Blank numbers become 0, decimals have commas turned into dots, and
                ' booleans depend on whether the column type contains varchar.
                Dim ConfigurazioneCampo As ConfigurazioneCampiAggiuntivoTabellaGenerica = CType(elem, ConfigurazioneCampiAggiuntivoTabellaGenerica)
                Select Case ConfigurazioneCampo.TipologiaCampo
                    Case TipologiaCampo.Boolean
                        Dim myType As String = ""
                        myType = Utility.SQL_getColumnDataType(DBdata, DBTran, DBdata.Database, ConfigurazioneCampo.CodiceTabella, ConfigurazioneCampo.Campo)
                        If (myType & "").Trim = "" Then Throw New Exception("er_RecuperaTIpoCampo_" & ConfigurazioneCampo.Campo)
                        If Not (myType & "").Trim.ToLower.IndexOf("varchar") = -1 Then
                            mySQL = mySQL & ConfigurazioneCampo.Campo & "=?,"
                            Comando.Parameters.AddWithValue("VALORE", Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString.ToLower, MatchType.Alfanumerico) & "")
                        Else
                            mySQL = mySQL & ConfigurazioneCampo.Campo & "=" & Utility.Convert_BooleanToInt(Boolean.Parse(ConfigurazioneCampo.ValoreInputato.ToString.ToLower)) & ","
                        End If
                    Case TipologiaCampo.Numerico
                        If (ConfigurazioneCampo.ValoreInputato & "").trim <> "" Then
                            mySQL = mySQL & ConfigurazioneCampo.Campo & "=" & Utility.ValidateString(Integer.Parse(ConfigurazioneCampo.ValoreInputato), MatchType.Alfanumerico) & ","
                        Else
                            mySQL = mySQL & ConfigurazioneCampo.Campo & "=0,"
                        End If
                    Case TipologiaCampo.NumericoDecimale, TipologiaCampo.Importo
                        If (ConfigurazioneCampo.ValoreInputato & "").trim <> "" Then
                            'Potrebbe non essere numerico
                            mySQL = mySQL & ConfigurazioneCampo.Campo & "=" & Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString.Replace(",", "."), MatchType.Alfanumerico) & ","
                        Else
                            mySQL += ConfigurazioneCampo.Campo & "=0,"
                        End If
                    Case Else
                        mySQL = mySQL & ConfigurazioneCampo.Campo & "=?,"
                        Comando.Parameters.AddWithValue("VALORE", Utility.ValidateString(ConfigurazioneCampo.ValoreInputato.ToString, MatchType.Alfanumerico) & "")
                End Select

            Next
            ' Drops the trailing comma before WHERE. The SET list always holds at least the audit
            ' columns, so it is never empty.
            If mySQL.EndsWith(",") Then mySQL = mySQL.Remove(mySQL.Length - 1, 1)

            ' The filter matches rows shared by all companies (DITTA empty or NULL) and, with
            ' UsaDitta, rows of the current company. If a shared row and a company row carry the
            ' same code, two rows are updated and the count check below makes the method return
            ' False.
            If UsaDitta Then
                mySQL = mySQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Else
                mySQL = mySQL & " WHERE (DITTA IS NULL OR DITTA='')"
            End If
            mySQL = mySQL & " AND CODICE=?"
            Comando.Parameters.AddWithValue("CODICE", Codice & "")

            Comando.CommandText = mySQL
            ' Exactly one updated row is required. Zero, when no row has that code in scope, or
            ' more than one both return False.
            If Not Comando.ExecuteNonQuery = 1 Then
                Throw New Exception("er_Modifica")
            End If

            ' When descriptions apply, all language rows of this code are first removed from
            ' Tabella plus "_desc", then the new list is inserted. The result of the removal is
            ' stored in RispostaLingua but not tested, so only a failed insert aborts.
            If Not UsaCodiceDescrizione Then
            ElseIf MultiLingua Then
                Dim MyFunzioniLingue As New FunzioniLingue(Login)
                Dim RispostaLingua As Boolean
                RispostaLingua = MyFunzioniLingue.EliminaValore(DBdata, DBTran, Tabella & "_desc", Codice, UsaDitta)
                If Not MyFunzioniLingue.InserisciValori(DBdata, DBTran, Tabella & "_desc", ArrayDescrizioniInLingua, UsaDitta) Then
                    Throw New Exception("er_InserisciValori")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same open, call, commit-or-rollback pattern as the connection-string Modifica, applied to
    ''' cancelling a row.
    ''' </summary>
    Public Function Annulla(ByVal DBConnString As String,
                            ByVal Tabella As String,
                            ByVal Codice As String,
                            ByVal MultiLingua As Boolean,
                            ByVal UsaDitta As Boolean) As Boolean

        '----------------------------------------
        'Annulla Il Record Presente Nella Tabella Generica
        'I Parametri Sono:
        '	Codice			Codice Della Tabella Generica
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        'Note:
        '	Questa Funzione Ripristina Un'eventuale Tran Precedentemente Aperta
        '-----------------------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try

            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBtran = DBaziendale.BeginTransaction

            If Not Annulla(DBaziendale, DBtran, Tabella, Codice, MultiLingua, UsaDitta) Then
                Throw New Exception("er_Annulla")
            End If

            DBtran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try

    End Function

    ''' <summary>
    ''' Cancels the row with Codice without removing it, by calling SetFlag with "A" and "STATO" and
    ''' the conditions collected in sc; SetFlag must return exactly 1. With MultiLingua the "_desc"
    ''' table is processed through AnnullaValore. The conditions are built as SQL text rather than
    ''' parameters, so single quotes in the company and code are doubled.
    ''' </summary>
    Public Function Annulla(ByRef DBdata As Odbc.OdbcConnection,
                            ByRef DBTran As Odbc.OdbcTransaction,
                            ByVal Tabella As String,
                            ByVal Codice As String,
                            ByVal MultiLingua As Boolean,
                            ByVal UsaDitta As Boolean) As Boolean

        '----------------------------------------
        'Annulla Il Record Presente Nella Tabella Generica
        'I Parametri Sono:
        '	Codice			Codice Della Tabella Generica
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        '----------------------------------------
        Try
            Dim sc As New System.Collections.Specialized.StringCollection
            '--- Controlla Ditta ---
            If UsaDitta Then
                ' Doubling quotes turns a code such as O'K into the literal 'O''K'. Appending ""
                ' first turns Nothing into an empty string.
                sc.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')")
            Else
                ' Without UsaDitta only rows shared by all companies, with DITTA empty or NULL,
                ' can match.
                sc.Add("(DITTA='' OR DITTA IS NULL)")
            End If

            sc.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")

            '--- Annulla Record ---
            If Not Utility.SetFlag(DBdata, DBTran, Tabella, "A", "STATO", sc) = 1 Then
                Throw New Exception("er_annulla")
            End If

            ' Language rows are processed whenever MultiLingua is set; this method has no
            ' UsaCodiceDescrizione argument to check, unlike Inserisci and Modifica.
            If MultiLingua Then
                Dim MyFunzioniLingue As New FunzioniLingue(Login)
                If Not MyFunzioniLingue.AnnullaValore(DBdata, DBTran, Tabella & "_desc", Codice, UsaDitta) Then
                    Throw New Exception("er_annulla")
                End If
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, call, commit-or-rollback pattern as the other wrappers, applied to restoring a
    ''' cancelled row.
    ''' </summary>
    Public Function Ripristina(ByVal DBConnString As String,
                               ByVal Tabella As String,
                               ByVal Codice As String,
                               ByVal MultiLingua As Boolean,
                               ByVal UsaDitta As Boolean) As Boolean
        '-----------------------
        'Ripristina Il Record Presente Nella Tabella
        'I Parametri Sono:
        '	Codice			Codice Della Tabella Generica
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        'Note:
        '	Questa Funzione Annulla Una Eventuale Tran Aperta
        '------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try

            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBtran = DBaziendale.BeginTransaction

            If Not Ripristina(DBaziendale, DBtran, Tabella, Codice, MultiLingua, UsaDitta) Then
                Throw New Exception("er_Ripristina")
            End If

            DBtran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Annulla with the same filters, but passes an empty string to SetFlag where Annulla
    ''' passes "A". It again requires exactly one row, then calls RipristinaValore on the "_desc"
    ''' table when MultiLingua is set.
    ''' </summary>
    Public Function Ripristina(ByRef DBdata As Odbc.OdbcConnection,
                               ByRef DBTran As Odbc.OdbcTransaction,
                               ByVal Tabella As String,
                               ByVal Codice As String,
                               ByVal MultiLingua As Boolean,
                               ByVal UsaDitta As Boolean) As Boolean
        '-----------------------
        'Ripristina Il Record Presente Nella Tabella
        'I Parametri Sono:
        '	Codice			Codice Della Tabella Generica
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        '------------------------

        Try
            Dim sc As New System.Collections.Specialized.StringCollection

            '--- Controlla Ditta ---
            If UsaDitta Then
                sc.Add("(DITTA='" & (Login.Azienda & "").Replace("'", "''") & "' OR DITTA='' OR DITTA IS NULL)")
            Else
                sc.Add("(DITTA='' OR DITTA IS NULL)")
            End If

            sc.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")
            ' A result other than 1, whether no matching row or several rows sharing the code
            ' across shared and company scope, aborts the restore.
            If Not Utility.SetFlag(DBdata, DBTran, Tabella, "", "STATO", sc) = 1 Then
                Throw New Exception("er_Ripristina")
            End If

            If MultiLingua Then
                Dim MyFunzioniLingue As New FunzioniLingue(Login)
                If Not MyFunzioniLingue.RipristinaValore(DBdata, DBTran, Tabella & "_desc", Codice, UsaDitta) Then
                    Throw New Exception("er_Ripristina")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, call, commit-or-rollback pattern as the other wrappers, applied to deleting a
    ''' row.
    ''' </summary>
    Public Function Elimina(ByVal DBConnString As String,
                            ByVal Tabella As String,
                            ByVal Codice As String,
                            ByVal MultiLingua As Boolean,
                            ByVal UsaDitta As Boolean) As Boolean
        '----------------------------
        'Effettua La MANCATA Eliminazione Fisica Del Codice Dalla Tabella
        'I Parametri Sono:
        '	Codice			Codice Della Riga Da Eliminare
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        'N.B:
        '	Questa Funzione Esegue Anche Una Eventuale ROLLBACK
        '-----------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try

            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBtran = DBaziendale.BeginTransaction

            If Not Elimina(DBaziendale, DBtran, Tabella, Codice, MultiLingua, UsaDitta) Then
                Throw New Exception("er_Elimina")
            End If

            DBtran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBaziendale.State = ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row through Utility.DeleteRecord with the same company and code conditions as
    ''' Annulla, requiring a result of exactly 1. When MultiLingua is set it then removes the
    ''' language rows with EliminaValore. Any failure returns False, and the caller's transaction
    ''' decides whether the delete is kept.
    ''' </summary>
    Public Function Elimina(ByRef DBdata As Odbc.OdbcConnection,
                            ByRef DBTran As Odbc.OdbcTransaction,
                            ByVal Tabella As String,
                            ByVal Codice As String,
                            ByVal MultiLingua As Boolean,
                            ByVal UsaDitta As Boolean) As Boolean
        '----------------------------
        'Effettua La MANCATA Eliminazione Fisica Del Codice Dalla Tabella
        'I Parametri Sono:
        '	Codice			Codice Della Riga Da Eliminare
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        '-----------------------------
        Try
            Dim sc As New System.Collections.Specialized.StringCollection
            If UsaDitta Then
                sc.Add("(DITTA='" & (Login.Azienda & "").Replace("'", "''") & "' OR DITTA='' OR DITTA IS NULL)")
            Else
                sc.Add("(DITTA='' OR DITTA IS NULL)")
            End If
            sc.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")
            If Not Utility.DeleteRecord(DBdata, DBTran, Tabella, sc, True) = 1 Then
                Throw New Exception("er_Elimina")
            End If


            If MultiLingua Then
                Dim MyFunzioniLingue As New FunzioniLingue(Login)
                If Not MyFunzioniLingue.EliminaValore(DBdata, DBTran, Tabella & "_desc", Codice, UsaDitta) Then
                    Throw New Exception("er_Elimina")
                End If
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, it connects through Login.DBString rather than a passed
    ''' connection string. The DataBase argument is only stored in the DB column of an_tabelle_use
    ''' and is not used to connect.
    ''' </summary>
    Public Function SettaTabellaInUso(ByVal Tabella As String,
                                      ByVal TabellaInUso As Boolean,
                                      ByVal DataBase As String,
                                      ByVal SbloccaInteroLogin As Boolean,
                                      Optional ByVal SessionID As String = "SessionID") As Boolean
        '----------------------------------
        'Setta Il Valore Inuse Della Tabella
        'N.B.:
        '	La Funzione Può Dare Problemi Con Gli Utilities Impostati
        ' Per Un Versione Più Vecchia Del Prodotto
        '----------------------------------
        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()

            DBTran = DB.BeginTransaction

            If Not SettaTabellaInUso(DB, DBTran, Tabella, TabellaInUso, DataBase, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SettaTabellaInUso")
            End If

            DBTran.Commit()
            DB.Close()
            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keeps one row per session and table in an_tabelle_use. Marking a table in use inserts that
    ''' row only when a count finds none, so repeated calls add nothing more. Releasing deletes the
    ''' matching rows and succeeds even when none is deleted, because the count kept in Hitt is
    ''' never checked.
    ''' </summary>
    Public Function SettaTabellaInUso(ByRef DB As Odbc.OdbcConnection,
                                      ByRef DBTran As Odbc.OdbcTransaction,
                                      ByVal Tabella As String,
                                      ByVal TabellaInUso As Boolean,
                                      ByVal DataBase As String,
                                      ByVal SbloccaInteroLogin As Boolean,
                                      Optional ByVal SessionID As String = "SessionID") As Boolean
        '----------------------------------
        'Setta Il Valore Inuse Della Tabella
        'N.B.:
        '	La Funzione Può Dare Problemi Con Gli Utilities Impostati
        ' Per Un Versione Più Vecchia Del Prodotto
        '----------------------------------
        Dim mySQL As String
        Dim Comando As Odbc.OdbcCommand
        Dim Hitt As Integer
        Try
            If TabellaInUso Then
                ' The count is per SESSIONID and CODICE, where CODICE holds the table name rather
                ' than a row code.
                mySQL = "SELECT COUNT(*) FROM an_tabelle_use WHERE SESSIONID=? AND CODICE=?"
                Comando = New Odbc.OdbcCommand(mySQL, DB, DBTran)
                Comando.Parameters.AddWithValue("SESSIONID", Login.SessionID & "")
                Comando.Parameters.AddWithValue("CODICE", Tabella & "")
                '--- Se Non Presente La Tabella Viene Aggiunta ---
                If Comando.ExecuteScalar <= 0 Then
                    ' Reached only when the count is 0. It stores the session, the table name, the
                    ' DataBase argument and the company group, and requires exactly one inserted
                    ' row.
                    mySQL = "INSERT INTO an_tabelle_use (SESSIONID,CODICE,DB,GRUPPOAZIENDE) VALUES(?,?,?,?)"
                    Comando = New Odbc.OdbcCommand(mySQL, DB, DBTran)
                    Comando.Parameters.AddWithValue("SESSIONID", Login.SessionID & "")
                    Comando.Parameters.AddWithValue("CODICE", Tabella & "")
                    Comando.Parameters.AddWithValue("DB", DataBase & "")
                    Comando.Parameters.AddWithValue("GRUPPOAZIENDE", Login.GruppoAzienda & "")
                    If Not Comando.ExecuteNonQuery = 1 Then
                        Throw New Exception("er_SettaTabellaInUso")
                    End If
                End If
            Else
                '--- Libera Tabella In Uso ---
                Dim ValoreSessione As String
                mySQL = "DELETE FROM an_tabelle_use "
                ' With SbloccaInteroLogin the pattern is IDLogin followed by %. For an IDLogin of
                ' "ABC", every SESSIONID starting with ABC is released; otherwise a single session
                ' is matched.
                If SbloccaInteroLogin Then
                    mySQL += " WHERE SESSIONID LIKE ?"
                    ValoreSessione = Login.IDLogin & "%"
                Else
                    ' The default argument, the literal "SessionID", selects the current
                    ' Login.SessionID; any other value names the session to release.
                    If SessionID = "SessionID" Then
                        mySQL += " WHERE SESSIONID=?"
                        ValoreSessione = Login.SessionID & ""
                    Else
                        mySQL += " WHERE SESSIONID=?"
                        ValoreSessione = SessionID & ""
                    End If
                End If

                mySQL += " AND CODICE=?"
                Comando = New Odbc.OdbcCommand(mySQL, DB, DBTran)
                Comando.Parameters.AddWithValue("SESSIONID", ValoreSessione)
                Comando.Parameters.AddWithValue("CODICE", Tabella & "")
                Hitt = Comando.ExecuteNonQuery
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function BloccaRecord(ByVal DBConnString As String,
                                ByVal Tabella As String,
                                ByVal Codice As String,
                                ByVal UsaDitta As Boolean) As Boolean

        '-----------------------------------------
        'Setta Il Record Come Busy
        'I Parametri Sono:
        '	Codice			Codice Della Tabella
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        'Note:
        '	La Funzione Prima Controlla Che Il Record non Sia Già Inuse
        '	Ma Se Inuse = prgNull Può Riscriverrlo
        '	Se Già Inuse e Con PrgInUse <> prgNull Lo Inibisce
        '-----------------------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            ''--- Apre DB ---
            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBTran = DBaziendale.BeginTransaction

            If Not BloccaRecord(DBaziendale, DBTran, Tabella, Codice, UsaDitta) Then
                Throw New Exception("er_BloccaRecord")
            End If

            DBTran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses IsDBRecordLock to check whether the row with Codice is already marked in use. If it is
    ''' not, it marks the row through DBRecordLock with the program string
    ''' "GestioneTabelleGeneriche", the same string SbloccaRecord puts in its PRGINUSE filter. An
    ''' already-marked row takes the empty branch and still returns True, so the result does not say
    ''' whether this session obtained the mark.
    ''' </summary>
    Public Function BloccaRecord(ByRef DBdata As Odbc.OdbcConnection,
                                 ByRef DBTran As Odbc.OdbcTransaction,
                                 ByVal Tabella As String,
                                 ByVal Codice As String,
                                 ByVal UsaDitta As Boolean) As Boolean

        '-----------------------------------------
        'Setta Il Record Come Busy
        'I Parametri Sono:
        '	Codice			Codice Della Tabella
        'Ritorna:
        '	FALSE					OPERAZIONE NON RIUSCITA
        '	TRUE					OPERAZIONE RIUSCITA
        'Note:
        '	La Funzione Prima Controlla Che Il Record non Sia Già Inuse
        '	Ma Se Inuse = prgNull Può Riscriverrlo
        '	Se Già Inuse e Con PrgInUse <> prgNull Lo Inibisce
        '-----------------------------------------
        Try

            Dim sc As New System.Collections.Specialized.StringCollection
            ' The condition holds only CODICE; no DITTA condition is added here, and UsaDitta is
            ' passed on to DBRecordLock instead.
            sc.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")

            '--- Controlla Se Il Record E'Inuse ---
            If Utility.IsDBRecordLock(DBdata, DBTran, sc, Tabella, True).isLock Then
            Else
                '--- Setta Il Record Inuse ---
                If Not Utility.DBRecordLock(DBdata, DBTran, Tabella, sc, True, "SessionID", "GestioneTabelleGeneriche", UsaDitta) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, call, commit-or-rollback pattern as the other wrappers, applied to releasing
    ''' in-use marks.
    ''' </summary>
    Public Function SbloccaRecord(ByVal DBConnString As String,
                                  ByVal Tabella As String,
                                  ByVal SbloccaInteroLogin As Boolean,
                                  Optional ByVal SessionID As String = "SessionID") As Boolean
        '-----------------------------------------
        'Funzione Che Serve Per Sbloccare Un Record
        '-----------------------------------------
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            ''--- Apre DB ---
            DBaziendale.ConnectionString = DBConnString
            DBaziendale.Open()
            DBTran = DBaziendale.BeginTransaction

            If Not SbloccaRecord(DBaziendale, DBTran, Tabella, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecord")
            End If

            DBTran.Commit()
            DBaziendale.Close()
            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then DBaziendale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears the in-use marks on Tabella by calling DBRecordLock with False and a filter on
    ''' USERINUSE and PRGINUSE='GestioneTabelleGeneriche'. The filter targets one session or every
    ''' session of the login. There is no CODICE condition, so all rows of the table marked by that
    ''' session through this program are released at once. The choice of session follows the same
    ''' rules as SettaTabellaInUso.
    ''' </summary>
    Public Function SbloccaRecord(ByRef DBdata As Odbc.OdbcConnection,
                                  ByRef DBTran As Odbc.OdbcTransaction,
                                  ByVal Tabella As String,
                                  ByVal SbloccaInteroLogin As Boolean,
                                  Optional ByVal SessionID As String = "SessionID") As Boolean
        '-----------------------------------------
        'Funzione Che Serve Per Sbloccare Un Record
        '-----------------------------------------
        Try

            Dim CollRicerca As System.Collections.Specialized.StringCollection
            CollRicerca = New System.Collections.Specialized.StringCollection


            '--- Controlla Sblocco Intero Login ---
            If SbloccaInteroLogin Then
                ' LIKE with IDLogin plus % selects every USERINUSE value beginning with the login
                ' id, with quotes doubled as in the other text filters.
                CollRicerca.Add("USERINUSE LIKE'" & (Login.IDLogin & "").Replace("'", "''") & "%'")
            Else
                If SessionID = "SessionID" Then
                    CollRicerca.Add("USERINUSE='" & (Login.SessionID & "").Replace("'", "''") & "'")
                Else
                    CollRicerca.Add("USERINUSE='" & (SessionID & "").Replace("'", "''") & "'")
                End If
            End If

            CollRicerca.Add("PRGINUSE='GestioneTabelleGeneriche'")
            ' DBRecordLock receives False here, where BloccaRecord passes True, and UsaDitta is
            ' always False, so no company condition is requested.
            If Not Utility.DBRecordLock(DBdata, DBTran, Tabella, CollRicerca, False, "SessionID", "GestioneTabelleGeneriche", False) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
