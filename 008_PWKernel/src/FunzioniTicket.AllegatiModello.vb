' Reads, adds, edits, removes and copies attachment rows in dt_ticket_all_save, each of which
' links a ticket model to a document stored through FunzioniDocumentale. Most operations come in
' layers. An outer overload opens connections from Login and starts a transaction on the company
' database and, for writes, on the archive database, then commits or rolls back both. Inner
' overloads take caller-owned connections and transactions so they can join a larger unit of work.
' Every method logs failures with Utility.LogRecord and returns Nothing, -1, False or "" instead
' of rethrowing, so callers must check results. When UsaDittaNuovo is set, queries are limited to
' rows of Login.Azienda or with an empty DITTA.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

#Region "Proprieta"

#End Region


#Region "Allegati Modello Ticket"
    ''' <summary>
    ''' Opens its own company connection and delegates with a Nothing transaction. Any failure
    ''' yields Nothing. The Finally block closes the connection whenever State is not Closed (0),
    ''' which covers an exception thrown after Open.
    ''' </summary>
    Public Function RecuperaAllegatoModelloTicket(ByVal Chiave As Integer) As AllegatoTicketSave
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim mRet As AllegatoTicketSave
            Dim dbTran As Odbc.OdbcTransaction = Nothing
            mRet = RecuperaAllegatoModelloTicket(DBData, dbTran, Chiave)
            DBData.Close()
            Return mRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns DBdata and must already have opened it; no transaction is used.
    ''' </summary>
    Public Function RecuperaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoTicketSave
        Try
            Return RecuperaAllegatoModelloTicket(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoTicketSave
        Try
            ' Ris starts as an empty structure, so when no row matches the caller gets an object
            ' rather than Nothing. Callers detect that case by testing Chiave <= 0, as
            ' EliminaAllegatoModelloTicket and CopiaAllegatoModelloTicket do.
            Dim Ris As New AllegatoTicketSave
            Dim stralCmd As String = "SELECT * FROM dt_ticket_all_save WHERE CHIAVE=" & Chiave
            ' Only rows whose DITTA equals the current company or the empty string are matched
            ' here; the list query below also accepts NULL DITTA.
            If UsaDittaNuovo Then stralCmd &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            Dim mCmd As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            Dim Res As Odbc.OdbcDataReader = mCmd.ExecuteReader()
            ' If more than one row matched, each Read overwrites Ris, so the last row returned
            ' wins.
            Do While Res.Read()
                Ris = RiempiStrutturaAllegatoTicketSave(Res)
            Loop
            Res.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns an ArrayList of AllegatoTicketSave. The list is empty when the ticket has no
    ''' attachments, and Nothing is returned only when an error occurs.
    ''' </summary>
    Public Function RecuperaAllegatiModelloTicket(ByVal ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim mRet As ArrayList
            Dim dbTran As Odbc.OdbcTransaction = Nothing
            mRet = RecuperaAllegatiModelloTicket(DBData, dbTran, ChiaveTicket, TipoDocumento)
            DBData.Close()
            Return mRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegatiModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegatiModelloTicket(DBdata, Nothing, ChiaveTicket, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core list query shared by both overloads above; the caller's connection must be open.
    ''' </summary>
    Public Function RecuperaAllegatiModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Ris As New ArrayList
            Dim stralCmd As String = "SELECT * FROM dt_ticket_all_save WHERE CHIAVETICKET=" & ChiaveTicket
            If UsaDittaNuovo Then stralCmd &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' In VB a Nothing string compares equal to "", so both Nothing and an empty
            ' TipoDocumento skip the type filter entirely.
            If TipoDocumento <> "" Then stralCmd &= " AND TIPODOCUMENTO=?"
            Dim mCmd As Odbc.OdbcCommand = Nothing
            ' A command is built without a transaction when none is supplied, so the query also
            ' works on a plain open connection.
            If DBdataTran Is Nothing Then
                mCmd = New Odbc.OdbcCommand(stralCmd, DBdata)
            Else
                mCmd = New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so this single parameter fills the one
            ' placeholder added above; its name is not used for matching.
            If TipoDocumento <> "" Then mCmd.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            Dim Res As Odbc.OdbcDataReader = mCmd.ExecuteReader()
            Do While Res.Read()
                Ris.Add(RiempiStrutturaAllegatoTicketSave(Res))
            Loop
            Res.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Public entry point for adding an attachment. It opens the company and archive databases,
    ''' each with its own transaction, so the document save and the row insert succeed or roll back
    ''' together. Returns the new row key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciAllegatoModelloTicket(ByVal ChiaveTicket As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer

        Dim PWData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim PWDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArch As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            PWData.Open()
            PWDataTran = PWData.BeginTransaction()
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction()

            Dim Ris As Integer = InserisciAllegatoModelloTicket(PWData, PWDataTran, DBArch, DBArchTran, ChiaveTicket, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)

            ' The inner overload reports errors as -1 rather than throwing, so this check turns
            ' that result into an exception that reaches the rollback path.
            If Ris <= 0 Then
                Throw New Exception("er_InserisciAllegatoModelloTicket")
            End If

            PWDataTran.Commit()
            ' Clearing the reference after commit stops the Catch block from calling Rollback on
            ' an already committed transaction if the archive commit then throws.
            PWDataTran = Nothing
            DBArchTran.Commit()

            PWData.Close()
            DBArch.Close()

            Return Ris
        Catch ex As Exception
            If PWDataTran IsNot Nothing Then PWDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If PWData.State <> 0 Then PWData.Close()
            If DBArch.State <> 0 Then DBArch.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks that the ticket model exists, computes the next row key, stores the file through
    ''' SalvaFile, then inserts the row that references the stored document. All of it runs inside
    ''' the caller's two transactions.
    ''' </summary>
    Public Function InserisciAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer
        Try
            Dim PWTicket As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, ChiaveTicket, False)
            If PWTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloTicket_" & ChiaveTicket)
            End If

            ' The new key is MAX(CHIAVE)+1, and 1 when the table has no rows. Example: a current
            ' maximum of 41 gives 42.
            Dim ChiaveRiga As Integer = 1

            Dim stralCmd As String = "SELECT MAX(CHIAVE) FROM dt_ticket_all_save"
            If UsaDittaNuovo Then stralCmd &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim mCommand As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            Dim strChiave As String = ""
            ' On an empty table ExecuteScalar returns DBNull, and concatenating it with "" yields
            ' "", which leaves ChiaveRiga at 1.
            strChiave = CStr(mCommand.ExecuteScalar & "")
            If Not strChiave.Trim = "" Then
                ChiaveRiga = Integer.Parse(strChiave) + 1
            End If
            ' CREO DOCUMENTO
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            Dim FileOriginale As String = If(OriginalUploadedFile, "")
            ' An extension is taken only when the last dot comes after the last backslash.
            ' Example: "C:\doc.v2\report.pdf" gives ".pdf". For "C:\doc.v2\readme" the dot is at
            ' index 6 and the backslash at 9, so the result is "".
            Dim Estensione As String = If(FileOriginale.LastIndexOf(".") > FileOriginale.LastIndexOf("\"), FileOriginale.Substring(FileOriginale.LastIndexOf("."), FileOriginale.Length - FileOriginale.LastIndexOf(".")), "")
            ' With no backslash LastIndexOf returns -1, so the substring starts at 0 and the whole
            ' name is kept.
            Dim NomeFile As String = FileOriginale.ToString.Substring(FileOriginale.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted; the decrypted value is the file path handed to
            ' SalvaFile.
            Dim File As String = Utility.DecryptData(FileTemporaneo)
            ' A blank or Nothing description falls back to this fixed text for the stored
            ' document. The row itself still receives the caller's DescrizioneAllegato unchanged.
            Dim DescrDocumento As String = "Allegato Project"
            If Not (If(DescrizioneAllegato, "")).Trim = "" Then
                DescrDocumento = DescrizioneAllegato
            End If
            ' SalvaFile receives both connections and transactions, so the stored document belongs
            ' to the same units of work as the row. The extension is passed without its leading
            ' dot, and the document is tied to the ticket through CodContatoreTicket and
            ' ChiaveTicket.
            Dim CodiceDocumento As Long = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, NomeFile, File, 0, DescrDocumento, If(TipoDocumento, ""), NumeroDocumento, CodContatoreTicket, ChiaveTicket, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' SalvaFile signals failure with a code of 0.
            If CodiceDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            Dim ChiaveRigaDocumento As Integer = InserisciRigaAllegatoModelloTicket(DBdata, DBdataTran, ChiaveRiga, ChiaveTicket, CodiceDocumento, DescrizioneAllegato, TipoDocumento)

            If ChiaveRigaDocumento <= 0 Then
                Throw New Exception("er_InserisciRigaAllegatoModelloTicket")
            End If
            Return ChiaveRigaDocumento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one attachment row using the key chosen by the caller. The in-use columns are reset
    ''' to 0 and empty strings, and the audit columns record the current time, user and application.
    ''' DITTA is set to Login.Azienda only when UsaDittaNuovo is on, and to the empty string
    ''' otherwise.
    ''' </summary>
    Public Function InserisciRigaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveTicket As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim stralCmd As String = "INSERT INTO dt_ticket_all_save (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            stralCmd &= " VALUES(0,'','',"
            stralCmd &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            If UsaDittaNuovo Then
                stralCmd &= "'" & Login.Azienda & "',"
            Else
                stralCmd &= "'',"
            End If
            stralCmd &= "'',"
            stralCmd &= Chiave & ","
            stralCmd &= ChiaveTicket & ","
            stralCmd &= CodiceDocumento & ","
            ' Text values are passed through Utility.ValidateString before being embedded between
            ' quotes in the statement.
            stralCmd &= "'" & Utility.ValidateString(DescrizioneAllegato) & "',"
            stralCmd &= "'" & Utility.ValidateString(TipoDocumento) & "')"
            Dim mCommand As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            Dim ris As Integer = mCommand.ExecuteNonQuery()

            ' Exactly one inserted row counts as success; any other count is raised as an error,
            ' and the caller then returns -1.
            If ris <> 1 Then
                Throw New Exception("er_InserisciRigaAllegatoModelloTicket")
            End If

            mCommand = New Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket_all_save", DBdata, DBdataTran)
            Dim LastChiave As Integer = CInt(mCommand.ExecuteScalar)

            ' The result is the key supplied by the caller, not a value read back from the table.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Public entry point for editing an attachment and its document attributes under both
    ''' transactions. DataDocumento is converted with CInt before the inner call, so text that is
    ''' not numeric throws, rolls back both transactions and returns False.
    ''' </summary>
    Public Function ModificaAllegatoModelloTicket(ByVal ChiaveTicket As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim PWData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim PWDataTran As Odbc.OdbcTransaction = Nothing


        Dim DBArch As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            PWData.Open()
            PWDataTran = PWData.BeginTransaction()
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction()
            Dim Ris As Boolean = ModificaAllegatoModelloTicket(PWData, PWDataTran, DBArch, DBArchTran, ChiaveTicket, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento)
            If Not Ris Then
                Throw New Exception("er_ModificaAllegatoTicket")
            End If
            PWDataTran.Commit()
            ' Cleared so that a failure in the archive commit does not lead the Catch block to
            ' roll back the committed company transaction.
            PWDataTran = Nothing
            DBArchTran.Commit()

            PWData.Close()
            DBArch.Close()
            Return True
        Catch ex As Exception
            If PWDataTran IsNot Nothing Then PWDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If PWData.State <> 0 Then PWData.Close()
            If DBArch.State <> 0 Then DBArch.Close()
        End Try

    End Function

    ''' <summary>
    ''' Verifies that the ticket model exists, then delegates to the row-level overload. Note that
    ''' the argument order differs there: ChiaveAllegato comes before ChiaveTicket, and Tipo comes
    ''' before Numero and Data.
    ''' </summary>
    Public Function ModificaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            Dim PWTicket As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, ChiaveTicket, False)

            If PWTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloTicket_" & ChiaveTicket)
            End If
            If Not ModificaAllegatoModelloTicket(DBdata, DBdataTran, ChiaveAllegato, ChiaveTicket, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row's description, type and audit columns, then updates the linked document's
    ''' attributes through ModificaAttributiFile on the same connection and transaction. Either step
    ''' failing returns False.
    ''' </summary>
    Public Function ModificaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicket As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim FunzioniDocumentale = New FunzioniDocumentale(Login)
            Dim stralCmd As String = "UPDATE dt_ticket_all_save SET"
            stralCmd &= " PWDATA=CURRENT_TIMESTAMP,"
            stralCmd &= " PWUTENTE='" & Login.Utente & "',"
            stralCmd &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' A Nothing description is stored as an empty string.
            stralCmd &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, "")) & "',"
            stralCmd &= " TIPODOCUMENTO=?"
            stralCmd &= " WHERE CHIAVE = " & ChiaveAllegato
            If UsaDittaNuovo Then stralCmd &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim mCommand As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            ' TIPODOCUMENTO is bound as a positional parameter; a Nothing type becomes "".
            mCommand.Parameters.AddWithValue("@TIPODOCUMENTO", If(Tipo, ""))
            Dim ris As Integer = mCommand.ExecuteNonQuery()
            ' Exactly one updated row is required. Under UsaDittaNuovo, a key that belongs to
            ' another company matches no rows and therefore fails.
            If ris <> 1 Then
                Throw New Exception("er_ModificaAllegatoModelloTicket_" & ChiaveAllegato)
            End If
            If Not FunzioniDocumentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The key arrives as a string; the inner overload converts it with CInt, so text that is not
    ''' numeric fails and rolls back both transactions.
    ''' </summary>
    Public Function EliminaAllegatoModelloTicket(ByVal Chiave As String) As Boolean
        Dim PWData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim PWDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArch As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            PWData.Open()
            PWDataTran = PWData.BeginTransaction()
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction()
            Dim Ris As Boolean
            Ris = EliminaAllegatoModelloTicket(PWData, PWDataTran, DBArch, DBArchTran, Chiave)
            If Not Ris Then
                Throw New Exception("er_EliminaAllegatoModelloTicket_" & Chiave)
            End If

            PWDataTran.Commit()
            PWDataTran = Nothing
            DBArchTran.Commit()

            PWData.Close()
            DBArch.Close()
            Return True
        Catch ex As Exception
            If PWDataTran IsNot Nothing Then PWDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If PWData.State <> 0 Then PWData.Close()
            If DBArch.State <> 0 Then DBArch.Close()
        End Try
    End Function


    ''' <summary>
    ''' The order of steps matters. The row is loaded first to learn its CodiceDocumento, then the
    ''' row is deleted, then the stored file, and finally activity rows in dt_ticket_att_save that
    ''' pointed at this attachment are reset to CHIAVEALLEGATO=0.
    ''' </summary>
    Public Function EliminaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Allegato As AllegatoTicketSave = RecuperaAllegatoModelloTicket(DBdata, DBdataTran, CInt(Chiave))
            ' An empty structure from the lookup (Chiave 0) means the attachment does not exist or
            ' belongs to another company.
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If
            Dim mFiltri As New Collections.Specialized.StringCollection
            mFiltri.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then mFiltri.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")

            ' At least one deleted row is required for success; the filters are passed as separate
            ' conditions.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_all_save", mFiltri, True) <= 0 Then
                Throw New Exception("er_Utility.DeleteRecord dt_ticket_all_save " & CStr(Chiave))
            End If

            Dim FunzioniDocumentale As FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' File removal needs both connections, because the document is recorded in the company
            ' database and stored in the archive.
            If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArch, DBArchTran, Allegato.CodiceDocumento) Then
                Throw New Exception("er_EliminaFile")
            End If
            Dim stralCmd As String = "UPDATE dt_ticket_att_save SET"
            stralCmd &= " PWDATA=CURRENT_TIMESTAMP,"
            stralCmd &= " PWUTENTE='" & Login.Utente & "',"
            stralCmd &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            stralCmd &= " CHIAVEALLEGATO=0"
            stralCmd &= " WHERE CHIAVEALLEGATO = " & Chiave
            If UsaDittaNuovo Then stralCmd &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim mCommand As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            Dim ris As Integer = mCommand.ExecuteNonQuery()
            ' Only a negative count is an error. Zero updated rows is normal when no activity
            ' referenced this attachment.
            If ris < 0 Then
                Throw New Exception("er_UpdateChiaveAllegatoAttivita_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Public entry point for copying an attachment to another ticket model under its own two
    ''' transactions. Returns the new row key, or -1 on failure.
    ''' </summary>
    Public Function CopiaAllegatoModelloTicket(ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DbArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBArchivio.Open()
            DbArchivioTran = DBArchivio.BeginTransaction()

            Dim Ris As Integer = CopiaAllegatoModelloTicket(DBData, DBDataTran, DBArchivio, DbArchivioTran, ChiaveAllegato, ChiaveTicketDestinazione)

            If Ris <= 0 Then
                Throw New Exception("er_CopiaAllegatoModelloTicket_" & ChiaveAllegato)
            End If

            DBDataTran.Commit()
            ' Cleared so the Catch block does not roll back a committed transaction if the archive
            ' commit fails.
            DBDataTran = Nothing
            DbArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return Ris
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DbArchivioTran IsNot Nothing Then DbArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> 0 Then DBData.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the company connection and transaction, while this overload opens, commits
    ''' and closes only the archive side. The archive commit happens here, independently of when the
    ''' caller commits or rolls back its own transaction.
    ''' </summary>
    Public Function CopiaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        Dim DBArchivio As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DbArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBArchivio.Open()
            DbArchivioTran = DBArchivio.BeginTransaction()

            Dim Ris As Integer = CopiaAllegatoModelloTicket(DBdata, DBdataTran, DBArchivio, DbArchivioTran, ChiaveAllegato, ChiaveTicketDestinazione)

            If Ris <= 0 Then
                Throw New Exception("er_CopiaAllegatoModelloTicket_" & ChiaveAllegato)
            End If

            DbArchivioTran.Commit()

            DBArchivio.Close()

            Return Ris
        Catch ex As Exception
            If DbArchivioTran IsNot Nothing Then DbArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copies one attachment: checks that the destination ticket exists, computes the next row key,
    ''' loads the source row and its document properties, saves a new copy of the file under the
    ''' destination ticket, and inserts a row that references the new document.
    ''' </summary>
    Public Function CopiaAllegatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveTicketDestinazione As Integer) As Integer
        Try
            Dim NuovoTicket As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, ChiaveTicketDestinazione, False)
            If NuovoTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaModelloTicket_" & ChiaveTicketDestinazione)
            End If

            Dim ChiaveRiga As Integer = 1

            ' Unlike the insert path, this MAX is taken over the whole table with no DITTA filter.
            ' Example: a maximum of 57 gives key 58.
            Dim stralCmd As String = "SELECT MAX(CHIAVE) FROM dt_ticket_all_save"
            Dim mCommand As New Odbc.OdbcCommand(stralCmd, DBdata, DBdataTran)
            Dim strChiave As String = ""
            strChiave = CStr(mCommand.ExecuteScalar & "")
            If Not strChiave.Trim = "" Then
                ChiaveRiga = Integer.Parse(strChiave) + 1
            End If

            ' RECUPERA DOCUMENTO DA COPIARE
            Dim Allegato As PWKernel.FunzioniTicket.AllegatoTicketSave = RecuperaAllegatoModelloTicket(DBdata, DBdataTran, ChiaveAllegato)
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegatoModelloTicket_" & ChiaveAllegato)
            End If
            ' COPIO DOCUMENTO
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            ' Type, number, date and description for the copy come from the source document's
            ' properties.
            Dim Prp As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBdata, DBdataTran, CLng(Allegato.CodiceDocumento))

            Dim Fileinput As String = ""
            ' The source file is fetched from the archive as a file name or path; a blank result
            ' aborts the copy.
            Dim FileName As String = If(FunzioniDocumentale.RecuperaFileFromPWArchivio(DBdata, DBdataTran, Prp.Codice), "")
            If (If(FileName, "")).Trim = "" Then
                Throw New Exception("er_RecuperaFileFromPWArchivio_" & Prp.Codice)
            Else
                Fileinput = FileName
            End If


            ' The extension is taken from the last dot to the end of the name, or is empty when
            ' the name contains no dot.
            Dim Estensione As String = If(Fileinput.LastIndexOf(".") >= 0, Fileinput.Substring(Fileinput.LastIndexOf("."), Fileinput.Length - Fileinput.LastIndexOf(".")), "")
            Dim NomeFile As String = Fileinput.ToString.Substring(Fileinput.LastIndexOf("\") + 1)
            ' The default text here differs from the insert path; it is used only when the source
            ' document has a blank description.
            Dim DescrDocumento As String = "Allegato Ticket"
            If Not (If(Prp.Descrizione, "")).Trim = "" Then
                DescrDocumento = Prp.Descrizione
            End If

            ' The new document is filed under ChiaveTicketDestinazione but keeps the source's
            ' type, number and date, so the copy is independent of the original document.
            Dim Codice As Long = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, NomeFile, Fileinput, 0, DescrDocumento, Prp.TipoDocumento, Prp.Numero, CodContatoreTicket, ChiaveTicketDestinazione, Login.Utente, 0, Estensione.Replace(".", ""), Prp.Data, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If Codice = 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            ' The new row takes its description from the source attachment row and its type from
            ' the source document properties.
            Dim ChiaveRigaDocumento As Integer = InserisciRigaAllegatoModelloTicket(DBdata, DBdataTran, ChiaveRiga, ChiaveTicketDestinazione, Codice, Allegato.Descrizione, Prp.TipoDocumento)

            If ChiaveRigaDocumento <= 0 Then
                Throw New Exception("er_InserisciRigaAllegatoModelloTicket")
            End If

            Return ChiaveRigaDocumento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens a company connection and delegates to the connection-taking overload. Returns "" on
    ''' any failure, closing the connection in Finally if it is still open.
    ''' </summary>
    Public Function GeneraZipAllegatiTicket(ByVal ChiaveTicket As Integer) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim mRet As String = GeneraZipAllegatiTicket(DBData, ChiaveTicket)
            DBData.Close()
            Return mRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
#End Region

End Class
