' Restores, cancels or removes an employee's HR data across several related tables, sets the
' employee's UUID, and reads, inserts, cancels, restores and deletes the employee's emergency
' contacts. Each operation comes as a pair. A public wrapper opens a connection from
' Login.DBAziendaString, begins a transaction and calls the overload that takes a connection and
' transaction, then commits, or rolls back on failure, and closes the connection in Finally. The
' overload does the work inside the caller's transaction, logs any exception through
' Utility.LogRecord and returns False or Nothing instead of throwing. Because these overloads
' never roll back, a caller that chains several of them, as RipristinaDatiHR and EliminaDatiHr do,
' must roll back itself when one returns False.
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.Web.HttpUtility

Partial Public Class FunzioniHR

    ''' <summary>
    ''' RIPRISTINA UN DIPENDENTE ANNULLATO
    ''' </summary>
    Public Function RipristinaDatiHR(CodiceElemento As String) As Boolean
        ' Wrapper that gives the restore its own connection and transaction, so every table
        ' touched by the overload is committed together or not at all.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The overload reports failure by returning False rather than throwing, so this throw
            ' is what routes control into the Catch block and its rollback.
            If Not RipristinaDatiHR(DBData, DBDataTran, CodiceElemento) Then
                Throw New Exception("er_RipristinaHRDipendenti_" & CodiceElemento)
            End If
            ' Close is called here and again in Finally; the state check there stops a second
            ' close on the success path.
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so the guard keeps
            ' the Catch block from raising a null reference of its own.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False

        Finally
            ' Reached when an exception left the connection open, for example after a failed
            ' commit.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' RIPRISTINA UN DIPENDENTE ANNULLATO
    ''' </summary>
    Public Function RipristinaDatiHR(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceElemento As String) As Boolean
        ' Restores, in this order: the employee row, group access rows, CV data, access-control
        ' data, interviews, emergency contacts, bank details, courses and medical visits. The
        ' first step that fails throws, and the throw is caught below. Earlier steps stay applied
        ' inside the transaction, and the caller must roll them back.
        Try
            Dim Where As New Specialized.StringCollection
            'Ripristina dati in and dip
            Where = New Specialized.StringCollection
            ' Matches rows of the current company and also rows whose DITTA is null or empty.
            Where.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            ' CodiceElemento & "" turns Nothing into an empty string before Trim, and
            ' ValidateString runs before the value is placed inside the quoted SQL literal.
            Where.Add("CODICE = '" & Utility.ValidateString((CodiceElemento & "").Trim, MatchType.ExactString) & "'")
            ' Only a result of exactly 1 is accepted. A code that matches no row, or one that
            ' matches two rows (say one with an empty DITTA and one with the current company),
            ' fails the whole restore.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_dipendenti", "", "STATO", Where) <> 1 Then
                Throw New Exception("er_RipristinaDatiHR")
            End If

            'Svuoto Lista Where
            Where.Clear()
            Where.Add("CODICEDIPENDENTE= '" & Utility.ValidateString((CodiceElemento & "").Trim, MatchType.ExactString) & "'")
            ' The test is "< 0", so an employee without group access rows still restores; only a
            ' negative result is a failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_dipendentigruppi", "", "STATO", Where) < 0 Then
                Throw New Exception("er_RipristinaAbilitazioniDipendenti")
            End If

            'QUI RIPRISTINIAMO I DATI CURRICULARI
            If (PrelevaAnagraficaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim).Codice & "").Trim <> "" Then
                ' Runs only when the CV lookup returned a non-empty Codice, so employees without
                ' CV data skip this step instead of failing it.
                If Not RipristinaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_RipristinaDatiCV_" & CodiceElemento)
                End If
            End If

            'Ripristino Anagrafica HR Presenze
            If (RecuperaDatiControlloAccesso(DBData, DBDataTran, (CodiceElemento & "").Trim).CodDipendente & "").Trim <> "" Then
                ' Same pattern as the CV step: the access-control restore runs only if a record
                ' with a non-empty CodDipendente was found.
                If Not RipristinaDatiControlloAccessi(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_RipristinaDatiControlloAccessi_" & CodiceElemento)
                End If
            End If

            'RIPRISTINO COLLOQUI NEL CASO ESISTANO PER IL DIPENDENTE
            Dim ListaColloqui As ArrayList = RecuperaColloqui(DBData, DBDataTran, (CodiceElemento & "").Trim)
            ' A Nothing or empty list skips the loop, so an employee with no interviews is not an
            ' error.
            If ListaColloqui IsNot Nothing AndAlso ListaColloqui IsNot DBNull.Value AndAlso ListaColloqui.Count > 0 Then
                For Each Colloquio As ColloquioHR In ListaColloqui
                    ' Each interview is restored by its own Chiave; the first failure stops the
                    ' loop, and the remaining interviews stay untouched.
                    If Not RipristinaDatiColloquio(DBData, DBDataTran, Colloquio.Chiave) Then
                        Throw New Exception("er_RipristinaColloquio_" & Colloquio.Chiave)
                    End If
                Next
            End If

            'Ripristino Contatti Emergenza
            If Not RipristinaContattiEmergenza(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                ' Contacts are restored without a prior lookup, because the inner
                ' RipristinaContattiEmergenza accepts zero matched rows; an employee without
                ' contacts therefore does not reach this throw.
                Throw New Exception("er_RipristinaContattiEmergenza_" & CodiceElemento)
            End If

            ' The bank details are fetched first, and the restore below runs only when they carry
            ' a non-empty CodiceDipendente.
            Dim CoordinateBancarieDipendente As CoordinateBancarieDipendente = PrelevaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim)
            'RIPRISTINO COORDINATE BANCARIE PER IL DIPENDENTE
            If (CoordinateBancarieDipendente.CodiceDipendente & "").Trim <> "" Then
                If Not RipristinaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_RipristinaCoordinateBancarieDipendente_" & CodiceElemento)
                End If
            End If

            'Ripristino Corsi Dipendente
            Dim ListaCorsi As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim, 0)
            ' As with interviews, a Nothing or empty course list is skipped rather than treated as
            ' a failure.
            If ListaCorsi IsNot Nothing AndAlso ListaCorsi.Count > 0 Then
                For Each Corso As CorsoDipendente In ListaCorsi
                    ' Courses are restored one key at a time; the first false result aborts the
                    ' remaining ones.
                    If Not RipristinaCorsoDipendente(DBData, DBDataTran, Corso.Chiave) Then
                        Throw New Exception("er_RipristinaCorsoDipendente_" & Corso.Chiave)
                    End If
                Next
            End If

            'Ripristino Visite
            Dim ListaVisiteMediche As List(Of VisitaMedica) = RecuperaListaVisiteDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim, 0)
            ' Medical visits follow the same skip-if-empty, abort-on-first-failure pattern as
            ' courses.
            If ListaVisiteMediche IsNot Nothing AndAlso ListaVisiteMediche.Count > 0 Then
                For Each Visita As VisitaMedica In ListaVisiteMediche
                    If Not RipristinaVisitaMedica(DBData, DBDataTran, Visita.Chiave) Then
                        Throw New Exception("er_RipristinaVisitaMedica_" & Visita.Chiave)
                    End If
                Next
            End If

            ' True is returned only after every step has succeeded; committing remains the
            ' caller's job.
            Return True

        Catch ex As Exception
            ' Logs the error and returns False without rolling back, because the transaction
            ' belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' METODO PER ANNULLARE UN DIPENDENTE DA HR
    ''' </summary>
    Public Function EliminaDatiHr(CodiceElemento As String) As Boolean
        ' Wrapper for the removal, with the same open, transaction, commit-or-rollback and close
        ' sequence as the restore wrapper.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaDatiHr(DBData, DBDataTran, CodiceElemento) Then
                Throw New Exception("er_EliminaDatiHr")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' Rollback runs before logging here; as in the other wrappers, it is skipped when no
            ' transaction was started.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Removes the employee row and then its dependents. Access-control data is handled before CV
    ''' data here, which is the reverse of the restore order. Each dependent step is conditional on
    ''' a lookup or tolerates zero rows, but the employee row itself must exist.
    ''' </summary>
    Public Function EliminaDatiHr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodiceElemento As String) As Boolean
        Try
            'Annulla dati In Dip
            Dim Where As New Specialized.StringCollection
            Where.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Where.Add("CODICE = '" & Utility.ValidateString(CodiceElemento, MatchType.ExactString) & "'")
            ' "<= 0" requires at least one matching employee row. Unlike the restore, more than
            ' one matched row is accepted.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_hr_dipendenti", Where, True) <= 0 Then
                Throw New Exception("er_EliminaDatiHr")
            End If

            'Svuoto Lista Where
            Where.Clear()
            Where.Add("CODICEDIPENDENTE='" & Utility.ValidateString(CodiceElemento, MatchType.ExactString) & "'")
            ' Zero deleted group access rows counts as success; only a negative result fails.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_dipendentigruppi", Where, True) < 0 Then
                Throw New Exception("er_EliminaAbilitazioniGruppo_" & CodiceElemento)
            End If

            'Elimina Dati Presenze Se necessario
            If (RecuperaDatiControlloAccesso(DBData, DBDataTran, (CodiceElemento & "").Trim).CodDipendente & "").Trim <> "" Then
                ' The access-control removal runs only when the lookup finds a record with a
                ' non-empty CodDipendente.
                If Not EliminaDatiControlloAccessi(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_EliminaDatiControlloAccessi_" & CodiceElemento)
                End If
            End If

            'RICERCA E ELIMINAZIONE DATI CURRICULARI NEL CASO CI SIANO
            If (PrelevaAnagraficaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim).Codice & "").Trim <> "" Then
                ' The CV removal runs only when the CV lookup returns a non-empty Codice.
                If Not EliminaDatiCV(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_EliminaDatiCV_" & CodiceElemento)
                End If
            End If

            'RICERCA E ELIMINAZIONE COLLOQUI NEL CASO CI SIANO PER IL DIPENDENTE
            Dim ListaColloqui As ArrayList = RecuperaColloqui(DBData, DBDataTran, (CodiceElemento & "").Trim)
            If ListaColloqui IsNot Nothing AndAlso ListaColloqui IsNot DBNull.Value AndAlso ListaColloqui.Count > 0 Then
                For Each Colloquio As ColloquioHR In ListaColloqui
                    ' Each interview is removed by its key, and the first failure ends the loop
                    ' with an exception.
                    If Not EliminaColloquio(DBData, DBDataTran, Colloquio.Chiave) Then
                        Throw New Exception("er_EliminaColloquio_" & Colloquio.Chiave)
                    End If
                Next
            End If

            'ELIMINAZIONE CONTATTI EMERGENZA
            If Not EliminaContattiEmergenza(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                ' EliminaContattiEmergenza accepts zero deleted rows, so this throw is reached
                ' only on a reported error, not when there are no contacts.
                Throw New Exception("er_EliminaContattiEmergenza_" & CodiceElemento)
            End If

            ' The bank details are looked up first; their removal runs only when CodiceDipendente
            ' is non-empty.
            Dim CoordinateBancarieDipendente As CoordinateBancarieDipendente = PrelevaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim)
            'RICERCA E ELIMINAZIONE COORDINATE BANCARIE NEL CASO CI SIANO PER IL DIPENDENTE
            If (CoordinateBancarieDipendente.CodiceDipendente & "").Trim <> "" Then
                If Not EliminaCoordinateBancarieDipendente(DBData, DBDataTran, (CodiceElemento & "").Trim) Then
                    Throw New Exception("er_EliminaCoordinateBancarieDipendente_" & CodiceElemento)
                End If
            End If


            'Cancella Vecchie Sicurezze se Presenti
            Dim ListaCorsi As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(DBData, DBDataTran, CodiceElemento, 0)
            If ListaCorsi IsNot Nothing AndAlso ListaCorsi.Count > 0 Then
                For Each Corso As CorsoDipendente In ListaCorsi
                    ' Courses are removed by key; a Nothing or empty list skips the loop.
                    If Not EliminaCorsoDipendente(DBData, DBDataTran, Corso.Chiave) Then
                        Throw New Exception("er_EliminaCorsoDipendente " & Corso.Chiave)
                    End If
                Next
            End If

            'Cancella Vecchie Visite se Presenti
            Dim ListaVisiteMediche As List(Of VisitaMedica) = RecuperaListaVisiteDipendente(DBData, DBDataTran, CodiceElemento, 0)
            If ListaVisiteMediche IsNot Nothing AndAlso ListaVisiteMediche.Count > 0 Then
                For Each Visita As VisitaMedica In ListaVisiteMediche
                    ' Medical visits are removed by key with the same empty-list and first-failure
                    ' handling as courses.
                    If Not EliminaVisitaMedica(DBData, DBDataTran, Visita.Chiave) Then
                        Throw New Exception("er_EliminaVisitaMedica " & Visita.Chiave)
                    End If
                Next
            End If

            ' Success only after all steps have run; the caller commits or rolls back.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setta l'UUID nella relativa riga del dipendente 
    ''' </summary>
    Public Function SettaUUID(Codice As String, CodiceUUID As String) As Boolean
        ' Wrapper that runs SettaUUID in its own transaction, committing only when the overload
        ' updated a row.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not SettaUUID(DBData, DBDataTran, Codice, CodiceUUID) Then
                Throw New Exception("er_settaUUID")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' Rolls back the UUID update only if a transaction was actually started.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' This sets CODICEUUID on the employee row matched by CODICE in the current company (or
    ''' with no company), and stamps the user,
    ''' program and current time. It runs in the caller's transaction and leaves rollback to the
    ''' caller.
    ''' </summary>
    Public Function SettaUUID(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String, CodiceUUID As String) As Boolean
        Try
            Dim Sql As String
            Dim Comando As Odbc.OdbcCommand

            Sql = "UPDATE an_hr_dipendenti"
            Sql &= " SET PWUTENTE=?,"
            ' The timestamp is evaluated by the database server, not by the application's clock.
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA=?,"
            Sql &= " CODICEUUID= ?"
            Sql &= " WHERE CODICE=? AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"

            ' The ODBC "?" markers are positional, so the five parameters must be added in the
            ' order user, program, UUID, code, company.
            Comando = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            ' Appending "" turns a Nothing value into an empty string, so no parameter is ever
            ' bound to Nothing.
            Comando.Parameters.AddWithValue("?", Login.Utente & "")
            Comando.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("?", CodiceUUID & "")
            Comando.Parameters.AddWithValue("?", Codice & "")
            Comando.Parameters.AddWithValue("?", Login.Azienda & "")
            ' A code with no matching employee row in the current or an empty company updates zero
            ' rows and makes the method return False.
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaDatiOpinioni")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Riempi struttura contatto emergenza con i dati letti dalla Query
    ''' </summary>
    Private Function RiempiStrutturaContattoEmergenza(RigheDati As IEnumerator) As ContattoEmergenza
        ' Builds one ContattoEmergenza from the row the enumerator currently points at, so the
        ' caller must already have called MoveNext and got True. Any exception while reading, for
        ' example a missing column, is logged, and Nothing is returned instead of a contact.
        Try
            Dim DatiAppoggio As New ContattoEmergenza
            ' RigheDati is the non-generic IEnumerator, so Current is an Object and .Item is
            ' resolved late, at run time.
            DatiAppoggio.Chiave = RigheDati.Current().Item("CHIAVE")
            DatiAppoggio.Codice = RigheDati.Current().Item("CODICE")
            DatiAppoggio.Nome = RigheDati.Current().Item("NOME")
            DatiAppoggio.Cognome = RigheDati.Current().Item("COGNOME")
            DatiAppoggio.Telefono = RigheDati.Current().Item("TELEFONO")
            DatiAppoggio.Cellulare = RigheDati.Current().Item("CELLULARE")

            Return DatiAppoggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutti i contatti di una persona avendo sua chiave anagrafica
    ''' </summary>
    ''' <param name="Codice">Codice Associato al Dipendente</param>
    Public Function RecuperaListaContattiEmergenza(ByVal Codice As String) As ArrayList
        ' Read-only wrapper: it opens a connection without a transaction and passes Nothing as the
        ' transaction argument.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Assigning to the function name makes this value the result once the method ends,
            ' after the Close calls below.
            RecuperaListaContattiEmergenza = RecuperaListaContattiEmergenza(DBData, Nothing, Codice)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals a connection or query failure, which callers can tell apart from an
            ' empty list.
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Recupera tutti i contatti di una persona avendo sua chiave anagrafica
    ''' </summary>
    ''' <param name="Codice">Codice Associato al Dipendente</param>
    Public Function RecuperaListaContattiEmergenza(ByRef DBData As Odbc.OdbcConnection, Codice As String) As ArrayList
        ' For callers that already hold an open connection but no transaction; the connection
        ' stays owned and closed by the caller.
        Try
            Return RecuperaListaContattiEmergenza(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera tutti i contatti di una persona avendo sua chiave anagrafica
    ''' </summary>
    ''' <param name="Codice">Codice Associato al Dipendente</param>
    Public Function RecuperaListaContattiEmergenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As ArrayList
        Try
            ' Selects every column of the contacts whose CODICE equals the trimmed code, limited
            ' to the current company or rows with no company.
            Dim Sql As String = "SELECT * FROM an_hr_dip_contemer WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.ExactString) & "'"
            Dim Elenco As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Sql, Nothing)

            ' GetIEnumerator returning Nothing is treated as a query failure, and the exception
            ' message carries the SQL text.
            If Elenco Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            ' With no matching rows the loop never runs and an empty list is returned, not
            ' Nothing.
            Dim ListaContatti As New ArrayList
            While Elenco.MoveNext
                ' If RiempiStrutturaContattoEmergenza fails on a row, it returns Nothing, and that
                ' Nothing is added to the list as an element.
                ListaContatti.Add(RiempiStrutturaContattoEmergenza(Elenco))
            End While

            Return ListaContatti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce il Contatto Emergenza
    ''' </summary>
    Public Function InserisciContattoEmergenza(Codice As String, Nome As String, Cognome As String, Telefono As String, Cellulare As String) As Boolean
        ' Wrapper that inserts one contact inside its own transaction and commits only on a True
        ' result.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not InserisciContattoEmergenza(DBData, DBDataTran, Codice, Nome, Cognome, Telefono, Cellulare) Then
                Throw New Exception("er_InserisciContattoEmergenza_" & Codice)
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserisce il Contatto Emergenza
    ''' </summary>
    Public Function InserisciContattoEmergenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String, Nome As String, Cognome As String, Telefono As String, Cellulare As String) As Boolean
        Try
            ' INUSE is 0 and USERINUSE and PRGINUSE are empty; STATO is '', the same value the
            ' restore methods write, whereas AnnullaContattiEmergenza writes 'A'.
            Dim Sql As String = "INSERT INTO an_hr_dip_contemer(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICE, NOME, COGNOME, TELEFONO, CELLULARE) VALUES"
            Sql &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', "
            ' The new CHIAVE is computed inside the INSERT as the table-wide maximum plus one,
            ' across all companies. With existing keys 3 and 7 it becomes 8; on an empty table
            ' COALESCE yields 1.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_dip_contemer AS NEWK),"
            Sql &= "?,"
            Sql &= "?,"
            Sql &= "?,"
            Sql &= "?,"
            Sql &= "?"
            Sql &= ")"

            Dim Comando As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            ' The eight "?" markers are positional: user, program, company, code, name, surname,
            ' phone and mobile, matching the order of the placeholders in the SQL.
            Comando.Parameters.AddWithValue("?", Login.Utente & "")
            Comando.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Each contact field is null-guarded with & "" and trimmed before it is bound.
            Comando.Parameters.AddWithValue("?", (Codice & "").Trim)
            Comando.Parameters.AddWithValue("?", (Nome & "").Trim)
            Comando.Parameters.AddWithValue("?", (Cognome & "").Trim)
            Comando.Parameters.AddWithValue("?", (Telefono & "").Trim)
            Comando.Parameters.AddWithValue("?", (Cellulare & "").Trim)

            ' Zero inserted rows is reported as a failure.
            If Comando.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciContattoEmergenza")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Annulla Contatto Emergenza
    ''' </summary>
    Public Function AnnullaContattiEmergenza(Codice As String) As Boolean
        ' Wrapper that cancels all contacts of one employee code inside its own transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not AnnullaContattiEmergenza(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_AnnullaContattiEmergenza_" & Codice)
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Annulla Contatto Emergenza
    ''' </summary>
    Public Function AnnullaContattiEmergenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As Boolean
        ' Sets STATO to 'A' on every contact row with this code. The filter uses CODICE alone,
        ' with no DITTA condition.
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.ExactString) & "'")

            ' "< 0" accepts zero matched rows, so cancelling for an employee without contacts
            ' succeeds.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_dip_contemer", "A", "STATO", Where) < 0 Then
                Throw New Exception("er_AnnullaContattiEmergenza_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Ripristina i Contatti Emergenza Annullati
    ''' </summary>
    Public Function RipristinaContattiEmergenza(Codice As String) As Boolean
        ' Wrapper that restores cancelled contacts within its own transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RipristinaContattiEmergenza(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_RipristinaContattiEmergenza_" & Codice)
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Ripristina i Contatti Emergenza Annullati
    ''' </summary>
    Public Function RipristinaContattiEmergenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As Boolean
        ' Counterpart of AnnullaContattiEmergenza: it writes '' back into STATO for every contact
        ' row with this code, again without a DITTA condition.
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.ExactString) & "'")

            ' Zero matched rows counts as success, which lets RipristinaDatiHR call this
            ' unconditionally.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_dip_contemer", "", "STATO", Where) < 0 Then
                Throw New Exception("er_RipristinaContattiEmergenza_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina fisicamente i Contatti Emergenza
    ''' </summary>
    ''' <param name="Codice">Codice Associato al Dipendente</param>
    Public Function EliminaContattiEmergenza(Codice As String) As Boolean
        ' Wrapper that deletes all contacts of one employee code within its own transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaContattiEmergenza(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_EliminaContattiEmergenza_" & Codice)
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
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Elimina fisicamente i Contatti Emergenza
    ''' </summary>
    ''' <param name="Codice">Codice Associato al Dipendente</param>
    Public Function EliminaContattiEmergenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As Boolean
        ' Deletes every contact row with this trimmed code, with no DITTA condition, inside the
        ' caller's transaction.
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.ExactString) & "'")

            ' Zero deleted rows is success, which lets EliminaDatiHr call this without checking
            ' first whether any contacts exist.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_hr_dip_contemer", Where, True) < 0 Then
                Throw New Exception("er_EliminaContattiEmergenza_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
