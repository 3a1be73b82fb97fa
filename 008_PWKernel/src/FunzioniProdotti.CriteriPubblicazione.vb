' Manages publication criteria stored in an_prod_crpub. It reads a row into a
' CriterioPubblicazione, inserts and updates rows, cancels and restores them through the STATO
' column, deletes them, and adds or removes a criterion code inside the comma-separated
' CRITERIOPUBBLICAZIONE column of an_prod. Most operations come in layers. A public overload opens
' its own ODBC connection from Login.DBAziendaString and, for writes, a transaction that it
' commits only on success. A second overload takes the caller's connection and transaction so
' several changes can share one transaction. For insert and update, a private _Dati method builds
' and runs the SQL. Every layer catches exceptions, logs them with Utility.LogRecord and returns
' Nothing or False, and an outer layer turns an inner False into a thrown exception so that its
' Commit is skipped.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Criterio pubblicazione"

    ''' <summary>
    ''' Copies the current row of the reader onto a new CriterioPubblicazione, one column per
    ''' property. Any failed read or conversion, such as a missing column or a value the property
    ''' type cannot take, is logged and yields Nothing instead of a half-filled object.
    ''' </summary>
    Private Function RiempiStrutturaCriterioPubblicazione(ByVal DBRead As System.Data.IDataReader) As CriterioPubblicazione
        Try
            Dim s As New CriterioPubblicazione
            s.Codice = DBRead("CODICE")
            s.Descrizione = DBRead("DESCRIZIONE")
            s.UtentiAutorizzati = DBRead("UTENTIAUTORIZZATI")
            s.TipiDocAutorizzati = DBRead("TIPIDOCAUTORIZZATI")
            s.Nota = DBRead("NOTA")
            s.SoloAttivi = DBRead("SOLOATTIVI")
            s.VisualizzaTutto = DBRead("VISUALIZZATUTTO")

            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone lookup by code: opens a private connection, delegates with no transaction and
    ''' closes it. If an exception skipped the normal Close, the Finally block closes the connection
    ''' instead. Returns Nothing both when no row matches and on error, so callers cannot tell these
    ''' two cases apart.
    ''' </summary>
    Public Function RecuperaCriterioPubblicazione(ByVal Codice As String) As CriterioPubblicazione
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As CriterioPubblicazione = RecuperaCriterioPubblicazione(DBData, Nothing, Codice)

            DBData.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the lookup on a connection the caller has already opened and still owns. Nothing is
    ''' passed as the transaction, so the command is created without one.
    ''' </summary>
    Public Function RecuperaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Codice As String) As CriterioPubblicazione
        Try
            Return RecuperaCriterioPubblicazione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The command is built with the transaction only when one is supplied, so the same query
    ''' serves both standalone and transactional callers. Rows are buffered into a DataTable by Fill
    ''' before being read, so no live reader stays open on the connection.
    ''' </summary>
    Public Function RecuperaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As CriterioPubblicazione
        Try
            Dim s As CriterioPubblicazione = Nothing

            ' Unlike the lookup by user, this query does not filter on STATO, so a criterion
            ' cancelled with AnnullaCriterioPubblicazione is still returned here.
            Dim Sql As String = "SELECT * FROM an_prod_crpub WHERE CODICE=?"
            Dim DBcmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by the position of each ?, not by the "@Codice" name.
            ' Appending "" turns a Nothing code into an empty string, so the parameter always has
            ' a value.
            DBcmd.Parameters.AddWithValue("@Codice", Codice & "")
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
            Dim DBTable As New System.Data.DataTable
            DBAdapter.Fill(DBTable)
            Dim DBRead As System.Data.IDataReader = DBTable.CreateDataReader
            ' If several rows match, each one is mapped in turn and the last one read is returned.
            ' With no rows, s stays Nothing.
            Do While DBRead.Read
                s = RiempiStrutturaCriterioPubblicazione(DBRead)
            Loop
            DBRead.Close()

            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone lookup of the criterion that authorises a given user; it follows the same open,
    ''' delegate and close pattern as the lookup by code.
    ''' </summary>
    Public Function RecuperaCriterioPubblicazioneDaCodiceUtente(ByVal CodiceUtente As String) As CriterioPubblicazione
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As CriterioPubblicazione = RecuperaCriterioPubblicazioneDaCodiceUtente(DBData, Nothing, CodiceUtente)

            DBData.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the user lookup on the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaCriterioPubblicazioneDaCodiceUtente(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceUtente As String) As CriterioPubblicazione
        Try
            Return RecuperaCriterioPubblicazioneDaCodiceUtente(DBdata, Nothing, CodiceUtente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaCriterioPubblicazioneDaCodiceUtente(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceUtente As String) As CriterioPubblicazione
        Try
            Dim s As CriterioPubblicazione = Nothing

            ' UTENTIAUTORIZZATI is matched with LIKE and wildcards on both sides. The user code
            ' therefore only has to appear somewhere in the stored text: for example, user U01
            ' matches a stored list "U03,U01,U07".
            Dim Sql As String = "SELECT * FROM an_prod_crpub WHERE UTENTIAUTORIZZATI LIKE ?"
            ' Only rows with an empty STATO are considered, the value
            ' RipristinaCriterioPubblicazione writes back and AnnullaCriterioPubblicazione
            ' replaces with "A".
            Sql &= " AND STATO=''"
            Dim DBcmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DBcmd.Parameters.AddWithValue("@CodiceUtente", "%" & CodiceUtente & "%")
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
            Dim DBTable As New System.Data.DataTable
            DBAdapter.Fill(DBTable)
            Dim DBRead As System.Data.IDataReader = DBTable.CreateDataReader
            ' When more than one active criterion lists the user, the last row read wins. The
            ' query has no ORDER BY, so which row that is depends on the database.
            Do While DBRead.Read
                s = RiempiStrutturaCriterioPubblicazione(DBRead)
            Loop
            DBRead.Close()

            Return s
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert inside its own transaction. When the inner call returns False, the thrown
    ''' exception jumps past Commit. The Finally block then closes the connection, which in ADO.NET
    ''' rolls back the pending transaction.
    ''' </summary>
    Public Function InserisciCriterioPubblicazione(ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = InserisciCriterioPubblicazione(DBData, DBTran, Codice, Descrizione, UtentiAutorizzati, TipiDocAutorizzati, Nota, soloAttivi, visualizzaTutto)
            If Ris = False Then Throw New Exception("er_InserisciCriterioPubblicazione")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Entry point for callers that already hold a connection and transaction. A failure is logged
    ''' here as well as in the _Dati method, so one error can appear in the log more than once.
    ''' </summary>
    Public Function InserisciCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Try
            Dim Ris As Boolean = InserisciCriterioPubblicazione_Dati(DBdata, DBdataTran, Codice, Descrizione, UtentiAutorizzati, TipiDocAutorizzati, Nota, soloAttivi, visualizzaTutto)
            If Ris = False Then Throw New Exception("er_InserisciCriterioPubblicazione_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the INSERT by concatenating values into the SQL text, then runs it on the given
    ''' connection and transaction.
    ''' </summary>
    Private Function InserisciCriterioPubblicazione_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Try
            Dim Sql As String
            Sql = "INSERT INTO an_prod_crpub (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CODICE,DESCRIZIONE,UTENTIAUTORIZZATI,TIPIDOCAUTORIZZATI,NOTA,SOLOATTIVI,VISUALIZZATUTTO)"
            ' Fills the bookkeeping columns: INUSE 0, USERINUSE and PRGINUSE empty, PWDATA set
            ' from the server's CURRENT_TIMESTAMP, and PWUTENTE, PWPROGRAMMA and DITTA taken from
            ' Login. STATO starts empty, so the new criterion is found by the user lookup at once.
            Sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' Each text value has Nothing turned into "" and is passed through
            ' Utility.ValidateString in Sql mode before it is wrapped in single quotes.
            Sql &= "'" & Utility.ValidateString(Codice & "", MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(Descrizione & "", MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(UtentiAutorizzati & "", MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(TipiDocAutorizzati & "", MatchType.Sql) & "',"
            Sql &= "'" & Utility.ValidateString(Nota & "", MatchType.Sql) & "',"
            ' The two flags are stored as integers produced by Utility.Convert_BooleanToInt and
            ' are written unquoted.
            Sql &= "" & Utility.Convert_BooleanToInt(soloAttivi) & ","
            Sql &= "" & Utility.Convert_BooleanToInt(visualizzaTutto)
            Sql &= ")"
            Dim DBcmd As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Record As Integer = DBcmd.ExecuteNonQuery()
            ' Exactly one inserted row counts as success; any other count is turned into an
            ' exception and a False result.
            If Record <> 1 Then Throw New Exception("er_InserisciCriterioPubblicazione_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone update, using the same transaction and commit-on-success pattern as the insert.
    ''' </summary>
    Public Function ModificaCriterioPubblicazione(ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = ModificaCriterioPubblicazione(DBData, DBTran, Codice, Descrizione, UtentiAutorizzati, TipiDocAutorizzati, Nota, soloAttivi, visualizzaTutto)
            If Ris = False Then Throw New Exception("er_ModificaCriterioPubblicazione")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Entry point for callers that already hold a connection and transaction; it turns a False
    ''' from the _Dati method into a logged failure.
    ''' </summary>
    Public Function ModificaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Try
            Dim Ris As Boolean = ModificaCriterioPubblicazione_Dati(DBdata, DBdataTran, Codice, Descrizione, UtentiAutorizzati, TipiDocAutorizzati, Nota, soloAttivi, visualizzaTutto)
            If Ris = False Then Throw New Exception("er_ModificaCriterioPubblicazione_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every editable column and the PW audit columns of the row identified by Codice.
    ''' DITTA, STATO and the INUSE lock columns are left untouched, and the code itself cannot be
    ''' changed here.
    ''' </summary>
    Private Function ModificaCriterioPubblicazione_Dati(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal UtentiAutorizzati As String, ByVal TipiDocAutorizzati As String, ByVal Nota As String, ByVal soloAttivi As Boolean, ByVal visualizzaTutto As Boolean) As Boolean
        Try
            Dim Sql As String
            Sql = "UPDATE an_prod_crpub"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", MatchType.Sql) & "',"
            Sql &= " UTENTIAUTORIZZATI='" & Utility.ValidateString(UtentiAutorizzati & "", MatchType.Sql) & "',"
            Sql &= " TIPIDOCAUTORIZZATI='" & Utility.ValidateString(TipiDocAutorizzati & "", MatchType.Sql) & "',"
            Sql &= " NOTA='" & Utility.ValidateString(Nota & "", MatchType.Sql) & "',"
            Sql &= " SOLOATTIVI=" & Utility.Convert_BooleanToInt(soloAttivi) & ","
            Sql &= " VISUALIZZATUTTO=" & Utility.Convert_BooleanToInt(visualizzaTutto)
            ' Only the key is bound as an ODBC parameter; the other values are concatenated into
            ' the text above.
            Sql &= " WHERE CODICE=?"
            Dim DBcmd As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            DBcmd.Parameters.AddWithValue("@Codice", Codice & "")
            Dim Record As Integer = DBcmd.ExecuteNonQuery()
            ' Zero affected rows, as when the code does not exist, is treated as a failure, just
            ' like more than one.
            If Record <> 1 Then Throw New Exception("er_ModificaCriterioPubblicazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone cancel in its own transaction, committed only when the inner call succeeds.
    ''' </summary>
    Public Function AnnullaCriterioPubblicazione(ByVal Codice As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = AnnullaCriterioPubblicazione(DBData, DBTran, Codice)
            If Ris = False Then Throw New Exception("er_AnnullaCriterioPubblicazione")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Cancels without deleting: Utility.SetFlag writes "A" into STATO for the rows matching the
    ''' WHERE list. After this the criterion drops out of the user lookup but is still returned by
    ''' the lookup by code.
    ''' </summary>
    Public Function AnnullaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Collections.Specialized.StringCollection
            ' The condition is built as literal text, so single quotes are doubled by hand: code
            ' O'K becomes CODICE='O''K'.
            Where.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")
            Dim Record As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_prod_crpub", "A", "STATO", Where)
            ' Exactly one flagged row is required; any other count makes the call return False.
            If Record <> 1 Then Throw New Exception("er_EliminaImballoProdotto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone restore in its own transaction, the counterpart of AnnullaCriterioPubblicazione.
    ''' </summary>
    Public Function RipristinaCriterioPubblicazione(ByVal Codice As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = RipristinaCriterioPubblicazione(DBData, DBTran, Codice)
            If Ris = False Then Throw New Exception("er_RipristinaCriterioPubblicazione")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restores a cancelled criterion by writing an empty string back into STATO, which makes it
    ''' visible to the user lookup again.
    ''' </summary>
    Public Function RipristinaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")
            Dim Record As Integer = Utility.SetFlag(DBdata, DBdataTran, "an_prod_crpub", "", "STATO", Where)
            If Record <> 1 Then Throw New Exception("er_RipristinaCriterioPubblicazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone delete. The row removal and the cleanup of an_prod share one transaction, so
    ''' either both are committed or neither is.
    ''' </summary>
    Public Function EliminaCriterioPubblicazione(ByVal Codice As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = EliminaCriterioPubblicazione(DBData, DBTran, Codice)
            If Ris = False Then Throw New Exception("er_EliminaCriterioPubblicazione")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes the criterion row first, then strips its code from every product that references it,
    ''' all on the caller's transaction.
    ''' </summary>
    Public Function EliminaCriterioPubblicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CODICE='" & (Codice & "").Replace("'", "''") & "'")
            ' Exactly one deleted row is required before the product cleanup starts.
            Dim Record As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_crpub", Where, True)
            If Record <> 1 Then Throw New Exception("er_EliminaCriterioPubblicazione")

            '----------------------------------------
            'PULIZIA DELLA TABELLA AN_PROD
            '----------------------------------------
            Dim Sql = "SELECT CODICE,CRITERIOPUBBLICAZIONE FROM an_prod WHERE CRITERIOPUBBLICAZIONE LIKE ?"
            Dim DBcmd As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' The LIKE filter only narrows the candidate products; each row is checked again with
            ' IndexOf before it is changed.
            DBcmd.Parameters.AddWithValue("@Codice", "%" & Codice & "%")
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)
            Dim rowsProdotto As System.Data.IDataReader = DBTable.CreateDataReader
            Do While rowsProdotto.Read
                Dim cps As String = rowsProdotto("CRITERIOPUBBLICAZIONE") & ""

                If If(cps, "").IndexOf(Codice) > -1 Then
                    ' A comma is appended so that even the last entry ends in one. For example,
                    ' removing C2 from "C1,C2,C3": "C1,C2,C3," becomes "C1,C3," and then "C1,C3".
                    ' Removing C3 gives "C1,C2," and then "C1,C2".
                    Dim newCp As String = rowsProdotto("CRITERIOPUBBLICAZIONE") & ","
                    '-- elimino il criterio pubblicazione dalla stringa
                    newCp = newCp.ToString.Replace(Codice & ",", "")

                    ' Drops the comma left at the end, so the stored list keeps its original shape
                    ' without a trailing separator.
                    If newCp.EndsWith(",") Then newCp = newCp.Remove(newCp.Length - 1, 1)

                    '----------------------------------------
                    'AGGIORNAMENTO TABELLA AN_PROD
                    '----------------------------------------
                    Sql = "UPDATE an_prod"
                    Sql &= " SET CRITERIOPUBBLICAZIONE=?"
                    Sql &= " WHERE CODICE=?"
                    DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                    DBcmd.Parameters.AddWithValue("@CriterioPubblicazione", newCp)
                    DBcmd.Parameters.AddWithValue("@Codice", rowsProdotto("CODICE") & "")
                    Dim Record1 As Integer = DBcmd.ExecuteNonQuery()
                    ' Each product update must hit exactly one row. Otherwise the method returns
                    ' False, the criterion deletion above is not committed, and the outer layer
                    ' skips Commit.
                    If Record1 <> 1 Then Throw New Exception("er_CopiaCriteriPubblicazione")
                End If
            Loop
            rowsProdotto.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone bulk change of product criteria in one transaction. If any product fails to
    ''' update, nothing is committed.
    ''' </summary>
    Public Function ImpostaCriteriProdotti(ByVal Criterio As String, ByVal AggiungiRimuovi As String, ByVal FiltraClasseMerceologica As String, ByVal FiltraFamiglia As String, ByVal FiltraGruppo As String, ByVal FiltraSottoGruppo As String, ByVal FiltroCriterioPub As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction

            Dim Ris As Boolean = ImpostaCriteriProdotti(DBData, DBTran, Criterio, AggiungiRimuovi, FiltraClasseMerceologica, FiltraFamiglia, FiltraGruppo, FiltraSottoGruppo, FiltroCriterioPub)
            If Ris = False Then Throw New Exception("er_ImpostaCriteriProdotti")

            DBTran.Commit()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Selects products through the optional filters, then adds Criterio to or removes it from each
    ''' product's CRITERIOPUBBLICAZIONE list, writing only the rows that change.
    ''' </summary>
    Public Function ImpostaCriteriProdotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Criterio As String, ByVal AggiungiRimuovi As String, ByVal FiltraClasseMerceologica As String, ByVal FiltraFamiglia As String, ByVal FiltraGruppo As String, ByVal FiltraSottoGruppo As String, ByVal FiltroCriterioPub As String) As Boolean
        Try
            '----------------------------------------
            'RECUPERO ELENCO PRODOTTI
            '----------------------------------------
            Dim Parametri As New List(Of String)
            Dim Sql = "SELECT * FROM an_prod WHERE"
            ' Each non-empty filter appends "COLUMN=? AND " to the text and adds its value to
            ' Parametri in the same order, because ODBC matches values to the ? marks by position.
            If If(FiltraClasseMerceologica, "").Trim <> "" Then
                Sql &= " CLASSEMERCEOLOGICA=? AND "
                Parametri.Add(FiltraClasseMerceologica)
            End If
            If If(FiltraFamiglia, "").Trim <> "" Then
                Sql &= " FAMIGLIA=? AND "
                Parametri.Add(FiltraFamiglia)
            End If
            If If(FiltraGruppo, "").Trim <> "" Then
                Sql &= " GRUPPO=? AND "
                Parametri.Add(FiltraGruppo)
            End If
            If If(FiltraSottoGruppo, "").Trim <> "" Then
                Sql &= " SOTTOGRUPPO=? AND "
                Parametri.Add(FiltraSottoGruppo)
            End If
            If If(FiltroCriterioPub, "").Trim <> "" Then
                Sql &= " CRITERIOPUBBLICAZIONE LIKE ? AND "
                Parametri.Add("%" & FiltroCriterioPub & "%")
            End If

            ' Cuts the five characters of the final " AND ". For example, with a family F1 and a
            ' group G2 the text becomes SELECT * FROM an_prod WHERE FAMIGLIA=? AND GRUPPO=?.
            If Sql.EndsWith(" AND ") Then Sql = Sql.Remove(Sql.Length - 5, 5)

            Dim DBcmd As New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            For Each Parametro As String In Parametri
                ' Every parameter gets the same name "@Filtro"; only its position in the
                ' collection decides which ? it fills.
                DBcmd.Parameters.AddWithValue("@Filtro", Parametro)
            Next
            Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBcmd)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)
            For Each Riga As DataRow In DBTable.Rows
                Dim Update As String = Nothing
                Dim cps As String = Riga("CRITERIOPUBBLICAZIONE") & ""
                ' AggiungiRimuovi must be exactly "aggiungi" or "rimuovi". Any other value leaves
                ' Update as Nothing, so no row is changed and the method still returns True. When
                ' adding, the code goes after a comma: "C1" with C4 becomes "C1,C4". Products that
                ' already contain it are skipped.
                If AggiungiRimuovi = "aggiungi" AndAlso If(cps, "").IndexOf(Criterio) = -1 Then
                    Update = Riga("CRITERIOPUBBLICAZIONE") & "," & Criterio
                ElseIf AggiungiRimuovi = "rimuovi" AndAlso If(cps, "").IndexOf(Criterio) <> -1 Then
                    Update = Riga("CRITERIOPUBBLICAZIONE") & ","

                    '-- elimino il criterio pubblicazione dalla stringa
                    Update = Update.ToString.Replace(Criterio & ",", "")

                    If Update.EndsWith(",") Then Update = Update.Remove(Update.Length - 1, 1)
                End If

                ' Only products whose list actually changed are written back, one UPDATE per
                ' product keyed on its CODICE.
                If Update IsNot Nothing Then
                    Sql = "UPDATE an_prod"
                    Sql &= " SET CRITERIOPUBBLICAZIONE=?"
                    Sql &= " WHERE CODICE=?"

                    DBcmd = New System.Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                    DBcmd.Parameters.AddWithValue("@CriterioPubblicazione", Update)
                    DBcmd.Parameters.AddWithValue("@Codice", Riga("CODICE") & "")
                    Dim Record As Integer = DBcmd.ExecuteNonQuery()
                    ' A product update that does not affect exactly one row makes the whole call
                    ' return False, so the outer layer skips Commit.
                    If Record <> 1 Then Throw New Exception("er_CopiaCriteriPubblicazione")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
