' Stores maintenance and control plans for equipment in two tables: an_prod_attr_pcm, whose rows
' carry a product code, and an_prod_attr_pcm_def, whose rows hold default plans per company. Most
' operations come in pairs. A self-contained overload opens a connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes a connection and
' transaction, then commits or rolls back. The transactional overloads build SQL by concatenation
' and require exactly one affected row; on failure they log the exception and return False rather
' than throwing. Reads fill a DataTable and turn each default-plan row into an object through one
' shared mapper.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAttrezzature

#Region "Piano controlli manutenzione attrezzature automatica"

    ''' <summary>
    ''' Inserts one product-level plan using the caller's open connection and transaction.
    ''' Committing or rolling back is left to the caller, who learns of a failure only through the
    ''' False return, since the exception is logged and swallowed here.
    ''' </summary>
    Public Function InserisciPianoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                           CodiceProdotto As String, TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                           TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                           Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                           ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Try
            ' The new key is one more than the highest CHIAVE in the whole table, not only in the
            ' current company's rows: with a maximum of 7 the row gets 8. On an empty table MAX
            ' gives a database null, which concatenated with "" becomes "", so Chiave stays 1.
            Dim Chiave As Integer = 1
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM an_prod_attr_pcm"
            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim IndS As String = Comando.ExecuteScalar & ""
            If IndS <> "" Then Chiave = Integer.Parse(IndS) + 1

            'Inserimento del record in an_prod_attr_pcm
            Sql = "INSERT INTO an_prod_attr_pcm (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql = Sql & "CHIAVE,CODICEPRODOTTO,TIPOCONTRMANUTEN,DESCRIZIONE,TIPOCICLO,VARIABILECICLO,DESCRIZIONECICLO,AVVISO1,AVVISO2,IMPOSTASTATOATTREZZATURA,IMPOSTABLOCCOUTIL,VARIABILEULTIMOCICLO)"
            ' Bookkeeping columns are set to INUSE 0, empty USERINUSE, PRGINUSE, PWPROGRAMMA and
            ' STATO, PWUTENTE from the logged user and DITTA from the current company. PWDATA is
            ' not in the column list, so unlike the update methods the insert does not write it.
            Sql = Sql & " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            Sql = Sql & Chiave & ","
            ' Text arguments pass through Utility.ValidateString before being placed between
            ' quotes. Descrizione and DescrizioneCiclo are turned from Nothing into an empty
            ' string first.
            Sql = Sql & "'" & Utility.ValidateString(CodiceProdotto, MatchType.Indifferente) & "',"
            ' Enum arguments are stored as their integer values, and the mapper casts them back
            ' with CType when reading.
            Sql = Sql & CInt(TipoContrManuten) & ","
            Sql = Sql & "'" & Utility.ValidateString(If(Descrizione, ""), MatchType.Indifferente) & "',"
            Sql = Sql & CInt(TipoCiclo) & ","
            Sql = Sql & VariabileCiclo & ","
            Sql = Sql & "'" & Utility.ValidateString(If(DescrizioneCiclo, ""), MatchType.Indifferente) & "',"
            Sql = Sql & Avviso1 & ","
            Sql = Sql & Avviso2 & ","
            Sql = Sql & CInt(ImpostaStatoAttrezzatura) & ","
            Sql = Sql & CInt(ImpostaBloccoUtil) & ","
            ' VARIABILEULTIMOCICLO starts at 0, and only
            ' AggiornaUltimoCicloPianoContrManutenAttrezzatura changes it afterwards.
            Sql = Sql & "0)"

            Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Any count other than exactly one inserted row becomes an exception, so it reaches
            ' the same log-and-return-False path as a database error.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciPianoContrManutenAttrezzatura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction. The inner overload swallows its own exceptions and
    ''' returns False, so that False is rethrown here to reach the Catch and its rollback. A failure
    ''' is therefore logged twice, once by each method.
    ''' </summary>
    Public Function ModificaPianoContrManutenAttrezzatura(ChiavePiano As Integer, TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                          TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                          Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                          ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If ModificaPianoContrManutenAttrezzatura(DBData, DBDataTran, ChiavePiano, TipoContrManuten, Descrizione, TipoCiclo, VariabileCiclo, DescrizioneCiclo, _
                                                     Avviso1, Avviso2, ImpostaStatoAttrezzatura, ImpostaBloccoUtil) = False Then Throw New Exception("er_ModificaPianoContrManutenAttrezzatura")
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' tried only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed. After the explicit Close on the success path the
            ' check is false, and no second Close happens.
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the plan with key ChiavePiano and stamps PWDATA, PWUTENTE
    ''' and PWPROGRAMMA. CODICEPRODOTTO and VARIABILEULTIMOCICLO are left as they are. A key that
    ''' matches no row gives zero affected rows and so a False result.
    ''' </summary>
    Public Function ModificaPianoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiavePiano As Integer, TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                          TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                          Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                          ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_attr_pcm"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " TIPOCONTRMANUTEN=" & CInt(TipoContrManuten) & ","
            Sql = Sql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.Indifferente) & "',"
            Sql = Sql & " TIPOCICLO=" & CInt(TipoCiclo) & ","
            Sql = Sql & " VARIABILECICLO=" & VariabileCiclo & ","
            Sql = Sql & " DESCRIZIONECICLO='" & Utility.ValidateString(If(DescrizioneCiclo, ""), MatchType.Indifferente) & "',"
            Sql = Sql & " AVVISO1=" & Avviso1 & ","
            Sql = Sql & " AVVISO2=" & Avviso2 & ","
            Sql = Sql & " IMPOSTASTATOATTREZZATURA=" & CInt(ImpostaStatoAttrezzatura) & ","
            Sql = Sql & " IMPOSTABLOCCOUTIL=" & CInt(ImpostaBloccoUtil)
            ' The row is matched only by CHIAVE. Because keys come from MAX over the whole table,
            ' they are unique across companies.
            Sql = Sql & " WHERE CHIAVE=" & ChiavePiano

            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPianoContrManutenAttrezzatura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one product-level plan by key in its own transaction, with the same rethrow-on-False
    ''' and rollback pattern as the other self-contained overloads.
    ''' </summary>
    Public Function EliminaPianoContrManutenAttrezzatura(ChiaveControllo As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If EliminaPianoContrManutenAttrezzatura(DBData, DBDataTran, ChiaveControllo) = False Then Throw New Exception("er_EliminaPianoContrManutenAttrezzatura")
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The delete criteria go to Utility.DeleteRecord as a collection of "column=value" strings,
    ''' here one CHIAVE condition. Success requires a returned count of exactly 1, so a key that is
    ''' already gone fails and is logged.
    ''' </summary>
    Public Function EliminaPianoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveControllo As Integer) As Boolean
        Try
            Dim Keys As New System.Collections.Specialized.StringCollection
            Keys.Add("CHIAVE=" & ChiaveControllo)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_attr_pcm", Keys, True) <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the last cycle value of a plan in its own transaction, and rolls back if the inner
    ''' update does not hit exactly one row.
    ''' </summary>
    Public Function AggiornaUltimoCicloPianoContrManutenAttrezzatura(ChiavePiano As Integer, VariabileUltimoCiclo As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If AggiornaUltimoCicloPianoContrManutenAttrezzatura(DBData, DBDataTran, ChiavePiano, VariabileUltimoCiclo) = False Then Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates only VARIABILEULTIMOCICLO and the audit columns, leaving the plan definition
    ''' untouched. It is the one place that moves that column away from the 0 written at insert.
    ''' </summary>
    Public Function AggiornaUltimoCicloPianoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiavePiano As Integer, VariabileUltimoCiclo As Integer) As Boolean
        Try
            Dim Sql As String = "UPDATE an_prod_attr_pcm"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " VARIABILEULTIMOCICLO=" & VariabileUltimoCiclo
            Sql = Sql & " WHERE CHIAVE=" & ChiavePiano

            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Piano controlli manutenzione attrezzature automatica DEFAULT"

    ''' <summary>
    ''' Maps the row at the enumerator's current position into a
    ''' PianoContrManutenAttrezzaturaDefault, so the caller must already have called MoveNext and
    ''' got True. Integer columns go through CInt and enum columns through CType. If a conversion
    ''' throws, for example on a database null, the method returns Nothing instead of a partly
    ''' filled object.
    ''' </summary>
    Private Function RiempiStrutturaPianoContrManutenAttrezzaturaDefault(RigheDati As IEnumerator) As PianoContrManutenAttrezzaturaDefault
        Try
            Dim pianoContrManutenAttrezzatura As New PianoContrManutenAttrezzaturaDefault With {.Chiave = CInt(RigheDati.Current("CHIAVE")), _
                                         .TipoControllo = CType(RigheDati.Current("TIPOCONTRMANUTEN"), TipoContrManutenAttrezzatura), _
                                         .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                                         .TipoCicloControllo = CType(RigheDati.Current("TIPOCICLO"), TipoCicloContrManutenAttrezzatura), _
                                         .VariabileCicloControllo = CInt(RigheDati.Current("VARIABILECICLO")), _
                                         .DescrizioneCicloControllo = RigheDati.Current("DESCRIZIONECICLO"), _
                                         .Avviso1 = CInt(RigheDati.Current("AVVISO1")), _
                                         .Avviso2 = CInt(RigheDati.Current("AVVISO2")), _
                                         .ImpostaStatoAttrezzo = CType(RigheDati.Current("IMPOSTASTATOATTREZZATURA"), StatoAttrezzatura), _
                                         .ImpostaBloccoUtil = CType(RigheDati.Current("IMPOSTABLOCCOUTIL"), ImpostaBloccoUtilizzoAttrezzatura), _
                                         .VariabileUltimoCiclo = CInt(RigheDati.Current("VARIABILEULTIMOCICLO"))}
            Return pianoContrManutenAttrezzatura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction. A Return inside Try still runs
    ''' Finally, so the connection is closed after the read.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzaturaDefault(ChiaveControllo As Integer) As PianoContrManutenAttrezzaturaDefault
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaPianoContrManutenAttrezzaturaDefault(DBData, Nothing, ChiaveControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. It passes Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzaturaDefault(ByRef DBdata As Odbc.OdbcConnection, ChiaveControllo As Integer) As PianoContrManutenAttrezzaturaDefault
        Try
            Return RecuperaPianoContrManutenAttrezzaturaDefault(DBdata, Nothing, ChiaveControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a default plan by key only, with no DITTA filter. If no row matches, the empty
    ''' object created below is returned rather than Nothing. If more than one row matched, the loop
    ''' would keep the last one. Nothing signals a logged error.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzaturaDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveControllo As Integer) As PianoContrManutenAttrezzaturaDefault
        Try
            Dim pianoContrManutenAttrezzatura As New PianoContrManutenAttrezzaturaDefault
            Dim Sql As String = "SELECT * FROM an_prod_attr_pcm_def WHERE CHIAVE=" & ChiaveControllo
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is supplied; otherwise it
            ' runs on the bare connection.
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Da As New Odbc.OdbcDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                ' If mapping fails, this assignment replaces the empty object with Nothing, so a
                ' bad row and an error look the same to the caller.
                pianoContrManutenAttrezzatura = RiempiStrutturaPianoContrManutenAttrezzaturaDefault(RigheDati)
            Loop

            Return pianoContrManutenAttrezzatura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around a read of all default plans of the current
    ''' company.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzaturaDefault() As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaPianiContrManutenAttrezzaturaDefault(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzaturaDefault(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaListaPianiContrManutenAttrezzaturaDefault(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every default plan whose DITTA equals Login.Azienda as an ArrayList of
    ''' PianoContrManutenAttrezzaturaDefault. The list is empty when there are none, and the method
    ''' returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzaturaDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim ListaPianiControlli As New ArrayList
            Dim Sql As String = "SELECT * FROM an_prod_attr_pcm_def WHERE DITTA='" & Login.Azienda & "'"
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Da As New Odbc.OdbcDataAdapter(Comando)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                ' A row that fails mapping is still added, as Nothing, so code that walks this
                ' list must allow null entries.
                ListaPianiControlli.Add(RiempiStrutturaPianoContrManutenAttrezzaturaDefault(RigheDati))
            Loop

            Return ListaPianiControlli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a default plan in its own transaction, turning a False from the inner overload into
    ''' a rollback.
    ''' </summary>
    Public Function InserisciPianoContrManutenAttrezzaturaDefault(TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                                  TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                                  Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                                  ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If InserisciPianoContrManutenAttrezzaturaDefault(DBData, DBDataTran, TipoContrManuten, Descrizione, TipoCiclo, VariabileCiclo, DescrizioneCiclo, _
                                                             Avviso1, Avviso2, ImpostaStatoAttrezzatura, ImpostaBloccoUtil) = False Then Throw New Exception("er_InserisciPianoContrManutenAttrezzaturaDefault")
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works like the product-level insert but targets an_prod_attr_pcm_def and has no
    ''' CODICEPRODOTTO column. The caller supplies and finishes the transaction.
    ''' </summary>
    Public Function InserisciPianoContrManutenAttrezzaturaDefault(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                                  TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                                  Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                                  ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Try
            ' Keys here come from MAX over an_prod_attr_pcm_def alone, so default and
            ' product-level plans are numbered independently. Both tables can hold a row with
            ' CHIAVE 1.
            Dim Chiave As Integer = 1
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM an_prod_attr_pcm_def"
            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim IndS As String = Comando.ExecuteScalar & ""
            If IndS <> "" Then Chiave = Integer.Parse(IndS) + 1

            'Inserimento del record in an_prod_attr_pcm_def
            Sql = "INSERT INTO an_prod_attr_pcm_def (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql = Sql & "CHIAVE,TIPOCONTRMANUTEN,DESCRIZIONE,TIPOCICLO,VARIABILECICLO,DESCRIZIONECICLO,AVVISO1,AVVISO2,IMPOSTASTATOATTREZZATURA,IMPOSTABLOCCOUTIL,VARIABILEULTIMOCICLO)"
            ' The bookkeeping values are the same as in the product-level insert: DITTA from the
            ' current company, PWUTENTE from the logged user, the other flags zero or empty.
            Sql = Sql & " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            Sql = Sql & Chiave & ","
            Sql = Sql & CInt(TipoContrManuten) & ","
            Sql = Sql & "'" & Utility.ValidateString(If(Descrizione, ""), MatchType.Indifferente) & "',"
            Sql = Sql & CInt(TipoCiclo) & ","
            Sql = Sql & VariabileCiclo & ","
            Sql = Sql & "'" & Utility.ValidateString(If(DescrizioneCiclo, ""), MatchType.Indifferente) & "',"
            Sql = Sql & Avviso1 & ","
            Sql = Sql & Avviso2 & ","
            Sql = Sql & CInt(ImpostaStatoAttrezzatura) & ","
            Sql = Sql & CInt(ImpostaBloccoUtil) & ","
            ' The last-cycle value of a new default plan starts at 0, as for product-level plans.
            Sql = Sql & "0)"

            Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one inserted row is required. Any other count is thrown so the Catch logs it
            ' and returns False.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciPianoContrManutenAttrezzaturaDefault")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a default plan by key in its own transaction. It delegates to the overload taking a
    ''' connection and transaction, and rolls back when that returns False.
    ''' </summary>
    Public Function ModificaPianoContrManutenAttrezzaturaDefault(ChiavePiano As Integer, TipoContrManuten As TipoContrManutenAttrezzatura, Descrizione As String, _
                                                          TipoCiclo As TipoCicloContrManutenAttrezzatura, VariabileCiclo As Integer, DescrizioneCiclo As String, _
                                                          Avviso1 As Integer, Avviso2 As Integer, ImpostaStatoAttrezzatura As StatoAttrezzatura, _
                                                          ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload's False is rethrown so that the Catch below rolls back the
            ' transaction before logging.
            If ModificaPianoContrManutenAttrezzaturaDefault(DBData, DBDataTran, ChiavePiano, TipoContrManuten, Descrizione, TipoCiclo, VariabileCiclo, DescrizioneCiclo, _
                                                     Avviso1, Avviso2, ImpostaStatoAttrezzatura, ImpostaBloccoUtil) = False Then Throw New Exception("er_ModificaPianoContrManutenAttrezzaturaDefault")
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

#End Region

End Class
