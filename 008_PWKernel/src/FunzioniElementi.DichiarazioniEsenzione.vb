' Manages exemption declarations in the an_enti_dicesen table. It finds the declarations usable
' for a document's amount and date, inserts, edits, cancels, restores and deletes them, and checks
' that validity periods of the same element do not overlap. Most operations come in pairs. An
' outer overload opens its own connection from Login.DBAziendaString, starts a transaction, calls
' the worker overload, commits on success and rolls back on failure. The worker overload runs
' inside a connection and transaction supplied by the caller and never commits. No method rethrows
' an error: each one logs it through Utility.LogRecord with Login.Utente and reports failure as
' False, -1 or Nothing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniElementi

#Region "GESTIONE DICHIARAZIONI DI ESENZIONE"

    ''' <summary>
    ''' Recupera i codici delle dichiarazioni di esenzione disponibili per l'elemento, data e valore dati
    ''' </summary>
    Public Function RecuperaDichiarazioniEsenzioniDisponibili(ByRef DBdata As OdbcConnection, _
                                                              ByRef DBdataTran As OdbcTransaction, _
                                                              ByVal CodiceElemento As String, _
                                                              ByVal Data As Integer, _
                                                              ByVal Valore As Decimal, _
                                                              ByVal CodCausale As String, _
                                                              ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
        ' On any failure, including an unknown causal code, this returns Nothing instead of an
        ' empty list, so callers must tell an error (Nothing) apart from "no usable declaration"
        ' (an empty list).
        Try
            Dim Anagrafica As New FunzioniAnagrafiche(Login)
            ' ValoreTemp is the amount the document takes from the plafond. Credit notes give
            ' amounts back, so below they make it negative. When Ciclo is neither purchase nor
            ' sale, the value is used as passed.
            Dim ValoreTemp As Decimal = Valore
            Dim Causale As New FunzioniAnagrafiche.CausaleAcquisto
            Dim CausaleSV As New FunzioniAnagrafiche.CausaleVendita
            If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                ' (CodCausale & "") turns a Nothing code into an empty string before Trim, so the
                ' lookup always receives a string.
                Causale = Anagrafica.RecuperaCausaleAcquisto(DBdata, DBdataTran, (CodCausale & "").Trim)
                ' An empty Codice on the returned causal means the lookup found nothing. Throwing
                ' here sends control to the catch, so the whole search returns Nothing.
                If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & (CodCausale & "").Trim)
                ' On the purchase side, both supplier credit note types (goods and services)
                ' reduce the used amount instead of increasing it.
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi _
                    OrElse Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore Then
                    ValoreTemp *= -1
                End If
            ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                CausaleSV = Anagrafica.RecuperaCausaleVendita(DBdata, DBdataTran, (CodCausale & "").Trim)
                If (CausaleSV.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & (CodCausale & "").Trim)
                ' On the sales side, only the credit note type flips the sign.
                If CausaleSV.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    ValoreTemp *= -1
                End If
            End If

            Dim Esenzioni As New ArrayList
            ' The For Each below casts every item to DichiarazioneEsenzione. An item of any other
            ' type would raise an exception, and the catch would turn it into a Nothing result.
            Dim ListaDichiarazioni As ArrayList = PrelevaDichiarazioniEsenzioneElemento(DBdata, DBdataTran, CodiceElemento)
            For Each DichiarazioneEsenzione As DichiarazioneEsenzione In ListaDichiarazioni
                With DichiarazioneEsenzione
                    ' A declaration is kept when Data falls within its period (both bounds
                    ' included) and the residual after this document stays between 0 and the
                    ' plafond. Example with plafond 1000 and 800 used: an invoice of 150 leaves 50
                    ' and is kept, while 250 leaves -50 and is dropped. A credit note of 200
                    ' (ValoreTemp -200) leaves 400 and is kept. With only 100 used, the same
                    ' credit note would leave 1100, above the plafond, so it is dropped.
                    If .DataInizio <= Data AndAlso .DataFine >= Data _
                        AndAlso .ValorePlafond - .ValoreUtilizzato - ValoreTemp >= 0 _
                        AndAlso .ValorePlafond - .ValoreUtilizzato - ValoreTemp <= .ValorePlafond Then
                        Esenzioni.Add(DichiarazioneEsenzione)
                    End If
                End With
            Next

            ' The list keeps the order of the declarations returned by
            ' PrelevaDichiarazioniEsenzioneElemento, filtered only by the test above.
            Return Esenzioni
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' ''' Funzione che inserisce una nuova Dichiarazione di esenzione
    ''' </summary>
    ''' <returns>Restituisce il codice della dichiarazione creata. -1 se la query non va a buon fine.</returns>
    Public Function InserisciDichiarazioneEsenzione(ByVal TipoElemento As String, _
                                                    ByVal Elemento As String, _
                                                    ByVal NumeroEsenzione As String, _
                                                    ByVal Protocollo As String, _
                                                    ByVal Rilasciato As String, _
                                                    ByVal AssoggettamentiFiscali As String, _
                                                    ByVal DataInizio As Integer, _
                                                    ByVal DataFine As Integer, _
                                                    ByVal Note As String, _
                                                    ByVal ValorePlafond As Decimal, _
                                                    ByVal ValoreUtilizzato As Decimal, _
                                                    ByVal DataRilascio As Integer) As Integer
        ' This method owns the connection, and the Finally block closes it on every path.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim retValue = InserisciDichiarazioneEsenzione _
                (DBData, DBDataTran, TipoElemento, Elemento, NumeroEsenzione, Protocollo, Rilasciato, AssoggettamentiFiscali, _
                 DataInizio, DataFine, Note, ValorePlafond, ValoreUtilizzato, DataRilascio)

            ' The worker never throws; it reports failure as -1. Its result is tested here and
            ' turned into an exception so the single catch performs the rollback.
            If retValue <= 0 Then Throw New Exception("er_InserisciDichiarazioneEsenzione")

            ' The new row becomes visible to other connections only at this commit.
            DBDataTran.Commit()

            DBData.Close()

            Return retValue

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if the failure happened while opening the connection or
            ' starting the transaction, so a rollback is attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            ' State 0 is ConnectionState.Closed. The check lets this block close the connection
            ' after any failure without acting again after the success path already closed it.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che inserisce una nuova Dichiarazione di esenzione
    ''' </summary>
    ''' <returns>Restituisce il codice della dichiarazione creata. -1 se la query non va a buon fine.</returns>
    Public Function InserisciDichiarazioneEsenzione(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal TipoElemento As String, _
                                                    ByVal Elemento As String, _
                                                    ByVal NumeroEsenzione As String, _
                                                    ByVal Protocollo As String, _
                                                    ByVal Rilasciato As String, _
                                                    ByVal AssoggettamentiFiscali As String, _
                                                    ByVal DataInizio As Integer, _
                                                    ByVal DataFine As Integer, _
                                                    ByVal Note As String, _
                                                    ByVal ValorePlafond As Decimal, _
                                                    ByVal ValoreUtilizzato As Decimal, _
                                                    ByVal DataRilascio As Integer) As Integer
        Try
            ' The license check comes before any read, so without a valid license nothing is read
            ' or written and -1 is returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim iCodice As Integer = 1
            ' MAX(CODICE) is taken over the whole table with no DITTA filter, so codes form a
            ' single sequence across all companies, not one per company.
            Dim strSQL As String = "SELECT MAX(CODICE) FROM an_enti_dicesen"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' On an empty table MAX yields NULL. Concatenating with "" turns that, or a missing
            ' result, into an empty string, so iCodice stays 1. Example: a highest code of 41
            ' gives 42.
            Dim x As String = DBCommand.ExecuteScalar & ""
            If x <> "" Then iCodice = Integer.Parse(x) + 1

            ' The column order here must match the VALUES list below value by value.
            strSQL = "INSERT INTO an_enti_dicesen (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,TIPOELEMENTO,ELEMENTO,NUMEROESENZIONE,PROTOCOLLO,RILASCIATO,ASSOGGETTAMENTIFISCALI,DATAINIZIO,DATAFINE,NOTE,VALOREPLAFOND,VALOREUTILIZZATO,DATARILASCIO) "

            ' INUSE, PRGINUSE and USERINUSE start as 0 and empty strings. STATO starts as an empty
            ' string, the same value the restore worker writes; cancellation writes "A".
            strSQL &= "VALUES(0,'','',"
            strSQL &= "CURRENT_TIMESTAMP,?,?,"
            strSQL &= "?,"
            strSQL &= "'',"
            ' CODICE goes in as a literal integer, not as a placeholder, so it is not among the
            ' bound parameters.
            strSQL &= iCodice & ","
            ' These twelve placeholders cover TIPOELEMENTO through DATARILASCIO. With the three
            ' above, there are fifteen, one for each AddWithValue call below.
            strSQL &= "?,?,?,?,?,?,?,?,?,?,?,?"
            strSQL &= ")"
            DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position and ignores the @ names. These calls must
            ' therefore stay in column order: one added out of place shifts every later value into
            ' the wrong column.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento & "")
            DBCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            DBCommand.Parameters.AddWithValue("@NUMEROESENZIONE", NumeroEsenzione & "")
            DBCommand.Parameters.AddWithValue("@PROTOCOLLO", Protocollo & "")
            DBCommand.Parameters.AddWithValue("@RILASCIATO", Rilasciato & "")
            DBCommand.Parameters.AddWithValue("@ASSOGGETTAMENTIFISCALI", AssoggettamentiFiscali & "")
            DBCommand.Parameters.AddWithValue("@DATAINIZIO", DataInizio)
            DBCommand.Parameters.AddWithValue("@DATAFINE", DataFine)
            DBCommand.Parameters.AddWithValue("@NOTE", Note & "")
            ' Amounts are rounded to six decimal places before binding. The update worker applies
            ' the same rounding.
            DBCommand.Parameters.AddWithValue("@VALOREPLAFOND", Math.Round(ValorePlafond, 6))
            DBCommand.Parameters.AddWithValue("@VALOREUTILIZZATO", Math.Round(ValoreUtilizzato, 6))
            DBCommand.Parameters.AddWithValue("@DATARILASCIO", DataRilascio)
            ' Exactly one inserted row counts as success. Any other count is a failure, and
            ' rolling back the shared transaction is left to the caller.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscidichiarazioneesenzione")

            ' Returns the code computed before the insert. The value is positive on success and -1
            ' on failure, which the outer overload checks with <= 0.
            Return iCodice

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' ''' Funzione che modifica una Dichiarazione di esenzione
    ''' </summary>
    Public Function ModificaDichiarazioneEsenzione(ByVal Codice As Integer, _
                                                 ByVal NumeroEsenzione As String, _
                                                 ByVal Protocollo As String, _
                                                 ByVal Rilasciato As String, _
                                                 ByVal AssoggettamentiFiscali As String, _
                                                 ByVal DataInizio As Integer, _
                                                 ByVal DataFine As Integer, _
                                                 ByVal Note As String, _
                                                 ByVal ValorePlafond As Decimal, _
                                                 ByVal ValoreUtilizzato As Decimal, _
                                                 ByVal DataRilascio As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()

            ' A False from the worker becomes an exception here, so rollback and logging happen in
            ' one place.
            If Not ModificaDichiarazioneEsenzione(DBdata, DBDataTran, _
                                                Codice, NumeroEsenzione, Protocollo, Rilasciato, AssoggettamentiFiscali, _
                                                DataInizio, DataFine, Note, ValorePlafond, ValoreUtilizzato, DataRilascio) Then

                Throw New Exception("er_ModificaDichiarazioneEsenzione_" & Codice)
            End If

            DBDataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che modifica una Dichiarazione di esenzione
    ''' </summary>
    Public Function ModificaDichiarazioneEsenzione(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Codice As Integer, _
                                          ByVal NumeroEsenzione As String, _
                                          ByVal Protocollo As String, _
                                          ByVal Rilasciato As String, _
                                          ByVal AssoggettamentiFiscali As String, _
                                          ByVal DataInizio As Integer, _
                                          ByVal DataFine As Integer, _
                                          ByVal Note As String, _
                                          ByVal ValorePlafond As Decimal, _
                                          ByVal ValoreUtilizzato As Decimal, _
                                          ByVal DataRilascio As Integer) As Boolean
        Try
            ' Without a valid license the method returns False before building any SQL.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim strSQL As String

            ' Only the descriptive fields, validity dates, amounts and the audit columns PWDATA,
            ' PWUTENTE and PWPROGRAMMA change. TIPOELEMENTO, ELEMENTO, STATO and CODICE keep their
            ' inserted values.
            strSQL = "UPDATE an_enti_dicesen"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " NUMEROESENZIONE=?,"
            strSQL &= " PROTOCOLLO=?,"
            strSQL &= " RILASCIATO=?,"
            strSQL &= " ASSOGGETTAMENTIFISCALI=?,"
            strSQL &= " DATAINIZIO=?,"
            strSQL &= " DATAFINE=?,"
            strSQL &= " NOTE=?,"
            strSQL &= " VALOREPLAFOND=?,"
            strSQL &= " VALOREUTILIZZATO=?,"
            strSQL &= " DATARILASCIO=?"
            ' Codice is an Integer, so concatenating it adds only digits to the SQL. DITTA remains
            ' a placeholder and is the last ? in the statement.
            strSQL &= " WHERE CODICE=" & Codice & " AND DITTA=?"

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@NUMEROESENZIONE", NumeroEsenzione & "")
            DBCommand.Parameters.AddWithValue("@PROTOCOLLO", Protocollo & "")
            DBCommand.Parameters.AddWithValue("@RILASCIATO", Rilasciato & "")
            DBCommand.Parameters.AddWithValue("@ASSOGGETTAMENTIFISCALI", AssoggettamentiFiscali & "")
            DBCommand.Parameters.AddWithValue("@DATAINIZIO", DataInizio)
            DBCommand.Parameters.AddWithValue("@DATAFINE", DataFine)
            DBCommand.Parameters.AddWithValue("@NOTE", Note & "")
            DBCommand.Parameters.AddWithValue("@VALOREPLAFOND", Math.Round(ValorePlafond, 6))
            DBCommand.Parameters.AddWithValue("@VALOREUTILIZZATO", Math.Round(ValoreUtilizzato, 6))
            DBCommand.Parameters.AddWithValue("@DATARILASCIO", DataRilascio)
            ' DITTA is bound last because its placeholder follows all the SET values.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Zero affected rows means no declaration with this code belongs to the current
            ' company, which counts as failure. Unlike the cancel, restore and delete workers,
            ' this one does not require exactly one row.
            If DBCommand.ExecuteNonQuery() <= 0 _
                Then Throw New Exception("er_ModificaDichiarazioneEsenzione_" & Codice)

            Return True

        Catch ex As Exception
            ' This overload logs the error and returns False. The caller gets no exception.
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che annulla una Dichiarazione di esenzione
    ''' </summary>
    Public Function AnnullaDichiarazioneEsenzione(ByVal Codice As Integer)
        ' The function has no declared return type, so its True and False are returned as Object.
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()

            ' The worker's result is tested with Not. Any failure becomes an exception, which
            ' rolls back the transaction opened above.
            If Not AnnullaDichiarazioneEsenzione(DBdata, DBDataTran, Codice) _
                Then Throw New Exception("er_AnnullaDichiarazioneEsenzione_" & Codice)

            DBDataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che annulla una Dichiarazione di esenzione
    ''' </summary>
    Public Function AnnullaDichiarazioneEsenzione(ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal Codice As Integer)
        Try
            ' A missing license fails the call before any condition is built.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim strCondition As New Specialized.StringCollection

            ' The conditions are passed to Utility.SetFlag as raw strings. CODICE is an integer
            ' literal, and the company code is passed through Utility.ValidateString with
            ' MatchType.SimpleText before being quoted.
            strCondition.Add("CODICE=" & Codice)
            strCondition.Add("DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.SimpleText) & "'")

            ' Cancelling sets STATO to "A" through Utility.SetFlag with the same conditions that
            ' restore uses. Any result other than 1 is treated as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_dicesen", "A", "STATO", strCondition) <> 1 Then
                Throw New Exception("er_annulladichiarazioneesenzione")
            End If

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che ripristina una Dichiarazione di esenzione
    ''' </summary>
    Public Function RipristinaDichiarazioneEsenzione(ByVal Codice As Integer)
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()

            ' This follows the same wrapper pattern as cancellation: a failed worker becomes an
            ' exception, and the transaction is rolled back.
            If Not RipristinaDichiarazioneEsenzione(DBdata, DBDataTran, Codice) _
                Then Throw New Exception("er_RipristinaDichiarazioneEsenzione_" & Codice)

            DBDataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che ripristina una Dichiarazione di esenzione
    ''' </summary>
    Public Function RipristinaDichiarazioneEsenzione(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal Codice As Integer)
        Try
            ' A missing license fails the call before anything is touched.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim strCondition As New Specialized.StringCollection

            strCondition.Add("CODICE=" & Codice)
            strCondition.Add("DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.SimpleText) & "'")

            ' Writing an empty STATO puts the declaration back into the state the insert gives a
            ' new one.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_dicesen", "", "STATO", strCondition) <> 1 Then
                Throw New Exception("er_ripristinadichiarazioneesenzione")
            End If

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This wraps the delete worker below in its own connection and transaction. A failed delete is
    ''' rolled back, and the method returns False.
    ''' </summary>
    Public Function EliminaDichiarazioneEsenzione(ByVal Codice As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaDichiarazioneEsenzione(DBData, DBDataTran, Codice) _
            Then Throw New Exception("er_EliminaDichiarazioneEsenzione_" & Codice)

            DBDataTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    Public Function EliminaDichiarazioneEsenzione(ByRef DBData As OdbcConnection, _
                                                  ByRef DBDataTran As OdbcTransaction, _
                                                  ByVal Codice As Integer) As Boolean
        Try
            ' A missing license fails the call before the delete is attempted.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim strCondition As New StringCollection
            strCondition.Add("CODICE=" & Codice)
            strCondition.Add("DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.SimpleText) & "'")

            ' Uses the same CODICE and DITTA conditions as cancel and restore. Any result other
            ' than 1 from Utility.DeleteRecord fails the call, and through the outer overload the
            ' transaction is rolled back.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_enti_dicesen", strCondition, True) <> 1 _
            Then Throw New Exception("er_eliminadichiarazioneesenzione")


            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che controlla la sovrapposizione delle date per gli elementi delle esenzioni
    ''' </summary>
    Public Function ControllaSovrapposizioneDate(ByVal CodiceElemento As String, ByVal TipoElemento As String, ByVal DataInizio As Integer, _
                                                 ByVal DataFine As Integer, ByVal CodiceEsenzione As Integer) As Boolean
        ' Opens a connection without a transaction, because the check only reads. Nothing is
        ' passed in place of the transaction, and the worker builds its commands without one.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetValue As Boolean = ControllaSovrapposizioneDate(DBData, Nothing, CodiceElemento, _
                                                                    TipoElemento, DataInizio, DataFine, CodiceEsenzione)

            DBData.Close()
            Return RetValue

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' Errors return False, the same value as an overlap, so callers cannot tell a failed
            ' check from a clash of periods.
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che controlla la sovrapposizione delle date per gli elementi delle esenzioni
    ''' </summary>
    Public Function ControllaSovrapposizioneDate(ByRef DBData As OdbcConnection, ByVal CodiceElemento As String, ByVal TipoElemento As String, ByVal DataInizio As Integer, _
                                                 ByVal DataFine As Integer, ByVal CodiceEsenzione As Integer) As Boolean
        Try
            ' Forwards Nothing as the transaction. With seven arguments, the call resolves to the
            ' worker overload below.
            Return ControllaSovrapposizioneDate(DBData, Nothing, CodiceElemento, TipoElemento, DataInizio, DataFine, CodiceEsenzione)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ''' Funzione che controlla la sovrapposizione delle date per gli elementi delle esenzioni
    ''' </summary>
    Public Function ControllaSovrapposizioneDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoElemento As String, ByVal DataInizio As Integer, _
                                                 ByVal DataFine As Integer, ByVal CodiceEsenzione As Integer) As Boolean
        ' Returns True only when the dates are in order and no other declaration for the same
        ' element and element type shares a day with the period. False covers reversed dates,
        ' overlaps and errors.
        Try
            'Se le date sono errate
            If DataInizio > DataFine Then Return False

            'Se c'e una data iniziale compresa tra quella iniziale e finale di qualche altra esenzione => date sovrapposte
            Dim strSQL As String = "SELECT COUNT(*) FROM an_enti_dicesen " & _
                                   "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " & _
                                   "AND ELEMENTO=? " & _
                                   "AND TIPOELEMENTO=?"
            ' This query finds existing periods that share at least one day with the new period.
            ' The next one finds those that contain the new end date. Bounds are inclusive, so an
            ' existing 10 to 20 and a new 20 to 30 count as overlapping.
            strSQL &= " AND DATAINIZIO<=" & DataFine
            ' Example: an existing period from 10 to 20 checked against a new one from 15 to 25
            ' gives 10<=25 and 20>=15, so it is counted. A new period from 21 to 25 fails 20>=21
            ' and passes. The dates are concatenated as integer literals, while company, element
            ' and type are bound as parameters.
            strSQL &= " AND DATAFINE>=" & DataInizio

            'Se trovo qualcosa buco la verifica
            If CodiceEsenzione > 0 Then strSQL &= " AND CODICE<>" & CodiceEsenzione
            ' When a declaration is being edited, passing its own positive code keeps it from
            ' clashing with itself. A code of 0 or less checks against every row.
            Dim DBCommand As OdbcCommand = Nothing
            ' A command gets a transaction only when one was supplied, so the check works both
            ' inside a caller's transaction and on a bare connection.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' The binding order DITTA, ELEMENTO, TIPOELEMENTO matches the placeholders. Rows with
            ' a NULL or empty DITTA match every company. STATO is not filtered, so cancelled
            ' declarations also block a period.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@ELEMENTO", CodiceElemento & "")
            DBCommand.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento & "")
            ' Any match ends the check with False, and the second query is not run.
            If DBCommand.ExecuteScalar() > 0 Then Return False

            'Se c'e una data finale compresa tra quella iniziale e finale di qualche altra esenzione => date sovrapposte 
            strSQL = "SELECT COUNT(*) FROM an_enti_dicesen " & _
                     "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) " & _
                     "AND ELEMENTO=? " & _
                     "AND TIPOELEMENTO=?"
            ' This query counts existing periods that contain the new end date. Example: an
            ' existing period from 10 to 20 and a new end of 18 give 10<=18 and 20>=18, so the row
            ' is counted.
            strSQL &= " AND DATAINIZIO<=" & DataFine
            strSQL &= " AND DATAFINE>=" & DataFine

            'Se trovo qualcosa buco la verifica
            If CodiceEsenzione > 0 Then strSQL &= " AND CODICE<>" & CodiceEsenzione
            ' The command is rebuilt for the new SQL with a fresh parameter set, using the same
            ' transaction choice as above.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBData)
            Else
                DBCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' The parameters are bound again, in the same order, because the new command starts
            ' with an empty collection.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@ELEMENTO", CodiceElemento & "")
            DBCommand.Parameters.AddWithValue("@TIPOELEMENTO", TipoElemento & "")
            If DBCommand.ExecuteScalar() > 0 Then Return False

            ' Reaching this line means neither query found another declaration whose period
            ' touches the one being checked.
            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region
End Class
