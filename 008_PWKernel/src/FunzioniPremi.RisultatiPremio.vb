' Reads, inserts and updates prize results in two tables, dt_premi_result and dt_premi_res_sudd,
' over ODBC. Most operations come as three overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction. The first
' two pass down to the last, which builds the SQL text and runs it. Errors are logged through
' Utility.LogRecord and returned as Nothing or False instead of being thrown. The SELECT and
' UPDATE texts built here match only rows whose STATO is empty or null and whose DITTA is empty,
' null or Login.Azienda.
Imports System.Data.Odbc

Partial Public Class FunzioniPremi
#Region " Risultati "

#Region " Private "
    ''' <summary>
    ''' Builds one RisultatoSuddiviso from the row the enumerator currently points at, so the caller
    ''' must already have called MoveNext. Each column goes through CType, so a DBNull or missing
    ''' column throws. The error is then logged and Nothing is returned, never a partly filled
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaRisultatoSuddiviso(ByVal RigheDati As IEnumerator) As RisultatoSuddiviso
        Try
            RiempiStrutturaRisultatoSuddiviso = New RisultatoSuddiviso() With {.Chiave = CType(RigheDati.Current("CHIAVE"), Integer), _
                                                                               .ChiavePremio = CType(RigheDati.Current("CHIAVEPREMIO"), Integer), _
                                                                               .ClieFatt = CType(RigheDati.Current("CLIEFATT"), String), _
                                                                               .ClieSped = CType(RigheDati.Current("CLIESPED"), String), _
                                                                               .Associazione = CType(RigheDati.Current("ASSOCIAZIONE"), String), _
                                                                               .Consorzio = CType(RigheDati.Current("CONSORZIO"), String), _
                                                                               .Agente = CType(RigheDati.Current("AGENTE"), String), _
                                                                               .Capozona = CType(RigheDati.Current("CAPOZONA"), String), _
                                                                               .Negozio = CType(RigheDati.Current("NEGOZIO"), String), _
                                                                               .AreaManager = CType(RigheDati.Current("AREAMANAGER"), String), _
                                                                               .Importo = CType(RigheDati.Current("IMPORTO"), Decimal), _
                                                                               .Risultato = CType(RigheDati.Current("RISULTATO"), Decimal), _
                                                                               .CreaNota = CType(RigheDati.Current("CREANOTA"), Boolean), _
                                                                               .ChiaveFattura = CType(RigheDati.Current("CHIAVEFATTURA"), Integer)}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same mapping for one grouped row, reading the column aliases produced by the GROUP BY query
    ''' in RecuperaRisultatiSuddivisiRaggruppati. ChiavePremio is converted to String here. A DBNull
    ''' in any column, such as MAX(CHIAVEFATTURA) over a group of nulls, makes the cast throw, so
    ''' this returns Nothing and the caller adds that Nothing to its list.
    ''' </summary>
    Private Function RiempiStrutturaRisultatoSuddivisoRaggruppato(ByVal RigheDati As IEnumerator) As RisultatoSuddivisoRaggruppato
        Try
            RiempiStrutturaRisultatoSuddivisoRaggruppato = New RisultatoSuddivisoRaggruppato() With {.ChiavePremio = CType(RigheDati.Current("CHIAVEPREMIO"), String), _
                                                                                                     .ClieFatt = CType(RigheDati.Current("CLIEFATT"), String), _
                                                                                                     .Importo = CType(RigheDati.Current("IMPORTO"), Decimal), _
                                                                                                     .Risultato = CType(RigheDati.Current("RISULTATO"), Decimal), _
                                                                                                     .CreaNota = CType(RigheDati.Current("CREANOTA"), Boolean), _
                                                                                                     .ChiaveFattura = CType(RigheDati.Current("CHIAVEFATTURA"), Integer)}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Self-contained overload: opens a connection, reads without a transaction, then closes the
    ''' connection it opened.
    ''' </summary>
    Public Function RecuperaRisultatiPremio(ByVal ChiavePremio As Integer) As ArrayList
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRisultatiPremio = RecuperaRisultatiPremio(DBData, Nothing, ChiavePremio)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Close runs only if the connection is still open, which covers an exception thrown
            ' after Open but before the explicit Close.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection; no transaction is used and the connection
    ''' stays open for the caller.
    ''' </summary>
    Public Function RecuperaRisultatiPremio(ByRef DBData As OdbcConnection, ByVal ChiavePremio As Integer) As ArrayList
        Try
            RecuperaRisultatiPremio = RecuperaRisultatiPremio(DBData, Nothing, ChiavePremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the active dt_premi_result rows of one prize and converts each with
    ''' RiempiStrutturaRisultatoPremio, in table order. No matching rows gives an empty list; any
    ''' error gives Nothing.
    ''' </summary>
    Public Function RecuperaRisultatiPremio(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer) As ArrayList
        Try
            Dim SQLText As String
            Dim Comando As OdbcCommand
            Dim OdbcDA As OdbcDataAdapter
            Dim tb As DataTable = New DataTable
            Dim righe As IEnumerator
            SQLText = "SELECT * FROM dt_premi_result"
            ' The DITTA test lets both company-less rows and rows of the current company through.
            ' The single ? is bound by position, as ODBC ignores parameter names.
            SQLText += " WHERE (STATO = '' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' ChiavePremio is appended unquoted, so the comparison is numeric.
            SQLText += " AND CHIAVEPREMIO = " & Utility.ValidateString(CStr(ChiavePremio), TelnoVan.TelnoVan.MatchType.Stringa)
            ' When a transaction is supplied the command must be enlisted in it, because ADO.NET
            ' rejects commands on a connection with a pending local transaction unless they carry
            ' that transaction.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLText, DBData)
            Else
                Comando = New OdbcCommand(SQLText, DBData, DBDataTran)
            End If
            ' Concatenating with "" turns a Nothing Login.Azienda into an empty string, so the
            ' parameter is never null.
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            OdbcDA = New OdbcDataAdapter(Comando)
            ' The connection is already open here, so Fill leaves it open, and ownership stays
            ' with the caller.
            OdbcDA.Fill(tb)
            righe = tb.Rows.GetEnumerator()
            Dim ListaTemp As ArrayList = New ArrayList()
            While righe.MoveNext()
                ListaTemp.Add(RiempiStrutturaRisultatoPremio(righe))
            End While
            RecuperaRisultatiPremio = ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: opens its own connection, delegates without a transaction and with
    ''' EscludiRisultato at its default, then closes.
    ''' </summary>
    Public Function RecuperaRisultatiSuddivisiRaggruppati(ByVal ChiavePremio As Integer, ByVal FiltraClienteFatt As Boolean, ByVal ClienteFatt As String) As ArrayList
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaTemp As ArrayList = New ArrayList()
            ListaTemp = RecuperaRisultatiSuddivisiRaggruppati(DBData, ChiavePremio, FiltraClienteFatt, ClienteFatt)
            DBData.Close()
            RecuperaRisultatiSuddivisiRaggruppati = ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' No transaction; EscludiRisultato keeps its default False, so every active row is summed.
    ''' </summary>
    Public Function RecuperaRisultatiSuddivisiRaggruppati(ByRef DBData As OdbcConnection, ByVal ChiavePremio As Integer, ByVal FiltraClienteFatt As Boolean, ByVal ClienteFatt As String) As ArrayList
        Try
            RecuperaRisultatiSuddivisiRaggruppati = RecuperaRisultatiSuddivisiRaggruppati(DBData, Nothing, ChiavePremio, FiltraClienteFatt, ClienteFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one totals entry per billing customer of a prize. Example: customer C with rows
    ''' IMPORTO 100 and 50, RISULTATO 2 and 3, and CREANOTA 0 and 1 gives one entry with IMPORTO
    ''' 150, RISULTATO 5, CREANOTA 1 and the highest CHIAVEFATTURA of the two rows.
    ''' </summary>
    Public Function RecuperaRisultatiSuddivisiRaggruppati(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer, ByVal FiltraClienteFatt As Boolean, ByVal ClienteFatt As String, Optional ByVal EscludiRisultato As Boolean = False) As ArrayList
        Try
            Dim SQLText As String
            Dim Comando As OdbcCommand
            Dim OdbcDA As OdbcDataAdapter
            Dim tb As DataTable = New DataTable
            Dim righe As IEnumerator

            ' The CASE maps CREANOTA to 0 or 1 before MAX, so the group flag is 1 as soon as one
            ' row has CREANOTA = 1, and 0 when all rows are 0 or null.
            SQLText = "SELECT CHIAVEPREMIO, CLIEFATT, SUM(IMPORTO) as IMPORTO, SUM(RISULTATO) AS RISULTATO, MAX(CASE WHEN CREANOTA = 1 THEN 1 ELSE 0 END) AS CREANOTA, MAX(CHIAVEFATTURA) AS CHIAVEFATTURA"
            SQLText += " FROM dt_premi_res_sudd"
            SQLText += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO = '' OR STATO IS NULL)"
            SQLText += " AND CHIAVEPREMIO = " & Utility.ValidateString(CStr(ChiavePremio), TelnoVan.TelnoVan.MatchType.Stringa)
            ' ClienteFatt is used only when FiltraClienteFatt is True; otherwise every customer of
            ' the prize is returned.
            If FiltraClienteFatt Then SQLText += " AND CLIEFATT = '" & Utility.ValidateString(ClienteFatt, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            ' Rows whose RISULTATO is exactly 1 are dropped before summing. Under SQL comparison
            ' rules, rows with a null RISULTATO are dropped as well.
            If EscludiRisultato Then SQLText += " AND RISULTATO <>1 "
            ' Since WHERE already fixes CHIAVEPREMIO, the grouping yields one row per CLIEFATT.
            SQLText += " GROUP BY CHIAVEPREMIO, CLIEFATT"
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLText, DBData)
            Else
                Comando = New OdbcCommand(SQLText, DBData, DBDataTran)
            End If
            ' The only ? in this text is the DITTA test in the WHERE clause.
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            OdbcDA = New OdbcDataAdapter(Comando)
            OdbcDA.Fill(tb)
            righe = tb.Rows.GetEnumerator()
            Dim ListaTemp As ArrayList = New ArrayList()
            While righe.MoveNext()
                ListaTemp.Add(RiempiStrutturaRisultatoSuddivisoRaggruppato(righe))
            End While
            RecuperaRisultatiSuddivisiRaggruppati = ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: opens its own connection, inserts without a transaction, then
    ''' closes.
    ''' </summary>
    Public Function InserisciRisultatoPremio(ByVal ChiavePremio As Integer, ByVal ChiaveDettaglio As Integer, ByVal Imponibile As Decimal, ByVal Premio As Decimal, ByVal Risultato As Decimal, ByVal TipoPremio As TipologiaPremio) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            InserisciRisultatoPremio = InserisciRisultatoPremio(DBData, ChiavePremio, ChiaveDettaglio, Imponibile, Premio, Risultato, TipoPremio)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function InserisciRisultatoPremio(ByRef DBData As OdbcConnection, ByVal ChiavePremio As Integer, ByVal ChiaveDettaglio As Integer, ByVal Imponibile As Decimal, ByVal Premio As Decimal, ByVal Risultato As Decimal, ByVal TipoPremio As TipologiaPremio) As Boolean
        Try
            InserisciRisultatoPremio = InserisciRisultatoPremio(DBData, Nothing, ChiavePremio, ChiaveDettaglio, Imponibile, Premio, Risultato, TipoPremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one dt_premi_result row. The housekeeping columns are fixed: INUSE 0, empty user,
    ''' program and STATO, and PWDATA set by the database clock. Returns True only when exactly one
    ''' row is written.
    ''' </summary>
    Public Function InserisciRisultatoPremio(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer, ByVal ChiaveDettaglio As Integer, ByVal Imponibile As Decimal, ByVal Premio As Decimal, ByVal Risultato As Decimal, ByVal TipoPremio As TipologiaPremio) As Boolean
        Try
            Dim SQLText As String
            Dim Comando As OdbcCommand = Nothing
            SQLText = "INSERT INTO dt_premi_result (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, DITTA, CHIAVE, CHIAVEPREMIO, CHIAVEDETTAGLIO, IMPONIBILE, PREMIO, RISULTATO, TIPOLOGIAPREMIO) VALUES"
            SQLText += "(0, '', '', CURRENT_TIMESTAMP, '','','',?,"
            ' CHIAVE becomes the table's highest CHIAVE plus one, taken over the whole table
            ' rather than per company or prize. On an empty table COALESCE turns the null MAX into
            ' 1.
            SQLText += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_premi_result AS NEWK),"
            SQLText += Utility.ValidateString(CStr(ChiavePremio), TelnoVan.TelnoVan.MatchType.Stringa) & ","
            SQLText += Utility.ValidateString(CStr(ChiaveDettaglio), TelnoVan.TelnoVan.MatchType.Stringa) & ","
            ' The amount is rounded to 6 decimals and any decimal comma is swapped for a dot, so
            ' the text is a valid SQL number whatever the culture. Example: 12.3456789 becomes
            ' 12.345679, shown as "12,345679" in a comma culture and sent as 12.345679.
            SQLText += Math.Round(Imponibile, 6).ToString.Replace(",", ".") & ","
            SQLText += Math.Round(Premio, 6).ToString.Replace(",", ".") & ","
            SQLText += Math.Round(Risultato, 6).ToString.Replace(",", ".") & ","
            ' CStr on an enum value yields its underlying number, so TIPOLOGIAPREMIO stores the
            ' numeric code.
            SQLText += Utility.ValidateString(CStr(TipoPremio), TelnoVan.TelnoVan.MatchType.Stringa) & ");"
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLText, DBData)
            Else
                Comando = New OdbcCommand(SQLText, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Any affected-row count other than one is turned into an exception, which is logged
            ' and returned as False.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO dt_premi_result")
            InserisciRisultatoPremio = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained overload: opens its own connection, inserts without a transaction, then
    ''' closes.
    ''' </summary>
    Public Function InserisciRisultatoSuddiviso(ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal ClienteSped As String, ByVal Associazione As String, ByVal Consorzio As String, ByVal Agente As String, ByVal Capozona As String, ByVal Negozio As String, ByVal AreaManager As String, ByVal Importo As Decimal, ByVal Risutato As Decimal, ByVal CreaNota As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            InserisciRisultatoSuddiviso = InserisciRisultatoSuddiviso(DBData, ChiavePremio, ClienteFatt, ClienteSped, Associazione, Consorzio, Agente, Capozona, Negozio, AreaManager, Importo, Risutato, CreaNota)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function InserisciRisultatoSuddiviso(ByRef DBData As OdbcConnection, ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal ClienteSped As String, ByVal Associazione As String, ByVal Consorzio As String, ByVal Agente As String, ByVal Capozona As String, ByVal Negozio As String, ByVal AreaManager As String, ByVal Importo As Decimal, ByVal Risutato As Decimal, ByVal CreaNota As Boolean) As Boolean
        Try
            InserisciRisultatoSuddiviso = InserisciRisultatoSuddiviso(DBData, Nothing, ChiavePremio, ClienteFatt, ClienteSped, Associazione, Consorzio, Agente, Capozona, Negozio, AreaManager, Importo, Risutato, CreaNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one split-result row for a prize, carrying the billing and shipping customers, the
    ''' sales-network codes, the amount, the result and the credit-note flag. Returns True only when
    ''' exactly one row is written.
    ''' </summary>
    Public Function InserisciRisultatoSuddiviso(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal ClienteSped As String, ByVal Associazione As String, ByVal Consorzio As String, ByVal Agente As String, ByVal Capozona As String, ByVal Negozio As String, ByVal AreaManager As String, ByVal Importo As Decimal, ByVal Risutato As Decimal, ByVal CreaNota As Boolean) As Boolean
        Try
            Dim SQLText As String
            Dim Comando As OdbcCommand = Nothing
            SQLText = "INSERT INTO dt_premi_res_sudd (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, DITTA, CHIAVE, CHIAVEPREMIO, CLIEFATT, CLIESPED, ASSOCIAZIONE, CONSORZIO, AGENTE, CAPOZONA, NEGOZIO, AREAMANAGER, IMPORTO, RISULTATO, CREANOTA, CHIAVEFATTURA) VALUES"
            SQLText += "(0,'','',CURRENT_TIMESTAMP,?,?,'',?,"
            ' New CHIAVE is the highest CHIAVE in dt_premi_res_sudd plus one, or 1 when the table
            ' is empty.
            SQLText += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_premi_res_sudd AS NEWK),"
            SQLText += CStr(ChiavePremio) & ","
            ' Each code is passed through Utility.ValidateString and wrapped in single quotes as a
            ' string literal.
            SQLText += "'" & Utility.ValidateString(ClienteFatt, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(ClienteSped, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(Associazione, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(Consorzio, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(Negozio, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += "'" & Utility.ValidateString(AreaManager, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLText += Math.Round(Importo, 6).ToString.Replace(",", ".") & ","
            SQLText += Math.Round(Risutato, 6).ToString.Replace(",", ".") & ","
            ' CreaNota is stored as the integer returned by Utility.Convert_BooleanToInt.
            SQLText += CStr(Utility.Convert_BooleanToInt(CreaNota)) & ","
            ' CHIAVEFATTURA starts at 0 and keeps that value until
            ' AggiornaFatturaCollegataRisultato writes an invoice key.
            SQLText += "0"
            SQLText += ")"
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLText, DBData)
            Else
                Comando = New OdbcCommand(SQLText, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO dt_premi_res_sudd")
            InserisciRisultatoSuddiviso = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: opens its own connection, updates without a transaction, then
    ''' closes.
    ''' </summary>
    Public Function ModificaCreaNotaPremioSuddiviso(ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal CreaNota As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ModificaCreaNotaPremioSuddiviso = ModificaCreaNotaPremioSuddiviso(DBData, ChiavePremio, ClienteFatt, CreaNota)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function ModificaCreaNotaPremioSuddiviso(ByRef DBData As OdbcConnection, ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal CreaNota As Boolean) As Boolean
        Try
            ModificaCreaNotaPremioSuddiviso = ModificaCreaNotaPremioSuddiviso(DBData, Nothing, ChiavePremio, ClienteFatt, CreaNota)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets CREANOTA on every active row of one prize and billing customer in the current company.
    ''' Several rows may change at once. Zero changed rows counts as failure, so the result is
    ''' logged and returned as False.
    ''' </summary>
    Public Function ModificaCreaNotaPremioSuddiviso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer, ByVal ClienteFatt As String, ByVal CreaNota As Boolean) As Boolean
        Try
            Dim SQLText As String
            Dim Comando As OdbcCommand = Nothing

            ' The flag is written as the integer from Utility.Convert_BooleanToInt. ChiavePremio
            ' and the customer code are appended as literals, so the only bound parameter is
            ' DITTA.
            SQLText = "UPDATE dt_premi_res_sudd SET CREANOTA = " & CStr(Utility.Convert_BooleanToInt(CreaNota))
            SQLText += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            SQLText += " AND CHIAVEPREMIO = " & CStr(ChiavePremio)
            SQLText += " AND CLIEFATT = '" & Utility.ValidateString(ClienteFatt, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLText, DBData)
            Else
                Comando = New OdbcCommand(SQLText, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The check is <= 0, not <> 1, because one customer may own more than one matching
            ' row.
            If Comando.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaCreaNotaPremioSuddiviso_" & CStr(ChiavePremio))

            ModificaCreaNotaPremioSuddiviso = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links an invoice to the split results of one prize and billing customer inside a transaction
    ''' it owns. It opens the connection, begins the transaction, delegates, and commits; on any
    ''' failure it rolls back and returns False.
    ''' </summary>
    Public Function AggiornaFatturaCollegataRisultato(ByVal ChiavePremio As Integer, ByVal ClienteFatturazione As String, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload reports failure with False instead of throwing, so that False is
            ' turned into an exception to reach the rollback path.
            If AggiornaFatturaCollegataRisultato(DBData, DBDataTran, ChiavePremio, ClienteFatturazione, ChiaveFattura) = False Then Throw New Exception("er_AggiornaFatturaCollegataRisultato " & CStr(ChiavePremio) & " " & ClienteFatturazione & " " & CStr(ChiaveFattura))
            DBDataTran.Commit()
            DBData.Close()
            AggiornaFatturaCollegataRisultato = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so Rollback runs
            ' only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            AggiornaFatturaCollegataRisultato = False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes ChiaveFattura into CHIAVEFATTURA through Utility.SetFlag, filtering on prize key and
    ''' quoted billing customer. A negative SetFlag return counts as failure. The transaction
    ''' belongs to the caller, who must commit or roll back.
    ''' </summary>
    Public Function AggiornaFatturaCollegataRisultato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiavePremio As Integer, ByVal ClienteFatturazione As String, ByVal ChiaveFattura As Integer) As Boolean
        Try
            Dim Filtri As Specialized.StringCollection = New Specialized.StringCollection
            Filtri.Add("CHIAVEPREMIO=" & CStr(ChiavePremio))
            Filtri.Add("CLIEFATT='" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "dt_premi_res_sudd", ChiaveFattura, "CHIAVEFATTURA", Filtri) < 0 Then Throw New Exception("er_AggiornaFatturaCollegataRisultato " & CStr(ChiavePremio) & " " & ClienteFatturazione & " " & CStr(ChiaveFattura))
            AggiornaFatturaCollegataRisultato = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaFatturaCollegataRisultato = False
        End Try
    End Function

    ''' <summary>
    ''' Clears the invoice link for ChiaveFattura inside its own transaction, using the same begin,
    ''' commit and rollback pattern as AggiornaFatturaCollegataRisultato. The work is done by the
    ''' overload that takes a connection and a transaction.
    ''' </summary>
    Public Function ScollegaFatturaRisultato(ByVal ChiaveFattura As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False from the inner call is raised as an exception so the catch block rolls the
            ' transaction back.
            If ScollegaFatturaRisultato(DBData, DBDataTran, ChiaveFattura) = False Then Throw New Exception("er_ScollegaFatturaRisultato " & CStr(ChiaveFattura))
            DBDataTran.Commit()
            DBData.Close()
            ScollegaFatturaRisultato = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only when BeginTransaction succeeded and DBDataTran was set.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ScollegaFatturaRisultato = False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
#End Region

End Class
