' Writes a copy of a sales invoice's three addresses (holder, billing customer, shipping) into
' dt_fatven_indi, either as a new row or by rewriting the existing row for the invoice key, and
' checks whether such a row is already there. Most operations come as three overloads: one opens
' its own company-database connection and transaction, one starts a transaction on an open
' connection, and one works inside the caller's transaction. The outer two delegate to the third
' and commit on success or roll back on failure. Errors are logged through Utility.LogRecord with
' the current user and returned as False or -1, not rethrown. The last function builds a new
' invoice from in-transit lines over two connections, with a transaction on only the first.
Imports System.Data.Odbc


Partial Public Class FunzioniFattureVendita


    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits. It loads the invoice
    ''' header, resolves the three addresses, then builds an INSERT with resolved values written
    ''' into the SQL text and the user, program and company passed as positional parameters. Every
    ''' exception, including the ones raised below for missing data, is logged and becomes False, so
    ''' the caller decides whether to roll back.
    ''' </summary>
    Public Function InserisciIndirizziFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            Dim Testata As TestataFatturaVendita
            Dim cmd As OdbcCommand
            Dim MyErr As String
            ' Reading through the same connection and transaction lets this see a header the
            ' caller has written earlier in the same transaction but not yet committed.
            Testata = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Anagrafica As FunzioniElementi.AnagraficaElementi
            Dim AnaIntestInt As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnaIntestClie As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnaIntestSped As New FunzioniElementi.AnagraficaIndirizzo
            ' Loads the holder's registry record in default address-retrieval mode; the five
            ' trailing flags are passed as False. A Nothing or blank Codice means the holder was
            ' not found, and the insert is abandoned.
            Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If If(Anagrafica.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.IntestatarioOriginale)
            End If
            'verifico indirizzo intestatario
            If Testata.IndirizzoIntestatario <= 0 Then
                ' A header holder address of zero or less means none was chosen, so the first
                ' address in the holder's own list is used. If that list is Nothing or empty,
                ' AnaIntestInt keeps the values of a new AnagraficaIndirizzo and those are what
                ' get written.
                If Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then
                    AnaIntestInt = Anagrafica.Indirizzi(0)
                End If
            Else
                ' A positive key must resolve to an existing address: the lookup returning a
                ' Codice of zero or less counts as not found. Example: IndirizzoIntestatario = 57
                ' with a lookup Codice of 0 raises "er_PrelevaAnagraficaIndirizzo_57".
                AnaIntestInt = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoIntestatario)
                If AnaIntestInt.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoIntestatario)
                End If
            End If

            'verifico indirizzo clifatt
            If Testata.IndirizzoClieFatt <= 0 Then
                ' The billing address has no silent fallback, unlike the holder and shipping
                ' addresses. Its addresses are read for ClienteFatturazione rather than for the
                ' holder, and an empty list raises an error. In this branch the message carries
                ' IndirizzoClieFatt, which is zero or less.
                Dim ElencoIndirizzi As ArrayList = FunzioniElementi.PrelevaAnagraficaIndirizzi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
                If ElencoIndirizzi.Count = 0 Then
                    Throw New Exception("er_NoIndirizzoIntestatario_" & Testata.IndirizzoClieFatt)
                Else
                    AnaIntestClie = ElencoIndirizzi(0)
                End If
            Else
                AnaIntestClie = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoClieFatt)
                If AnaIntestClie.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoClieFatt)
                End If
            End If
            'verifico indirizzo cliesped
            If Testata.IndirizzoClieSped <= 0 Then
                ' With no shipping address key, the holder's first address is used, not one
                ' belonging to the billing customer. An empty holder list leaves a new empty
                ' AnagraficaIndirizzo.
                If Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then
                    AnaIntestSped = Anagrafica.Indirizzi(0)
                End If
            Else
                AnaIntestSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoClieSped)
                If AnaIntestSped.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoClieSped)
                End If
            End If
            ' The column list and the VALUES list must stay in the same order. The four in-use
            ' columns and STATO get fixed literals, and PWDATA takes the database's
            ' CURRENT_TIMESTAMP. The three ? placeholders map by position to PWUTENTE, PWPROGRAMMA
            ' and DITTA.
            MyErr = "INSERT INTO dt_fatven_indi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVEFATTURA, CODICEINTESTATARIO, RAGIONEINTESTATARIO, DATAFATTURA, NUMEROFATTURA, KINDI_INT, DESCRIZIONE_INT,"
            MyErr &= "INDIRIZZO_INT, CIVICO_INT, LOCALITA_INT, PROVINCIA_INT, CAP_INT, NAZIONE_INT, KINDI_CLIEFATT, DESCRIZIONE_CLIEFATT, INDIRIZZO_CLIEFATT, CIVICO_CLIEFATT, LOCALITA_CLIEFATT,"
            MyErr &= "PROVINCIA_CLIEFATT, CAP_CLIEFATT, NAZIONE_CLIEFATT, KINDI_CLIESPED, DESCRIZIONE_CLIESPED, INDIRIZZO_CLIESPED, CIVICO_CLIESPED, LOCALITA_CLIESPED, PROVINCIA_CLIESPED, CAP_CLIESPED, NAZIONE_CLIESPED) VALUES ("
            MyErr &= "0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' Numeric values (invoice key, invoice date, address keys) are concatenated without
            ' quotes. Text values pass through Utility.ValidateString and are then wrapped in
            ' single quotes.
            MyErr &= Testata.Chiave & ","
            ' The holder code comes from the header, but the business name comes from the registry
            ' record, trimmed, with Nothing turned into an empty string.
            MyErr &= "'" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(If(Anagrafica.RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            ' DataFattura is written unquoted, so it goes into the SQL as a number exactly as the
            ' header holds it.
            MyErr &= Testata.DataFattura & ","
            MyErr &= "'" & Utility.ValidateString(Testata.NumeroFattura, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            ' Each address block writes eight values in the same sequence: key, description,
            ' street (Via into INDIRIZZO_*), street number, town, province, postal code and
            ' country. The holder, billing and shipping blocks repeat it.
            MyErr &= AnaIntestInt.Codice & ","
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestInt.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= AnaIntestClie.Codice & ","
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestClie.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= AnaIntestSped.Codice & ","
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            ' The last value has no trailing comma because the closing parenthesis follows.
            MyErr &= "'" & Utility.ValidateString(AnaIntestSped.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "'"
            MyErr &= ")"
            ' The command is enlisted in the caller's transaction, so the insert commits or rolls
            ' back together with the rest of the caller's work.
            cmd = New OdbcCommand(MyErr, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by these names, so the AddWithValue calls
            ' must stay in the order user, program, company. Nothing values are replaced with
            ' empty strings.
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The scalar result is compared with zero, and only a value below zero is treated as
            ' failure here. Database errors reach the Catch as exceptions.
            If cmd.ExecuteScalar < 0 Then
                Throw New Exception("er_insermiento_" & Testata.Chiave)
            End If

            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and swallowed, and False tells the
            ' caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point that opens a connection from Login.DBAziendaString and starts a
    ''' transaction. It runs the transactional overload and commits only if that returns True.
    ''' </summary>
    Public Function ModificaIndirizziFatturaVendita(ByVal ChiaveFattura As Integer) As Boolean
        Dim conn As New OdbcConnection
        Dim tran As OdbcTransaction = Nothing
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()
            tran = conn.BeginTransaction
            ' A False result is turned into an exception so that the shared Catch path performs
            ' the rollback.
            If Not ModificaIndirizziFatturaVendita(conn, tran, ChiaveFattura) Then Throw New Exception("er_InserisciIndirizzi")
            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' tran is still Nothing if Open or BeginTransaction failed, so rollback is attempted
            ' only when a transaction was actually started.
            If Not tran Is Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed after
            ' Commit, so this does nothing.
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The caller owns this open connection: a transaction is started and finished on it, but the
    ''' connection is left open.
    ''' </summary>
    Public Function ModificaIndirizziFatturaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaIndirizziFatturaVendita(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_InserisciIndirizzi")
            DBdataTran.Commit()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves addresses exactly like InserisciIndirizziFatturaVendita, but rewrites the existing
    ''' row for the invoice instead of adding one. The in-use, audit and company columns are left
    ''' untouched. Unlike the insert, it first checks the header: a Chiave of zero or less means the
    ''' invoice was not found.
    ''' </summary>
    Public Function ModificaIndirizziFatturaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            Dim Testata As TestataFatturaVendita
            Dim cmd As OdbcCommand
            Dim MyErr As String
            Testata = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            ' Example: ChiaveFattura = 42 with no header found raises
            ' "er_RecuperaTestataFatturaVendita_42" before any registry lookup.
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            End If
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Anagrafica As FunzioniElementi.AnagraficaElementi
            Dim AnaIntestInt As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnaIntestClie As New FunzioniElementi.AnagraficaIndirizzo
            Dim AnaIntestSped As New FunzioniElementi.AnagraficaIndirizzo

            Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If If(Anagrafica.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.IntestatarioOriginale)
            End If
            'verifico indirizzo intestatario
            If Testata.IndirizzoIntestatario <= 0 Then
                If Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then
                    AnaIntestInt = Anagrafica.Indirizzi(0)
                End If
            Else
                AnaIntestInt = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoIntestatario)
                If AnaIntestInt.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoIntestatario)
                End If
            End If

            'verifico indirizzo clifatt
            If Testata.IndirizzoClieFatt <= 0 Then
                Dim ElencoIndirizzi As ArrayList = FunzioniElementi.PrelevaAnagraficaIndirizzi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault)
                If ElencoIndirizzi.Count = 0 Then
                    Throw New Exception("er_NoIndirizzoIntestatario_" & Testata.IndirizzoClieFatt)
                Else
                    AnaIntestClie = ElencoIndirizzi(0)
                End If
            Else
                AnaIntestClie = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoClieFatt)
                If AnaIntestClie.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoClieFatt)
                End If
            End If
            'verifico indirizzo cliesped
            If Testata.IndirizzoClieSped <= 0 Then
                If Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then
                    AnaIntestSped = Anagrafica.Indirizzi(0)
                End If
            Else
                AnaIntestSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, Testata.IndirizzoClieSped)
                If AnaIntestSped.Codice <= 0 Then
                    Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & Testata.IndirizzoClieSped)
                End If
            End If
            ' Every address column is overwritten, not only those that changed. This keeps the row
            ' a full copy of the currently resolved addresses.
            MyErr = "UPDATE dt_fatven_indi SET "
            MyErr &= " CODICEINTESTATARIO = '" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " RAGIONEINTESTATARIO = '" & Utility.ValidateString(If(Anagrafica.RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " DATAFATTURA = " & Testata.DataFattura & ","
            MyErr &= " NUMEROFATTURA = '" & Utility.ValidateString(Testata.NumeroFattura, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " KINDI_INT = " & AnaIntestInt.Codice & ","
            MyErr &= " DESCRIZIONE_INT = '" & Utility.ValidateString(AnaIntestInt.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " INDIRIZZO_INT = '" & Utility.ValidateString(AnaIntestInt.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CIVICO_INT = '" & Utility.ValidateString(AnaIntestInt.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " LOCALITA_INT = '" & Utility.ValidateString(AnaIntestInt.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " PROVINCIA_INT = '" & Utility.ValidateString(AnaIntestInt.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CAP_INT = '" & Utility.ValidateString(AnaIntestInt.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " NAZIONE_INT = '" & Utility.ValidateString(AnaIntestInt.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " KINDI_CLIEFATT = " & AnaIntestClie.Codice & ","
            MyErr &= " DESCRIZIONE_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " INDIRIZZO_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CIVICO_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " LOCALITA_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " PROVINCIA_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CAP_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " NAZIONE_CLIEFATT = '" & Utility.ValidateString(AnaIntestClie.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " KINDI_CLIESPED = " & AnaIntestSped.Codice & ","
            MyErr &= " DESCRIZIONE_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Descrizione, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " INDIRIZZO_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Via, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CIVICO_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Civico, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " LOCALITA_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Localita, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " PROVINCIA_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Provincia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " CAP_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.CAP, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            MyErr &= " NAZIONE_CLIESPED = '" & Utility.ValidateString(AnaIntestSped.Nazione, TelnoVan.TelnoVan.MatchType.Testo) & "'"
            ' The row is selected by the header's key alone, with no company condition, so any row
            ' carrying that invoice key is rewritten.
            MyErr &= " WHERE CHIAVEFATTURA = " & Testata.Chiave
            cmd = New OdbcCommand(MyErr, DBdata, DBdataTran)
            ' Whether a row exists is not checked here. Choosing between insert and update is left
            ' to the caller, for example through ControllaPresenzaIndirizzo.
            If cmd.ExecuteScalar < 0 Then
                Throw New Exception("er_insermiento_" & Testata.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction only to run the count, commits, and returns the
    ''' result. An error also returns False, which a caller cannot tell apart from "no row".
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByVal ChiaveFattura As Integer) As Boolean
        Dim conn As New OdbcConnection
        Dim tran As OdbcTransaction = Nothing
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()
            tran = conn.BeginTransaction
            Dim rit As Boolean = ControllaPresenzaIndirizzo(conn, tran, ChiaveFattura)
            tran.Commit()
            conn.Close()
            Return rit
        Catch ex As Exception
            If Not tran Is Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts and commits a transaction on the caller's open connection around the count, leaving
    ''' the connection open. Errors roll back and return False.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            Dim rit As Boolean = ControllaPresenzaIndirizzo(DBdata, DBdataTran, ChiaveFattura)
            DBdataTran.Commit()
            Return rit
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows for the invoice key that belong to the current company. A row counts when
    ''' its DITTA is NULL, empty or equal to Login.Azienda. Example: with Login.Azienda = "A01",
    ''' rows for key 42 with DITTA '' and 'A01' both count, while one with 'B02' does not.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            Dim cmd As OdbcCommand
            Dim MyErr As String

            ' The invoice key is concatenated as an integer, and only the company value is bound
            ' through the ? placeholder.
            MyErr = "SELECT COUNT(*) FROM dt_fatven_indi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEFATTURA = " & ChiaveFattura
            cmd = New OdbcCommand(MyErr, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' COUNT(*) comes back as the scalar. Any value above zero gives True, so duplicate
            ' rows still give True.
            If cmd.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the same company database, with a transaction only on the first,
    ''' and passes both plus every argument unchanged to the overload that takes connections. A
    ''' result of zero or less is treated as failure.
    ''' </summary>
    Public Function CreaNuovaFatturaVenditaDaRigheInTransito(ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal codIntestatario As String, ByVal codClieFat As String, ByVal IndirizzoClieFatt As Integer, ByVal rifClieSped As String, ByVal IndirizzoClieSped As Integer, ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal RigheFatturaVenditaInTransito As System.Collections.ArrayList, ByVal ComportamentoKitElos As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal EsenzioneIva As Integer, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String, ByVal DataDecorrenzaPag As Integer, ByVal PreFattura As Boolean, ByVal Cambio As Decimal, ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe, ByVal Origine As String, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal RifFattEle As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Integer
        Dim conn As New OdbcConnection
        Dim conn2 As New OdbcConnection
        Dim tran As OdbcTransaction = Nothing
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()
            tran = conn.BeginTransaction
            ' conn2 has no transaction, so work the inner overload does through it is not covered
            ' by tran and is not undone by the rollback below.
            conn2.ConnectionString = Login.DBAziendaString
            conn2.Open()
            Dim rit As Integer = CreaNuovaFatturaVenditaDaRigheInTransito(conn, tran, conn2, NumeroFattura, DataFattura, codIntestatario, codClieFat, IndirizzoClieFatt, rifClieSped, IndirizzoClieSped, Valuta, CausaleVendita, Descrizione, ModalitaPagamento, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, RigheFatturaVenditaInTransito, ComportamentoKitElos, InserisciDistintaBaseInTabellaDistinta, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, BancaCliente, DataDecorrenzaPag, PreFattura, Cambio, Raggruppa, Origine, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, RifFattEle, FattDaEmettere, DataFattDaEmettere)
            ' A positive result is committed and handed back to the caller unchanged; zero or less
            ' goes to the rollback path.
            If rit <= 0 Then Throw New Exception("er_CreaNuovaFatturaVenditaDaRigheInTransito")
            tran.Commit()
            conn.Close()
            conn2.Close()
            Return rit
        Catch ex As Exception
            If Not tran Is Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure, whether from the inner call or from opening connections, returns -1
            ' after rollback and logging.
            Return -1
        Finally
            If conn.State <> ConnectionState.Closed Then conn.Close()
            ' Both connections are closed here on failure paths; on success they were already
            ' closed and this does nothing.
            If conn2.State <> ConnectionState.Closed Then conn2.Close()
        End Try
    End Function

End Class
