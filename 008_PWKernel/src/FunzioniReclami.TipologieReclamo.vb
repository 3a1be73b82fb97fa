' Reads, inserts, updates, cancels and restores complaint types in an_reclami_tipo, and reads
' single complaint reasons from an_reclami_motivi, all over ODBC. Most public operations come as
' overloads. One overload opens its own connection from Login.DBAziendaString (and, for writes, a
' transaction), delegates to the overload that takes a connection and transaction, then commits or
' rolls back. The inner overloads build and run the SQL. Every failure is logged through
' Utility.LogRecord and returned as Nothing, False or -1 instead of being thrown. Text values are
' bound through TestoParametro, and because ODBC placeholders are positional, the order of the
' parameter calls must follow the order of the ? marks.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Loads one complaint type by key, optionally with its translated descriptions from
    ''' an_reclami_tipo_desc. There is no STATO or DITTA filter, so cancelled types and those of
    ''' other companies are returned too. If no row matches, the result is a new, empty
    ''' TipologiaReclamo; Nothing means only that an exception occurred, which lets callers tell the
    ''' two cases apart.
    ''' </summary>
    Public Function RecuperaTipologiaReclamo(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DescMultilingua As Boolean) As TipologiaReclamo
        Try
            Dim ObjFunzioniLingue As New FunzioniLingue(Login)
            Dim DescrizioneInLingua As ArrayList = Nothing
            ' Translations are fetched only on request; otherwise Nothing is handed to the row
            ' filler.
            If DescMultilingua Then DescrizioneInLingua = ObjFunzioniLingue.RecuperaListaLingue(DBdata, DBTran, "an_reclami_tipo_desc", Chiave, True)

            Dim RecordReclamo As New TipologiaReclamo
            Dim Sql As String = "SELECT * FROM an_reclami_tipo WHERE CHIAVE=" & Chiave
            Dim objCmd As OdbcCommand = Nothing
            ' A command run on a connection with a pending local transaction must carry that
            ' transaction, so the caller's transaction is attached whenever one is supplied.
            If Not DBTran Is Nothing Then
                objCmd = New OdbcCommand(Sql, DBdata, DBTran)
            Else
                objCmd = New OdbcCommand(Sql, DBdata)
            End If
            Dim objDAdapter As New OdbcDataAdapter(objCmd)
            Dim dTable As New DataTable
            objDAdapter.Fill(dTable)
            Dim RigheDati As IEnumerator = dTable.Rows.GetEnumerator
            ' Each row overwrites the previous result, so with more than one matching row the last
            ' one wins.
            While RigheDati.MoveNext
                RecordReclamo = RiempiStrutturaTipoReclamo(RigheDati, DescrizioneInLingua)
            End While
            Return RecordReclamo

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only entry point, so no transaction is opened. The Finally block closes the connection
    ''' even when Open or the inner call fails. The inner overload logs and returns Nothing instead
    ''' of throwing, so Lista may be Nothing here.
    ''' </summary>
    Public Function RecuperaListaTipologieReclami(ByVal DescMultilingua As Boolean) As Dictionary(Of Integer, TipologiaReclamo)
        Dim objConnection As New OdbcConnection
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            Dim Lista As Dictionary(Of Integer, TipologiaReclamo) = Me.RecuperaListaTipologieReclami(objConnection, Nothing, DescMultilingua)
            objConnection.Close()
            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that owns an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaTipologieReclami(ByRef DBdata As OdbcConnection, ByVal DescMultilingua As Boolean) As Generic.Dictionary(Of Integer, TipologiaReclamo)
        Try
            Return RecuperaListaTipologieReclami(DBdata, Nothing, DescMultilingua)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Works in two phases. First it selects the keys of the active types visible to the current
    ''' company: DITTA null, blank or equal to Login.Azienda, and STATO null or blank, which
    ''' excludes types cancelled with "A". It then loads each full record through
    ''' RecuperaTipologiaReclamo on the same connection and transaction. This costs one query per
    ''' key, plus one more per key when translations are requested.
    ''' </summary>
    Public Function RecuperaListaTipologieReclami(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal DescMultilingua As Boolean) As Generic.Dictionary(Of Integer, TipologiaReclamo)

        Try
            Dim Lista As New Generic.Dictionary(Of Integer, TipologiaReclamo)
            Dim Sql As String
            Sql = "SELECT CHIAVE FROM an_reclami_tipo WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')  "
            Dim objCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCmd = New OdbcCommand(Sql, DBdata)
            Else
                objCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Binds the only placeholder. A Nothing company becomes an empty string, which then
            ' matches the same rows as the DITTA='' branch.
            objCmd.Parameters.AddWithValue("@DITTA", TestoParametro(Login.Azienda))
            Dim objDAdapter As New OdbcDataAdapter(objCmd)
            Dim dTable As New DataTable
            objDAdapter.Fill(dTable)
            Dim RecTipo As DataRow
            Dim Tipo As New Motivo
            For Each RecTipo In dTable.Rows
                ' Dictionary.Add throws on a repeated key, and that sends the whole call to the
                ' Catch, returning Nothing. A per-key failure inside RecuperaTipologiaReclamo does
                ' not throw; it stores Nothing as that key's value.
                Lista.Add(RecTipo("CHIAVE"), RecuperaTipologiaReclamo(DBdata, DBdataTran, RecTipo("CHIAVE"), DescMultilingua))
            Next
            Return Lista

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert. It opens a connection, starts a transaction, delegates to the inner
    ''' overload and commits only when a positive key comes back. It returns the new key, or -1 on
    ''' any failure.
    ''' </summary>
    Public Function InserisciTipologiaReclamo(ByVal Descrizione As String,
                                              ByVal TipoSezione As SezioneTipoReclamo,
                                              ByVal KCausaleMAga As String,
                                              ByVal KMaga As String,
                                              ByVal UserNotificaComm As String,
                                              ByVal SendMailComm As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaMaga As String,
                                              ByVal SendMailMaga As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaQual As String,
                                              ByVal SendMailQual As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaClose As String,
                                              ByVal SendMailClose As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal CostoFisso As Decimal,
                                              ByVal Motivi As String,
                                              ByVal UserNotificaAmmi As String,
                                              ByVal SendMailAmmi As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaMsg As String,
                                              ByVal SendMailMsg As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal DisabilitaChiusura As Boolean,
                                              ByVal CostoOrario As Decimal) As Integer
        Dim objConnection As New OdbcConnection()
        Dim objtran As OdbcTransaction = Nothing
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objtran = objConnection.BeginTransaction()
            Dim NewChiave As Integer = InserisciTipologiaReclamo(objConnection, objtran, Descrizione, TipoSezione, KCausaleMAga, KMaga, UserNotificaComm, SendMailComm, UserNotificaMaga, SendMailMaga, UserNotificaQual, SendMailQual, UserNotificaClose, SendMailClose, CostoFisso, Motivi, UserNotificaAmmi, SendMailAmmi, UserNotificaMsg, SendMailMsg, DisabilitaChiusura, CostoOrario)
            ' The inner overload logs its own errors and returns -1 without throwing. Raising here
            ' routes control to the Catch so the transaction is rolled back; as a result, the
            ' failure is logged twice.
            If Not (NewChiave > 0) Then Throw New Exception("er_InserisciTipologiaReclamo")
            objtran.Commit()
            objConnection.Close()
            Return NewChiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' objtran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If Not objtran Is Nothing Then objtran.Rollback()
            Return -1
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one complaint type inside the caller's transaction and returns its key, or -1 on
    ''' failure. The key is MAX(CHIAVE)+1. For example, existing keys 3 and 7 give MAX 7 and a new
    ''' key of 8. On an empty table, MAX returns NULL, so chiave stays 0 and the first key is 1.
    ''' </summary>
    Public Function InserisciTipologiaReclamo(ByRef DBdata As OdbcConnection,
                                              ByRef DBdataTran As OdbcTransaction,
                                              ByVal Descrizione As String,
                                              ByVal TipoSezione As SezioneTipoReclamo,
                                              ByVal KCausaleMAga As String,
                                              ByVal KMaga As String,
                                              ByVal UserNotificaComm As String,
                                              ByVal SendMailComm As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaMaga As String,
                                              ByVal SendMailMaga As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaQual As String,
                                              ByVal SendMailQual As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaClose As String,
                                              ByVal SendMailClose As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal CostoFisso As Decimal,
                                              ByVal Motivi As String,
                                              ByVal UserNotificaAmmi As String,
                                              ByVal SendMailAmmi As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal UserNotificaMsg As String,
                                              ByVal SendMailMsg As PWKernel.FunzioniPegasoWeb.SendMail,
                                              ByVal DisabilitaChiusura As Boolean,
                                              ByVal CostoOrario As Decimal) As Integer
        Try
            Dim objcommand As New OdbcCommand("SELECT MAX(CHIAVE) FROM an_reclami_tipo", DBdata, DBdataTran)
            Dim chiave As Integer = 0
            ' The scalar query runs twice, once to test for NULL and once to read the value, both
            ' on the same connection and transaction.
            If objcommand.ExecuteScalar IsNot DBNull.Value Then
                chiave = objcommand.ExecuteScalar
            Else
                chiave = 0
            End If
            Dim SQL As String
            ' The column list and the VALUES list built below must stay in the same order. The new
            ' row starts with INUSE 0, blank lock user and program, the current timestamp and
            ' STATO '' (active).
            SQL = "INSERT INTO an_reclami_tipo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,DESCRIZIONE,TIPO,KCAUSALEMAGA,KMAGA,USERNOTIFICACOMM,SENDMAILCOMM,USERNOTIFICAMAGA,SENDMAILMAGA,USERNOTIFICAQUAL,SENDMAILQUAL,USERNOTIFICACLOSE,SENDMAILCLOSE,COSTOFISSO,MOTIVI,USERNOTIFICAAMMI,SENDMAILAMMI,USERNOTIFICAMSG,SENDMAILMSG,DISABILITACHIUSURA,COSTOORARIO)"
            SQL = SQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',"
            ' When UsaDittaNuovo is true, the row is tagged with the current company through a
            ' placeholder. Otherwise DITTA is left blank, which the list query treats as visible
            ' to every company.
            If UsaDittaNuovo Then
                SQL = SQL & "?,"
            Else
                SQL = SQL & "'',"
            End If
            ' In VB, + binds tighter than &, so the key is incremented before being appended. A
            ' chiave of 7 writes "8,".
            SQL = SQL & chiave + 1 & ","
            SQL = SQL & "?,"
            ' TIPO is written as the integer value of TipoSezione, directly into the text.
            SQL = SQL & CInt(TipoSezione) & ","
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & SendMailComm & ","
            SQL = SQL & "?,"
            SQL = SQL & SendMailMaga & ","
            SQL = SQL & "?,"
            SQL = SQL & SendMailQual & ","
            SQL = SQL & "?,"
            SQL = SQL & SendMailClose & ","
            ' The value is rounded to 6 decimals, and any comma is turned into a dot so the SQL
            ' literal keeps a dot separator under cultures that format decimals with a comma. For
            ' example, 12.3456789 becomes "12,345679" under such a culture and is written as
            ' 12.345679.
            SQL = SQL & Math.Round(CostoFisso, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & SendMailAmmi & ","
            SQL = SQL & "?,"
            SQL = SQL & SendMailMsg & ","
            SQL = SQL & Utility.Convert_BooleanToInt(DisabilitaChiusura) & ","
            SQL = SQL & Math.Round(CostoOrario, 6).ToString.Replace(",", ".") & ")"

            ' ODBC ignores the @ names and binds by position. The calls below must therefore run
            ' in the order of the ? marks: PWUTENTE, PWPROGRAMMA, optional DITTA, DESCRIZIONE,
            ' KCAUSALEMAGA, KMAGA, then the COMM, MAGA, QUAL and CLOSE notification users, MOTIVI,
            ' and the AMMI and MSG users.
            objcommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            objcommand.Parameters.AddWithValue("@PWUTENTE", TestoParametro(Login.Utente))
            objcommand.Parameters.AddWithValue("@PWPROGRAMMA", TestoParametro(Login.ApplicazioneDelTab))
            ' The DITTA value is bound only when its placeholder was emitted above; otherwise
            ' every later parameter would shift by one.
            If UsaDittaNuovo Then
                objcommand.Parameters.AddWithValue("@DITTA", TestoParametro(Login.Azienda))
            End If
            objcommand.Parameters.AddWithValue("@DESCRIZIONE", TestoParametro(Descrizione))
            objcommand.Parameters.AddWithValue("@KCAUSALEMAGA", TestoParametro(KCausaleMAga))
            objcommand.Parameters.AddWithValue("@KMAGA", TestoParametro(KMaga))
            objcommand.Parameters.AddWithValue("@USERNOTIFICACOMM", TestoParametro(UserNotificaComm))
            objcommand.Parameters.AddWithValue("@USERNOTIFICAMAGA", TestoParametro(UserNotificaMaga))
            objcommand.Parameters.AddWithValue("@USERNOTIFICAQUAL", TestoParametro(UserNotificaQual))
            objcommand.Parameters.AddWithValue("@USERNOTIFICACLOSE", TestoParametro(UserNotificaClose))
            objcommand.Parameters.AddWithValue("@MOTIVI", TestoParametro(Motivi))
            objcommand.Parameters.AddWithValue("@USERNOTIFICAAMMI", TestoParametro(UserNotificaAmmi))
            objcommand.Parameters.AddWithValue("@USERNOTIFICAMSG", TestoParametro(UserNotificaMsg))
            ' Exactly one inserted row counts as success. Any other count is turned into an
            ' exception so the method returns -1.
            If objcommand.ExecuteNonQuery <> 1 Then Throw New Exception()
            ' The key written by the insert above is returned as the new key.
            Return chiave + 1
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure value, which the outer overload rejects with its greater-than-zero
            ' test.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained update. It follows the same open, transaction, delegate and
    ''' commit-or-rollback pattern as the insert, and the logged exception text carries the key that
    ''' failed.
    ''' </summary>
    Public Function ModificaTipologiaReclamo(ByVal Chiave As Integer,
                                             ByVal Descrizione As String,
                                             ByVal TipoSezione As SezioneTipoReclamo,
                                             ByVal KCausaleMAga As String,
                                             ByVal KMaga As String,
                                             ByVal UserNotificaComm As String,
                                             ByVal SendMailComm As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaMaga As String,
                                             ByVal SendMailMaga As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaQual As String,
                                             ByVal SendMailQual As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaClose As String,
                                             ByVal SendMailClose As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal CostoFisso As Decimal,
                                             ByVal Motivi As String,
                                             ByVal UserNotificaAmmi As String,
                                             ByVal SendMailAmmi As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaMsg As String,
                                             ByVal SendMailMsg As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal DisabilitaChiusura As Boolean,
                                             ByVal CostoOrario As Decimal) As Boolean


        Dim objConnection As New OdbcConnection
        Dim objtran As OdbcTransaction = Nothing
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objtran = objConnection.BeginTransaction()
            ' The inner overload returns False instead of throwing, so this check converts False
            ' into an exception, which leads to the rollback.
            If Not ModificaTipologiaReclamo(objConnection, objtran, Chiave, Descrizione, TipoSezione, KCausaleMAga, KMaga, UserNotificaComm, SendMailComm, UserNotificaMaga, SendMailMaga, UserNotificaQual, SendMailQual, UserNotificaClose, SendMailClose, CostoFisso, Motivi, UserNotificaAmmi, SendMailAmmi, UserNotificaMsg, SendMailMsg, DisabilitaChiusura, CostoOrario) Then
                Throw New Exception("er_ModificaTipologiaReclamo_" & Chiave)
            Else
                objtran.Commit()
                objConnection.Close()
                Return True
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            If Not objtran Is Nothing Then objtran.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row with key Chiave, stamping the current timestamp,
    ''' user and program. STATO, DITTA and the lock columns are left untouched. It returns True only
    ''' when exactly one row changed and Chiave is not zero.
    ''' </summary>
    Public Function ModificaTipologiaReclamo(ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByVal Chiave As Integer,
                                             ByVal Descrizione As String,
                                             ByVal TipoSezione As SezioneTipoReclamo,
                                             ByVal KCausaleMAga As String,
                                             ByVal KMaga As String,
                                             ByVal UserNotificaComm As String,
                                             ByVal SendMailComm As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaMaga As String,
                                             ByVal SendMailMaga As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaQual As String,
                                             ByVal SendMailQual As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaClose As String,
                                             ByVal SendMailClose As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal CostoFisso As Decimal,
                                             ByVal Motivi As String,
                                             ByVal UserNotificaAmmi As String,
                                             ByVal SendMailAmmi As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal UserNotificaMsg As String,
                                             ByVal SendMailMsg As PWKernel.FunzioniPegasoWeb.SendMail,
                                             ByVal DisabilitaChiusura As Boolean,
                                             ByVal CostoOrario As Decimal) As Boolean
        Try
            Dim SQL As String
            SQL = "UPDATE an_reclami_tipo SET"
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE=?,"
            SQL = SQL & " PWPROGRAMMA=?,"
            SQL = SQL & " DESCRIZIONE=?,"
            SQL = SQL & " TIPO=" & CInt(TipoSezione) & ","
            SQL = SQL & " KCAUSALEMAGA=?,"
            SQL = SQL & " KMAGA=?,"
            SQL = SQL & " USERNOTIFICACOMM=?,"
            SQL = SQL & " SENDMAILCOMM=" & SendMailComm & ","
            SQL = SQL & " USERNOTIFICAMAGA=?,"
            SQL = SQL & " SENDMAILMAGA=" & SendMailMaga & ","
            SQL = SQL & " USERNOTIFICAQUAL=?,"
            SQL = SQL & " SENDMAILQUAL=" & SendMailQual & ","
            ' This column order differs from the insert: AMMI comes before CLOSE, and MOTIVI comes
            ' after the cost columns. The parameter calls below follow this UPDATE order, not the
            ' INSERT one.
            SQL = SQL & " USERNOTIFICAAMMI=?,"
            SQL = SQL & " SENDMAILAMMI=" & SendMailAmmi & ","
            SQL = SQL & " USERNOTIFICACLOSE=?,"
            SQL = SQL & " SENDMAILCLOSE=" & SendMailClose & ","
            SQL = SQL & " USERNOTIFICAMSG=?,"
            SQL = SQL & " SENDMAILMSG=" & SendMailMsg & ","
            SQL = SQL & " COSTOFISSO=" & Math.Round(CostoFisso, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " COSTOORARIO=" & Math.Round(CostoOrario, 6).ToString.Replace(",", ".") & ","
            SQL = SQL & " MOTIVI=?,"
            ' As the last SET item, this has no trailing comma before the WHERE clause.
            SQL = SQL & " DISABILITACHIUSURA=" & Utility.Convert_BooleanToInt(DisabilitaChiusura)
            SQL = SQL & " WHERE CHIAVE=" & Chiave
            Dim objCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCmd = New OdbcCommand(SQL, DBdata)
            Else
                objCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            objCmd.Parameters.AddWithValue("@PWUTENTE", TestoParametro(Login.Utente))
            objCmd.Parameters.AddWithValue("@PWPROGRAMMA", TestoParametro(Login.ApplicazioneDelTab))
            objCmd.Parameters.AddWithValue("@DESCRIZIONE", TestoParametro(Descrizione))
            objCmd.Parameters.AddWithValue("@KCAUSALEMAGA", TestoParametro(KCausaleMAga))
            objCmd.Parameters.AddWithValue("@KMAGA", TestoParametro(KMaga))
            objCmd.Parameters.AddWithValue("@USERNOTIFICACOMM", TestoParametro(UserNotificaComm))
            objCmd.Parameters.AddWithValue("@USERNOTIFICAMAGA", TestoParametro(UserNotificaMaga))
            objCmd.Parameters.AddWithValue("@USERNOTIFICAQUAL", TestoParametro(UserNotificaQual))
            objCmd.Parameters.AddWithValue("@USERNOTIFICAAMMI", TestoParametro(UserNotificaAmmi))
            objCmd.Parameters.AddWithValue("@USERNOTIFICACLOSE", TestoParametro(UserNotificaClose))
            objCmd.Parameters.AddWithValue("@USERNOTIFICAMSG", TestoParametro(UserNotificaMsg))
            objCmd.Parameters.AddWithValue("@MOTIVI", TestoParametro(Motivi))
            ' Zero rows (unknown key) or more than one row both count as failure.
            If objCmd.ExecuteNonQuery <> 1 Then Throw New Exception()
            ' Even after a one-row update, key 0 yields False, which makes the outer overload roll
            ' back. Keys produced by the insert start at 1.
            Return (Chiave <> 0)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels a type in its own transaction. The row is kept but marked, and the list query stops
    ''' returning it. RecuperaTipologiaReclamo still returns it by key.
    ''' </summary>
    Public Function AnnullaTipologiaReclamo(ByVal Chiave As Integer) As Boolean
        Dim objConnection As New OdbcConnection
        Dim objtran As OdbcTransaction = Nothing
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objtran = objConnection.BeginTransaction()
            If Not AnnullaTipologiaReclamo(objConnection, objtran, Chiave) Then Throw New Exception("Er_AnnullaTipologiaReclamo")
            objtran.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            If Not objtran Is Nothing Then objtran.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Asks Utility.SetFlag to set STATO to "A" on the row with this key. Any result other than 1
    ''' is treated as failure.
    ''' </summary>
    Public Function AnnullaTipologiaReclamo(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim objListaWhere As New Specialized.StringCollection
            objListaWhere.Add("CHIAVE=" & Chiave)
            If Me.Utility.SetFlag(DBdata, DBDataTran, "an_reclami_tipo", "A", "STATO", objListaWhere) <> 1 Then
                Throw New Exception("er_annulla")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled type in its own transaction, committing only when the inner overload
    ''' reports success.
    ''' </summary>
    Public Function RipristinaTipologiaReclamo(ByVal Chiave As Integer) As Boolean
        Dim objConnection As New OdbcConnection()
        Dim objTran As OdbcTransaction = Nothing
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            objTran = objConnection.BeginTransaction()
            If Not RipristinaTipologiaReclamo(objConnection, objTran, Chiave) Then
                Throw New Exception("er_RipristinaTipologiareclamo")
            Else
                objTran.Commit()
                objConnection.Close()
                Return True
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            If Not objTran Is Nothing Then objTran.Rollback()
            Return False
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO back to an empty string, which the list query again treats as active. As with
    ''' cancelling, only a SetFlag result of 1 counts as success.
    ''' </summary>
    Public Function RipristinaTipologiaReclamo(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim objListaWhere As New Specialized.StringCollection
            objListaWhere.Add("CHIAVE=" & Chiave)
            If Me.Utility.SetFlag(DBdata, DBTran, "an_reclami_tipo", "", "STATO", objListaWhere) <> 1 Then
                Throw New Exception("er_Ripristina")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string so every bound text value is a real string. For example,
    ''' Nothing becomes "" and "X" stays "X". It reads no instance state, hence Shared.
    ''' </summary>
    Private Shared Function TestoParametro(ByVal Valore As String) As String
        Return If(Valore, String.Empty)
    End Function

    ''' <summary>
    ''' Copies the columns of the enumerator's current row into a new Motivo. The caller must
    ''' already have called MoveNext. A missing column, or a value that can't be converted to its
    ''' property's type, is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaMotivo(ByVal RigheDati As IEnumerator(Of DataRow), ByVal DescrizioniInLingua As ArrayList) As Motivo
        Try
            Dim RecordMotivo As New Motivo
            RecordMotivo.Codice = RigheDati.Current("CODICE")
            RecordMotivo.Descrizione = RigheDati.Current("DESCRIZIONE")
            RecordMotivo.StatiChiusura = RigheDati.Current("STATICHIUSURA")
            RecordMotivo.CodCategorie = RigheDati.Current("CODCATEGORIA")
            RecordMotivo.IncludiVociSpesa = RigheDati.Current("INCLUDIVOCISPESA")
            RecordMotivo.CasisticaObb = RigheDati.Current("CASISTICAOBB")
            RecordMotivo.DocumentoChiusura = RigheDati.Current("DOCCLOSE")
            ' ArrayList.Clone makes a shallow copy, so each Motivo gets its own list object and
            ' adding or removing items on it leaves the caller's list unchanged.
            If Not DescrizioniInLingua Is Nothing Then RecordMotivo.DescrizioniInLingua = DescrizioniInLingua.Clone
            Return RecordMotivo
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction, delegates, and closes the connection in
    ''' Finally whatever happens.
    ''' </summary>
    Public Function RecuperaMotivo(ByVal Codice As String, ByVal DescMultilingua As Boolean) As Motivo
        Dim objConnection As New OdbcConnection
        Try
            objConnection.ConnectionString = Login.DBAziendaString
            objConnection.Open()
            Dim Recordstruct As Motivo = Me.RecuperaMotivo(objConnection, Nothing, Codice, DescMultilingua)
            objConnection.Close()

            Return Recordstruct
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objConnection.State <> ConnectionState.Closed Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller-owned connection without a transaction.
    ''' </summary>
    Public Function RecuperaMotivo(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByVal DescMultilingua As Boolean) As Motivo
        Try
            Return RecuperaMotivo(DBdata, Nothing, Codice, DescMultilingua)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one active complaint reason by code, visible to the current company, with optional
    ''' translations from an_reclami_motivi_desc keyed by the code. With no match, the result is a
    ''' new, empty Motivo; Nothing means an exception occurred.
    ''' </summary>
    Public Function RecuperaMotivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal DescMultilingua As Boolean) As Motivo
        Try
            Dim ObjFunzioniLingue As New FunzioniLingue(Login)
            Dim DescrizioneInLingua As ArrayList = Nothing
            If DescMultilingua Then DescrizioneInLingua = ObjFunzioniLingue.RecuperaListaLingue(DBdata, DBdataTran, "an_reclami_motivi_desc", Codice, True)
            Dim Sql As String = "SELECT * FROM an_reclami_motivi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
            Dim objCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                objCmd = New OdbcCommand(Sql, DBdata)
            Else
                objCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Placeholders are bound in SQL order: company first, then code. A Nothing code is
            ' sent as an empty string.
            objCmd.Parameters.AddWithValue("@DITTA", TestoParametro(Login.Azienda))
            objCmd.Parameters.AddWithValue("@CODICE", If(Codice, String.Empty))
            Dim objDAdapter As New OdbcDataAdapter(objCmd)
            Dim dTable As New DataTable
            objDAdapter.Fill(dTable)
            Dim RigheDati As IEnumerator(Of DataRow) = CType(dTable.Rows.GetEnumerator, IEnumerator(Of DataRow))
            Dim RecordStruct As New Motivo
            ' Each matching row overwrites the previous result, so the last row read is the one
            ' returned.
            While RigheDati.MoveNext
                RecordStruct = RiempiStrutturaMotivo(RigheDati, DescrizioneInLingua)
            End While
            Return RecordStruct
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
