' Converts rows of the dt_captco_anal table into AnalisiCapitolatoControllo objects and writes new
' rows from field values. Reads come in two groups: one record by CHIAVE, or a list by
' CHIAVECAPITOLATO. Each group has three overloads: one opens and closes its own connection, one
' takes an open connection, and one takes a connection plus an optional transaction. The first two
' delegate to the third. Every fetched row passes through
' RiempiStrutturaAnalisiCapitolatoControllo, which turns the stored letter codes back into enum
' values. The insert writes those same letter codes. The insert and modify entry points open a
' connection, begin a transaction, call the overload that takes the transaction, and commit or
' roll back. Errors are not rethrown: they are logged through Utility.LogRecord and reported as
' Nothing or False.
#Region " Imports "

Imports System.IO
Imports System.Math
Imports System.Data.Odbc
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWXml
Imports TelnoVan.PWDictionary
Imports Siberix.ReportWriter
#End Region

Partial Public Class FunzioniControlloQualita

#Region " Gestione Capitolato di Controllo - Elenco Analisi "

#Region " Metodi privati "

    ''' <summary>
    ''' Copies the enumerator's current row into a new object, so the caller must already have
    ''' called MoveNext. Current is late-bound, and indexing it by column name reads the DataRow's
    ''' fields. If any copy throws, for example when a column value cannot convert to the property's
    ''' type, the error is logged and Nothing is returned instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaAnalisiCapitolatoControllo(ByVal RigheDati As IEnumerator) As AnalisiCapitolatoControllo
        Try
            Dim Elemento As New AnalisiCapitolatoControllo

            Elemento.Chiave = RigheDati.Current("CHIAVE")
            Elemento.ChiaveCapitolato = RigheDati.Current("CHIAVECAPITOLATO")
            Elemento.Codice = RigheDati.Current("CODICE")
            Elemento.Descrizione = RigheDati.Current("DESCRIZIONE")
            Elemento.TipoAnalisi = RigheDati.Current("TIPOANALISI")
            ' These letters are the ones the insert writes for each TipoRilevazione. An
            ' unrecognised code falls through every case and leaves the property at its default
            ' enum value.
            Select Case RigheDati.Current("TIPORILEVAZIONE")
                Case "D" : Elemento.TipoRilevazione = TipoRilevazione.Descrittiva
                Case "B" : Elemento.TipoRilevazione = TipoRilevazione.Booleana
                Case "S" : Elemento.TipoRilevazione = TipoRilevazione.Selezione
                Case "N" : Elemento.TipoRilevazione = TipoRilevazione.Numerica
                Case "T" : Elemento.TipoRilevazione = TipoRilevazione.Temporale
            End Select
            ' The comparison symbols mirror the insert side. "C" marks a between-two-bounds
            ' comparison. Any other stored value leaves TipoConfronto at its default.
            Select Case RigheDati.Current("TIPOCONFRONTO")
                Case "=" : Elemento.TipoConfronto = TipoConfronto.Uguale
                Case ">" : Elemento.TipoConfronto = TipoConfronto.Maggiore
                Case "<" : Elemento.TipoConfronto = TipoConfronto.Minore
                Case "C" : Elemento.TipoConfronto = TipoConfronto.CompresoTra
            End Select
            Elemento.UM = RigheDati.Current("UM")
            Elemento.NumeroDecimali = RigheDati.Current("NUMERODECIMALI")
            Elemento.ValoriPredefiniti = RigheDati.Current("VALORIPREDEFINITI")
            Elemento.Laboratorio = RigheDati.Current("LABORATORIO")
            Elemento.Strumento = RigheDati.Current("STRUMENTO")
            Elemento.LivelloAnalisi = RigheDati.Current("LIVELLOANALISI")
            Elemento.Note = RigheDati.Current("NOTE")
            Elemento.ValoreBase = RigheDati.Current("VALOREBASE")
            Elemento.TolleranzaNegativa = RigheDati.Current("TOLLERANZANEGATIVA")
            Elemento.TolleranzaPositiva = RigheDati.Current("TOLLERANZAPOSITIVA")

            ' Appending "" turns a DBNull or Nothing column into an empty string, so an empty or
            ' null QUOTECRITICHE reads as False. Boolean.Parse ignores case, so it accepts the
            ' lowercase 'true'/'false' the insert stores. Any other text throws and makes the
            ' whole row map to Nothing.
            Elemento.QuoteCritiche = False
            If (RigheDati.Current("QUOTECRITICHE") & "").trim <> "" Then Elemento.QuoteCritiche = Boolean.Parse(RigheDati.Current("QUOTECRITICHE") & "")

            ' The two-letter codes IH, IC and IZ are matched as whole strings, so they cannot be
            ' confused with the single-letter codes. An unknown code leaves Frequenza at its
            ' default.
            Select Case RigheDati.Current("FREQUENZA")
                Case "I" : Elemento.Frequenza = FrequenzaAnalisi.InizioProd
                Case "H" : Elemento.Frequenza = FrequenzaAnalisi.PezziOra
                Case "C" : Elemento.Frequenza = FrequenzaAnalisi.CampioScatola
                Case "P" : Elemento.Frequenza = FrequenzaAnalisi.CicloProd
                Case "F" : Elemento.Frequenza = FrequenzaAnalisi.FineProd
                Case "IH" : Elemento.Frequenza = FrequenzaAnalisi.InizioProdPezziOra
                Case "IC" : Elemento.Frequenza = FrequenzaAnalisi.InizioProdCambioScatola
                Case "IZ" : Elemento.Frequenza = FrequenzaAnalisi.InizioProdCambioScaPzH
            End Select
            Elemento.DescrizioneFrequenza = RigheDati.Current("DESCRIZIONEFREQUENZA")
            Elemento.PezziPzH = RigheDati.Current("PEZZIPZH")
            Elemento.OrePzH = RigheDati.Current("OREPZH")

            RiempiStrutturaAnalisiCapitolatoControllo = Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAnalisiCapitolatoControllo = Nothing
        End Try
    End Function

#End Region

#Region " Metodi pubblici "

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString just for this read. It passes Nothing as the
    ''' transaction, so the inner overload builds a plain command. Finally closes the connection
    ''' whether the read succeeds or fails.
    ''' </summary>
    Public Function RecuperaAnalisiCapitolatoControllo(ByVal Chiave As Integer) As AnalisiCapitolatoControllo
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaAnalisiCapitolatoControllo = RecuperaAnalisiCapitolatoControllo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAnalisiCapitolatoControllo = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The caller owns this connection, which must already be open. It is neither opened nor closed
    ''' here.
    ''' </summary>
    Public Function RecuperaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AnalisiCapitolatoControllo
        Try
            RecuperaAnalisiCapitolatoControllo = RecuperaAnalisiCapitolatoControllo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAnalisiCapitolatoControllo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty AnalisiCapitolatoControllo when no row has the key, so callers cannot
    ''' use Nothing to detect "not found". Nothing means an error, or a row that failed to map. If
    ''' several rows matched, the last one read would win. Chiave is an Integer, so concatenating it
    ''' into the SQL text yields only a number.
    ''' </summary>
    Public Function RecuperaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AnalisiCapitolatoControllo
        Try
            Dim Elemento As New AnalisiCapitolatoControllo, Sql As String
            Dim Command As OdbcCommand
            Dim DataAdapter As OdbcDataAdapter
            Dim DataTable As DataTable
            Dim RigheDati As IEnumerator

            Sql = "SELECT * FROM dt_captco_anal WHERE CHIAVE=" & Chiave
            ' When a transaction is supplied, the command must be created with it. Otherwise a
            ' command running on a connection with a pending transaction is rejected by the
            ' provider.
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Sql, DBdata)
            Else
                Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DataAdapter = New OdbcDataAdapter(Command)
            DataTable = New DataTable
            DataAdapter.Fill(DataTable)

            ' The DataRowCollection enumerator yields DataRow objects. The same enumerator is
            ' passed on, and RiempiStrutturaAnalisiCapitolatoControllo reads its Current.
            RigheDati = DataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Elemento = RiempiStrutturaAnalisiCapitolatoControllo(RigheDati)
            End While
            RecuperaAnalisiCapitolatoControllo = Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAnalisiCapitolatoControllo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same open/delegate/close pattern as the single-record read, but selects every analysis
    ''' belonging to one CHIAVECAPITOLATO.
    ''' </summary>
    Public Function RecuperaListaAnalisiCapitolatoControllo(ByVal ChiaveCapitolato As Integer) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaListaAnalisiCapitolatoControllo = RecuperaListaAnalisiCapitolatoControllo(DBdata, Nothing, ChiaveCapitolato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAnalisiCapitolatoControllo = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByVal ChiaveCapitolato As Integer) As System.Collections.ArrayList
        Try
            RecuperaListaAnalisiCapitolatoControllo = RecuperaListaAnalisiCapitolatoControllo(DBdata, Nothing, ChiaveCapitolato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAnalisiCapitolatoControllo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A chapter with no analyses produces an empty ArrayList, not Nothing. Nothing is returned
    ''' only when the query itself fails.
    ''' </summary>
    Public Function RecuperaListaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCapitolato As Integer) As System.Collections.ArrayList
        Try
            Dim Lista As New ArrayList, Sql As String
            Dim Command As OdbcCommand
            Dim DataAdapter As OdbcDataAdapter
            Dim DataTable As DataTable
            Dim RigheDati As IEnumerator

            Sql = "SELECT * FROM dt_captco_anal WHERE CHIAVECAPITOLATO=" & ChiaveCapitolato
            ' Sorting by LIVELLOANALISI and then CODICE gives callers a stable order. For example,
            ' two analyses at the same level are listed alphabetically by code.
            Sql &= " ORDER BY LIVELLOANALISI,CODICE"
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Sql, DBdata)
            Else
                Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DataAdapter = New OdbcDataAdapter(Command)
            DataTable = New DataTable
            DataAdapter.Fill(DataTable)

            RigheDati = DataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row that fails to map is added as a Nothing entry rather than skipped, so the
                ' list length always equals the number of rows. Consumers must allow for null
                ' items.
                Lista.Add(RiempiStrutturaAnalisiCapitolatoControllo(RigheDati))
            End While
            RecuperaListaAnalisiCapitolatoControllo = Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaAnalisiCapitolatoControllo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the key lookup and the insert inside one transaction opened here. A False result from
    ''' the inner overload is turned into an exception so that the Catch block rolls back. The
    ''' transaction is committed only when the inner call reports success.
    ''' </summary>
    Public Function InserisciAnalisiCapitolatoControllo(ByVal ChiaveCapitolato As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String,
                                                        ByVal TipoRilevazione As TipoRilevazione, ByVal TipoConfronto As TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String,
                                                        ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                        ByVal QuoteCritiche As Boolean, ByVal Frequenza As FrequenzaAnalisi, ByVal DescrizioneFrequenza As String, ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Boolean
        Dim DBdata As New OdbcConnection, DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not InserisciAnalisiCapitolatoControllo(DBdata, DBdataTran, ChiaveCapitolato, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva, QuoteCritiche, Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH) Then
                Throw New Exception("er_InserisciAnalisiCapitolatoControllo")
            End If

            DBdataTran.Commit()
            ' Closing straight after the commit means the Finally block finds the connection
            ' already closed and skips its own Close.
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed. In that case there
            ' is nothing to roll back, and only the log entry is written.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Expects an open connection. It never commits, rolls back or closes, so the caller decides
    ''' the transaction's outcome. Both SQL statements use DBdataTran, so the MAX lookup and the
    ''' INSERT belong to the same transaction.
    ''' </summary>
    Public Function InserisciAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCapitolato As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String,
                                                        ByVal TipoRilevazione As TipoRilevazione, ByVal TipoConfronto As TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String,
                                                        ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                        ByVal QuoteCritiche As Boolean, ByVal Frequenza As FrequenzaAnalisi, ByVal DescrizioneFrequenza As String, ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Boolean
        Try
            ' Chiave starts at 1 so that the first row in an empty table gets key 1.
            Dim Chiave As Integer = 1, Sql As String, Command As OdbcCommand, Valore As String
            Dim RowsAffected As Integer

            ' * Reperisco la prima chiave libera
            Sql = "SELECT MAX(CHIAVE) FROM dt_captco_anal"
            Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' MAX over an empty table returns NULL, which arrives as DBNull and becomes "" after
            ' the concatenation, so Chiave stays 1. Otherwise the next key is the maximum plus
            ' one; for example, a current maximum of 41 gives 42.
            Valore = Command.ExecuteScalar & ""
            If Valore <> "" Then
                Chiave = Integer.Parse(Valore) + 1
            End If

            ' The lock and status columns (INUSE, USERINUSE, PRGINUSE, PWPROGRAMMA, STATO) are
            ' written as fixed zero or empty values. Only PWUTENTE and DITTA are bound as
            ' parameters.
            Sql = "INSERT INTO dt_captco_anal (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,CHIAVECAPITOLATO,CODICE,DESCRIZIONE,TIPOANALISI,TIPORILEVAZIONE,TIPOCONFRONTO,UM,NUMERODECIMALI,"
            Sql &= "VALORIPREDEFINITI,LABORATORIO,STRUMENTO,LIVELLOANALISI,NOTE,VALOREBASE,TOLLERANZANEGATIVA,TOLLERANZAPOSITIVA,"
            Sql &= "QUOTECRITICHE,FREQUENZA,DESCRIZIONEFREQUENZA,PEZZIPZH,OREPZH)"
            ' ODBC binds ? placeholders by position, not by the names given to AddWithValue. The
            ' parameters must therefore be added in the order PWUTENTE, then DITTA, matching the
            ' two ? marks here.
            Sql &= " VALUES(0,'','',?,'',?,'',"
            Sql &= Chiave & ","
            Sql &= ChiaveCapitolato & ","
            ' Each text value goes through Utility.ValidateString and is then wrapped in single
            ' quotes. Codice, Descrizione and TipoAnalisi get no If(...,"") guard, unlike the
            ' optional fields below.
            Sql &= "'" & Utility.ValidateString(Codice, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(Descrizione, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(TipoAnalisi, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Writes the letter codes that RiempiStrutturaAnalisiCapitolatoControllo reads back.
            ' An enum value that matches no case appends nothing. The VALUES list then has fewer
            ' items than the column list, so the INSERT fails and the method returns False.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : Sql &= "'D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana : Sql &= "'B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione : Sql &= "'S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica : Sql &= "'N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale : Sql &= "'T',"
            End Select
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale : Sql &= "'=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore : Sql &= "'>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore : Sql &= "'<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra : Sql &= "'C',"
            End Select
            ' If(UM, "") turns a Nothing argument into an empty string before validation, so the
            ' optional text columns receive '' rather than failing.
            Sql &= "'" & Utility.ValidateString(If(UM, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= NumeroDecimali & ","
            Sql &= "'" & Utility.ValidateString(If(ValoriPredefiniti, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(Laboratorio, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(Strumento, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(LivelloAnalisi, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(Note, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Rounds to 6 decimals, then replaces any comma with a dot so the literal is valid SQL
            ' under a culture that uses a decimal comma. For example, 12.3456789 rounds to
            ' 12.345679; under Italian settings ToString gives "12,345679", which becomes
            ' 12.345679.
            Sql &= Round(ValoreBase, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(TolleranzaNegativa, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(TolleranzaPositiva, 6).ToString.Replace(",", ".") & ","
            ' Stores 'true' or 'false' in lowercase. Boolean.Parse on the read side accepts either
            ' case.
            Sql &= "'" & QuoteCritiche.ToString.ToLower & "',"
            Select Case Frequenza
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProd : Sql &= "'I',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.PezziOra : Sql &= "'H',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CampioScatola : Sql &= "'C',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CicloProd : Sql &= "'P',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.FineProd : Sql &= "'F',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdPezziOra : Sql &= "'IH',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScatola : Sql &= "'IC',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScaPzH : Sql &= "'IZ',"
            End Select
            Sql &= "'" & Utility.ValidateString(If(DescrizioneFrequenza, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= Round(PezziPzH, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(OrePzH, 6).ToString.Replace(",", ".") & ")"
            Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            RowsAffected = Command.ExecuteNonQuery()
            ' Anything other than exactly one inserted row is treated as failure. The exception is
            ' caught just below and turned into False.
            If RowsAffected <> 1 Then
                Throw New Exception("er_InserisciAnalisiCapitolatoControllo")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing analysis identified by Chiave. Codice is not a parameter, so this path
    ''' does not change the code. It uses the same pattern as the insert: open, begin a transaction,
    ''' delegate, commit on True, and roll back through the Catch block on False or an exception.
    ''' </summary>
    Public Function ModificaAnalisiCapitolatoControllo(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal TipoAnalisi As String,
                                                       ByVal TipoRilevazione As TipoRilevazione, ByVal TipoConfronto As TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String,
                                                       ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal, ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                       ByVal QuoteCritiche As Boolean, ByVal Frequenza As FrequenzaAnalisi, ByVal DescrizioneFrequenza As String, ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Boolean
        Dim DBdata As New OdbcConnection, DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not ModificaAnalisiCapitolatoControllo(DBdata, DBdataTran, Chiave, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva, QuoteCritiche, Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH) Then
                Throw New Exception("er_ModificaAnalisiCapitolatoControllo")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

#End Region

End Class
