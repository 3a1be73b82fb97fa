' Reads and inserts quality-control lot analysis rows in table dt_lotti_co_ana over ODBC. A
' private mapper turns the current row of a DataTable enumerator into an
' AnalisiControlloQualitaLotti. It translates the stored one- or two-letter codes into
' TipoRilevazione, TipoConfronto and FrequenzaAnalisi values, and the insert writes the same codes
' back, so the mapper's Select Case blocks and the insert's must stay in step. Single-record, list
' and insert operations each have an overload that opens its own connection from
' Login.DBAziendaString, and that overload forwards to a version taking the caller's connection
' and optional transaction. Errors are logged with Login.Utente and returned as Nothing or -1
' rather than thrown.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Reads the row at the enumerator's current position, so the caller must already have had
    ''' MoveNext return True. Any exception from reading a column or converting its value is logged
    ''' and turns the whole record into Nothing. List and hashtable callers can therefore hold
    ''' Nothing entries.
    ''' </summary>
    Private Function RiempiStrutturaAnalisiControlloQualitaLotti(ByVal RigheDati As IEnumerator) As AnalisiControlloQualitaLotti
        Try
            Dim AnalisiControlloQualitaLotti As New AnalisiControlloQualitaLotti
            AnalisiControlloQualitaLotti.Chiave = RigheDati.Current("CHIAVE")
            AnalisiControlloQualitaLotti.ChiaveControlloQualita = RigheDati.Current("CHIAVECONTROLLOQUALITA")
            AnalisiControlloQualitaLotti.ChiaveAnalisiCapitolato = RigheDati.Current("CHIAVEANALISICAPITOLATO")
            AnalisiControlloQualitaLotti.ChiaveCapitolato = RigheDati.Current("CHIAVECAPITOLATO")
            AnalisiControlloQualitaLotti.Codice = RigheDati.Current("CODICE")
            AnalisiControlloQualitaLotti.Descrizione = RigheDati.Current("DESCRIZIONE")
            AnalisiControlloQualitaLotti.TipoAnalisi = RigheDati.Current("TIPOANALISI")
            ' An unlisted code matches no Case and leaves TipoRilevazione at whatever value a new
            ' AnalisiControlloQualitaLotti starts with. The same holds for TipoConfronto and
            ' Frequenza below.
            Select Case RigheDati.Current("TIPORILEVAZIONE")
                Case "D" : AnalisiControlloQualitaLotti.TipoRilevazione = TipoRilevazione.Descrittiva
                Case "B" : AnalisiControlloQualitaLotti.TipoRilevazione = TipoRilevazione.Booleana
                Case "S" : AnalisiControlloQualitaLotti.TipoRilevazione = TipoRilevazione.Selezione
                Case "N" : AnalisiControlloQualitaLotti.TipoRilevazione = TipoRilevazione.Numerica
                Case "T" : AnalisiControlloQualitaLotti.TipoRilevazione = TipoRilevazione.Temporale
            End Select
            Select Case RigheDati.Current("TIPOCONFRONTO")
                Case "=" : AnalisiControlloQualitaLotti.TipoConfronto = TipoConfronto.Uguale
                Case ">" : AnalisiControlloQualitaLotti.TipoConfronto = TipoConfronto.Maggiore
                Case "<" : AnalisiControlloQualitaLotti.TipoConfronto = TipoConfronto.Minore
                Case "C" : AnalisiControlloQualitaLotti.TipoConfronto = TipoConfronto.CompresoTra
            End Select
            AnalisiControlloQualitaLotti.UM = RigheDati.Current("UM")
            AnalisiControlloQualitaLotti.NumeroDecimali = RigheDati.Current("NUMERODECIMALI")
            AnalisiControlloQualitaLotti.ValoriPredefiniti = RigheDati.Current("VALORIPREDEFINITI")
            AnalisiControlloQualitaLotti.Laboratorio = RigheDati.Current("LABORATORIO")
            AnalisiControlloQualitaLotti.Strumento = RigheDati.Current("STRUMENTO")
            AnalisiControlloQualitaLotti.LivelloAnalisi = RigheDati.Current("LIVELLOANALISI")
            AnalisiControlloQualitaLotti.Note = RigheDati.Current("NOTE")
            AnalisiControlloQualitaLotti.ValoreBase = RigheDati.Current("VALOREBASE")
            AnalisiControlloQualitaLotti.TolleranzaNegativa = RigheDati.Current("TOLLERANZANEGATIVA")
            AnalisiControlloQualitaLotti.TolleranzaPositiva = RigheDati.Current("TOLLERANZAPOSITIVA")
            AnalisiControlloQualitaLotti.QuoteCritiche = False
            ' Appending "" turns the column value into text, so a blank column leaves
            ' QuoteCritiche False. Boolean.Parse accepts "true" or "false" in any letter case,
            ' which matches the lowercase text the insert writes. Any other text throws, and the
            ' mapper then returns Nothing.
            If (RigheDati.Current("QUOTECRITICHE") & "").trim() <> "" Then
                AnalisiControlloQualitaLotti.QuoteCritiche = Boolean.Parse(RigheDati.Current("QUOTECRITICHE") & "")
            End If
            ' The whole string is compared, so "IH", "IC" and "IZ" never fall into the "I" case.
            Select Case RigheDati.Current("FREQUENZA")
                Case "I" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.InizioProd
                Case "H" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.PezziOra
                Case "C" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.CampioScatola
                Case "P" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.CicloProd
                Case "F" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.FineProd
                Case "IH" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.InizioProdPezziOra
                Case "IC" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.InizioProdCambioScatola
                Case "IZ" : AnalisiControlloQualitaLotti.Frequenza = FrequenzaAnalisi.InizioProdCambioScaPzH
            End Select
            AnalisiControlloQualitaLotti.DescrizioneFrequenza = RigheDati.Current("DESCRIZIONEFREQUENZA")
            AnalisiControlloQualitaLotti.PezziPzH = RigheDati.Current("PEZZIPZH")
            AnalisiControlloQualitaLotti.OrePzH = RigheDati.Current("OREPZH")
            Return (AnalisiControlloQualitaLotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the length of a single read and passes no transaction. Finally
    ''' closes the connection whether the read succeeded or failed. State Open converts to True, and
    ''' Closed (0) converts to False.
    ''' </summary>
    Public Function RecuperaAnalisiControlloQualitaLotti(ByVal Chiave As Int32) As AnalisiControlloQualitaLotti
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return (RecuperaAnalisiControlloQualitaLotti(DBData, Nothing, Chiave))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection. The connection is left open, and closing
    ''' it stays the caller's job.
    ''' </summary>
    Public Function RecuperaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByVal Chiave As Int32) As AnalisiControlloQualitaLotti
        Try
            Return (RecuperaAnalisiControlloQualitaLotti(DBdata, Nothing, Chiave))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chiave is an Int32, so concatenating it into the SQL can only add digits. When no row
    ''' matches, the loop never runs and the result is the empty object created here, not Nothing.
    ''' Nothing means a failure, either here or in the mapper. If several rows matched, the last one
    ''' read would be returned.
    ''' </summary>
    Public Function RecuperaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Int32) As AnalisiControlloQualitaLotti
        Try
            Dim AnalisiControlloQualitaLotti As New AnalisiControlloQualitaLotti
            Dim SQLString As String = "SELECT * FROM dt_lotti_co_ana WHERE CHIAVE=" & Chiave
            Dim Command As OdbcCommand = Nothing
            ' A supplied transaction is attached to the command so the read runs inside the
            ' caller's transaction. This lets it see rows the caller has inserted but not yet
            ' committed.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata)
            Else
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DataAdapter As New OdbcDataAdapter(Command)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim DataRows As IEnumerator = DataTable.Rows.GetEnumerator()
            While (DataRows.MoveNext())
                AnalisiControlloQualitaLotti = RiempiStrutturaAnalisiControlloQualitaLotti(DataRows)
            End While
            Return (AnalisiControlloQualitaLotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around one list read, and passes no transaction.
    ''' </summary>
    Public Function RecuperaListaAnalisiControlloQualitaLotti(ByVal ChiaveControlloQualita As Int32) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return (RecuperaListaAnalisiControlloQualitaLotti(DBData, Nothing, ChiaveControlloQualita))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByVal ChiaveControlloQualita As Int32) As ArrayList
        Try
            Return (RecuperaListaAnalisiControlloQualitaLotti(DBdata, Nothing, ChiaveControlloQualita))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the analyses of one quality-control record, sorted by TIPOANALISI, then
    ''' LIVELLOANALISI, then CODICE. No matching rows gives an empty list. Nothing means the query
    ''' failed. A row the mapper could not read is added as a Nothing entry rather than skipped.
    ''' </summary>
    Public Function RecuperaListaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveControlloQualita As Int32) As ArrayList
        Try
            Dim ListaAnalisiControlloQualitaLotti As New ArrayList
            Dim SQLString As String = "SELECT * FROM dt_lotti_co_ana WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControlloQualita
            SQLString += " ORDER BY TIPOANALISI,LIVELLOANALISI,CODICE"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata)
            Else
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DataAdapter As New OdbcDataAdapter(Command)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim DataRows As IEnumerator = DataTable.Rows.GetEnumerator()
            While (DataRows.MoveNext())
                ListaAnalisiControlloQualitaLotti.Add(RiempiStrutturaAnalisiControlloQualitaLotti(DataRows))
            End While
            Return (ListaAnalisiControlloQualitaLotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keys each record by the raw CHIAVE column value as the driver returns it, so lookups must
    ''' use a key of that same boxed type. A repeated CHIAVE would make Hashtable.Add throw, and the
    ''' whole result would then be Nothing. The ORDER BY does not survive, because a Hashtable does
    ''' not keep insertion order.
    ''' </summary>
    Public Function RecuperaHashAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveControlloQualita As Int32) As Hashtable
        Try
            Dim HashAnalisiControlloQualitaLotti As New Hashtable
            Dim SQLString As String = "SELECT * FROM dt_lotti_co_ana WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControlloQualita
            SQLString += " ORDER BY TIPOANALISI,LIVELLOANALISI,CODICE"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(SQLString, DBdata)
            Else
                Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DataAdapter As New OdbcDataAdapter(Command)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim DataRows As IEnumerator = DataTable.Rows.GetEnumerator()
            While (DataRows.MoveNext())
                HashAnalisiControlloQualitaLotti.Add(DataRows.Current("CHIAVE"), RiempiStrutturaAnalisiControlloQualitaLotti(DataRows))
            End While
            Return (HashAnalisiControlloQualitaLotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own transaction and commits only when the inner insert reports a
    ''' positive key. The inner overload returns -1 instead of throwing, so the check below turns
    ''' that -1 into an exception. This sends control to the rollback, and the method returns -1.
    ''' </summary>
    Public Function InserisciAnalisiControlloQualitaLotti(ByVal ChiaveControlloQualita As Int32, ByVal ChiaveAnalisiCapitolato As Int32,
                                                ByVal ChiaveCapitolato As Int32, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String,
                                                ByVal TipoRilevazione As TipoRilevazione, ByVal TipoConfronto As TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Int32,
                                                ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String,
                                                ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                ByVal QuoteCritiche As Boolean, ByVal Frequenza As FrequenzaAnalisi, ByVal DescrizioneFrequenza As String,
                                                ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Int32
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Chiave As Int32 = InserisciAnalisiControlloQualitaLotti(DBData, DBDataTran, ChiaveControlloQualita, ChiaveAnalisiCapitolato, ChiaveCapitolato,
                                                                    Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali,
                                                                    ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva,
                                                                    QuoteCritiche, Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH)
            If Chiave <= 0 Then Throw New Exception("er_InserisciAnalisiControlloQualitaLotti")
            DBDataTran.Commit()
            DBData.Close()
            Return (Chiave)
        Catch ex As Exception
            ' DBDataTran is still Nothing if the failure came before BeginTransaction, such as a
            ' failed Open, so there is nothing to roll back in that case.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT by mixing values written directly into the SQL (integers, decimals and
    ''' codes) with positional ? markers for text. ODBC binds markers by position, so each
    ''' Parametri.Add must follow the same order as its ? in the SQL. The row gets INUSE 0 and empty
    ''' PRGINUSE, PWPROGRAMMA and STATO. USERINUSE holds the session id, PWUTENTE the user and DITTA
    ''' the company.
    ''' </summary>
    Public Function InserisciAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveControlloQualita As Int32,
                                                ByVal ChiaveAnalisiCapitolato As Int32, ByVal ChiaveCapitolato As Int32, ByVal Codice As String,
                                                ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As TipoRilevazione, ByVal TipoConfronto As TipoConfronto,
                                                ByVal UM As String, ByVal NumeroDecimali As Int32, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String,
                                                ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String,
                                                ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                ByVal QuoteCritiche As Boolean, ByVal Frequenza As FrequenzaAnalisi, ByVal DescrizioneFrequenza As String,
                                                ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Int32
        Try
            Dim Parametri As New List(Of String)
            Dim SQLString As String = "INSERT INTO dt_lotti_co_ana (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString += "CHIAVE,CHIAVECONTROLLOQUALITA,CHIAVEANALISICAPITOLATO,CHIAVECAPITOLATO,CODICE,DESCRIZIONE,TIPOANALISI,TIPORILEVAZIONE,"
            SQLString += "TIPOCONFRONTO,UM,NUMERODECIMALI,VALORIPREDEFINITI,LABORATORIO,STRUMENTO,LIVELLOANALISI,NOTE,VALOREBASE,TOLLERANZANEGATIVA,"
            SQLString += "TOLLERANZAPOSITIVA,QUOTECRITICHE,FREQUENZA,DESCRIZIONEFREQUENZA,PEZZIPZH,OREPZH)"
            SQLString += " VALUES(0,?,'',?,'',?,'',"
            Parametri.Add(Login.SessionID & "")
            Parametri.Add(Login.Utente & "")
            Parametri.Add(Login.Azienda & "")
            ' The new key is computed inside the INSERT as the current maximum plus one. COALESCE
            ' gives 1 when the table is empty and MAX returns NULL. The table is aliased NEWK for
            ' the subquery.
            SQLString += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_co_ana AS NEWK),"
            ' The integer keys are Int32, so they go into the SQL as plain digits without quotes.
            SQLString += ChiaveControlloQualita & ","
            SQLString += ChiaveAnalisiCapitolato & ","
            SQLString += ChiaveCapitolato & ","
            ' Text values pass through Utility.ValidateString before binding. From UM onward, a
            ' Nothing argument is first replaced by "".
            SQLString += "?," : Parametri.Add(Utility.ValidateString(Codice, MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(Descrizione, MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(TipoAnalisi, MatchType.SoloCaratteriAlfanumerici) & "")
            ' Enum values map to the same letters the mapper reads back. A value with no Case adds
            ' no column value and no comma, so the statement fails on execution and the method
            ' returns -1.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : SQLString += "'D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana : SQLString += "'B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione : SQLString += "'S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica : SQLString += "'N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale : SQLString += "'T',"
            End Select
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale : SQLString += "'=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore : SQLString += "'>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore : SQLString += "'<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra : SQLString += "'C',"
            End Select
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(UM, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += NumeroDecimali & ","
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(ValoriPredefiniti, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(Laboratorio, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(Strumento, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(LivelloAnalisi, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(Note, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            ' Decimals are rounded to six places, and a comma decimal separator is swapped for a
            ' dot so the SQL number is valid in any culture. For example, 12.3456789 under a
            ' comma-decimal culture becomes "12,345679" and is written as 12.345679.
            SQLString += Round(ValoreBase, 6).ToString.Replace(",", ".") & ","
            SQLString += Round(TolleranzaNegativa, 6).ToString.Replace(",", ".") & ","
            SQLString += Round(TolleranzaPositiva, 6).ToString.Replace(",", ".") & ","
            ' Writes 'true' or 'false' in lower case, which is the text the mapper's Boolean.Parse
            ' reads back.
            SQLString += "'" & QuoteCritiche.ToString.ToLower & "',"
            ' Frequency codes must match the mapper's list, including the two-letter ones. As with
            ' TipoRilevazione, an unmapped value breaks the column count.
            Select Case Frequenza
                Case FrequenzaAnalisi.InizioProd : SQLString += "'I',"
                Case FrequenzaAnalisi.PezziOra : SQLString += "'H',"
                Case FrequenzaAnalisi.CampioScatola : SQLString += "'C',"
                Case FrequenzaAnalisi.CicloProd : SQLString += "'P',"
                Case FrequenzaAnalisi.FineProd : SQLString += "'F',"
                Case FrequenzaAnalisi.InizioProdPezziOra : SQLString += "'IH',"
                Case FrequenzaAnalisi.InizioProdCambioScatola : SQLString += "'IC',"
                Case FrequenzaAnalisi.InizioProdCambioScaPzH : SQLString += "'IZ',"
            End Select
            SQLString += "?," : Parametri.Add(Utility.ValidateString(If(DescrizioneFrequenza, ""), MatchType.SoloCaratteriAlfanumerici) & "")
            SQLString += Round(PezziPzH, 6).ToString.Replace(",", ".") & ","
            SQLString += Round(OrePzH, 6).ToString.Replace(",", ".") & ")"

            ' The transaction is always passed here, so a caller that holds a transaction on this
            ' connection must supply it.
            Dim Command As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' The "?" name is only a label. Values are bound in list order to the markers in the
            ' SQL.
            For Each Parametro As String In Parametri
                Command.Parameters.AddWithValue("?", Parametro)
            Next
            ' Exactly one inserted row is expected. Any other count is treated as a failure and
            ' reported as -1.
            Dim Righe As Int32 = Command.ExecuteNonQuery
            If Righe <> 1 Then Throw New Exception("er_InserisciAnalisiCapitolatoControllo")
            'Recupera Chiave Inserita
            Dim Chiave As Int32 = 1
            ' Recovers the new key as the highest CHIAVE whose USERINUSE equals this session id,
            ' which the INSERT above wrote. The query runs in the same transaction, so it sees the
            ' uncommitted row. For example, if the session's earlier row has key 7 and this insert
            ' got 12, it returns 12. An empty or null result leaves Chiave at 1.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_lotti_co_ana WHERE USERINUSE=?"
            Command = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("?", Login.SessionID & "")
            Dim ChiaveRecuperata As String = Command.ExecuteScalar & ""
            If ChiaveRecuperata <> "" Then Chiave = Int32.Parse(ChiaveRecuperata)
            Return (Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        End Try
    End Function

End Class
