' Maintains an employee's CV row in hr_dipendenti_cv and the interview rows in hr_dipendenti_coll
' over ODBC. Most operations come as a pair. One overload opens a connection on
' Login.DBAziendaString, begins a transaction and calls the overload that takes an open connection
' and transaction. It commits when that call succeeds and rolls back when it fails. The inner
' overloads catch and log their own exceptions and return False, 0 or Nothing, so a caller can
' chain several of them inside one shared transaction. Every statement matches rows whose DITTA is
' null, empty or equal to Login.Azienda.
Imports System.Data.Odbc

Partial Public Class FunzioniHR
#Region "CV Professionale"
    ''' <summary>
    ''' Runs the CV update in its own connection and transaction. A caller that must combine it with
    ''' other writes should use the overload that takes DBdata and DBdataTran. Returns True only
    ''' after the inner update succeeded and the commit went through.
    ''' </summary>
    Public Function ModificaDatiCV(ByVal CodiceElemento As String, ByVal Patente As String,
                                   ByVal Automunito As Boolean, ByVal Lingue As String,
                                   ByVal TitoloStudio As String, ByVal StudiEffettuati As String,
                                   ByVal AltreEsperienzeLavorative As String, ByVal CapacitaRelazionali As String, ByVal CapacitaOrganizzative As String,
                                   ByVal CapacitaLavorative As String, ByVal Hobby As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload logs its own failure and returns False. Throwing here sends
            ' control to the Catch block so the transaction is rolled back.
            If ModificaDatiCV(DBdata, DBdataTran, CodiceElemento, Patente, Automunito, Lingue, TitoloStudio, StudiEffettuati, AltreEsperienzeLavorative, CapacitaRelazionali, CapacitaOrganizzative, CapacitaLavorative, Hobby) = False Then
                Throw New Exception("er_ModificaDatiCV")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path that did not reach the Close call in the Try
            ' block, including failures.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites all CV fields of one employee in a single UPDATE and stamps the PWUTENTE, PWDATA
    ''' and PWPROGRAMMA audit columns. Returns False when the statement fails or matches no row,
    ''' leaving the rollback to the caller's transaction.
    ''' </summary>
    Public Function ModificaDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Patente As String,
                                   ByVal Automunito As Boolean, ByVal Lingue As String,
                                   ByVal TitoloStudio As String, ByVal StudiEffettuati As String,
                                   ByVal AltreEsperienzeLavorative As String, ByVal CapacitaRelazionali As String, ByVal CapacitaOrganizzative As String,
                                   ByVal CapacitaLavorative As String, ByVal Hobby As String) As Boolean
        Try
            Dim sSQL As String = "UPDATE hr_dipendenti_cv"
            sSQL += " SET PWUTENTE=?,"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWPROGRAMMA=?,"
            sSQL += " PATENTE=?,"
            ' AUTOMUNITO is the only value written into the SQL text instead of being bound. It is
            ' the integer returned by Utility.Convert_BooleanToInt.
            sSQL += " AUTOMUNITO=" & Utility.Convert_BooleanToInt(Automunito) & ","
            sSQL += " LINGUE=?,"
            sSQL += " TITOLOSTUDIO=?,"
            sSQL += " STUDIEFF=?,"
            sSQL += " ALTREESPERIENZELAVORATIVE=?,"
            sSQL += " CAPACITARELA=?,"
            sSQL += " CAPACITAORG=?,"
            sSQL += " CAPACITALAVO=?,"
            sSQL += " HOBBY=?"
            ' The company condition matches rows that have no company as well as rows of the
            ' current company, so CODICE must be unique across both.
            sSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICE=?"
            Dim ODBCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC parameters are positional, so the order of these calls must match the "?"
            ' placeholders: PWUTENTE, PWPROGRAMMA, PATENTE, LINGUE, TITOLOSTUDIO, STUDIEFF,
            ' ALTREESPERIENZELAVORATIVE, CAPACITARELA, CAPACITAORG, CAPACITALAVO, HOBBY, DITTA,
            ' CODICE. A new column needs its call inserted at the matching position.
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Login.ApplicazioneDelTab)
            ' Codes such as the licence and the employee code are validated as AlphaNumeric, and
            ' the free-text fields below as FullAlphaNumeric.
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(Patente, TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(Lingue, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(TitoloStudio, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(StudiEffettuati, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(AltreEsperienzeLavorative, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CapacitaRelazionali, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CapacitaOrganizzative, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CapacitaLavorative, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(Hobby, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Login.Azienda)
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            ' Zero affected rows means no CV exists for this code in this company. It is treated
            ' as a failure so the caller rolls back.
            If ODBCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaDatiCV")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every parameter is bound as VarChar. Appending "" turns a Nothing value into an empty
    ''' string, so the bound value is a string even when the argument is Nothing.
    ''' </summary>
    Private Sub AggiungiParametroTesto(ByVal ODBCmd As OdbcCommand, ByVal Valore As String)
        ODBCmd.Parameters.Add("?", OdbcType.VarChar).Value = Valore & ""
    End Sub
    ''' <summary>
    ''' Runs the cancel step in its own transaction and commits only if the inner overload reports
    ''' success.
    ''' </summary>
    Public Function AnnullaDatiCV(ByVal CodiceElemento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The thrown message carries the employee code so the logged record identifies which
            ' CV failed.
            If AnnullaDatiCV(DBdata, DBdataTran, CodiceElemento) = False Then
                Throw New Exception("er_AnnullaDatiCV_" & CodiceElemento)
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
    ''' Marks the CV as cancelled by having Utility.SetFlag write "A" into STATO for the row that
    ''' matches company and CODICE. Only a result of exactly 1 counts as success, so any other
    ''' result, including more than 1, fails and triggers the caller's rollback.
    ''' </summary>
    Public Function AnnullaDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As Boolean

        Try
            Dim Campi As New Specialized.StringCollection
            Campi.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            ' The code is trimmed and validated before it is quoted into the condition. " E01 "
            ' matches CODICE = 'E01'.
            Campi.Add("CODICE = '" & Utility.ValidateString((CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'")
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_cv", "A", "STATO", Campi) <> 1 Then
                Throw New Exception("er_AnnullaDatiCV")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same transaction pattern as AnnullaDatiCV. Here the error is logged before the rollback
    ''' rather than after.
    ''' </summary>
    Public Function RipristinaDatiCV(ByVal CodiceElemento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If RipristinaDatiCV(DBdata, DBdataTran, CodiceElemento) = False Then
                Throw New Exception("er_RipristinaDatiCV_" & CodiceElemento)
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
    ''' Reverses AnnullaDatiCV by writing an empty STATO back to the same row. It also requires
    ''' exactly one affected row.
    ''' </summary>
    Public Function RipristinaDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As Boolean

        Try
            Dim Campi As New Specialized.StringCollection
            Campi.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            Campi.Add("CODICE = '" & Utility.ValidateString((CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'")

            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_cv", "", "STATO", Campi) <> 1 Then
                Throw New Exception("er_RipristinaDatiCV")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the CV row in its own transaction and commits only if the inner overload succeeds.
    ''' </summary>
    Public Function EliminaDatiCV(ByVal CodiceElemento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If EliminaDatiCV(DBdata, DBdataTran, CodiceElemento) = False Then
                Throw New Exception("er_EliminaDatiHr")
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
    ''' Deletes through Utility.DeleteRecord with the same company filter. Unlike cancel and
    ''' restore, the code is not trimmed, and any positive result counts as success.
    ''' </summary>
    Public Function EliminaDatiCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As Boolean

        Try
            Dim Campi As New Specialized.StringCollection
            Campi.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Campi.Add("CODICE = '" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'")

            If Utility.DeleteRecord(DBdata, DBdataTran, "hr_dipendenti_cv", Campi, True) <= 0 Then
                Throw New Exception("er_EliminaDatiCV_" & CodiceElemento)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens two connections, one on the company database and one on the archive database, each
    ''' with its own transaction. All four are passed to the inner overload so the file and the
    ''' company rows are written together or not at all.
    ''' </summary>
    Public Function InserisciAllegatoCV(ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal AllegatoDaInviarePerMail As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If InserisciAllegatoCV(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CodiceDipendente, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, AllegatoDaInviarePerMail) = False Then
                Throw New Exception("er_InserisciAllegato")
            End If
            ' The archive is committed before the company database, so company rows never
            ' reference a document that was rolled back.
            DBArchivioTran.Commit()
            ' Clearing the reference after the archive commit keeps the Catch block from rolling
            ' back an archive transaction that has already been committed, for example if the
            ' company commit then throws.
            DBArchivioTran = Nothing
            DBdataTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True

        Catch ex As Exception
            ' Both transactions are rolled back when they are still open. The archive one is
            ' already Nothing if it was committed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks that a CV exists, then stores the file in the archive through
    ''' FunzioniDocumentale.SalvaFile and sets its search filters. It then adds an attachment row
    ''' and writes the new document key into the CV's KDOCCV column. The first step that fails makes
    ''' the function return False, and the caller rolls back both databases.
    ''' </summary>
    Public Function InserisciAllegatoCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal AllegatoDaInviarePerMail As Boolean) As Boolean
        Try


            ' An empty Codice returned by PrelevaAnagraficaDatiCV means no CV exists for this
            ' employee, so no file is stored.
            If (PrelevaAnagraficaDatiCV(DBdata, DBdataTran, CodiceDipendente).Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaDatiCV_" & CodiceDipendente)
            End If

            Dim Documentale As New FunzioniDocumentale(Me.Login)

            Dim sFile As String = OriginalUploadedFile & ""
            ' The extension runs from the last dot, and the file name is whatever follows the last
            ' backslash. "C:\docs\cv.pdf" gives ".pdf" and "cv.pdf". A name with no dot after the
            ' last backslash gets an empty extension.
            Dim sExt As String = If(sFile.LastIndexOf(".") > sFile.LastIndexOf("\"), sFile.Substring(sFile.LastIndexOf("."), sFile.Length - sFile.LastIndexOf(".")), "")
            ' With no backslash, LastIndexOf returns -1 and the whole string is kept as the file
            ' name. "cv.pdf" stays "cv.pdf".
            Dim sFileName As String = sFile.ToString.Substring(sFile.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted. Its decrypted value is what SalvaFile receives as
            ' the temporary file.
            Dim sTempFile As String = Utility.DecryptData(FileTemporaneo)
            ' The extension is passed without its dot, so ".pdf" becomes "pdf". The module is "HR"
            ' and the employee code is passed as the owning reference. A returned key of 0 means
            ' the file was not stored.
            Dim KDocumento As Long = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, sFileName, sTempFile, 0, DescrizioneAllegato, TipoDocumento & "", NumeroDocumento, "HR", CodiceDipendente, Login.Utente, 0, sExt.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceDipendente, 0)
            If KDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            If Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDocumento, CodiceDipendente, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) = False Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If
            ' The attachment row is recorded under CategoriaAllegato.Allegato. A result of 0 or
            ' less is a failure.
            If InserisciRigaAllegato(DBdata, DBdataTran, CodiceDipendente, KDocumento, DescrizioneAllegato, TipoDocumento, CategoriaAllegato.Allegato, "") <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            ' Writing the key into the CV is the last step, so KDOCCV only ever points to a
            ' document whose file, filters and attachment row were created in the same
            ' transactions.
            If LegaDatiCVDocCV(DBdata, DBdataTran, CodiceDipendente, KDocumento) = False Then
                Throw New Exception("er_LegaDatiCVDocCV_" & CodiceDipendente & "_" & KDocumento)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets KDOCCV on the employee's CV row and stamps the audit columns. The key is written into
    ''' the SQL as a number. The bound values follow the placeholder order PWUTENTE, PWPROGRAMMA,
    ''' DITTA, CODICE. Returns False when no row matches.
    ''' </summary>
    Private Function LegaDatiCVDocCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String, ByVal KDocCV As Integer) As Boolean
        Try


            Dim sSQL As String = "UPDATE hr_dipendenti_cv"
            sSQL += " SET PWUTENTE=?,"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWPROGRAMMA=?,"
            sSQL += " KDOCCV=" & KDocCV
            sSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICE=?"
            Dim ODBCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Login.ApplicazioneDelTab)
            AggiungiParametroTesto(ODBCmd, Login.Azienda)
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            If ODBCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaDatiCV")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "colloqui HR"

    ''' <summary>
    ''' Builds a ColloquioHR from the row the enumerator currently points at, reading columns by
    ''' name. The caller must have called MoveNext first. If any field cannot be read or assigned,
    ''' the error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaColloquio(ByVal RigheDati As IEnumerator) As ColloquioHR
        Try
            Return New ColloquioHR With {.Inuse = RigheDati.Current("INUSE"), .UserInuse = RigheDati.Current("USERINUSE"), .PrgInuse = RigheDati.Current("PRGINUSE"),
                                         .PWData = RigheDati.Current("PWDATA"), .PWUtente = RigheDati.Current("PWUTENTE"), .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                         .Stato = RigheDati.Current("STATO"), .Ditta = RigheDati.Current("DITTA"), .Chiave = RigheDati.Current("CHIAVE"), .Elemento = RigheDati.Current("ELEMENTO"),
                                         .Tipo = RigheDati.Current("TIPOELEMENTO"), .DataColloquio = RigheDati.Current("DATACOLLOQUIO"), .Valutazione = RigheDati.Current("VALUTAZIONE"),
                                         .Opinione = RigheDati.Current("OPINIONE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one interview on a fresh connection without a transaction. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaColloquioHR(ByVal Chiave As Integer) As ColloquioHR

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As ColloquioHR = RecuperaColloquioHR(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold an open connection but no transaction; it
    ''' forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaColloquioHR(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ColloquioHR
        Try
            Return RecuperaColloquioHR(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the interview with the given CHIAVE within the company. If several rows match, the
    ''' loop keeps the last one. If none match, a new empty ColloquioHR is returned rather than
    ''' Nothing, so Nothing signals only an error.
    ''' </summary>
    Public Function RecuperaColloquioHR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ColloquioHR

        Try
            Dim sSQL As String = "SELECT * FROM hr_dipendenti_coll WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND CHIAVE=" & Chiave

            ' A Nothing enumerator means the query could not be run. The SQL text is included in
            ' the thrown message for the log.
            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)

            If RigheDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If
            Dim StructColl As New ColloquioHR
            While RigheDati.MoveNext = True
                StructColl = RiempiStrutturaColloquio(RigheDati)
            End While
            Return StructColl
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads every interview of one employee on a fresh connection. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaColloqui(ByVal CodiceElemento As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ArrColl As ArrayList = RecuperaColloqui(DBdata, Nothing, CodiceElemento)
            DBdata.Close()
            Return ArrColl
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Forwards to the transactional overload with no transaction for callers that already hold a
    ''' connection.
    ''' </summary>
    Public Function RecuperaColloqui(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String) As ArrayList
        Try
            Return RecuperaColloqui(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the employee's interviews sorted by DATACOLLOQUIO, highest value first. An employee
    ''' with no interviews gives an empty list, while Nothing means the query failed. A row that
    ''' fails mapping is added as Nothing.
    ''' </summary>
    Public Function RecuperaColloqui(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As ArrayList

        Try
            Dim sSQL As String = "SELECT * FROM hr_dipendenti_coll WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                                 " AND ELEMENTO='" & Utility.ValidateString((CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "' ORDER BY DATACOLLOQUIO DESC"
            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            If RigheDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sSQL)
            End If

            Dim ArrColl As New ArrayList
            While RigheDati.MoveNext = True
                ArrColl.Add(RiempiStrutturaColloquio(RigheDati))
            End While
            Return ArrColl
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one interview in its own transaction and returns the new CHIAVE. Any failure,
    ''' including a key of 0 from the inner overload, rolls back and returns -1.
    ''' </summary>
    Public Function InserisciColloquio(ByVal CodiceElemento As String,
                                             ByVal Tipo As String, ByVal DataColloquio As Integer,
                                             ByVal Valutazione As Integer, ByVal Opinione As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim KColloquio As Integer = InserisciColloquio(DBdata, DBdataTran, CodiceElemento, Tipo, DataColloquio, Valutazione, Opinione)
            If KColloquio <= 0 Then
                Throw New Exception("er_InserisciColloquio")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return KColloquio
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts an interview row and returns its key. The key is computed inside the INSERT as
    ''' MAX(CHIAVE)+1. USERINUSE is set to the session ID so that the key can be read back
    ''' afterwards.
    ''' </summary>
    Public Function InserisciColloquio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal CodiceElemento As String,
                                           ByVal Tipo As String, ByVal DataColloquio As Integer,
                                           ByVal Valutazione As Integer, ByVal Opinione As String) As Integer

        Try
            Const Tab As String = "hr_dipendenti_coll"

            Dim sSQL As String = "INSERT INTO " & Tab & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ELEMENTO,TIPOELEMENTO,DATACOLLOQUIO,VALUTAZIONE,OPINIONE)"
            ' The placeholders bind in this order: USERINUSE (session ID), PWUTENTE, PWPROGRAMMA
            ' and DITTA here, then ELEMENTO, TIPOELEMENTO and OPINIONE below. INUSE is 0, and
            ' PRGINUSE and STATO are empty.
            sSQL += "VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' Keys are numbered table-wide, not per company. With existing keys up to 41 the new
            ' row gets 42. On an empty table MAX is NULL and COALESCE yields 1.
            sSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & Tab & " AS NEWK),"
            sSQL += "?,"
            sSQL += "?,"
            ' DataColloquio and Valutazione are Integer arguments, so they are written into the
            ' SQL as numbers rather than bound.
            sSQL += DataColloquio & ","
            sSQL += Valutazione & ","
            sSQL += "?)"


            Dim ODBCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametroTesto(ODBCmd, Login.SessionID)
            AggiungiParametroTesto(ODBCmd, Login.Utente)
            AggiungiParametroTesto(ODBCmd, Login.ApplicazioneDelTab)
            AggiungiParametroTesto(ODBCmd, Login.Azienda)
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(Tipo, TelnoVan.TelnoVan.MatchType.AlphaNumeric))
            AggiungiParametroTesto(ODBCmd, Utility.ValidateString(Opinione, TelnoVan.TelnoVan.MatchType.FullAlphaNumeric))
            If ODBCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_InserisciDatiCV")
            End If


            Dim Chiave As Integer = 0
            ' Each new key is one more than the table's current maximum, so the row just inserted
            ' has the largest CHIAVE among the rows tagged with this session ID. Selecting that
            ' maximum therefore returns its key.
            sSQL = "SELECT MAX(CHIAVE) FROM " & Tab & " WHERE USERINUSE=?"
            ODBCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametroTesto(ODBCmd, Login.SessionID)
            Dim sChiave As String = ODBCmd.ExecuteScalar & ""
            ' A NULL scalar becomes an empty string and leaves Chiave at 0, which the wrapper
            ' treats as failure.
            If sChiave <> "" Then Chiave = Integer.Parse(sChiave)
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors return 0, and the wrapper converts that into a rollback and -1.
            Return 0
        End Try
    End Function
#End Region

End Class
