' Maintains employee training courses and their certificates in the company database. It checks
' whether an employee already has a course running, scheduled, still valid, waiting to be
' scheduled or booked in another session, restores a course with its notices, stores a certificate
' file through the document archive, and links or unlinks its document key on the course row. Most
' operations come in pairs: an outer overload opens a connection on Login.DBAziendaString, starts
' a transaction, calls the inner overload and commits, while the inner overload works on the
' caller's connection and transaction so several steps can share one transaction. Inner overloads
' catch their own exceptions, log them and report failure through the return value (False, 0 or
' stResult.Errore), so the outer ones turn that value back into an exception to reach their
' rollback. Every count query keeps only rows whose STATO is null or empty and whose DITTA is
' empty or equals Login.Azienda.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Runs in the caller's transaction: it restores every sent and received notice of the course
    ''' whose Stato is not "S", then the course row itself. The first failure raises an exception
    ''' that ends the loop, so the method returns False and leaves the earlier restores for the
    ''' caller to roll back.
    ''' </summary>
    Function RipristinaCorsoDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer) As Boolean
        Try

            Dim AvvisiCorsiDipendente As List(Of AvvisoCorsoDipendente)

            'prendo gli avvisi inviati
            AvvisiCorsiDipendente = RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, ChiaveCorso, False)
            For Each Avviso As AvvisoCorsoDipendente In AvvisiCorsiDipendente
                ' Notices with Stato "S" are left untouched in both loops.
                If Avviso.Stato <> "S" Then
                    If Not RipristinaAvvisoCorsoDipendente(DBData, DBDataTran, Avviso.Chiave) Then _
                       Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & CStr(Avviso.Chiave))
                End If
            Next

            'prendo gli avvisi ricevuti
            AvvisiCorsiDipendente = RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, ChiaveCorso, True)
            For Each Avviso As AvvisoCorsoDipendente In AvvisiCorsiDipendente
                If Avviso.Stato <> "S" Then
                    If Not RipristinaAvvisoCorsoDipendente(DBData, DBDataTran, Avviso.Chiave) Then _
                       Throw New Exception("er_RipristinaAvvisoCorsoDipendente_" & CStr(Avviso.Chiave))
                End If
            Next

            ' SetFlag receives the table, an empty string, the column name STATO and a filter on
            ' CHIAVE; every count query in this file only sees rows whose STATO is null or empty.
            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("CHIAVE=" & CStr(ChiaveCorso))
            ' Any result other than 1 counts as failure, so the filter must match exactly one
            ' course row.
            If Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_corsi", "", "STATO", Filtro) <> 1 Then _
               Throw New Exception("er_RipristinaCorsoDipendente_" & CStr(ChiaveCorso))

            Return True

        Catch ex As Exception
            'Loggo
            Utility.LogRecord(ex.Message, Login.Utente)
            ' Errors are logged with the user and reported only as False; the exception does not
            ' reach the caller.
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Opens its own connection and transaction on the company database for a single check, and
    ''' commits the transaction even though the inner overload only reads.
    ''' </summary>
    Function EsisteCorsoInSvolgimentoProgrammato(ByVal Dipendente As String, ByVal ChiaveAnagrafica As Integer) As stResult

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            Dim Res As stResult = EsisteCorsoInSvolgimentoProgrammato(DB, DBTran, Dipendente, ChiaveAnagrafica)
            ' Errore from the inner overload is turned into an exception so the catch rolls back
            ' and returns Errore; Esistente and NonEsistente pass through unchanged.
            If Res = stResult.Errore Then
                Throw New Exception("er_EsisteCorsoInSvolgimentoProgrammato_" & Dipendente & "_" & CStr(ChiaveAnagrafica))
            End If

            DBTran.Commit()
            DB.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return stResult.Errore
        Finally
            ' Closes the connection on every exit path; the State check avoids a second Close
            ' after the normal one.
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Counts the employee's courses in the same course chain that are neither deleted nor
    ''' completed. The given course is traced back to its first course, the keys of the courses that
    ''' follow it are collected, and any matching row gives Esistente.
    ''' </summary>
    Function EsisteCorsoInSvolgimentoProgrammato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal ChiaveAnagrafica As Integer) As stResult

        Try

            'recupero la chiave del corso iniziale se necessario
            Dim AnagraficaCorso As AnagraficaCorso = RecuperaAnagraficaCorso(DBData, DBDataTran, ChiaveAnagrafica)

            ' A missing course record comes back with Chiave zero or less, which is treated as an
            ' error.
            If AnagraficaCorso.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAnagraficaCorso_" & ChiaveAnagrafica)
            End If

            ' Follows CorsoIniziale links while the value is positive. For example, key 12
            ' pointing to 7, and 7 pointing to 0, ends with AnagraficaCorso holding course 7.
            Do While AnagraficaCorso.CorsoIniziale > 0
                Dim AnagraficaInteresse As AnagraficaCorso = RecuperaAnagraficaCorso(DBData, DBDataTran, AnagraficaCorso.CorsoIniziale)
                If AnagraficaInteresse.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaAnagraficaCorso_" & AnagraficaCorso.CorsoIniziale)
                End If
                AnagraficaCorso = AnagraficaInteresse
            Loop


            'recupero le chiavi anagrafiche da controllare
            Dim ChiaviAnagraficheCorsiSuccessivi As New List(Of Integer)
            ' The call fills the list starting from the root key, and SQL_ChiaviCorsiIniziali
            ' builds the IN list below from that list and the root key.
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBData, DBDataTran, ChiaviAnagraficheCorsiSuccessivi, AnagraficaCorso.Chiave)

            'cerco se il corso o i corsi successivi sono in svolgimento o programmati
            Dim Query As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi WHERE "
            ' Rows with an empty or null DITTA match every company; the other rows must belong to
            ' Login.Azienda.
            Query = Query & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Query = Query & " AND CODDIPENDENTE = ?"
            Query = Query & " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ChiaviAnagraficheCorsiSuccessivi, AnagraficaCorso.Chiave) & ")"
            ' Completed rows are excluded whatever their expiry;
            ' EsisteCorsoDipendenteValidoOProgrammato is the variant that also counts completed
            ' courses still valid.
            Query = Query & " AND COMPLETATO <> " & CStr(CompletamentoCorso.Completato)


            Dim Cmd As Odbc.OdbcCommand
            ' A Nothing transaction is accepted here, and the command then runs outside any
            ' transaction.
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Query, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so these parameters must stay in the
            ' order DITTA then CODDIPENDENTE; appending "" turns Nothing into an empty string.
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@Dipendente", Dipendente & "")

            ' ExecuteScalar returns the COUNT(*) value; any count above zero means at least one
            ' matching row.
            If Cmd.ExecuteScalar > 0 Then
                Return stResult.Esistente
            Else
                Return stResult.NonEsistente
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' Same wrapper pattern as EsisteCorsoInSvolgimentoProgrammato, around the variant that also
    ''' counts completed courses that have not expired.
    ''' </summary>
    Function EsisteCorsoDipendenteValidoOProgrammato(ByVal Dipendente As String, ByVal ChiaveAnagrafica As Integer) As stResult

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            Dim Res As stResult = EsisteCorsoDipendenteValidoOProgrammato(DB, DBTran, Dipendente, ChiaveAnagrafica)
            If Res = stResult.Errore Then
                Throw New Exception("er_EsisteCorsoInSvolgimentoProgrammato_" & Dipendente & "_" & CStr(ChiaveAnagrafica))
            End If

            DBTran.Commit()
            DB.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return stResult.Errore
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the same chain walk and key collection as EsisteCorsoInSvolgimentoProgrammato, but also
    ''' counts completed rows whose expiry is still in the future.
    ''' </summary>
    Function EsisteCorsoDipendenteValidoOProgrammato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal ChiaveAnagrafica As Integer) As stResult

        Try

            'recupero la chiave del corso iniziale se necessario
            Dim AnagraficaCorso As AnagraficaCorso = RecuperaAnagraficaCorso(DBData, DBDataTran, ChiaveAnagrafica)

            If AnagraficaCorso.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAnagraficaCorso_" & ChiaveAnagrafica)
            End If

            ' This loop continues while CorsoIniziale is nonzero, whereas the check in
            ' EsisteCorsoInSvolgimentoProgrammato stops at zero or less.
            Do While AnagraficaCorso.CorsoIniziale <> 0
                Dim AnagraficaInteresse As AnagraficaCorso = RecuperaAnagraficaCorso(DBData, DBDataTran, AnagraficaCorso.CorsoIniziale)
                If AnagraficaInteresse.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaAnagraficaCorso_" & AnagraficaCorso.CorsoIniziale)
                End If
                AnagraficaCorso = AnagraficaInteresse
            Loop


            'recupero le chiavi anagrafiche da controllare
            Dim ChiaviAnagraficheCorsiSuccessivi As New List(Of Integer)
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBData, DBDataTran, ChiaviAnagraficheCorsiSuccessivi, AnagraficaCorso.Chiave)

            'cerco se il corso o i corsi successivi sono in svolgimento o programmati
            Dim Query As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi WHERE "
            Query = Query & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Query = Query & " AND CODDIPENDENTE = ?"
            Query = Query & " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ChiaviAnagraficheCorsiSuccessivi, AnagraficaCorso.Chiave) & ")"
            ' Today is formatted as yyyyMMdd and compared with DATASCADENZA as a number, so later
            ' dates give larger values. A completed course that expires today already fails
            ' DATASCADENZA > today and is not counted.
            Query = Query & " AND ((COMPLETATO = " & CStr(CompletamentoCorso.Completato) & " AND DATASCADENZA > " & Date.Today.ToString("yyyyMMdd") & ")"
            ' Any row not completed counts regardless of its expiry, so a course in progress or
            ' scheduled gives Esistente as in the other check.
            Query = Query & "  OR (COMPLETATO <> " & CStr(CompletamentoCorso.Completato) & "))"


            Dim Cmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Query, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@Dipendente", Dipendente & "")

            If Cmd.ExecuteScalar > 0 Then
                Return stResult.Esistente
            Else
                Return stResult.NonEsistente
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' ChiaveAnag defaults to 0, which the inner overload reads as any course.
    ''' </summary>
    Function EsisteCorsoDaProgrammare(ByVal Dipendente As String, Optional ByVal ChiaveAnag As Integer = 0) As stResult

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            Dim Res As stResult = EsisteCorsoDaProgrammare(DB, DBTran, Dipendente, ChiaveAnag)
            If Res = stResult.Errore Then
                Throw New Exception("er_EsisteCorsoDaProgrammare_" & Dipendente & "_" & CStr(ChiaveAnag))
            End If

            DBTran.Commit()
            DB.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return stResult.Errore
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Looks for an employee course row that exists but has not yet been given dates. Unlike the
    ''' two checks above, it works on a single course key with no walk through initial courses.
    ''' </summary>
    Function EsisteCorsoDaProgrammare(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, Optional ByVal ChiaveAnag As Integer = 0) As stResult

        Try

            'cerco se il corso è in attesa di programmare
            Dim Query As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi AS corso WHERE "
            Query = Query & "(corso.DITTA IS NULL OR corso.DITTA = '' OR corso.DITTA = ?) AND (corso.STATO IS NULL OR corso.STATO = '')"
            Query = Query & " AND corso.CODDIPENDENTE = ?"
            ' DATAINIZIO, DATAFINE and DATASCADENZA must all be zero, so a row with any date set
            ' is no longer counted here.
            Query = Query & " AND (corso.DATAINIZIO = 0 AND corso.DATAFINE = 0 AND corso.DATASCADENZA = 0)"

            ' With ChiaveAnag left at 0 this filter is skipped, and any of the employee's courses
            ' matches.
            If ChiaveAnag <> 0 Then
                Query = Query & " AND corso.CHIAVEANAGRAFICA = " & CStr(ChiaveAnag)
            End If

            ' Completed and failed courses are both excluded, so only rows still open for
            ' scheduling remain.
            Query = Query & " AND (corso.COMPLETATO NOT IN (" & CStr(CompletamentoCorso.Completato) & "," & CStr(CompletamentoCorso.Fallito) & "))"

            Dim Cmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Query, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@Dipendente", Dipendente & "")

            If Cmd.ExecuteScalar > 0 Then
                Return stResult.Esistente
            Else
                Return stResult.NonEsistente
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' Wraps the check for the same course booked in a session other than ChiaveSessione in its own
    ''' company-database transaction.
    ''' </summary>
    Function EsisteCorsoDiversaSessione(ByVal Dipendente As String, ByVal ChiaveSessione As Integer, ByVal ChiaveAnagrafica As Integer) As stResult

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            Dim Res As stResult = EsisteCorsoDiversaSessione(DB, DBTran, Dipendente, ChiaveSessione, ChiaveAnagrafica)
            If Res = stResult.Errore Then
                Throw New Exception("er_EsisteCorsoInSvolgimentoProgrammato_" & Dipendente & "_" & CStr(ChiaveAnagrafica))
            End If

            DBTran.Commit()
            DB.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return stResult.Errore
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Counts schedule rows in dt_hr_dip_corsi_sched whose course belongs to the employee, has
    ''' CHIAVEANAGRAFICA equal to ChiaveAnagrafica and is not completed, ignoring rows of
    ''' ChiaveSessione. A positive count means the employee is already booked for that course
    ''' elsewhere.
    ''' </summary>
    Function EsisteCorsoDiversaSessione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal ChiaveSessione As Integer, ByVal ChiaveAnagrafica As Integer) As stResult

        Try

            Dim Query As String

            Query = "SELECT COUNT(*) FROM dt_hr_dip_corsi_sched WHERE "
            Query = Query & "(DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' The subquery applies the same DITTA and STATO filters to the course rows, so the
            ' whole statement carries three ? markers.
            Query = Query & " AND CHIAVECORSO IN (SELECT CHIAVE FROM dt_hr_dip_corsi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CODDIPENDENTE = ? AND CHIAVEANAGRAFICA = " & CStr(ChiaveAnagrafica) & " AND COMPLETATO <> " & CStr(CompletamentoCorso.Completato) & ")"

            'Recupero solo gli altri corsi non la sessione corrente
            Query = Query & " AND CHIAVESESSIONE <> " & CStr(ChiaveSessione)

            Dim Cmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Query, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            End If
            ' Parameters bind by position to the outer DITTA, the inner DITTA and then
            ' CODDIPENDENTE; ODBC ignores their names.
            Cmd.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@DittaCorso", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@Dipendente", Dipendente & "")

            If Cmd.ExecuteScalar > 0 Then
                Return stResult.Esistente
            Else
                Return stResult.NonEsistente
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' Stores a certificate file and its attachment row using two connections, one on the company
    ''' database and one on the archive database, each with its own transaction. Returns the new
    ''' document key, or 0 on failure.
    ''' </summary>
    Function InserisciAttestato(ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String,
                               ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String,
                                ByVal AllegatoDaInviarePerMail As Boolean) As Integer

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            ' DataDocumento arrives as a string and is converted with CInt; a non-numeric value
            ' throws here and ends in the catch, which returns 0.
            Dim Risultato As Integer = InserisciAttestato(DB, DBTran, DBArchivio, DBArchivioTran, CodiceDipendente, DescrizioneAllegato, NumeroDocumento,
                                                   CInt(DataDocumento), TipoDocumento, OriginalUploadedFile, FileTemporaneo, AllegatoDaInviarePerMail)


            ' The inner overload returns the document key, or 0 after logging its own error.
            If Risultato <= 0 Then
                Throw New Exception("er_InserisciAttestato")
            End If

            ' The company and archive databases use separate connections and are committed one
            ' after the other, the archive first, so company rows never point to an unsaved document.
            DBArchivioTran.Commit()
            ' Clearing the variable after each commit keeps the catch from rolling back a
            ' transaction already committed, for example if the company commit fails after the
            ' archive commit succeeded.
            DBArchivioTran = Nothing
            DBTran.Commit()
            DBTran = Nothing
            DB.Close()
            DBArchivio.Close()
            Return Risultato

        Catch ex As Exception
            ' Whichever transactions are still open are rolled back; a failure before the archive
            ' transaction began leaves it Nothing, so it is skipped.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Saves the file through FunzioniDocumentale, writes its search filters and adds an attachment
    ''' row for the employee, all on the caller's two transactions. It returns the document key, not
    ''' the attachment row key.
    ''' </summary>
    Function InserisciAttestato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                ByVal CodiceDipendente As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String,
                                ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String,
                                ByVal AllegatoDaInviarePerMail As Boolean) As Integer

        Try
            'anagrafica dipendente
            Dim AnagraficaDipendente As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodiceDipendente)
            ' The employee must exist in the HR data; an empty or blank Codice stops the insert
            ' before any file is stored.
            If (AnagraficaDipendente.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodiceDipendente)
            End If

            'Preparo la funzione documentale 
            Dim New_oDocumentale As New FunzioniDocumentale(Login)

            Dim NomeFile As String = OriginalUploadedFile & ""
            ' Takes the extension from the last dot, including the dot: "report.v2.pdf" gives
            ' ".pdf", which becomes "pdf" once the dot is removed below. A name with no dot after
            ' the last backslash gets an empty extension.
            Dim ProprieFileName As String = If(NomeFile.LastIndexOf(".") > NomeFile.LastIndexOf("\"), NomeFile.Substring(NomeFile.LastIndexOf("."), NomeFile.Length - NomeFile.LastIndexOf(".")), "")
            'Uso il nome del file originale senza il path
            Dim OrginalFileName As String = NomeFile.ToString.Substring(NomeFile.LastIndexOf("\") + 1)
            ' FileTemporaneo holds the temporary path in encrypted form and is decrypted before
            ' being passed to SalvaFile.
            Dim PathFile As String = Utility.DecryptData(FileTemporaneo)
            Dim KDOC As Integer = New_oDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                             OrginalFileName, PathFile, 0, DescrizioneAllegato, TipoDocumento & "",
                                                             NumeroDocumento, "HR", CodiceDipendente, Login.Utente, 0, ProprieFileName.Replace(".", ""),
                                                             DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceDipendente, 0)

            ' A document key of 0 from SalvaFile is taken as failure.
            If KDOC = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            'Scrivo i filtri di ricerca
            If New_oDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDOC, CodiceDipendente, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) = False Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' The attachment row links the new document to the employee with category Allegato; a
            ' returned key of zero or less is a failure.
            Dim ChiaveNuovoAllegato As Integer = InserisciRigaAllegato(DBdata, DBdataTran,
                                            CodiceDipendente, KDOC,
                                             DescrizioneAllegato, TipoDocumento, CategoriaAllegato.Allegato, "")
            If ChiaveNuovoAllegato <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return KDOC

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that sets a course's completion state and outcome in its own company-database
    ''' transaction, returning False on any failure.
    ''' </summary>
    Function ModificaEsitoCorsoDipendente(ByVal ChiaveCorso As Integer, ByVal Completamanto As CompletamentoCorso, ByVal Esito As String) As Boolean

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()


            If Not ModificaEsitoCorsoDipendente(DB, DBTran, ChiaveCorso, Completamanto, Esito) Then
                Throw New Exception("er_InserisciKDocAttestatoCorsoDipendente_" & CStr(ChiaveCorso))
            End If
            DBTran.Commit()

            DB.Close()

            Return True


        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates COMPLETATO, ESITO and the PWDATA timestamp of one course row, addressed by CHIAVE.
    ''' </summary>
    Function ModificaEsitoCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                               ByVal ChiaveCorso As Integer, ByVal Completamento As CompletamentoCorso, ByVal Esito As String) As Boolean

        Try

            'Creo la query
            Dim Query As String = "UPDATE dt_hr_dip_corsi SET"
            Query = Query & " PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " COMPLETATO = " & CStr(Completamento) & ","
            ' Esito is trimmed, passed through Utility.ValidateString and placed between quotes in
            ' the SQL text, because this statement uses no parameters.
            Query = Query & " ESITO = '" & Utility.ValidateString((Esito & "").Trim(), MatchType.Generico) & "'"
            Query = Query & " WHERE CHIAVE=" & ChiaveCorso


            Dim Cmd As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Exactly one row must change; zero rows, meaning no course with that key, is an error
            ' that makes the wrapper roll back.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaEsitoCorsoDipendente_" & CStr(ChiaveCorso))
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wrapper that records a certificate document key on a course in its own transaction.
    ''' </summary>
    Function InserisciKDocAttestatoCorsoDipendente(ByVal ChiaveCorso As Integer, ByVal ChiaveDoc As Integer) As Boolean

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()


            If Not InserisciKDocAttestatoCorsoDipendente(DB, DBTran, ChiaveCorso, ChiaveDoc) Then
                Throw New Exception("er_InserisciKDocAttestatoCorsoDipendente_" & CStr(ChiaveCorso))
            End If
            DBTran.Commit()

            DB.Close()

            Return True


        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function

    Function InserisciKDocAttestatoCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                               ByVal ChiaveCorso As Integer, ByVal ChiaveDoc As Integer) As Boolean

        Try

            'Creo la query
            Dim Query As String = "UPDATE dt_hr_dip_corsi SET"
            Query = Query & " PWDATA=CURRENT_TIMESTAMP,"
            ' Any earlier KDOCATTESTATO value on the row is overwritten.
            Query = Query & " KDOCATTESTATO = " & CStr(ChiaveDoc)
            Query = Query & " WHERE CHIAVE=" & ChiaveCorso


            Dim Cmd As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Exactly one course row must be updated for the link to count as stored.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciKDocAttestatoCorsoDipendente_" & CStr(ChiaveCorso))
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that detaches a certificate document from whatever course refers to it, in its own
    ''' transaction.
    ''' </summary>
    Function EliminaKDocAttestatoCorsoDipendente(ByVal ChiaveDoc As Integer) As Boolean

        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()


            If Not EliminaKDocAttestatoCorsoDipendente(DB, DBTran, ChiaveDoc) Then
                Throw New Exception("er_EliminaKDocAttestatoCorsoDipendente_" & CStr(ChiaveDoc))
            End If
            DBTran.Commit()

            DB.Close()

            Return True


        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resets KDOCATTESTATO to 0 on each course row pointing to ChiaveDoc, selecting rows by
    ''' document key rather than by course key.
    ''' </summary>
    Function EliminaKDocAttestatoCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                               ByVal ChiaveDoc As Integer) As Boolean

        Try

            'Creo la query
            Dim Query As String = "UPDATE dt_hr_dip_corsi SET"
            Query = Query & " PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " KDOCATTESTATO = 0"
            Query = Query & " WHERE KDOCATTESTATO = " & CStr(ChiaveDoc)


            Dim Cmd As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Zero or one updated rows are accepted, so a document not linked to any course still
            ' succeeds. More than one raises an error, and the wrapper then rolls back the whole
            ' update.
            If Cmd.ExecuteNonQuery > 1 Then
                Throw New Exception("er_InserisciKDocAttestatoCorsoDipendente_" & CStr(ChiaveDoc))
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
