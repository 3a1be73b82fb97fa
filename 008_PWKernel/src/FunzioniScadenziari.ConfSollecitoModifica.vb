' Maintains the payment-reminder (sollecito) configuration rows in dt_scad_solp_conf and picks the
' configuration that applies to a given due item. Each write operation comes in two overloads: one
' opens its own connection and transaction, delegates to the overload that takes a caller's
' connection and transaction, then commits, or rolls back on failure. The inner overloads never
' commit or roll back, so several of them can be chained in one caller-owned transaction. Language
' texts for each configuration live in dt_scad_solp_conf_desc and are written in the same
' transaction as the main row. Errors are logged with Utility.LogRecord and turned into False or
' Nothing rather than rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniScadenziari

#Region "CONFIGURAZIONE SOLLECITI"

    ''' <summary>
    ''' Restores a configuration row by clearing its STATO column, inside the caller's transaction.
    ''' Returns False on any failure and leaves the rollback to the caller.
    ''' </summary>
    Public Function RipristinaConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                            ByVal Chiave As Integer) As Boolean

        Try
            ' A missing license raises an exception that the Catch below turns into a False
            ' return, so nothing is written.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim ListToWhere As Specialized.StringCollection = New Specialized.StringCollection
            ListToWhere.Add("CHIAVE=" & Chiave)

            ' The flag value is an empty string, so STATO becomes blank. Utility.SetFlag must
            ' report exactly one affected row. A key that matches no row (0) fails the call.
            If Not Utility.SetFlag(DBData, DBDataTran, "dt_scad_solp_conf", "", "STATO", ListToWhere) = 1 Then _
                Throw New Exception("er_RipristinaConfSollecito_" & Chiave)

            Return True
        Catch ex As Exception
            ' No rollback here, because the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained delete that opens its own connection and transaction on the company database,
    ''' so the row and its texts are removed together or not at all.
    ''' </summary>
    Public Function EliminaConfSollecito(ByVal Chiave As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaConfSollecito(DBData, DBDataTran, Chiave) Then _
                Throw New Exception("er_EliminaConfSollecito_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so only a started
            ' transaction is rolled back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            ' Closes the connection on every path, including the error path where the Try block
            ' never reached Close.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one configuration and all its language texts inside the caller's transaction, after
    ''' the license check.
    ''' </summary>
    Public Function EliminaConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                         ByVal Chiave As Integer) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim ListToWhere As Specialized.StringCollection = New Specialized.StringCollection
            ListToWhere.Add("CHIAVE=" & Chiave)

            ' Utility.DeleteRecord must report exactly one deleted row. A missing key makes this
            ' return False before any text is touched.
            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_solp_conf", ListToWhere, True) = 1 Then _
                Throw New Exception("er_EliminaConfSollecito_" & Chiave)

            Dim objFunLingua As FunzioniLingue = New FunzioniLingue(Login)
            ' The texts are keyed by the same Chiave. They are removed after the main row, so a
            ' failure here returns False while the row delete is still uncommitted, and the
            ' caller's rollback undoes both.
            If Not objFunLingua.EliminaValore(DBData, DBDataTran, "dt_scad_solp_conf_desc", Chiave, True) Then _
                Throw New Exception("er_EliminaValoriInLingua_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Inserts a new configuration in its own transaction. ListaTesti maps language codes to
    ''' description texts.
    ''' </summary>
    Public Function InserisciConfSollecito(ByVal Livello As Integer, ByVal Giorni As Integer, ByVal TipoPag As String,
                                           ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String,
                                           ByVal TipoCaus As String, ByVal TipoDoc As String,
                                           ByVal ListaTesti As Hashtable, ByVal UsrNotificaErroreReport As String) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciConfSollecito(DBData, DBDataTran, Livello, Giorni, TipoPag, LocEstEu, Nazione, Causale, TipoCaus, TipoDoc, ListaTesti, UsrNotificaErroreReport) Then _
                Throw New Exception("er_InserisciConfSollecito")

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts the row, reads back its generated key, then writes one description per language
    ''' under that key, all on the caller's connection and transaction.
    ''' </summary>
    Public Function InserisciConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                           ByVal Livello As Integer, ByVal Giorni As Integer, ByVal TipoPag As String,
                                           ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String,
                                           ByVal TipoCaus As String, ByVal TipoDoc As String,
                                           ByVal ListaTesti As Hashtable, ByVal UsrNotificaErroreReport As String) As Boolean

        Try
            ' The column list order must match the VALUES list built below, and the positional ?
            ' markers must match the parameters added afterwards.
            Dim sSQL As String = "INSERT INTO dt_scad_solp_conf(" &
                                                "INUSE, USERINUSE, PRGINUSE, " &
                                                "PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, LIVELLO, GIORNI, " &
                                                "TIPOPAG, LOCESTEU, NAZIONE, CAUSALE, TIPOCAUS, TIPODOC,USRNOTERREPORT" &
                                         ") VALUES"

            ' INUSE is 0 and PRGINUSE is empty. USERINUSE receives the session id, which is what
            ' lets the new key be found again below.
            sSQL = sSQL & " (0, ?, '', " &
                          "CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The key is computed inside the INSERT as the highest existing CHIAVE plus one, or 1
            ' when the table is empty. For example, with keys 1 to 7 already present, the new row
            ' gets 8.
            sSQL = sSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_scad_solp_conf AS NEWK), "
            ' Livello, Giorni, the numeric value of the LocEstEu enum and Nazione are written as
            ' literals, not as parameters.
            sSQL = sSQL & Livello & ","
            sSQL = sSQL & Giorni & ","
            sSQL = sSQL & "?,"
            sSQL = sSQL & LocEstEu & ","
            sSQL = sSQL & Nazione & ","
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?);"

            Dim DBCommand As New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            ' ODBC binds ? markers by position and ignores the parameter names. These nine values
            ' must be added in this order: session, user, program, company, then TipoPag, Causale,
            ' TipoCaus, TipoDoc and UsrNotificaErroreReport.
            DBCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Each text value is made non-null with & "", trimmed, and passed through
            ' Utility.ValidateString with the Alfawithspace match type before binding.
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoPag & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((Causale & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoCaus & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoDoc & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((UsrNotificaErroreReport & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            If Not DBCommand.ExecuteNonQuery() > 0 Then _
                Throw New Exception("er_InserisciConfSollecito")

            ' Reads back the new key as the highest CHIAVE stamped with this session in USERINUSE.
            ' Inside the same transaction, this returns the row just inserted (8 in the example
            ' above).
            sSQL = "SELECT MAX(CHIAVE) FROM dt_scad_solp_conf WHERE USERINUSE = ?"
            DBCommand = New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            Dim ChiaveInserita As Object = DBCommand.ExecuteScalar()
            Dim NewK As Integer = 0
            ' A null or empty scalar leaves NewK at 0, which raises an error, so texts are never
            ' written under key 0.
            Dim sNewK As String = (DBCommand.ExecuteScalar & "").Trim
            If Not sNewK = "" Then NewK = Integer.Parse(sNewK)
            If Not NewK > 0 Then Throw New Exception("er_recuperachiave_confsoll")

            'Inserisco la lingua
            Dim objFunzioniLingua As New FunzioniLingue(Login)
            Dim StrutturaLingua As FunzioniLingue.StrutturaLingua
            StrutturaLingua = New FunzioniLingue.StrutturaLingua
            Dim ListaValoriTesti As New ArrayList
            ' Each Hashtable entry becomes one text record, with the trimmed key as language code
            ' and the trimmed value as text, all tied to the new configuration key.
            For Each Riga As DictionaryEntry In ListaTesti
                StrutturaLingua = New FunzioniLingue.StrutturaLingua
                StrutturaLingua.Codice = NewK
                StrutturaLingua.Lingua = (Riga.Key & "").Trim
                StrutturaLingua.Valore = (Riga.Value & "").Trim
                ListaValoriTesti.Add(StrutturaLingua)
            Next

            ' The description insert runs in the same transaction, so if it fails, the wrapper's
            ' rollback also discards the new configuration row.
            If Not objFunzioniLingua.InserisciValori(DBData, DBDataTran, "dt_scad_solp_conf_desc", ListaValoriTesti, True) Then _
                Throw New Exception("er_InserisciValori_" & NewK)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates an existing configuration in its own transaction, using the same open, delegate,
    ''' commit or rollback pattern as the insert.
    ''' </summary>
    Public Function ModificaConfSollecito(ByVal Chiave As Integer, ByVal Livello As Integer, ByVal Giorni As Integer, ByVal TipoPag As String,
                                          ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String,
                                          ByVal TipoCaus As String, ByVal TipoDoc As String, ByVal ListaTesti As Hashtable, ByVal UsrNotificaErroreReport As String) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaConfSollecito(DBData, DBDataTran, Chiave, Livello, Giorni, TipoPag, LocEstEu, Nazione, Causale, TipoCaus, TipoDoc, ListaTesti, UsrNotificaErroreReport) Then _
            Throw New Exception("er_ModificaConfSollecito_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the editable columns and audit fields of one configuration, then updates its
    ''' language texts, within the caller's transaction.
    ''' </summary>
    Public Function ModificaConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer,
                                          ByVal Livello As Integer, ByVal Giorni As Integer, ByVal TipoPag As String,
                                          ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String,
                                          ByVal TipoCaus As String, ByVal TipoDoc As String, ByVal ListaTesti As Hashtable,
                                          ByVal UsrNotificaErroreReport As String) As Boolean

        Try
            ' Only the audit fields and the editable columns change. INUSE, USERINUSE, DITTA,
            ' STATO and CHIAVE keep their stored values.
            Dim sSQL As String = "UPDATE dt_scad_solp_conf SET" &
                                 " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"

            sSQL = sSQL & " LIVELLO = " & Livello & ","
            sSQL = sSQL & " GIORNI = " & Giorni & ","
            sSQL = sSQL & " TIPOPAG = ?,"
            sSQL = sSQL & " LOCESTEU = " & LocEstEu & ","
            sSQL = sSQL & " NAZIONE = " & Nazione & ","
            sSQL = sSQL & " CAUSALE = ?,"
            sSQL = sSQL & " TIPOCAUS = ?,"
            sSQL = sSQL & " TIPODOC = ?,"
            sSQL = sSQL & " USRNOTERREPORT = ?"
            ' The key is concatenated into the WHERE clause as an integer literal rather than
            ' bound.
            sSQL = sSQL & " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Seven positional parameters in marker order: user, program, then TipoPag, Causale,
            ' TipoCaus, TipoDoc and UsrNotificaErroreReport.
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoPag & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((Causale & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoCaus & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((TipoDoc & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            DBCommand.Parameters.AddWithValue("?", Utility.ValidateString((UsrNotificaErroreReport & "").Trim, TelnoVan.TelnoVan.MatchType.Alfawithspace) & "")
            ' Exactly one row must change. An unknown Chiave (0 rows) fails before any text is
            ' touched.
            If Not DBCommand.ExecuteNonQuery() = 1 Then Throw New Exception("er_ModificaConfSollecito_" & Chiave)

            'Inserisco la lingua
            Dim objFunzioniLingua As New FunzioniLingue(Login)
            Dim StrutturaLingua As FunzioniLingue.StrutturaLingua
            StrutturaLingua = New FunzioniLingue.StrutturaLingua
            Dim ListaValoriTesti As New ArrayList
            For Each Riga As DictionaryEntry In ListaTesti
                StrutturaLingua = New FunzioniLingue.StrutturaLingua
                ' The texts keep the existing configuration key, because the update does not
                ' create a new one.
                StrutturaLingua.Codice = Chiave
                StrutturaLingua.Lingua = (Riga.Key & "").Trim
                StrutturaLingua.Valore = (Riga.Value & "").Trim
                ListaValoriTesti.Add(StrutturaLingua)
            Next

            ' Text changes go through FunzioniLingue.ModificaValore on the descriptions table, in
            ' the same transaction as the row update.
            If Not objFunzioniLingua.ModificaValore(DBData, DBDataTran, "dt_scad_solp_conf_desc", ListaValoriTesti, True) Then _
            Throw New Exception("er_ModificaValore_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Finds the reminder configuration for a due item given its code, on a freshly opened
    ''' connection without a transaction. The three dictionaries are caches of causali, registry
    ''' entries and nations that the caller can reuse across many calls.
    ''' </summary>
    Public Function CalcolaConfigProxSollecito(ByVal CodScad As String,
                                               ByRef HashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                               ByRef HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi),
                                               ByRef HashNazioni As Generic.Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)
                                              ) As FunzioniScadenziari.ConfSollecito

        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The result is assigned through the function name, so the Close below runs before the
            ' value is returned.
            CalcolaConfigProxSollecito = CalcolaConfigProxSollecito(DBData, Nothing, CodScad, HashCausali, HashElementi, HashNazioni)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same lookup on a caller-supplied connection, passing Nothing as the transaction.
    ''' </summary>
    Public Function CalcolaConfigProxSollecito(ByRef DBData As OdbcConnection,
                                               ByVal CodScad As String,
                                               ByRef HashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                               ByRef HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi),
                                               ByRef HashNazioni As Generic.Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)
                                              ) As FunzioniScadenziari.ConfSollecito

        Try
            CalcolaConfigProxSollecito = CalcolaConfigProxSollecito(DBData, Nothing, CodScad, HashCausali, HashElementi, HashNazioni)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Loads the due item by code, then hands it to the overload that works on a Scadenza object.
    ''' </summary>
    Public Function CalcolaConfigProxSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                               ByVal CodScad As String,
                                               ByRef HashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                               ByRef HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi),
                                               ByRef HashNazioni As Generic.Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)
                                              ) As FunzioniScadenziari.ConfSollecito

        Try
            Dim ObjScad As Scadenza = PrelevaScadenza(DBData, DBDataTran, CodScad)
            ' A Chiave of 0 or less means the due item was not found. The exception makes this
            ' overload return Nothing.
            If Not ObjScad.Chiave > 0 Then Throw New Exception("er_PrelevaScadenza_" & CodScad)

            CalcolaConfigProxSollecito = CalcolaConfigProxSollecito(DBData, DBDataTran, ObjScad, HashCausali, HashElementi, HashNazioni)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Computes the working-day distance from the due date to today, resolves the item's causale
    ''' type and the holder's geographic category, then looks up the configuration for the item's
    ''' current reminder level with those values.
    ''' </summary>
    Public Function CalcolaConfigProxSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                               ByVal ObjScad As Scadenza,
                                               ByRef HashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                               ByRef HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi),
                                               ByRef HashNazioni As Generic.Dictionary(Of Integer, FunzioniAnagrafiche.Nazione)
                                              ) As FunzioniScadenziari.ConfSollecito

        Try
            Dim objFunzioniCalendario As New FunzioniCalendario(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            ' An empty ConfSollecito is returned, not Nothing, when the item is not eligible or
            ' has no valid due date. Nothing means an error occurred.
            Dim ConfSollecito As New FunzioniScadenziari.ConfSollecito

            ' Only items with a positive residual and a progress code other than P, X or R
            ' (trimmed, any case) are considered. For example, Importo 100, TotalePagato 60 and
            ' ImportoAbbuono 40 give a residual of 0, so the item is skipped.
            If ObjScad.Importo - ObjScad.TotalePagato - ObjScad.ImportoAbbuono > 0 AndAlso
                Not (ObjScad.AvanzamentoPagamento & "").Trim.ToUpper = "P" AndAlso
                Not (ObjScad.AvanzamentoPagamento & "").Trim.ToUpper = "X" AndAlso
                Not (ObjScad.AvanzamentoPagamento & "").Trim.ToUpper = "R" Then

                ' DataScadenza is a yyyyMMdd string. It is parsed only after Utility.IsDate
                ' accepts it.
                If Utility.IsDate(ObjScad.DataScadenza) Then
                    Dim DataInizio As DateTime = DateTime.ParseExact(ObjScad.DataScadenza,
                                                                    "yyyyMMdd",
                                                                    New System.Globalization.DateTimeFormatInfo())
                    ' Always passes the earlier date first. A past due date gives the span from
                    ' the due date to today. A due date of today or later gives the span from
                    ' today to the due date.
                    Dim DataFine As DateTime = If(DataInizio < DateTime.Today, DataInizio, DateTime.Today)
                    Dim DataTemp As DateTime = If(DataFine = DataInizio, DateTime.Today, DataInizio)
                    Dim GiorniLavDaDataScadToday As Integer = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBData, DBDataTran, DataFine, DataTemp)
                    ' When the due date is today or later, DataFine is today and the count is
                    ' negated. For example, if the calendar counts 4 working days, an item due in
                    ' the future gets -4, while one overdue by the same span gets 4.
                    If DataFine = DateTime.Today Then _
                        GiorniLavDaDataScadToday = GiorniLavDaDataScadToday * -1

                    ' Stays Nothing when the item has no causale, and TipoCaus then stays empty.
                    Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = Nothing
                    Dim TipoCaus As String = ""
                    If Not (ObjScad.Causale & "").Trim = "" Then
                        ' The causale is read from the database only the first time its trimmed
                        ' code is seen. Later items sharing the code use the cached entry.
                        If Not HashCausali.ContainsKey((ObjScad.Causale & "").Trim) Then
                            ObjCausale = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, (ObjScad.Causale & "").Trim)
                            If (ObjCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & ObjScad.Causale)
                            HashCausali.Add((ObjScad.Causale & "").Trim, ObjCausale)
                        Else
                            ObjCausale = HashCausali.Item((ObjScad.Causale & "").Trim)
                        End If

                        ' Converts the causale's enumerated type into its stored code for the
                        ' configuration lookup.
                        TipoCaus = FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale)
                    End If

                    Dim ObjAnaCFE As New FunzioniElementi.AnagraficaElementi
                    Dim ObjNaz As New FunzioniAnagrafiche.Nazione
                    ' Remains Nessuno when the item has no holder or the holder has no nation.
                    Dim LocEstEu As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                    If Not (ObjScad.Intestatario & "").Trim = "" Then
                        If Not HashElementi.ContainsKey((ObjScad.Intestatario & "").Trim) Then
                            ' The holder is cached by trimmed code. Addresses are not loaded, and
                            ' an empty Codice on the result raises an error.
                            ObjAnaCFE = objFunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, (ObjScad.Intestatario & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If (ObjAnaCFE.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjScad.Intestatario)
                            HashElementi.Add((ObjScad.Intestatario & "").Trim, ObjAnaCFE)
                        Else
                            ObjAnaCFE = HashElementi.Item((ObjScad.Intestatario & "").Trim)
                        End If

                        ' A nation of 0 means none is set, so no nation lookup or category is
                        ' computed.
                        If (ObjAnaCFE.Nazione > 0) Then
                            If Not HashNazioni.ContainsKey(ObjAnaCFE.Nazione) Then
                                ObjNaz = objFunzioniAnagrafiche.RecuperaNazione(DBData, DBDataTran, ObjAnaCFE.Nazione)
                                If ObjNaz.Codice = 0 Then Throw New Exception("er_RecuperaNazione_" & ObjAnaCFE.Nazione)
                                HashNazioni.Add(ObjAnaCFE.Nazione, ObjNaz)
                            Else
                                ObjNaz = HashNazioni.Item(ObjAnaCFE.Nazione)
                            End If

                            ' Same nation as the company gives Locale. Otherwise the nation's UE
                            ' flag chooses between Cee and ExtraCee.
                            If ObjNaz.Codice = Login.NazioneAzienda Then
                                LocEstEu = FunzioniAnagrafiche.LocaEst.Locale
                            Else
                                If ObjNaz.UE Then
                                    LocEstEu = FunzioniAnagrafiche.LocaEst.Cee
                                Else
                                    LocEstEu = FunzioniAnagrafiche.LocaEst.ExtraCee
                                End If
                            End If
                        End If
                    End If
                    ' Uses the item's current reminder level, payment type, causale code and type,
                    ' category, nation and signed working-day count. False skips loading the
                    ' language texts.
                    ConfSollecito = RecuperaConfSollecitoDaParametri(DBData, DBDataTran,
                                                                     ObjScad.LivelloSoll,
                                                                     ObjScad.TipoPagamento, ObjCausale.Codice, TipoCaus, LocEstEu, ObjNaz.Codice,
                                                                     GiorniLavDaDataScadToday, False)
                End If
            End If

            Return ConfSollecito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a configuration by explicit parameters on a newly opened connection, optionally
    ''' loading its language texts.
    ''' </summary>
    Public Function RecuperaConfSollecitoDaParametri(ByVal CurrLivello As Integer, ByVal TipoPag As String, ByVal Causale As String,
                                                     ByVal CodTipoCaus As String,
                                                     ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Giorni As Integer,
                                                     ByVal RecuperaTestiInLingua As Boolean) As FunzioniScadenziari.ConfSollecito

        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaConfSollecitoDaParametri = RecuperaConfSollecitoDaParametri(DBData, CurrLivello, TipoPag, Causale, CodTipoCaus, LocEstEu, Nazione, Giorni, RecuperaTestiInLingua)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, so the lookup runs outside any transaction on the
    ''' caller's connection.
    ''' </summary>
    Public Function RecuperaConfSollecitoDaParametri(ByRef DBData As OdbcConnection, ByVal CurrLivello As Integer,
                                                     ByVal TipoPag As String, ByVal Causale As String,
                                                     ByVal CodTipoCaus As String,
                                                     ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Giorni As Integer,
                                                     ByVal RecuperaTestiInLingua As Boolean) As FunzioniScadenziari.ConfSollecito

        Try
            RecuperaConfSollecitoDaParametri = RecuperaConfSollecitoDaParametri(DBData, Nothing, CurrLivello, TipoPag, Causale, CodTipoCaus, LocEstEu, Nazione, Giorni, RecuperaTestiInLingua)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region


End Class
