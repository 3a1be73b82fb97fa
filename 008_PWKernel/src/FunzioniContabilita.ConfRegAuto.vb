' Keeps the table of automatic-posting configurations (pw_confregauto) and deletes foreign-invoice
' proposal rows (dt_ester_proposte) from the database. Most operations come in pairs. One overload
' opens its own connection from Login.DBAziendaString, begins a transaction, delegates, then
' commits or rolls back. The other overload takes the caller's connection and transaction and
' never commits, closes or rolls back, so the caller decides the outcome. Failures do not
' propagate: each method logs the exception and returns False, -1 or Nothing, and the
' self-contained wrapper turns that result into a rollback.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Web.UI
Imports System.Math
Imports Ionic.Zip
Imports System.Web.HttpUtility
Imports OpenXmlPowerTools
Imports Siberix.ReportWriter

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Deletes every proposal row whose CHIAVEFATT equals the supplier invoice key, inside the
    ''' caller's transaction. A count of zero or less is treated as failure. An invoice with no
    ''' proposals therefore returns False, so a caller that aborts on False will not continue when
    ''' there was nothing to delete.
    ''' </summary>
    Public Function EliminaProposteEsterometroDaChiaveFattForn(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveFatturaFornitore As Integer) As Boolean
        Try
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ester_proposte", New System.Collections.Specialized.StringCollection From {"CHIAVEFATT=" & ChiaveFatturaFornitore}, True) <= 0 Then
                Throw New Exception("er_EliminaProposteEsterometroDaChiaveFattForn_" & ChiaveFatturaFornitore)
            End If
            EliminaProposteEsterometroDaChiaveFattForn = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaProposteEsterometroDaChiaveFattForn = False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version. It opens a connection, starts a transaction, delegates to the
    ''' overload that takes a connection and transaction, and commits only if that overload returns
    ''' True. Rollback runs only when BeginTransaction succeeded; if Open failed, DBDataTran is
    ''' still Nothing.
    ''' </summary>
    Public Function EliminaProposteEsterometroDaChiaveRegistrazione(ByVal ChiaveRegistrazione As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaProposteEsterometroDaChiaveRegistrazione(DBData, DBDataTran, ChiaveRegistrazione) Then
                Throw New Exception("er_EliminaProposteEsterometroDaChiaveRegistrazione_" & ChiaveRegistrazione)
            End If
            DBDataTran.Commit()
            DBData.Close()
            EliminaProposteEsterometroDaChiaveRegistrazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            EliminaProposteEsterometroDaChiaveRegistrazione = False
        Finally
            ' Runs on both the success path and the failure path, so the connection is released
            ' even after a rollback or an exception thrown by Commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same deletion as the supplier-invoice variant, filtered on KREG. For example, a registration
    ''' key with no proposal rows makes DeleteRecord return 0, so this returns False and the wrapper
    ''' rolls back.
    ''' </summary>
    Public Function EliminaProposteEsterometroDaChiaveRegistrazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRegistrazione As Integer) As Boolean
        Try
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ester_proposte", New System.Collections.Specialized.StringCollection From {"KREG=" & ChiaveRegistrazione}, True) <= 0 Then
                Throw New Exception("er_EliminaProposteEsterometroDaChiaveRegistrazione_" & ChiaveRegistrazione)
            End If
            EliminaProposteEsterometroDaChiaveRegistrazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaProposteEsterometroDaChiaveRegistrazione = False
        End Try
    End Function

#Region "Configurazioni registrazione automatica"

    ''' <summary>
    ''' Copies the enumerator's current DataRow into a new ConfRegAuto. The caller must already have
    ''' called MoveNext and got True, because Current is read directly. If any column is missing or
    ''' fails to convert, the error is logged and Nothing is returned instead of a partial object.
    ''' </summary>
    Public Function RiempiStrutturaConfRegAuto(ByVal RigheDati As IEnumerator) As ConfRegAuto
        Try
            Dim riga As New ConfRegAuto

            riga.Chiave = RigheDati.Current("CHIAVE")
            riga.FitrCausCont = RigheDati.Current("FILTCAUSCONT")
            riga.FiltrControPart = RigheDati.Current("FILTCONTROPART")
            riga.FiltrSezReg = RigheDati.Current("FILTSEZREG")
            riga.ContoDare = RigheDati.Current("CONTODARE")
            riga.ContoAvere = RigheDati.Current("CONTOAVERE")
            riga.TipoImporto = RigheDati.Current("TIPOIMPORTO")
            riga.PeriodoRegAuto = RigheDati.Current("PERIODO")
            riga.SezReg = RigheDati.Current("SEZREG")
            riga.DescMov = RigheDati.Current("DESCMOV")
            ' DATAULTIMAESEC is null until an execution date is recorded. Assigning DBNull to the
            ' date field would fail the conversion, so a null leaves the field at its default
            ' value.
            If Not RigheDati.Current("DATAULTIMAESEC") Is DBNull.Value Then
                riga.DataUltimaEsecuz = RigheDati.Current("DATAULTIMAESEC")
            End If

            Return riga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup on a dedicated connection with no transaction. It returns whatever the
    ''' connection-and-transaction overload returns, or Nothing if opening the connection fails.
    ''' </summary>
    Public Function RecuperaConfRegAuto(ByVal Chiave As Integer) As ConfRegAuto
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ObjConf As ConfRegAuto
            ObjConf = RecuperaConfRegAuto(DBData, Nothing, Chiave)
            DBData.Close()
            RecuperaConfRegAuto = ObjConf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfRegAuto = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience form for a caller that has an open connection but no active transaction.
    ''' </summary>
    Public Function RecuperaConfRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As ConfRegAuto
        Try
            Return RecuperaConfRegAuto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the configuration whose CHIAVE equals the key. When no row matches, the freshly
    ''' constructed empty ConfRegAuto is returned, not Nothing. Nothing comes back only on an
    ''' exception, or when the row mapping fails.
    ''' </summary>
    Public Function RecuperaConfRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As ConfRegAuto
        Try

            Dim RigaSoc As New ConfRegAuto

            Dim SelectCommand As String = "SELECT * FROM pw_confregauto WHERE " & _
                        " CHIAVE=" & Chiave
            Dim myCommand As New System.Data.Odbc.OdbcCommand(SelectCommand, DBdata)
            ' The command is rebuilt with the transaction only when one is supplied. ADO.NET
            ' rejects a command that runs on a connection with a pending local transaction unless
            ' that command is enlisted in it.
            If DBdataTran IsNot Nothing Then
                myCommand = New System.Data.Odbc.OdbcCommand(SelectCommand, DBdata, DBdataTran)
            End If
            Dim da As New System.Data.Odbc.OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim rowEnumerator As IEnumerator = dt.Rows.GetEnumerator
            ' Each row overwrites RigaSoc, so if several rows shared a key, the last one filled
            ' would be returned.
            While rowEnumerator.MoveNext
                RigaSoc = RiempiStrutturaConfRegAuto(rowEnumerator)
            End While

            Return RigaSoc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction and returns the new CHIAVE, or -1. The inner
    ''' overload can return 0 when the key read-back finds nothing; the &lt;= 0 check catches that
    ''' so no row is committed without a usable key.
    ''' </summary>
    Public Function InserisciConfRegAuto(ByVal FiltrCausCont As String, ByVal FiltrControPart As String, ByVal FiltrSezReg As SezRegistrazione, ByVal ContoDare As String, ByVal ContoAvere As String, ByVal TipoImporto As TipoImporto, ByVal PeriodoRegAuto As PeriodoRegAuto, ByVal SezReg As SezRegistrazione, ByVal DescMov As String) As Integer
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveNew As Integer
            ChiaveNew = InserisciConfRegAuto(DBData, DBDataTran, FiltrCausCont, FiltrControPart, FiltrSezReg, ContoDare, ContoAvere, TipoImporto, PeriodoRegAuto, SezReg, DescMov)
            If ChiaveNew <= 0 Then
                Throw New Exception("er_InserisciConfRegAuto")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveNew
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one configuration row and returns its generated CHIAVE, or -1 on failure. A missing
    ''' valid license aborts before any SQL runs. String values are concatenated into the SQL after
    ''' Utility.ValidateString. Enum values are written as their integer codes, and the three
    ''' session and user values go in as parameters.
    ''' </summary>
    Public Function InserisciConfRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal FiltrCausCont As String, ByVal FiltrControPart As String, ByVal FiltrSezReg As SezRegistrazione, ByVal ContoDare As String, ByVal ContoAvere As String, ByVal TipoImporto As TipoImporto, ByVal PeriodoRegAuto As PeriodoRegAuto, ByVal SezReg As SezRegistrazione, ByVal DescMov As String) As Integer
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If


            Dim myInsertCommand As String = ""
            Dim myCommand As System.Data.Odbc.OdbcCommand = Nothing
            ' DATAULTIMAESEC is inserted as null, which is the case RiempiStrutturaConfRegAuto
            ' tests for when reading the row back.
            myInsertCommand = "INSERT INTO  pw_confregauto(" & _
                                   "INUSE," & _
                                   "USERINUSE," & _
                                   "PRGINUSE," & _
                                   "PWDATA," & _
                                   "PWUTENTE," & _
                                   "PWPROGRAMMA," & _
                                   "DITTA," & _
                                   "STATO," & _
                                   "CHIAVE," & _
                                   "FILTCAUSCONT," & _
                                   "FILTCONTROPART," & _
                                   "FILTSEZREG," & _
                                   "CONTODARE," & _
                                   "CONTOAVERE," & _
                                   "TIPOIMPORTO," & _
                                   "PERIODO," & _
                                   "SEZREG," & _
                                   "DESCMOV," & _
                                   "DATAULTIMAESEC)"
            myInsertCommand = myInsertCommand & " VALUES(0,?,''," 'FLAG DI BLOCCO DELLA RIGA ASSENTE
            ' PWDATA takes the database server's timestamp, not the web server's clock.
            myInsertCommand = myInsertCommand & "CURRENT_TIMESTAMP,?,?," 'DATA ODIERNA
            ' DITTA is filled from Login.Azienda and STATO starts as an empty string;
            ' CambiaStatoConfRegAuto changes it later.
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Generico) & "','',"
            ' The key is computed inside the INSERT itself. For example, an empty table gives
            ' COALESCE(NULL,1) = 1, and a table whose highest CHIAVE is 7 gives 8.
            myInsertCommand = myInsertCommand & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_confregauto AS NEWK),"
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(FiltrCausCont, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(FiltrControPart, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            myInsertCommand = myInsertCommand & CInt(FiltrSezReg) & ","
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(ContoDare, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(ContoAvere, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            myInsertCommand = myInsertCommand & CInt(TipoImporto) & ","
            myInsertCommand = myInsertCommand & CInt(PeriodoRegAuto) & ","
            myInsertCommand = myInsertCommand & CInt(SezReg) & ","
            myInsertCommand = myInsertCommand & "'" & Utility.ValidateString(DescMov, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            myInsertCommand = myInsertCommand & "null)"

            ' ODBC placeholders are positional, so the parameter names are ignored. The three
            ' AddWithValue calls must stay in the same order as the ? marks: USERINUSE, then
            ' PWUTENTE, then PWPROGRAMMA. Appending "" turns a Nothing session or user value into
            ' an empty string.
            myCommand = New System.Data.Odbc.OdbcCommand(myInsertCommand, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            myCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The row count must be exactly 1. Any other count raises an error, so the function
            ' returns -1 instead of reading back a key.
            If myCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciConfRegAuto")
            End If

            Dim ChiaveNew As Integer = 0
            ' The new key is read back through the session id stored in USERINUSE, within the same
            ' transaction, so the uncommitted row just inserted is visible. MAX picks the highest
            ' key carrying that session id.
            myInsertCommand = "SELECT MAX(CHIAVE) FROM pw_confregauto WHERE USERINUSE=?"
            myCommand = New System.Data.Odbc.OdbcCommand(myInsertCommand, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            ' Concatenating with "" turns a Nothing result into an empty string. That skips the
            ' Integer.Parse and leaves ChiaveNew at 0, which the wrapper treats as failure.
            Dim max As String = myCommand.ExecuteScalar & ""
            If max <> "" Then
                ChiaveNew = Integer.Parse(max)
            End If
            Return ChiaveNew

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the update. It commits only when the inner update reports success,
    ''' otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaConfRegAuto(ByVal KConf As Integer, ByVal FiltrCausCont As String, ByVal FiltrControPart As String, ByVal FiltrSezReg As SezRegistrazione, ByVal ContoDare As String, ByVal ContoAvere As String, ByVal TipoImporto As TipoImporto, ByVal PeriodoRegAuto As PeriodoRegAuto, ByVal SezReg As SezRegistrazione, ByVal DescMov As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaConfRegAuto(DBData, DBDataTran, KConf, FiltrCausCont, FiltrControPart, FiltrSezReg, ContoDare, ContoAvere, TipoImporto, PeriodoRegAuto, SezReg, DescMov) Then
                Throw New Exception("er_ModificaConfRegAuto_" & KConf)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the filter, account, amount-type, period, section and description columns of the
    ''' row with the given CHIAVE, and stamps the audit columns. STATO, DITTA, CHIAVE and
    ''' DATAULTIMAESEC are left unchanged.
    ''' </summary>
    Public Function ModificaConfRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KConf As Integer, ByVal FiltrCausCont As String, ByVal FiltrControPart As String, ByVal FiltrSezReg As SezRegistrazione, ByVal ContoDare As String, ByVal ContoAvere As String, ByVal TipoImporto As TipoImporto, ByVal PeriodoRegAuto As PeriodoRegAuto, ByVal SezReg As SezRegistrazione, ByVal DescMov As String) As Boolean
        Try
            Dim UpdateCommand As String = ""
            Dim myCommand As System.Data.Odbc.OdbcCommand = Nothing
            UpdateCommand = "UPDATE pw_confregauto "
            UpdateCommand = UpdateCommand & " SET PWUTENTE=?,"
            UpdateCommand = UpdateCommand & " PWDATA=CURRENT_TIMESTAMP,"
            UpdateCommand = UpdateCommand & " PWPROGRAMMA=?,"

            UpdateCommand = UpdateCommand & " FILTCAUSCONT='" & Utility.ValidateString(FiltrCausCont, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            UpdateCommand = UpdateCommand & " FILTCONTROPART='" & Utility.ValidateString(FiltrControPart, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            UpdateCommand = UpdateCommand & " FILTSEZREG=" & CInt(FiltrSezReg) & ","
            UpdateCommand = UpdateCommand & " CONTODARE='" & Utility.ValidateString(ContoDare, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            UpdateCommand = UpdateCommand & " CONTOAVERE='" & Utility.ValidateString(ContoAvere, TelnoVan.TelnoVan.MatchType.Generico) & "',"
            UpdateCommand = UpdateCommand & " TIPOIMPORTO=" & CInt(TipoImporto) & ","
            UpdateCommand = UpdateCommand & " PERIODO=" & CInt(PeriodoRegAuto) & ","
            UpdateCommand = UpdateCommand & " SEZREG=" & CInt(SezReg) & ","
            UpdateCommand = UpdateCommand & " DESCMOV='" & Utility.ValidateString(DescMov, TelnoVan.TelnoVan.MatchType.Generico) & "'"
            UpdateCommand = UpdateCommand & " WHERE CHIAVE=" & KConf

            myCommand = New System.Data.Odbc.OdbcCommand(UpdateCommand, DBdata, DBdataTran)
            ' The parameter order matches the two ? marks: PWUTENTE first, PWPROGRAMMA second.
            myCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Only a negative count counts as failure. A key that matches no row gives 0 and still
            ' returns True, unlike the delete, which requires exactly one row.
            If myCommand.ExecuteNonQuery < 0 Then
                Throw New Exception("er_ModificaConfRegAuto_" & KConf)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own transaction and commits the status change only when exactly one row was
    ''' updated.
    ''' </summary>
    Public Function CambiaStatoConfRegAuto(ByVal KConf As Integer, ByVal Stato As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not CambiaStatoConfRegAuto(DBData, DBDataTran, KConf, Stato) Then
                Throw New Exception("er_CambiaStatoConfRegAuto_" & KConf)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the given text into STATO through Utility.SetFlag for the row with the given CHIAVE.
    ''' A result other than 1 returns False, both when the key is missing and when several rows
    ''' match.
    ''' </summary>
    Public Function CambiaStatoConfRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KConf As Integer, ByVal Stato As String) As Boolean
        Try

            Dim SelectFilter2 As New System.Collections.Specialized.StringCollection
            SelectFilter2.Add("CHIAVE=" & KConf)
            If Utility.SetFlag(DBdata, DBdataTran, "pw_confregauto", Stato, "STATO", SelectFilter2) <> 1 Then
                Throw New Exception("er_CambiaStatoConfRegAuto_" & KConf)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that records when a configuration was last run.
    ''' </summary>
    Public Function ImpostaUltimaEsecuzioneRegAuto(ByVal KConf As Integer, ByVal DataEsecuzione As Date) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ImpostaUltimaEsecuzioneRegAuto(DBData, DBDataTran, KConf, DataEsecuzione) Then
                Throw New Exception("er_ImpostaUltimaEsecuzioneRegAuto_" & KConf)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the date in DATAULTIMAESEC through Utility.SetFlag, with the same exactly-one-row
    ''' rule as the status change. Once set, this column is no longer null, so
    ''' RiempiStrutturaConfRegAuto will copy it into DataUltimaEsecuz.
    ''' </summary>
    Public Function ImpostaUltimaEsecuzioneRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KConf As Integer, ByVal DataEsecuzione As Date) As Boolean
        Try

            Dim SelectFilter2 As New System.Collections.Specialized.StringCollection
            SelectFilter2.Add("CHIAVE=" & KConf)
            If Utility.SetFlag(DBdata, DBdataTran, "pw_confregauto", DataEsecuzione, "DATAULTIMAESEC", SelectFilter2) <> 1 Then
                Throw New Exception("er_ImpostaUltimaEsecuzioneRegAuto_" & KConf)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one configuration in its own transaction. Because the inner call demands exactly one
    ''' deleted row, a duplicated key makes it fail, and the rollback puts every deleted row back.
    ''' </summary>
    Public Function EliminaConfRegAuto(ByVal KConf As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaConfRegAuto(DBData, DBDataTran, KConf) Then
                Throw New Exception("er_EliminaConfRegAuto_" & KConf)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The row count must be exactly 1. For example, a key with no row (count 0) or two rows
    ''' sharing one key (count 2) both return False and leave the outcome to the caller's
    ''' transaction.
    ''' </summary>
    Public Function EliminaConfRegAuto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal KConf As Integer) As Boolean
        Try
            Dim myDeleteCommand As String = "DELETE FROM pw_confregauto WHERE CHIAVE = " & KConf
            Dim myCommand As New System.Data.Odbc.OdbcCommand(myDeleteCommand, DBData, DBDataTran)
            If myCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_EliminaConfRegAuto_" & KConf)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Creazione movimenti registrazioni automatiche"
    ''' <summary>
    ''' Opens a connection but no transaction, and passes a null transaction to the overload that
    ''' takes both. The result is returned as it is. The connection is closed in Finally, because
    ''' the Return inside Try skips any explicit Close.
    ''' </summary>
    Public Function VerificaCreaMovimentoPerRegAuto(ByVal ObjRigaOri As RecordGiornale, ByVal ValutaNew As String, ByVal StatoRegNew As String, ByVal DataRegNew As Integer, ByVal CodContoNew As String, ByVal CausContNew As String, ByVal SezRegNew As SezRegistrazione, ByVal SegnoRegNew As SegnoRecord, ByVal ImportoMovNew As Decimal, ByVal ImportoMovValAzNew As Decimal) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Return VerificaCreaMovimentoPerRegAuto(DBData, DBDataTran, ObjRigaOri, ValutaNew, StatoRegNew, DataRegNew, CodContoNew, CausContNew, SezRegNew, SegnoRegNew, ImportoMovNew, ImportoMovValAzNew)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the self-contained form but reuses the caller's open connection and leaves it open.
    ''' No transaction is involved, so whatever the delegated call writes is not grouped with other
    ''' work.
    ''' </summary>
    Public Function VerificaCreaMovimentoPerRegAuto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ObjRigaOri As RecordGiornale, ByVal ValutaNew As String, ByVal StatoRegNew As String, ByVal DataRegNew As Integer, ByVal CodContoNew As String, ByVal CausContNew As String, ByVal SezRegNew As SezRegistrazione, ByVal SegnoRegNew As SegnoRecord, ByVal ImportoMovNew As Decimal, ByVal ImportoMovValAzNew As Decimal) As Boolean
        Try
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Return VerificaCreaMovimentoPerRegAuto(DBdata, DBDataTran, ObjRigaOri, ValutaNew, StatoRegNew, DataRegNew, CodContoNew, CausContNew, SezRegNew, SegnoRegNew, ImportoMovNew, ImportoMovValAzNew)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

End Class
