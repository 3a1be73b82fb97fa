' Reads and writes maintenance-check outcome rows in an_attr_esco and equipment rows in
' an_prod_attr over ODBC, using the user, company and connection string held by Login. Most
' operations come as a pair: an outer overload opens its own connection from
' Login.DBAziendaString, begins a transaction, calls the overload that takes a connection and
' transaction, then commits on True or rolls back on False. The inner overloads catch and log
' their own exceptions and report failure only through a False or Nothing result, so callers that
' share a transaction must check that result themselves. Inserting equipment also copies the
' default control plans into the same transaction, so equipment and its plans are committed or
' rolled back together.
Option Strict Off
Option Explicit On

Partial Public Class FunzioniAttrezzature

#Region "Gestione Esiti contrManuten attrezzatura (Tabella AN_ATTR_ESCO)"

    ''' <summary>
    ''' Returns the active outcome rows (empty STATO) that are either shared (DITTA empty or null)
    ''' or belong to the current company. On any error it logs and returns Nothing rather than an
    ''' empty list, so callers must test for Nothing before iterating.
    ''' </summary>
    Public Function RecuperaListaEsitiContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As List(Of EsitoContrManutenAttrezzatura)
        Try
            Dim ListaEsitiContrManutenAttrezzatura As New List(Of EsitoContrManutenAttrezzatura)
            Dim strSQL As String = "SELECT * FROM an_attr_esco" _
                                 & " WHERE (STATO IS NULL OR STATO = '') AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            Dim cmd As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be bound to that
            ' transaction, so the transaction is attached only when one is supplied.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda)
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' The enumerator itself, not the row, is handed to the filler, which reads the row at
            ' its Current position; each MoveNext therefore produces one list entry in table
            ' order.
            Dim dtIt = dt.Rows.GetEnumerator

            While dtIt.MoveNext
                ListaEsitiContrManutenAttrezzatura.Add(RiempiStrutturaEsitoContrManutenAttrezzatura(dtIt))
            End While

            Return ListaEsitiContrManutenAttrezzatura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciEsitoContrManutenAttrezzatura(Codice As String, Descrizione As String, ImpostaStatoAttr As StatoAttrezzatura, ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura, Note As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload logs and returns False instead of throwing, so the failure is
            ' turned into an exception here to reach the rollback.
            If InserisciEsitoContrManutenAttrezzatura(DBdata, DBdataTran, Codice, Descrizione, ImpostaStatoAttr, ImpostaBloccoUtil, Note) = False Then
                Throw New Exception("er_InserisciEsitoContrManutenAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the paths where an exception left the connection open; after a successful
            ' Close this check does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' ODBC placeholders are positional, so the parameters must be added in exactly the order of
    ''' the ? marks in the SQL, whatever name they are given.
    ''' </summary>
    Public Function InserisciEsitoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Codice As String, Descrizione As String, ImpostaStatoAttr As StatoAttrezzatura, ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura, Note As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "INSERT INTO an_attr_esco (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strSQL = strSQL & "CODICE,DESCRIZIONE,IMPOSTASTATOATTR,IMPOSTABLOCCOUTIL,NOTE)"
            ' The lock columns are written as 0 and empty strings and STATO as empty, so a new row
            ' immediately satisfies the STATO filter of the list query; DITTA takes the current
            ' company.
            strSQL = strSQL & " VALUES(0,'','',?,'',?,'',?,?,?,?,?)"

            Dim cmdIns As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdIns.Parameters.AddWithValue("?", Login.Utente)
            cmdIns.Parameters.AddWithValue("?", Login.Azienda)
            ' Null strings are stored as empty strings, and the two enum values are stored as
            ' their integer codes.
            cmdIns.Parameters.AddWithValue("?", If(Codice, ""))
            cmdIns.Parameters.AddWithValue("?", If(Descrizione, ""))
            cmdIns.Parameters.AddWithValue("?", CInt(ImpostaStatoAttr))
            cmdIns.Parameters.AddWithValue("?", CInt(ImpostaBloccoUtil))
            cmdIns.Parameters.AddWithValue("?", If(Note, ""))
            ' Exactly one inserted row counts as success; anything else is raised, caught below
            ' and reported as False.
            If cmdIns.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AnalisiLaboratorio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaEsitoContrManutenAttrezzatura(Codice As String, Descrizione As String, ImpostaStatoAttr As StatoAttrezzatura, ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura, Note As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaEsitoContrManutenAttrezzatura(DBdata, DBdataTran, Codice, Descrizione, ImpostaStatoAttr, ImpostaBloccoUtil, Note) = False Then
                Throw New Exception("er_ModificaEsitoContrManutenAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the descriptive and setting columns of an existing outcome and stamps PWDATA with
    ''' the database time, PWUTENTE with the current user and PWPROGRAMMA with
    ''' Login.ApplicazioneDelTab.
    ''' </summary>
    Public Function ModificaEsitoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Codice As String, Descrizione As String, ImpostaStatoAttr As StatoAttrezzatura, ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura, Note As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "UPDATE an_attr_esco"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & " DESCRIZIONE=?,"
            strSQL = strSQL & " IMPOSTASTATOATTR=?,"
            strSQL = strSQL & " IMPOSTABLOCCOUTIL=?,"
            strSQL = strSQL & " NOTE=?"
            ' The row is matched on CODICE alone, with no DITTA condition; if the code matches
            ' zero rows or more than one, the count check below fails, and through the outer
            ' overload the whole update is rolled back.
            strSQL = strSQL & " WHERE CODICE=?"

            Dim cmdUpd As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdUpd.Parameters.AddWithValue("?", Login.Utente)
            cmdUpd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            cmdUpd.Parameters.AddWithValue("?", If(Descrizione, ""))
            cmdUpd.Parameters.AddWithValue("?", CInt(ImpostaStatoAttr))
            cmdUpd.Parameters.AddWithValue("?", CInt(ImpostaBloccoUtil))
            cmdUpd.Parameters.AddWithValue("?", If(Note, ""))
            cmdUpd.Parameters.AddWithValue("?", If(Codice, ""))
            ' Only an update touching exactly one row is accepted; for example, the same code
            ' present for two companies gives a count of 2 and a False result.
            If cmdUpd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaAnalisiLaboratorio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one outcome by code inside its own transaction, committing only when the inner
    ''' overload reports exactly one deleted row.
    ''' </summary>
    Public Function EliminaEsitoContrManutenAttrezzatura(CodiceEsito As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaEsitoContrManutenAttrezzatura(DBdata, DBdataTran, CodiceEsito) = False Then
                Throw New Exception("er_EliminaEsitoContrManutenAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaEsitoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceEsito As String) As Boolean
        Try
            Dim ListaWhere As New Collections.Specialized.StringCollection
            ' Unlike the other queries, the code is embedded in the SQL text instead of being
            ' bound as a parameter, after being passed through Utility.ValidateString; a null code
            ' becomes an empty string first.
            ListaWhere.Add("CODICE='" & Utility.ValidateString(If(CodiceEsito, ""), TelnoVan.TelnoVan.MatchType.ConStringa) & "'")
            ' Utility.DeleteRecord is expected to return the number of deleted rows, and any count
            ' other than 1 is treated as failure so the caller can roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_attr_esco", ListaWhere, True) <> 1 Then
                Throw New Exception("er_DeleteRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Attrezzatura (Tabella AN_ATTREZZATURA)"

    ''' <summary>
    ''' Builds one Attrezzatura from the row at the enumerator's current position; the enum columns
    ''' are cast from their stored integer codes and the other columns are assigned through the
    ''' implicit conversions Option Strict Off allows. Any conversion error is logged and yields
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAttrezzatura(ByVal RigheDati As IEnumerator) As Attrezzatura

        Try
            Dim Attrezzatura As New Attrezzatura
            Attrezzatura.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Attrezzatura.Descrizione = RigheDati.Current("DESCRIZIONE")
            Attrezzatura.StatoAttrezzatura = CType(RigheDati.Current("STATOATTREZZATURA"), StatoAttrezzatura)
            Attrezzatura.UtilizzoBloccato = False
            ' UTILIZZOBLOCCATO is stored as text: an empty or blank value leaves the flag False,
            ' otherwise Boolean.Parse accepts only "true" or "false" in any letter case, matching
            ' what InserisciAttrezzatura writes; any other text raises and makes the whole result
            ' Nothing.
            If (RigheDati.Current("UTILIZZOBLOCCATO") & "").trim <> "" Then
                Attrezzatura.UtilizzoBloccato = Boolean.Parse(RigheDati.Current("UTILIZZOBLOCCATO") & "")
            End If
            Attrezzatura.ChiaveUltimoContrManuten = RigheDati.Current("CHIAVEULTCONTRMANUTEN")
            Attrezzatura.TipoUltimoContrManuten = CType(RigheDati.Current("TIPOULTCONTRMANUTEN"), TipoContrManutenAttrezzatura)
            Attrezzatura.DataUltimoContrManuten = RigheDati.Current("DATAULTCONTRMANUTEN")
            Attrezzatura.DipendenteUltimoContrManuten = RigheDati.Current("DIPENDENTEULTCONTRMANUTEN")
            Attrezzatura.CicloProdUltControllo = RigheDati.Current("CICLOPRODULTCONTROLLO")
            Attrezzatura.TipoAttrezzo = RigheDati.Current("TIPOATTREZZO")
            Attrezzatura.NumeroAttrezzo = RigheDati.Current("NUMEROATTREZZO")

            Return Attrezzatura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction for a single read and closes it again; Nothing
    ''' means the read failed.
    ''' </summary>
    Public Function RecuperaAttrezzatura(CodiceProdotto As String) As Attrezzatura
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Attrezzatura As Attrezzatura = RecuperaAttrezzatura(DBdata, Nothing, CodiceProdotto)
            DBdata.Close()
            Return Attrezzatura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, CodiceProdotto As String) As Attrezzatura
        Try
            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command without one.
            Return RecuperaAttrezzatura(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a product's equipment row for the current company; the result is an empty new
    ''' Attrezzatura when no row matches, and Nothing on a read error.
    ''' </summary>
    Public Function RecuperaAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String) As Attrezzatura
        Try
            Dim Attrezzatura As New Attrezzatura

            Dim strSQL As String = "SELECT * FROM an_prod_attr WHERE DITTA=? AND CODICEPRODOTTO=?"
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda)
            cmd.Parameters.AddWithValue("?", If(CodiceProdotto, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dtIt = dt.Rows.GetEnumerator

            ' If several rows match, each one overwrites the previous result and the last row
            ' returned wins; if the filler fails on a row, the result becomes Nothing.
            Do While dtIt.MoveNext
                Attrezzatura = RiempiStrutturaAttrezzatura(dtIt)
            Loop

            Return Attrezzatura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts equipment and its default plans inside one new transaction, so a failure in any plan
    ''' also removes the equipment row on rollback.
    ''' </summary>
    Public Function InserisciAttrezzatura(CodiceProdotto As String, Descrizione As String, StatoAttrrezzatura As StatoAttrezzatura, UtilizzoBloccato As Boolean, _
                                          ChiaveUltimoContrManuten As Integer, TipoUltimoContrManuten As TipoContrManutenAttrezzatura, DataUltimoContrManuten As Integer, _
                                          DipendenteUltimoContrManuten As String, TipoAttrezzo As String, NumeroAttrezzo As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If InserisciAttrezzatura(DBdata, DBdataTran, CodiceProdotto, Descrizione, StatoAttrrezzatura, UtilizzoBloccato, ChiaveUltimoContrManuten, TipoUltimoContrManuten, _
                                     DataUltimoContrManuten, DipendenteUltimoContrManuten, TipoAttrezzo, NumeroAttrezzo) = False Then
                Throw New Exception("er_InserisciAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the equipment row and then creates, within the caller's transaction, one control
    ''' plan per default plan; it returns False on the first failure without undoing earlier
    ''' inserts, leaving that to the caller's rollback.
    ''' </summary>
    Public Function InserisciAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, Descrizione As String, StatoAttrrezzatura As StatoAttrezzatura, _
                                          UtilizzoBloccato As Boolean, ChiaveUltimoContrManuten As Integer, TipoUltimoContrManuten As TipoContrManutenAttrezzatura, DataUltimoContrManuten As Integer, _
                                          DipendenteUltimoContrManuten As String, TipoAttrezzo As String, NumeroAttrezzo As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "INSERT INTO an_prod_attr (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strSQL = strSQL & "CODICEPRODOTTO,DESCRIZIONE,STATOATTREZZATURA,UTILIZZOBLOCCATO,CHIAVEULTCONTRMANUTEN,TIPOULTCONTRMANUTEN,DATAULTCONTRMANUTEN,DIPENDENTEULTCONTRMANUTEN,CICLOPRODULTCONTROLLO,TIPOATTREZZO,NUMEROATTREZZO)"
            ' Twelve placeholders map, in order, to the twelve parameters below;
            ' CICLOPRODULTCONTROLLO is always written as the literal 0.
            strSQL = strSQL & " VALUES(0,'','',?,'',?,'',?,?,?,?,?,?,?,?,0,?,?)"

            Dim cmdIns As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdIns.Parameters.AddWithValue("?", Login.Utente)
            cmdIns.Parameters.AddWithValue("?", Login.Azienda)
            cmdIns.Parameters.AddWithValue("?", If(CodiceProdotto, ""))
            cmdIns.Parameters.AddWithValue("?", If(Descrizione, ""))
            cmdIns.Parameters.AddWithValue("?", CInt(StatoAttrrezzatura))
            ' The flag is stored as the lowercase text "true" or "false", the form
            ' RiempiStrutturaAttrezzatura parses back into a Boolean.
            cmdIns.Parameters.AddWithValue("?", UtilizzoBloccato.ToString.ToLower)
            cmdIns.Parameters.AddWithValue("?", ChiaveUltimoContrManuten)
            cmdIns.Parameters.AddWithValue("?", CInt(TipoUltimoContrManuten))
            cmdIns.Parameters.AddWithValue("?", DataUltimoContrManuten)
            cmdIns.Parameters.AddWithValue("?", If(DipendenteUltimoContrManuten, ""))
            cmdIns.Parameters.AddWithValue("?", If(TipoAttrezzo, ""))
            cmdIns.Parameters.AddWithValue("?", If(NumeroAttrezzo, ""))
            If cmdIns.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAttrezzatura")
            End If

            ' The default plans are read on the same connection and transaction, so they see the
            ' same data state as the insert above.
            Dim ListaPianiContrManutenAttrezzaturaDefault = RecuperaListaPianiContrManutenAttrezzaturaDefault(DBdata, DBdataTran)
            For Each PianoContrManutenAttrezzatoraDefault As PianoContrManutenAttrezzaturaDefault In ListaPianiContrManutenAttrezzaturaDefault
                If InserisciPianoContrManutenAttrezzatura(DBdata, DBdataTran, CodiceProdotto, PianoContrManutenAttrezzatoraDefault.TipoControllo, PianoContrManutenAttrezzatoraDefault.Descrizione _
                                                          , PianoContrManutenAttrezzatoraDefault.TipoCicloControllo, PianoContrManutenAttrezzatoraDefault.VariabileCicloControllo _
                                                          , PianoContrManutenAttrezzatoraDefault.DescrizioneCicloControllo, PianoContrManutenAttrezzatoraDefault.Avviso1 _
                                                          , PianoContrManutenAttrezzatoraDefault.Avviso2, PianoContrManutenAttrezzatoraDefault.ImpostaStatoAttrezzo _
                                                          , PianoContrManutenAttrezzatoraDefault.ImpostaBloccoUtil) = False Then
                    ' The product code is appended to the message so the logged error identifies
                    ' which equipment's plans failed.
                    Throw New Exception("er_InsertPianoContrAtrrezzaturaDefInAttrezzatura_" & CodiceProdotto)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the equipment update in a new transaction of its own, committing only when the
    ''' transactional overload returns True and otherwise rolling back, logging and returning False.
    ''' </summary>
    Public Function ModificaAttrezzatura(CodiceProdotto As String, Descrizione As String, StatoAttrrezzatura As StatoAttrezzatura, _
                                          UtilizzoBloccato As Boolean, Materiale As String, NumeroAttrezzo As String) As Boolean


        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaAttrezzatura(DBdata, DBdataTran, CodiceProdotto, Descrizione, StatoAttrrezzatura, _
                                     UtilizzoBloccato, Materiale, NumeroAttrezzo) = False Then
                Throw New Exception("er_ModificaAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
