' Manages the links between ledger registrations in dt_coge_lg, supplementary invoices (the
' KFATTINTEGR key) and proposal rows in dt_ester_proposte, along with existence checks and the
' building of description text. Most operations come in pairs: an outer overload opens its own
' ODBC connection from Login.DBAziendaString and begins a transaction, then calls the overload
' that takes a connection and transaction. It commits when that call succeeds and rolls back when
' it fails. The inner overloads only run SQL on the connection and transaction they are given, so
' a caller can combine several of them in one outer transaction. Exceptions are logged through
' Utility.LogRecord and returned as stResult.ErrorProg or False instead of being rethrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

#Region "FATTURE INTEGRATIVE"

    ''' <summary>
    ''' Use this overload for a check made outside any transaction: passing Nothing makes the inner
    ''' overload build a command with no transaction.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal KRegTestata As Integer) As stResult

        Try
            Return ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione(DBData, Nothing, KRegTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErrorProg
        End Try

    End Function

    ''' <summary>
    ''' Counts rows of registration KRegTestata that are active (STATO empty or null), belong to the
    ''' current company or to no company, and carry a non-zero KFATTINTEGR. Returns Exist when the
    ''' count is above zero, noExist when it is zero, and ErrorProg on any exception. Example: one
    ''' such row with KFATTINTEGR = 57 gives a count of 1, so the result is Exist.
    ''' </summary>
    Public Function ControllaPresenzaRegistrazioniIntegrazioniLegateARegistrazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KRegTestata As Integer) As stResult

        Try
            ' The only placeholder is the DITTA one, bound below. ODBC binds "?" by position, not
            ' by name. KRegTestata is an Integer, so concatenating it adds only digits to the
            ' text.
            Dim sqlQuery As String = "SELECT COUNT(*) FROM dt_coge_lg" _
                                        & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" _
                                        & " AND (STATO IS NULL OR STATO = '')" _
                                        & " AND KREGTESTATA = " & KRegTestata _
                                        & " AND KFATTINTEGR <> 0"

            Dim oDatareader As System.Data.Odbc.OdbcCommand = Nothing

            ' A command on a connection with an open transaction has to be enlisted in that
            ' transaction, which is why the constructor depends on whether one was passed.
            If DBdataTran Is Nothing Then
                oDatareader = New System.Data.Odbc.OdbcCommand(sqlQuery, DBdata)
            Else
                oDatareader = New System.Data.Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            End If

            oDatareader.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            If oDatareader.ExecuteScalar > 0 Then
                Return stResult.Exist
            Else
                Return stResult.noExist
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErrorProg

        End Try

    End Function

#Region "CAMPI KFATTINTEGR E NUMDOC DATADOC IN TABELLA COGE"

    'ok testata
    Public Function SlegaRegistrazioneFatturaIntegrativa(ByVal ChiaveFattura As Integer) As Boolean

        ' This method owns the connection. The Finally block closes it on every path, including
        ' when Open or BeginTransaction throws.
        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            ' The transaction makes the ledger unlink and the proposal unlink in the inner
            ' overload take effect together or not at all.
            DBdataTran = SQLDBconnectionString.BeginTransaction

            ' Any result other than OK is turned into an exception so that the Catch block rolls
            ' back both updates.
            If SlegaRegistrazioneFatturaIntegrativa(SQLDBconnectionString, DBdataTran, ChiaveFattura) <> stResult.OK Then
                Throw New Exception("er_SlegaRegistrazioneFatturaIntegrativa_" & ChiaveFattura)
            End If

            DBdataTran.Commit()

            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' only tried when a transaction exists.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            ' State 0 is ConnectionState.Closed. The check covers the exception path, where the
            ' Close in the Try block was skipped.
            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Unlinks every ledger row tied to invoice ChiaveFattura: it zeroes KFATTINTEGR, blanks
    ''' NUMDOC, zeroes DATADOC and stamps the audit fields. It then clears KFATTPROPOSTA on every
    ''' proposal that points to the same invoice. Both updates run in the caller's transaction,
    ''' which the caller has to roll back when this returns ErrorProg.
    ''' </summary>
    Public Function SlegaRegistrazioneFatturaIntegrativa(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As stResult

        Try

            Dim sqlUpdate As String = "UPDATE dt_coge_lg"

            ' PWUTENTE and PWPROGRAMMA are positional placeholders, bound below in that order.
            ' PWDATA takes the server's timestamp.
            sqlUpdate = sqlUpdate & " SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, " & " PWPROGRAMMA=?,"

            ' Rows are matched by invoice key alone, so every registration linked to that invoice
            ' is unlinked in one statement, not just one registration.
            sqlUpdate = sqlUpdate & " KFATTINTEGR =0" _
                                    & ", NUMDOC = ''" _
                                    & ", DATADOC = 0" _
                                    & " WHERE KFATTINTEGR = " & ChiaveFattura

            Dim oCommand As New System.Data.Odbc.OdbcCommand(sqlUpdate, DBdata, DBdataTran)
            oCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            oCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            Dim result As Integer = oCommand.ExecuteNonQuery
            ' At least one ledger row has to change. Zero rows means nothing was linked to this
            ' invoice, and that is treated as a failure.
            If result <= 0 Then
                Throw New Exception("er_SlegaRegistrazioneFatturaIntegrativa_COGE_" & ChiaveFattura)
            End If

            'se c'era una proposta legata la scollego
            sqlUpdate = "UPDATE dt_ester_proposte"

            sqlUpdate = sqlUpdate & " SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, " & " PWPROGRAMMA=?,"

            sqlUpdate = sqlUpdate & " KFATTPROPOSTA =0 WHERE KFATTPROPOSTA = " & ChiaveFattura

            oCommand = New System.Data.Odbc.OdbcCommand(sqlUpdate, DBdata, DBdataTran)
            oCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            oCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            result = oCommand.ExecuteNonQuery
            ' Unlike the ledger step, zero updated proposals is accepted because a linked proposal
            ' is optional. Only a negative count fails.
            If result < 0 Then
                Throw New Exception("er_SlegaRegistrazioneFatturaIntegrativa_PROPOSTE_" & ChiaveFattura)
            End If

            Return stResult.OK

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return stResult.ErrorProg

        End Try

    End Function

#End Region

#Region "CAMPI KFATTINTEGR E NUMDOC DATADOC IN TABELLA COGE RIMANENZE"

    'ok testata
    Public Function SlegaRegistrazioneFatturaIntegrativaManuale(ByVal ChiaveRegistrazione As Integer) As Boolean

        ' Same wrapper pattern as the invoice-keyed unlink, but the key here is the registration,
        ' not the invoice.
        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If SlegaRegistrazioneFatturaIntegrativaManuale(SQLDBconnectionString, DBdataTran, ChiaveRegistrazione) <> stResult.OK Then
                Throw New Exception("er_SlegaRegistrazioneFatturaIntegrativaManuale_" & ChiaveRegistrazione)
            End If

            DBdataTran.Commit()

            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Unlinks a single registration (CHIAVE) by writing 0 into KFATTINTEGR through
    ''' Utility.SetFlag, then clears KFATTPROPOSTA on proposals whose KREG is that registration.
    ''' Unlike the invoice-keyed variant, NUMDOC and DATADOC are left as they are.
    ''' </summary>
    Public Function SlegaRegistrazioneFatturaIntegrativaManuale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRegistrazione As Integer) As stResult

        Try

            Dim result As Integer

            'scollegamento della registrazione di coge dalla fattura integrativa
            result = Utility.SetFlag(DBdata, DBdataTran, "dt_coge_lg", 0, "KFATTINTEGR", New System.Collections.Specialized.StringCollection From {"CHIAVE = " & ChiaveRegistrazione})

            ' The return value of SetFlag is used as an affected-row count. The registration row
            ' has to be updated, so zero or a negative value fails.
            If result <= 0 Then
                Throw New Exception("er_SlegaRegistrazioneFatturaIntegrativaManuale_" & ChiaveRegistrazione)
            End If

            'se c'era una proposta legata la scollego
            result = Utility.SetFlag(DBdata, DBdataTran, "dt_ester_proposte", 0, "KFATTPROPOSTA", New System.Collections.Specialized.StringCollection From {"KREG = " & ChiaveRegistrazione})

            ' There may be no proposal for the registration, so zero rows is accepted here.
            If result < 0 Then
                Throw New Exception("er_SlegaPropostaFatturaIntegrativaManuale_" & ChiaveRegistrazione)
            End If

            Return stResult.OK

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return stResult.ErrorProg

        End Try

    End Function

