' Marks an element record as cancelled or restores it, and cascades the same change to its
' dependent rows. The change flips the STATO column between 'A' and an empty string. The overloads
' that take a connection and a transaction do all the SQL work on the caller's transaction; they
' report failure by logging and returning False, and never commit or roll back themselves. The
' overloads that take only the code and type open the company database (and the base database for
' activation), start transactions, call the transactional overload, and commit or roll back from
' its result. ImpostaParametriComando refills the one reused command before each statement.
Imports System.Data.Odbc

Partial Public Class FunzioniElementi


    ''' <summary>
    ''' Replaces every parameter on the reused command with the given values, in the order given.
    ''' The "?" markers are positional, so the order of the values must match the order of the "?"
    ''' in the SQL: SET placeholders first, then WHERE placeholders from left to right.
    ''' </summary>
    Private Shared Sub ImpostaParametriComando(ByVal Comando As OdbcCommand, ByVal ParamArray Valori() As Object)
        ' The same OdbcCommand runs many statements in turn, so the previous statement's
        ' parameters must be removed first; otherwise the old ones would remain ahead of the new
        ' ones and shift every binding.
        Comando.Parameters.Clear()
        For Each Valore As Object In Valori
            ' A Nothing value is bound as an empty string rather than left unset. For example, if
            ' Login.Azienda were Nothing, the DITTA=? test would compare against '', which the
            ' WHERE clauses also accept as a shared row.
            Comando.Parameters.AddWithValue("?", If(Valore, ""))
        Next
    End Sub

    ''' <summary>
    ''' Cancels the element identified by Tipo and Codice, then every existing dependent table's
    ''' rows for it, on the caller's connection and transaction. It returns True only if every step
    ''' completes. Any exception is logged and turned into False; rolling back the partial updates
    ''' is the caller's job.
    ''' </summary>
    Public Function AnnullaElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Tipo As String) As Boolean
        Try
            ' Stops before any read or write when the license check fails; the exception goes to
            ' the same log-and-return-False path as every other failure.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            'CONTROLLIAMO SE ID SOGGETTO INDICATO ESISTE O MENO
            Dim Elemento As AnagraficaElementi
            ' Loads the element's master data without addresses. The record is used both to
            ' confirm the code exists and, further down, to supply ClienteFatturazione for the
            ' delivery time-slot lookup.
            Elemento = PrelevaAnagraficaElementi(DBdata, DBdataTran, Codice, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank code on the loaded record is treated as "not found", so an unknown Codice
            ' fails here before any UPDATE runs.
            If Trim(Elemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Codice)
            'ANNULLIAMO L'ELEMENTO PRINCIPALE
            Dim Sql As String
            ' The main record is cancelled first, and its success is required. Each dependent
            ' update afterwards ignores how many rows it touched.
            Sql = "UPDATE an_enti"
            Sql = Sql & " SET PWUTENTE=?,"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWPROGRAMMA=?,"
            Sql = Sql & " STATO='A'"
            ' Every statement in this method matches rows for the current company or rows whose
            ' DITTA is empty or null. Shared records are therefore cancelled along with
            ' company-specific ones.
            Sql = Sql & " WHERE TIPO=? AND CODICE=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            Dim myCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Five values for the five markers: user and program for SET, then TIPO, CODICE and
            ' DITTA for WHERE.
            ImpostaParametriComando(myCommand, Login.Utente, Login.ApplicazioneDelTab, Tipo, Codice, Login.Azienda)
            ' Zero affected rows means no an_enti row matched this type, code and company. That is
            ' raised as a failure, even though the element was found above.
            If myCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_annullaelemento")

            'ANNULLIAMO GLI INDIRIZZI DELL'ELEMENTO SE ESISTONO E SE IL SOGGETTO E' SOLO UN ELEMENTO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_indi", False) Then
                ' Counts rows that share this CODICE, of any TIPO, and are still active
                ' (STATO=''). The main row was already set to 'A' above, so it is not counted.
                ' Only other element types using the same code are counted.
                Sql = "SELECT COUNT(*) FROM an_enti WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICE=? AND STATO=''"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Azienda, Codice)
                Dim result As Object
                result = myCommand.ExecuteScalar()
                Dim Ok As Boolean = True
                ' A null or DBNull scalar leaves Ok True, so the addresses are cancelled. Example:
                ' if code C001 also exists under another TIPO with STATO='', the count is 1, Ok
                ' becomes False, and the shared addresses stay active.
                If Not result Is Nothing AndAlso result IsNot DBNull.Value Then
                    If Integer.Parse(result) > 0 Then
                        Ok = False
                    End If
                End If
                ' Addresses are matched on ELEMENTO and company only, not on type. That is why
                ' they are cancelled only when no other active element still uses the code.
                If Ok Then
                    Sql = "UPDATE an_enti_indi"
                    Sql = Sql & " SET PWUTENTE=?,"
                    Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                    Sql = Sql & " STATO='A'"
                    Sql = Sql & " WHERE ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                    myCommand.CommandText = Sql
                    ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                    myCommand.ExecuteNonQuery()
                End If
            End If

            'ANNULLIAMO I CONTATTI SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_cont", False) Then
                ' Each dependent table is updated only if DoesTableExists finds it, so databases
                ' without these optional tables are skipped rather than failing. The row count is
                ' not checked, so an element with no contacts passes.
                Sql = "UPDATE an_enti_cont"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'ANNULLIAMO I FATTORI PRODUTTIVI SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pfin", False) Then
                ' The same pattern as the contacts step: type, code and company in the WHERE
                ' clause, and five-value binding order (user, type, code, company).
                Sql = "UPDATE an_enti_pfin"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'ANNULLIAMO I FATTORI esenzione agenzia viaggio SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_blk", False) Then
                Sql = "UPDATE an_enti_blk"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If


            'ANNULLIAMO I RAP. GEST SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rappf", False) Then
                Sql = "UPDATE an_enti_rappf"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLIAMO Esenzioni Iva SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_dicesen", False) Then
                Sql = "UPDATE an_enti_dicesen"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLIAMO ESENZIONI CONAI
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_esenconai", False) Then
                Sql = "UPDATE an_enti_esenconai"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLIAMO Patrimoniali dei Partitari
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pagg", False) Then
                Sql = "UPDATE an_enti_pagg"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLIAMO su An_enti_pa varie
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pa", False) Then
                ' an_enti_pa is matched on CODICE and company alone, with no type column. Every
                ' element type sharing the code is affected.
                Sql = "UPDATE an_enti_pa"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE  CODICE=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLIAMO FLUSSI EDI
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_flussiedi", False) Then
                ' EDI flows are matched on ELEMENTO and company only, so, as with an_enti_pa, the
                ' type plays no part.
                Sql = "UPDATE an_enti_flussiedi"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'Note
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_note", False) Then
                ' Notes use CODICEELEMENTO instead of ELEMENTO, and have no type filter.
                Sql = "UPDATE an_enti_note"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE CODICEELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'ALLEGATI
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_all", False) Then
                ' Attachments filter on type and on CODICEELEMENTO, unlike the notes above.
                Sql = "UPDATE an_enti_all"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND CODICEELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RINVIO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rinv", False) Then
                ' Only STATO is changed here, with no user or timestamp columns. The binding
                ' therefore starts with the company, because the DITTA test comes first in this
                ' WHERE clause.
                Sql = "UPDATE an_enti_rinv"
                Sql = Sql & " SET STATO='A'"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICEELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If
            'PROFILO RICHIESTA
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rimp", False) Then
                ' The company test precedes the code in this WHERE clause, so the values are bound
                ' as user, company, code, which differs from the earlier tables.
                Sql = "UPDATE an_enti_rimp"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICEELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If
            'ORARI DI LAVORO HR
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_hr", False) Then
                ' Same ordering as the previous step: user for SET, then company, then ELEMENTO.
                Sql = "UPDATE an_enti_hr"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO='A'"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND ELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If
            'ANNULLAMENTO DELLE FASCE ORARIE RICONSEGNA
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_fasceora", False) Then
                Dim ar As ArrayList
                ' Time slots are fetched by billing customer and element code. Each slot is
                ' cancelled through its own routine instead of a direct UPDATE here.
                ar = PrelevaListaFasceOrarieElemento(DBdata, DBdataTran, Elemento.ClienteFatturazione, Elemento.Codice)
                If Not ar Is Nothing AndAlso ar.Count > 0 Then
                    For Each fascia As FasciaOraria In ar
                        ' A slot that fails to cancel aborts the whole method. The error text
                        ' carries the billing customer, shipping customer and address code so the
                        ' failing slot can be found in the log.
                        If Not AnnullaFasciaOraria(DBdata, DBdataTran, Trim(fascia.CodClieFatt), Trim(fascia.CodClieSped), fascia.CodIndirizzo) Then Throw New Exception("er_AnnullaFasciaOraria_" & fascia.CodClieFatt & "_" & fascia.CodClieSped & "_" & fascia.CodIndirizzo)
                    Next
                End If
            End If
            ' Reached only when the main update affected at least one row and no later step threw.
            Return True
        Catch myException As Exception
            ' The exception is logged with the current user and swallowed. Callers see only False
            ' and must roll back DBdataTran themselves to undo the updates already executed.
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to the company database, runs the transactional restore overload
    ''' inside a new transaction, and commits only if that overload returns True.
    ''' </summary>
    Public Function RipristinaElemento(ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            ' Only the company database is involved in a restore. AttivaElemento, by contrast,
            ' also opens the base database.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is assigned only after the connection opens. If the open fails,
            ' DBdataTran stays Nothing and the catch skips the rollback.
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload logs its own failure and returns False. Throwing here routes that
            ' result into the rollback below, so a partly restored element is never committed.
            If Not RipristinaElemento(DBdata, DBdataTran, Codice, Tipo) Then Throw New Exception("er_RipristinaElemento_" & Codice)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch myException As Exception
            ' Rolls back every update made by the inner call, whether it failed or the commit
            ' itself threw.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(myException, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path, including the failure path, where the try block
            ' never reached its own Close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Mirror of AnnullaElemento: it sets STATO back to '' on the main row and on each existing
    ''' dependent table, using the same column and company filters, inside the caller's transaction.
    ''' </summary>
    Public Function RipristinaElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Tipo As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim Elemento As AnagraficaElementi
            ' The lookup and the blank-code test work exactly as in the cancel path, so an unknown
            ' Codice fails before any update.
            Elemento = PrelevaAnagraficaElementi(DBdata, DBdataTran, Codice, ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If Trim(Elemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Codice)
            'RIPRISTINIAMO L'ELEMENTO PRINCIPALE
            Dim Sql As String
            ' PWPROGRAMMA is set only on the main row, as in the cancel path; dependent rows get
            ' just the user and timestamp.
            Sql = "UPDATE an_enti"
            Sql = Sql & " SET PWUTENTE=?,"
            Sql = Sql & " PWPROGRAMMA=?,"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " STATO=''"
            Sql = Sql & " WHERE TIPO=? AND CODICE=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            Dim myCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ImpostaParametriComando(myCommand, Login.Utente, Login.ApplicazioneDelTab, Tipo, Codice, Login.Azienda)
            ' No matching row for this type, code and company makes the restore fail, and the
            ' caller rolls back.
            If myCommand.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ripristinaelemento")
            'RIPRISTINIAMO GLI INDIRIZZI DELL'ELEMENTO SE ESISTONO 
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_indi", False) Then
                ' Unlike the cancel path, there is no count of other active elements sharing the
                ' code here. Addresses matching ELEMENTO and company are always restored.
                Sql = "UPDATE an_enti_indi"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO I CONTATTI SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_cont", False) Then
                Sql = "UPDATE an_enti_cont"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO I FLUSSI EDI  SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_flussiedi", False) Then
                ' EDI flows are restored right after contacts here, while cancelling handles them
                ' later. Each statement is independent, so the order only changes which failure is
                ' reached first.
                Sql = "UPDATE an_enti_flussiedi"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO I FATTORI PRODUTTIVI SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pfin", False) Then
                Sql = "UPDATE an_enti_pfin"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND  (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'ripristiniamo i blk per le ev agenzia viaggio
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_blk", False) Then
                Sql = "UPDATE an_enti_blk"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND  (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'RIPRISTINIAMO I RAP GEST SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rappf", False) Then
                Sql = "UPDATE an_enti_rappf"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND  (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'Ripristiniamo Esenzioni Iva SE ESISTONO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_dicesen", False) Then
                Sql = "UPDATE an_enti_dicesen"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO ESENZIONI CONAI
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_esenconai", False) Then
                Sql = "UPDATE an_enti_esenconai"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'Ripristiniamo Patrimoniali dei Partitari
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pagg", False) Then
                Sql = "UPDATE an_enti_pagg"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND ELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO su An_enti_ varie
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_pa", False) Then
                ' Matched on CODICE and company only, so every type sharing the code is restored.
                Sql = "UPDATE an_enti_pa"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE  CODICE=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINIAMO ALLEGATI
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_all", False) Then
                Sql = "UPDATE an_enti_all"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE TIPOELEMENTO=? AND CODICEELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Tipo, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If
            'Note
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_note", False) Then
                Sql = "UPDATE an_enti_note"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE CODICEELEMENTO=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Codice, Login.Azienda)
                myCommand.ExecuteNonQuery()
            End If

            'RINVIO
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rinv", False) Then
                ' As when cancelling, only STATO changes, and the company value is bound before
                ' the code.
                Sql = "UPDATE an_enti_rinv"
                Sql = Sql & " SET STATO=''"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICEELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If
            'PROFILO RICHIESTA
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_rimp", False) Then
                ' Binding order is user, company, code, matching the SET marker and then the WHERE
                ' clause, which tests DITTA first.
                Sql = "UPDATE an_enti_rimp"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CODICEELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If

            'ORARI DI LAVORO HR
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_hr", False) Then
                Sql = "UPDATE an_enti_hr"
                Sql = Sql & " SET PWUTENTE=?,"
                Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " STATO=''"
                Sql = Sql & " WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND ELEMENTO=?"
                myCommand.CommandText = Sql
                ImpostaParametriComando(myCommand, Login.Utente, Login.Azienda, Codice)
                myCommand.ExecuteNonQuery()
            End If
            'RIPRISTINAMENTO DELLE FASCE ORARIE RICONSEGNA
            If Utility.DoesTableExists(DBdata, DBdataTran, "an_enti_fasceora", False) Then
                Dim ar As ArrayList
                ' Uses the same billing-customer and code lookup as the cancel path, so the slots
                ' restored are those listed for the element at this point.
                ar = PrelevaListaFasceOrarieElemento(DBdata, DBdataTran, Elemento.ClienteFatturazione, Elemento.Codice)
                If Not ar Is Nothing AndAlso ar.Count > 0 Then
                    For Each fascia As FasciaOraria In ar
                        ' Any slot that fails to restore ends the method with False. The slots
                        ' already restored stay pending in the caller's transaction until it is
                        ' rolled back.
                        If Not RipristinaFasciaOraria(DBdata, DBdataTran, Trim(fascia.CodClieFatt), Trim(fascia.CodClieSped), fascia.CodIndirizzo) Then Throw New Exception("er_RipristinaFasciaOraria_" & fascia.CodClieFatt & "_" & fascia.CodClieSped & "_" & fascia.CodIndirizzo)
                    Next
                End If
            End If

            ' True means the main row was restored and every existing dependent table was
            ' processed without an exception.
            Return True
        Catch myException As Exception
            ' Logged and swallowed. The wrapper overload turns the False into a rollback.
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Activates an element across two databases: the base database (Login.DBString) and the
    ''' company database (Login.DBAziendaString). Each gets its own transaction, and both are passed
    ''' to the overload taking two connections and two transactions.
    ''' </summary>
    Public Function AttivaElemento(ByVal Codice As String, ByVal Tipo As String) As Boolean
        Dim DBbase As OdbcConnection = New OdbcConnection()
        Dim DBbaseTran As OdbcTransaction = Nothing
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            ' The base connection and its transaction are opened first. If the company database
            ' then fails to open, only DBbaseTran is set, and the catch rolls back just that one.
            DBbase.ConnectionString = Login.DBString
            DBbase.Open()
            DBbaseTran = DBbase.BeginTransaction
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so that both transactions are rolled back
            ' below.
            If Not AttivaElemento(DBbase, DBbaseTran, DBdata, DBdataTran, Codice, Tipo) Then Throw New Exception("er_AttivaElemento_" & Codice)
            ' The company transaction commits first. The two commits are separate operations, so
            ' they are not atomic with each other.
            DBdataTran.Commit()
            ' Clearing the reference after the commit prevents the catch from trying to roll back
            ' a transaction that has already committed if the base commit that follows throws.
            DBdataTran = Nothing
            DBbaseTran.Commit()
            DBdata.Close()
            DBbase.Close()
            Return True
        Catch myException As Exception
            ' The failure is logged before the rollbacks, so it is recorded even if a rollback
            ' throws.
            Utility.LogRecord(myException, Login.Utente)
            ' After a failed base commit, only the base transaction is rolled back; the company
            ' database changes remain committed.
            If Not DBbaseTran Is Nothing Then
                DBbaseTran.Rollback()
            End If
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            ' Each connection is closed independently, whichever step failed, because either one
            ' may have been opened before the failure.
            If DBbase.State <> ConnectionState.Closed Then
                DBbase.Close()
            End If
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
End Class
