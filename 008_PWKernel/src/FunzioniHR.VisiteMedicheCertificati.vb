' Creates, edits, cancels, restores and deletes rows of dt_hr_dip_vismed, attaches certificate
' documents to them, and reads Medico records. Most operations come in pairs. A public overload
' opens the company database from Login.DBAziendaString, begins a transaction and calls the
' overload that takes a connection and transaction. It commits only when that call returns True
' and rolls back otherwise. The inner overloads log exceptions and return False or 0 instead of
' throwing, so several of them can be chained inside one caller's transaction. Certificate
' insertion is the exception: it spans the company and archive databases with one transaction on
' each.
Imports TelnoVan.Extensions

Partial Public Class FunzioniHR

#Region "VISITE MEDICHE"
    ''' <summary>
    ''' Rewrites every editable column of one dt_hr_dip_vismed row inside the caller's transaction
    ''' and stamps PWDATA with the server's current time. It returns True only when exactly one row
    ''' is updated. On any other outcome it logs and returns False, and the caller decides whether
    ''' to roll back. Numeric, boolean, enum and date values are written into the SQL text, while
    ''' the three free-text fields are bound as parameters.
    ''' </summary>
    Public Function ModificaVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                         ByVal ChiaveVisita As Integer, ByVal Medico As Integer, ByVal OggettoVisita As String,
                                         ByVal DataOra As Date, ByVal Completato As Boolean, ByVal PeriodoValidita As Integer, ByVal TipoPeriodoValidita As FunzioniHR.TipoPeriodo,
                                         ByVal Esito As String, ByVal Note As String)
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_vismed SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " MEDICO=" & Medico & ","
            ' ODBC placeholders are positional. The three "?" marks are filled in the order the
            ' parameters are added (OGGETTOVISITA, then ESITO, then NOTE), not by the "@" names,
            ' so adding a text column means keeping both orders in step.
            strSQL += " OGGETTOVISITA=?,"
            ' The date goes through the ToSQLDateTime extension imported from TelnoVan.Extensions
            ' and is written as a quoted literal.
            strSQL += " DATAORA='" & DataOra.ToSQLDateTime & "',"
            strSQL += " COMPLETATO=" & Utility.Convert_BooleanToInt(Completato) & ","
            strSQL += " PERIODOVALIDITA=" & PeriodoValidita & ","
            ' The enum is stored as its integer value, so rows already saved depend on the numeric
            ' values of TipoPeriodo members staying unchanged.
            strSQL += " TIPOPERIODOVALIDITA=" & CInt(TipoPeriodoValidita) & ","
            strSQL += " ESITO=?,"
            strSQL += " NOTE=?"
            strSQL += " WHERE CHIAVE=" & ChiaveVisita
            Dim cmd As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' A Nothing value becomes an empty string before Trim, so a missing subject is stored
            ' as empty text rather than failing. It is validated as single-line text, while Note
            ' below uses the multi-line match type.
            cmd.Parameters.Add("@OGGETTOVISITA", Odbc.OdbcType.VarChar).Value = Utility.ValidateString(If(OggettoVisita, "").Trim, TelnoVan.TelnoVan.MatchType.Testo)
            ' Esito arrives percent-encoded and is unescaped before validation, so
            ' "Idoneo%20con%20limitazioni" is stored as "Idoneo con limitazioni". Unlike the
            ' other two text fields, it gets no Trim.
            cmd.Parameters.Add("@ESITO", Odbc.OdbcType.VarChar).Value = Utility.ValidateString(Uri.UnescapeDataString(If(Esito, "")), TelnoVan.TelnoVan.MatchType.Testo)
            cmd.Parameters.Add("@NOTE", Odbc.OdbcType.VarChar).Value = Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.TestoMultiLinea)
            ' Zero affected rows (no visit with that key) and more than one affected row both
            ' raise here, and the catch turns either case into False.
            If cmd.ExecuteNonQuery <> 1 Then _
                Throw New Exception("er_ModificaVisitaMedica_" & ChiaveVisita)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for deleting a visit. It owns the connection and the transaction, so
    ''' the certificate attachment, the visit row and its notices are removed together or not at
    ''' all.
    ''' </summary>
    Public Function EliminaVisitaMedica(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaVisitaMedica(DBData, DBDataTran, Chiave) Then _
                Throw New Exception("er_EliminaVisitaMedica_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' After a successful commit the connection is already closed. This branch only matters
            ' when an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes in a fixed order. It reads the visit first, because its certificate key and employee
    ''' code are lost once the row is gone. It then removes the certificate attachment, deletes the
    ''' row, and finally removes the notices, which are looked up by the visit key alone.
    ''' </summary>
    Public Function EliminaVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                    ByVal Chiave As Integer) As Boolean
        Try
            Dim Visita = RecuperaVisitaMedica(DBData, DBDataTran, Chiave)
            ' A visit that cannot be read (key not above zero) is treated as a failure, even
            ' though the row delete below would accept zero rows.
            If Not Visita.Chiave > 0 Then Throw New Exception("er_RecuperaVisitaMedica " & Chiave)

            ' A positive ChiaveCertificato leads through a chain: document properties give the
            ' document Codice, that Codice plus the employee code locate the attachment row, and
            ' that row is deleted. A missing link at any step aborts the whole delete.
            If Visita.ChiaveCertificato > 0 Then
                Dim objDoc As New FunzioniDocumentale(Login)
                Dim PropDoc As New FunzioniDocumentale.DocumentProperty
                Dim RigaAllegato As New Allegato
                PropDoc = objDoc.ProprietaDocumento(DBData, DBDataTran, Visita.ChiaveCertificato)
                If PropDoc.Codice <= 0 Then _
                    Throw New Exception("er_ProprietaDocumento_" & Visita.ChiaveCertificato)
                RigaAllegato = RecuperaAllegatoDaCodDocumento(DBData, DBDataTran, Visita.CodiceDipendente, PropDoc.Codice)
                If RigaAllegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoDaCodDocumento_" _
                                                                 & Visita.ChiaveCertificato & "_" & PropDoc.Codice)
                If Not EliminaAllegato(DBData, DBDataTran, RigaAllegato.Chiave) Then Throw New Exception("er_eliminaallegato " & RigaAllegato.Chiave)
            End If

            ' The criterion is passed as text to Utility.DeleteRecord, which applies it to
            ' dt_hr_dip_vismed.
            Dim SCrit As New Collections.Specialized.StringCollection
            SCrit.Add("CHIAVE = " & Chiave)
            ' Zero deleted rows is accepted here. More than one row, or the error value -1,
            ' counts as an error, which the owning overload turns into a rollback.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_vismed", SCrit, True)
            If Righe > 1 OrElse Righe < 0 Then
                Throw New Exception("er_EliminaVisitaMedica_" & Chiave)
            End If
            ' Notices returned for both True and False flag values are gathered into one list, and
            ' each must delete successfully. One failure aborts the delete, and the owning
            ' overload then rolls back the row deletion as well.
            Dim lstAv As New List(Of AvvisoVisitaMedica)
            lstAv = RecuperaListaAvvisiVisitaMedica(DBData, DBDataTran, Chiave, True)
            lstAv.AddRange(RecuperaListaAvvisiVisitaMedica(DBData, DBDataTran, Chiave, False))
            For Each Avviso As AvvisoVisitaMedica In lstAv
                If Not EliminaAvvisoVisitaMedica(DBData, DBDataTran, Avviso.Chiave) Then _
                    Throw New Exception("er_EliminaAvvisoVisitaMedica_" & Avviso.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for cancelling a visit in its own transaction. Any notice or flag
    ''' failure rolls back all changes.
    ''' </summary>
    Public Function AnnullaVisitaMedica(ByVal ChiaveVisita As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaVisitaMedica(DBData, DBDataTran, ChiaveVisita) Then _
                Throw New Exception("er_AnnullaCorsoDipendente_" & ChiaveVisita)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Unlike the delete wrapper, this one rolls back before logging. Either order leaves
            ' the same outcome.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancels the visit's notices from both lists, False first and then True, before setting STATO
    ''' to "A" on the visit row. A failure midway returns False with some notices already changed,
    ''' so the caller's rollback is what undoes them.
    ''' </summary>
    Public Function AnnullaVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                   ByVal ChiaveVisita As Integer) As Boolean
        Dim lstAvviso As List(Of AvvisoVisitaMedica)
        Dim SCrit As Collections.Specialized.StringCollection
        Try
            lstAvviso = RecuperaListaAvvisiVisitaMedica(DBdata, DBdataTran, ChiaveVisita, False)
            For Each Avviso As AvvisoVisitaMedica In lstAvviso
                ' Notices whose Stato is "S" are left untouched. Every other state, including
                ' empty, is passed to AnnullaAvvisoVisitaMedica.
                If Avviso.Stato <> "S" Then
                    If Not AnnullaAvvisoVisitaMedica(DBdata, DBdataTran, Avviso.Chiave) Then _
                        Throw New Exception("er_AnnullaAvvisoVisitaMedica " & Avviso.Chiave)
                End If
            Next
            lstAvviso = RecuperaListaAvvisiVisitaMedica(DBdata, DBdataTran, ChiaveVisita, True)
            For Each Avviso As AvvisoVisitaMedica In lstAvviso
                If Avviso.Stato <> "S" Then
                    If Not AnnullaAvvisoVisitaMedica(DBdata, DBdataTran, Avviso.Chiave) Then _
                        Throw New Exception("er_AnnullaAvvisoVisitaMedica " & Avviso.Chiave)
                End If
            Next

            SCrit = New Collections.Specialized.StringCollection
            SCrit.Add("CHIAVE = " & ChiaveVisita)
            ' SetFlag must report exactly one affected row. A key that matches nothing makes the
            ' whole cancellation fail, even after the notices were processed.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_hr_dip_vismed", "A", "STATO", SCrit) <> 1 Then _
                Throw New Exception("er_AnnullaCorsoDipendente_" & ChiaveVisita)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for restoring a cancelled visit. It mirrors AnnullaVisitaMedica's
    ''' wrapper: commit on True, rollback on False or on an exception.
    ''' </summary>
    Public Function RipristinaVisitaMedica(ByVal ChiaveVisita As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RipristinaVisitaMedica(DBData, DBDataTran, ChiaveVisita) Then _
                Throw New Exception("er_RipristinaCorsoDipendente_" & ChiaveVisita)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaVisitaMedica. It restores the notices whose Stato is not "S" from both
    ''' lists, then writes an empty STATO over the "A" that cancelling set.
    ''' </summary>
    Public Function RipristinaVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal ChiaveVisita As Integer) As Boolean
        Dim SCrit As Collections.Specialized.StringCollection
        Dim lstAvviso As List(Of AvvisoVisitaMedica)
        Try
            lstAvviso = RecuperaListaAvvisiVisitaMedica(DBData, DBDataTran, ChiaveVisita, False)
            For Each Avviso As AvvisoVisitaMedica In lstAvviso
                If Avviso.Stato <> "S" Then
                    If Not RipristinaAvvisoVisitaMedica(DBData, DBDataTran, Avviso.Chiave) Then Throw New Exception("er_RipristinaAvvisoVisitaMedica_" & Avviso.Chiave)
                End If
            Next
            lstAvviso = RecuperaListaAvvisiVisitaMedica(DBData, DBDataTran, ChiaveVisita, True)
            For Each Avviso As AvvisoVisitaMedica In lstAvviso
                If Avviso.Stato <> "S" Then
                    If Not RipristinaAvvisoVisitaMedica(DBData, DBDataTran, Avviso.Chiave) Then Throw New Exception("er_RipristinaAvvisoVisitaMedica_" & Avviso.Chiave)
                End If
            Next
            SCrit = New Collections.Specialized.StringCollection
            SCrit.Add("CHIAVE=" & ChiaveVisita)
            ' As with cancelling, exactly one row must change, otherwise the restored notices are
            ' rolled back by the caller.
            If Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_vismed", "", "STATO", SCrit) <> 1 Then _
                Throw New Exception("er_RipristinaCorsoDipendente_" & ChiaveVisita)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens both the company and archive databases, each with its own transaction, because the
    ''' inner overload writes the document to both. It returns the new document key, or 0 on any
    ''' failure.
    ''' </summary>
    Public Function InserisciCertificatoMedico(ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String,
                                               ByVal NumeroDocumento As String, ByVal DataDocumento As String,
                                               ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String,
                                               ByVal FileTemporaneo As String, ByVal AllegatoDaInviarePerMail As Boolean, ByVal Categoria As CategoriaAllegato) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' DataDocumento arrives as text and is converted with CInt. Non-numeric text throws
            ' here and rolls back both transactions.
            Dim ChiaveCertificato As Integer = InserisciCertificatoMedico(DBData, DBDataTran, DBArchivio, DBArchivioTran, CodiceDipendente,
                                                                           DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento, OriginalUploadedFile,
                                                                           FileTemporaneo, AllegatoDaInviarePerMail, Categoria)
            If Not ChiaveCertificato > 0 Then Throw New Exception("er_InserisciCertificatoMedico")
            ' The archive is committed first and its transaction set to Nothing. If the company
            ' commit then fails, the catch does not try to roll back an archive transaction that
            ' is already committed. The archive document stays, while the company rows are rolled
            ' back.
            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBDataTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return ChiaveCertificato
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's two transactions. It checks that the employee exists, saves the
    ''' uploaded file as an "HR" document linked to the employee, sets its search filters, and adds
    ''' an attachment row for the employee. Only when all steps succeed does it return the document
    ''' key from SalvaFile.
    ''' </summary>
    Public Function InserisciCertificatoMedico(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                               ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String,
                                               ByVal NumeroDocumento As String, ByVal DataDocumento As Integer,
                                               ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String,
                                               ByVal FileTemporaneo As String, ByVal AllegatoDaInviarePerMail As Boolean, ByVal Categoria As CategoriaAllegato) As Integer
        Try
            ' PrelevaAnagraficaDatiHR must return a non-blank Codice. A Nothing or blank code
            ' means the employee is missing and nothing is written.
            If If(PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodiceDipendente).Codice, "").Trim = "" Then _
                Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodiceDipendente)

            Dim objDoc As New FunzioniDocumentale(Login)
            'salvataggio allegato come nuovo documento
            Dim OriginalFileName As String = If(OriginalUploadedFile, "")
            ' The extension is taken from the last dot, so "C:\tmp\cert.pdf" gives ".pdf",
            ' which is passed on as "pdf". A name without a dot after the last backslash gets an
            ' empty extension.
            Dim Estensione As String = If(OriginalFileName.LastIndexOf(".") > OriginalFileName.LastIndexOf("\"), OriginalFileName.Substring(OriginalFileName.LastIndexOf("."), (OriginalFileName.Length - OriginalFileName.LastIndexOf("."))), "")
            ' LastIndexOf returns -1 when there is no backslash, so "cert.pdf" keeps its whole
            ' name, while "C:\tmp\cert.pdf" gives "cert.pdf".
            Dim OnlyFileName As String = OriginalFileName.ToString.Substring(OriginalFileName.LastIndexOf("\") + 1)
            ' FileTemporaneo is not used as given. It is passed through Utility.DecryptData, and
            ' the result is handed to SalvaFile as the file argument.
            Dim FileName As String = Utility.DecryptData(FileTemporaneo)

            ' The extension goes in with its dot stripped. DataDocumento is passed on as the
            ' integer converted by the caller. A returned key of 0 is the only failure signal
            ' checked.
            Dim Chiave = objDoc.SalvaFile(DBdata, DBdataTran,
                                           DBArchivio, DBArchivioTran,
                                           OnlyFileName,
                                           FileName,
                                           0,
                                           DescrizioneAllegato,
                                           If(TipoDocumento, ""),
                                           NumeroDocumento,
                                           "HR",
                                           CodiceDipendente,
                                           Login.Utente,
                                           0,
                                           Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceDipendente, 0)
            If Chiave = 0 Then Throw New Exception("er_SalvaFile")

            ' Only the document key and the employee code carry values here. Every other filter
            ' argument is empty, zero or Nothing.
            If Not objDoc.SettaFiltriRicercaDocumento(DBdata,
                                                           DBdataTran,
                                                           Chiave, CodiceDipendente, "", 0, "", "", "", "", "", "",
                                                           "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' The attachment row links the new document to the employee under the given category.
            ' The returned document key is what InserisciKDocCertificatoMedico later stores on the
            ' visit.
            If InserisciRigaAllegato(DBdata, DBdataTran, CodiceDipendente, Chiave, DescrizioneAllegato, TipoDocumento, Categoria, "") <= 0 Then _
                Throw New Exception("er_inserisciallegato")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' ChiaveCorso is matched against CHIAVE of dt_hr_dip_vismed, so it is the visit key. ChiaveDoc
    ''' is the document key returned by InserisciCertificatoMedico.
    ''' </summary>
    Public Function InserisciKDocCertificatoMedico(ByVal ChiaveCorso As Integer, ByVal ChiaveDoc As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not InserisciKDocCertificatoMedico(DBData, DBDataTran, ChiaveCorso, ChiaveDoc) Then _
                Throw New Exception("er_InserisciKDocAttestatoCorsoDipendente_" & ChiaveCorso)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores ChiaveDoc in KDOCCERTIFICATO of one visit, which EliminaVisitaMedica later reads as
    ''' ChiaveCertificato. Exactly one row must be updated.
    ''' </summary>
    Public Function InserisciKDocCertificatoMedico(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                     ByVal ChiaveCorso As Integer, ByVal ChiaveDoc As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_vismed SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " KDOCCERTIFICATO = " & ChiaveDoc
            strSQL += " WHERE CHIAVE=" & ChiaveCorso
            Dim cmd As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery <> 1 Then _
                Throw New Exception("er_InserisciKDocCertificatoMedico_" & ChiaveCorso)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper that detaches a document from whichever visit references it, in its own
    ''' transaction.
    ''' </summary>
    Public Function EliminaKDocCertificatoMedico(ByVal ChiaveDoc As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaKDocCertificatoMedico(DBData, DBDataTran, ChiaveDoc) Then _
                Throw New Exception("er_EliminaKDocCertificatoMedico_" & ChiaveDoc)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Selects rows by document key rather than visit key, and resets KDOCCERTIFICATO to 0 on them.
    ''' That value is the one EliminaVisitaMedica reads as "no certificate".
    ''' </summary>
    Public Function EliminaKDocCertificatoMedico(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                 ByVal ChiaveDoc As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_vismed SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " KDOCCERTIFICATO = 0"
            strSQL += " WHERE KDOCCERTIFICATO = " & ChiaveDoc
            Dim cmd As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Zero rows is accepted, so clearing a document no visit references still returns
            ' True. Only more than one match is an error.
            If cmd.ExecuteNonQuery > 1 Then _
                Throw New Exception("er_InserisciKDocCertificatoMedico_" & ChiaveDoc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "MEDICO"
    ''' <summary>
    ''' Builds a Medico from the row at RigheDati.Current, so the caller must already have moved the
    ''' enumerator onto a row. Each column is converted with CBool, CStr, CDate or CInt. A DBNull or
    ''' unconvertible value throws, which is logged and returns Nothing, the same result callers see
    ''' for any failure.
    ''' </summary>
    Private Function RiempiStrutturaMedico(ByVal RigheDati As IEnumerator) As Medico
        Try
            Return New Medico With {.Inuse = CBool(RigheDati.Current("INUSE")),
                                    .UserInuse = CStr(RigheDati.Current("USERINUSE")),
                                    .PrgInuse = CStr(RigheDati.Current("PRGINUSE")),
                                    .PWData = CDate(RigheDati.Current("PWDATA")),
                                    .PWUtente = CStr(RigheDati.Current("PWUTENTE")),
                                    .PWProgramma = CStr(RigheDati.Current("PWPROGRAMMA")),
                                    .Stato = CStr(RigheDati.Current("STATO")),
                                    .Ditta = CStr(RigheDati.Current("DITTA")),
                                    .Chiave = CInt(RigheDati.Current("CHIAVE")),
                                    .Nome = CStr(RigheDati.Current("NOME")),
                                    .Cognome = CStr(RigheDati.Current("COGNOME")),
                                    .Telefono = CStr(RigheDati.Current("TELEFONO")),
                                    .Mail = CStr(RigheDati.Current("MAIL")),
                                    .Note = CStr(RigheDati.Current("NOTE"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database and reads without a transaction. It returns
    ''' Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaMedico(ByVal Chiave As Integer) As Medico
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As Medico
            ' No transaction is begun. Nothing is passed so the read runs directly on the
            ' connection.
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            ris = RecuperaMedico(DBdata, DBDataTran, Chiave)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller that already holds an open connection read a Medico without a transaction. It
    ''' delegates with Nothing in the transaction position and logs any exception, returning
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaMedico(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As Medico
        Try
            Return RecuperaMedico(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