#End Region

#Region "CAMPI KFATTINTEGR E NUMDOC DATADOC IN TABELLA COGE RIMANENZE"

    ''' <summary>
    ''' Links a registration to an invoice inside its own transaction. It returns True only when the
    ''' inner update changed exactly one row and was committed.
    ''' </summary>
    Public Function LegaRegistrazioneFatturaIntegrativa(ByVal ChiaveRegistrazione As Integer, ByVal ChiaveFattura As Integer, ByVal NumDoc As String, ByVal DataDoc As Integer) As Boolean

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If LegaRegistrazioneFatturaIntegrativa(SQLDBconnectionString, DBdataTran, ChiaveRegistrazione, ChiaveFattura, NumDoc, DataDoc) <> stResult.OK Then
                Throw New Exception("er_LegaRegistrazioneFatturaIntegrativa_" & ChiaveRegistrazione & "_" & ChiaveFattura)
            End If

            DBdataTran.Commit()
            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Writes ChiaveFattura, the document number and the document date onto the single ledger row
    ''' whose CHIAVE is ChiaveRegistrazione, and stamps the audit fields. Any row count other than
    ''' one makes it return ErrorProg, so the wrapper rolls back.
    ''' </summary>
    Public Function LegaRegistrazioneFatturaIntegrativa(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRegistrazione As Integer, ByVal ChiaveFattura As Integer, ByVal NumDoc As String, ByVal DataDoc As Integer) As stResult

        Try

            Dim sqlUpdate As String = "UPDATE dt_coge_lg"

            sqlUpdate = sqlUpdate & " SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, " & " PWPROGRAMMA=?,"

            ' Appending "" turns a Nothing number into an empty string before Trim. The trimmed
            ' text then goes through Utility.ValidateString before it is quoted into the SQL.
            ' Example: " 12/A " is trimmed to "12/A". DataDoc is written as a plain integer.
            sqlUpdate = sqlUpdate & " KFATTINTEGR =" & ChiaveFattura _
                                    & ", NUMDOC = '" & Utility.ValidateString((NumDoc & "").Trim, 4) & "'" _
                                    & ", DATADOC = " & DataDoc

            sqlUpdate = sqlUpdate & " WHERE CHIAVE = " & ChiaveRegistrazione

            Dim oCommand As New System.Data.Odbc.OdbcCommand(sqlUpdate, DBdata, DBdataTran)
            oCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            oCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            Dim result As Integer = oCommand.ExecuteNonQuery

            ' Requiring exactly one row means a CHIAVE that does not exist (0 rows) fails, and so
            ' does a key matching several rows.
            If result <> 1 Then
                Throw New Exception("er_LegaRegistrazioneFatturaIntegrativa_" & ChiaveRegistrazione & "_" & ChiaveFattura)
            End If

            Return stResult.OK

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return stResult.ErrorProg

        End Try

    End Function

#End Region

#End Region

#Region "PROPOSTE ESTEROMETRO"

#Region "CONTROLLO PPRESENZA PROPOSTE LEGATE"
    ''' <summary>
    ''' Opens a connection but starts no transaction. DBdataTran stays Nothing, so the inner
    ''' overload builds a plain command. Exist and noExist are passed back unchanged. Only ErrorProg
    ''' is turned into an exception, which is then logged and returned as ErrorProg.
    ''' </summary>
    Public Function ControllaPresenzaProposteLegate(ByVal ChiaveFatturaFornitore As Integer, ChiaveRegistrazione As Integer) As stResult

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            Dim result As Integer

            result = ControllaPresenzaProposteLegate(SQLDBconnectionString, DBdataTran, ChiaveFatturaFornitore, ChiaveRegistrazione)

            If result = stResult.ErrorProg Then
                Throw New Exception("er_ControllaPresenzaProposteLegate_" & ChiaveFatturaFornitore & "_" & ChiaveRegistrazione)
            End If

            SQLDBconnectionString.Close()

            Return result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return stResult.ErrorProg

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' For callers that already have an open connection but no transaction. It forwards with
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function ControllaPresenzaProposteLegate(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ChiaveFatturaFornitore As Integer, ByVal ChiaveRegistrazione As Integer) As stResult

        Try

            Return ControllaPresenzaProposteLegate(DBData, Nothing, ChiaveFatturaFornitore, ChiaveRegistrazione)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return stResult.ErrorProg

        End Try

    End Function

    ''' <summary>
    ''' Counts active proposals for the current company or with no company. The key filter is chosen
    ''' by precedence: the supplier invoice key if it is positive, otherwise the registration key if
    ''' it is positive, otherwise no key filter at all. Example: (57, 120) filters on CHIAVEFATT =
    ''' 57 only. (0, 120) filters on KREG = 120. (0, 0) counts every active proposal of the company.
    ''' </summary>
    Public Function ControllaPresenzaProposteLegate(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveFatturaFornitore As Integer, ByVal ChiaveRegistrazione As Integer) As stResult

        Try

            Dim sqlQuery As String = "SELECT COUNT(*) FROM dt_ester_proposte WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "

            If ChiaveFatturaFornitore > 0 Then
                sqlQuery = sqlQuery & " AND CHIAVEFATT = " & ChiaveFatturaFornitore
            ElseIf ChiaveRegistrazione > 0 Then
                sqlQuery = sqlQuery & " AND KREG = " & ChiaveRegistrazione
            End If

            Dim oDatareader As System.Data.Odbc.OdbcCommand = Nothing

            ' The transaction is attached only when the caller supplied one, so the same query
            ' also works on a connection with no transaction.
            If DBdataTran Is Nothing Then
                oDatareader = New System.Data.Odbc.OdbcCommand(sqlQuery, DBdata)
            Else
                oDatareader = New System.Data.Odbc.OdbcCommand(sqlQuery, DBdata, DBdataTran)
            End If

            oDatareader.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            If oDatareader.ExecuteScalar > 0 Then
                Return stResult.Exist
            Else
                Return stResult.noExist
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ErrorProg

        End Try

    End Function
#End Region

    ''' <summary>
    ''' Builds the description of a supplementary-invoice line. Each %NUMFATT%, %DATAFATT% and
    ''' %IDSDI% in the template is replaced by the trimmed invoice number, the invoice date as
    ''' dd/MM/yyyy, and the trimmed SDI id. A blank or Nothing template returns the trimmed
    ''' description of ObjVoceSpesa instead, and the date is not parsed.
    ''' </summary>
    Public Function CalcolaDescrizioneRigaFatturaIntegrativa(ByVal TemplateDesc As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal IdSdi As String, ByVal ObjVoceSpesa As FunzioniAnagrafiche.VoceDiSpesa) As String

        Try
            If (TemplateDesc & "").Trim = "" Then
                Return (ObjVoceSpesa.Descrizione & "").Trim
            End If

            ' The integer is converted to text and has to match yyyyMMdd exactly. A value such as
            ' 0, or any number without eight valid date digits, throws, and the method then
            ' returns an empty string.
            Dim objData As Date = Date.ParseExact(DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            ' Replace is case-sensitive and affects every occurrence, so a placeholder written in
            ' another case stays in the text unchanged.
            TemplateDesc = TemplateDesc.Replace("%NUMFATT%", (NumeroFattura & "").Trim).Replace("%DATAFATT%", objData.ToString("dd/MM/yyyy")).Replace("%IDSDI%", (IdSdi & "").Trim)

            Return TemplateDesc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inserts one proposal row inside its own transaction and rolls back when the inner insert
    ''' returns False.
    ''' </summary>
    Public Function InserisciRigaPropostaEsterometro(ByVal ChiaveFatt As Integer, ByVal NumeroFatt As String, ByVal DataFatt As Integer, ByVal IdSdi As String, ByVal Fornitore As String, ByVal RegistroIva As String, ByVal CodIva As String, ByVal Imponibile As Decimal, Imposta As Decimal, ByVal NumFattProposta As String, ByVal KReg As Integer, ByVal DataRegistrazione As Integer) As Boolean

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If InserisciRigaPropostaEsterometro(SQLDBconnectionString, DBdataTran, ChiaveFatt, NumeroFatt, DataFatt, IdSdi, Fornitore, RegistroIva, CodIva, Imponibile, Imposta, NumFattProposta, KReg, DataRegistrazione) = False Then
                Throw New Exception("er_InserisciRigaPropostaEsterometro")
            End If

            DBdataTran.Commit()

            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Inserts one unlinked proposal: INUSE is 0, PRGINUSE and STATO are empty, KFATTPROPOSTA is 0
    ''' and USERINUSE is the session id. Text values are trimmed and passed through
    ''' Utility.ValidateString before quoting. Amounts are rounded to two decimals and any comma is
    ''' replaced by a dot, so the literal is valid SQL in a comma-decimal culture. Example: 1234.567
    ''' becomes "1234,57" under such a culture and is written as 1234.57. Exactly one row must be
    ''' inserted.
    ''' </summary>
    Public Function InserisciRigaPropostaEsterometro(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveFatt As Integer, ByVal NumeroFatt As String, ByVal DataFatt As Integer, ByVal IdSdi As String, ByVal Fornitore As String, ByVal RegistroIva As String, ByVal CodIva As String, ByVal Imponibile As Decimal, Imposta As Decimal, ByVal NumFattProposta As String, ByVal KReg As Integer, ByVal DataRegistrazione As Integer) As Boolean

        Try

            Dim sqlInsert As String

            ' The column list fixes the order of the values appended below. A new column needs its
            ' value appended at the same position.
            sqlInsert = "INSERT INTO dt_ester_proposte (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, FORNITORE, CHIAVEFATT, NUMEROFATT, DATAFATT, IDSDI, REGISTROIVA, CODIVA, IMPONIBILE, IMPOSTA, NUMFATTPROPOSTA, KREG, DATAREGISTRAZIONE, KFATTPROPOSTA) VALUES"
            ' The four "?" placeholders are bound positionally below in the order USERINUSE,
            ' PWUTENTE, PWPROGRAMMA, DITTA, matching the columns they fill.
            sqlInsert = sqlInsert & "(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '', "

            ' The new key is one more than the highest CHIAVE in the whole table, or 1 when the
            ' table is empty. Example: a maximum of 41 gives 42. The alias NEWK lets the subquery
            ' read the table being inserted into.
            sqlInsert = sqlInsert & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ester_proposte AS NEWK)"

            'fornitore
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((Fornitore & "").Trim, 4) & "'"

            'chiavefatt
            sqlInsert = sqlInsert & "," & ChiaveFatt

            'numerofatt
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((NumeroFatt & "").Trim, 4) & "'"

            'datafatt
            sqlInsert = sqlInsert & "," & DataFatt

            'idsdi
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((IdSdi & "").Trim, 4) & "'"

            'registro
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((RegistroIva & "").Trim, 4) & "'"

            'codice iva
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((CodIva & "").Trim, 4) & "'"

            'importo imponibile
            sqlInsert = sqlInsert & "," & Math.Round(Imponibile, 2).ToString.Replace(",", ".")

            'importo imposta
            sqlInsert = sqlInsert & "," & Math.Round(Imposta, 2).ToString.Replace(",", ".")

            'num fattura proposta
            sqlInsert = sqlInsert & ",'" & Utility.ValidateString((NumFattProposta & "").Trim, 4) & "'"

            'chiave registrazione
            sqlInsert = sqlInsert & "," & KReg

            'datareg
            sqlInsert = sqlInsert & "," & DataRegistrazione

            'kfatt
            sqlInsert = sqlInsert & "," & "0"

            ' Closes the VALUES list that was opened with INUSE.
            sqlInsert = sqlInsert & ")"

            Dim oCommand1 As New System.Data.Odbc.OdbcCommand(sqlInsert, DBData, DBDataTran)
            oCommand1.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            oCommand1.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            oCommand1.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            oCommand1.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim result As Integer

            result = oCommand1.ExecuteNonQuery
            ' Any count other than one means the row was not inserted as expected, and the method
            ' returns False.
            If result <> 1 Then
                Throw New Exception("er_InserisciRigaPropostaEsterometro")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Links a proposal to an invoice inside its own transaction and commits only when exactly one
    ''' proposal row was updated.
    ''' </summary>
    Public Function LegaPropostaAFatturaIntegrativa(ByVal ChiaveProposta As Integer, ByVal ChiaveFattura As Integer) As Boolean

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If LegaPropostaAFatturaIntegrativa(SQLDBconnectionString, DBdataTran, ChiaveProposta, ChiaveFattura) = False Then
                Throw New Exception("er_LegaPropostaAFatturaIntegrativa_" & ChiaveProposta & "_" & ChiaveFattura)
            End If

            DBdataTran.Commit()
            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Stores ChiaveFattura in KFATTPROPOSTA of the proposal whose CHIAVE is ChiaveProposta,
    ''' through Utility.SetFlag. Passing 0 as ChiaveFattura would store 0, the same value the unlink
    ''' methods write. A count other than one returns False.
    ''' </summary>
    Public Function LegaPropostaAFatturaIntegrativa(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveProposta As Integer, ByVal ChiaveFattura As Integer) As Boolean

        Try

            Dim what As New System.Collections.Specialized.StringCollection
            what.Add("CHIAVE=" & ChiaveProposta)

            Dim result As Integer = Utility.SetFlag(DBData, DBDataTran, "dt_ester_proposte", ChiaveFattura, "KFATTPROPOSTA", what)

            If result <> 1 Then
                Throw New Exception("er_LegaPropostaAFatturaIntegrativa_" & ChiaveProposta & "_" & ChiaveFattura)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes one proposal by key inside its own transaction and rolls back unless exactly one row
    ''' was removed.
    ''' </summary>
    Public Function EliminaPropostaEsterometro(ByVal Chiave As Integer) As Boolean

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If EliminaPropostaEsterometro(SQLDBconnectionString, DBdataTran, Chiave) = False Then
                Throw New Exception("er_EliminaPropostaEsterometro_" & Chiave)
            End If

            DBdataTran.Commit()
            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Deletes the proposal whose CHIAVE is Chiave through Utility.DeleteRecord. A missing key (0
    ''' rows) returns False, so the wrapper rolls back.
    ''' </summary>
    Public Function EliminaPropostaEsterometro(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            Dim what As New System.Collections.Specialized.StringCollection
            what.Add("CHIAVE=" & Chiave)

            Dim result As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_ester_proposte", what, True)

            If result <> 1 Then
                Throw New Exception("er_EliminaPropostaEsterometro_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Runs the bulk proposal delete in its own transaction, which is committed only when the inner
    ''' overload returns True.
    ''' </summary>
    Public Function EliminaProposteEsterometro() As Boolean
        'Pubblica una funzione che cancella tutte le proposte

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If EliminaProposteEsterometro(SQLDBconnectionString, DBdataTran) = False Then
                Throw New Exception("er_EliminaPropostaEsterometro")
            End If

            DBdataTran.Commit()
            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Deletes only proposals with KFATTPROPOSTA = 0, that is, proposals not yet linked to an
    ''' invoice. Linked proposals are kept. Zero deletions is accepted, so an empty or fully linked
    ''' table still returns True.
    ''' </summary>
    Public Function EliminaProposteEsterometro(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction) As Boolean
        'Pubblica una funzione che cancella tutte le proposte
        Try

            Dim what As New System.Collections.Specialized.StringCollection
            what.Add("KFATTPROPOSTA=0")

            Dim result As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_ester_proposte", what, True)

            If result < 0 Then
                Throw New Exception("er_EliminaProposteEsterometro")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes the proposals of one supplier invoice inside its own transaction. It delegates to
    ''' the overload that takes a connection and transaction with the same key, and rolls back when
    ''' that returns False.
    ''' </summary>
    Public Function EliminaProposteEsterometroDaChiaveFattForn(ByVal ChiaveFatturaFornitore As Integer) As Boolean

        Dim SQLDBconnectionString As New OdbcConnection

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            SQLDBconnectionString.ConnectionString = Login.DBAziendaString
            SQLDBconnectionString.Open()

            DBdataTran = SQLDBconnectionString.BeginTransaction

            If EliminaProposteEsterometroDaChiaveFattForn(SQLDBconnectionString, DBdataTran, ChiaveFatturaFornitore) = False Then
                Throw New Exception("er_EliminaProposteEsterometroDaChiaveFattForn_" & ChiaveFatturaFornitore)
            End If

            DBdataTran.Commit()
            SQLDBconnectionString.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False

        Finally

            If SQLDBconnectionString.State <> 0 Then
                SQLDBconnectionString.Close()
            End If

        End Try

    End Function


#End Region

End Class
