' Maintains the analysis rows of a specification in dt_captco_anal, fills drop-down lists for
' inspection plan, inspection level and AQL value, and computes AQL sampling limits. Public
' helpers that open their own connection from Login.DBAziendaString delegate to overloads that
' take an open connection and optional transaction. The overloads that take a transaction never
' commit or roll back; the caller owns it. Every failure is logged through Utility.LogRecord and
' reported as False or Nothing instead of being thrown. The AQL calculation maps lot quantity and
' inspection level to a code letter in an_coq_aql_let, then maps plan, letter and AQL to sample
' size and accept/reject numbers in an_coq_aql_lim.
Option Strict Off
Imports PWKernel
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web.UI.WebControls

Namespace Global.PWKernel
Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Rewrites every column of the one row whose CHIAVE equals Chiave, inside the caller's
    ''' transaction. It succeeds only when exactly one row is affected; a missing key (0 rows)
    ''' raises an exception that is logged and turned into False. The caller must still commit or
    ''' roll back.
    ''' </summary>
    Public Function ModificaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Descrizione As String,
                                                       ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione,
                                                       ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto,
                                                       ByVal UM As String, ByVal NumeroDecimali As Integer,
                                                       ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String,
                                                       ByVal LivelloAnalisi As String, ByVal Note As String, ByVal ValoreBase As Decimal,
                                                       ByVal TolleranzaNegativa As Decimal, ByVal TolleranzaPositiva As Decimal,
                                                       ByVal QuoteCritiche As Boolean,
                                                       ByVal Frequenza As FunzioniControlloQualita.FrequenzaAnalisi, ByVal DescrizioneFrequenza As String,
                                                       ByVal PezziPzH As Decimal, ByVal OrePzH As Decimal) As Boolean
        Try

            Dim strSQL As String
            Dim Cmd As OdbcCommand
            Dim NumRec As Integer

            ' The audit columns PWDATA, PWUTENTE and PWPROGRAMMA are refreshed on every update
            ' from the server clock and the current Login.
            strSQL = "UPDATE dt_captco_anal"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " TIPOANALISI='" & Utility.ValidateString(TipoAnalisi, TelnoVan.TelnoVan.MatchType.NullType) & "',"
            ' Each recognised enum value appends a one-letter code. An unmatched value appends
            ' nothing, so TIPORILEVAZIONE keeps its stored value. The statement stays valid
            ' because every SET clause but the last ends with its own comma.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva
                    strSQL &= " TIPORILEVAZIONE='D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana
                    strSQL &= " TIPORILEVAZIONE='B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione
                    strSQL &= " TIPORILEVAZIONE='S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica
                    strSQL &= " TIPORILEVAZIONE='N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale
                    strSQL &= " TIPORILEVAZIONE='T',"
                Case Else
            End Select
            ' This works like the block above, with 'C' standing for the between-range comparison.
            ' An unmatched value leaves TIPOCONFRONTO unchanged.
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale
                    strSQL &= " TIPOCONFRONTO='=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore
                    strSQL &= " TIPOCONFRONTO='>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore
                    strSQL &= " TIPOCONFRONTO='<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra
                    strSQL &= " TIPOCONFRONTO='C',"
                Case Else
            End Select
            ' From here on a Nothing argument becomes "" before validation, so the column receives
            ' an empty string rather than NULL. Descrizione and TipoAnalisi above are passed
            ' through without this substitution.
            strSQL &= " UM='" & Utility.ValidateString(IIf(UM Is Nothing, "", UM), TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " NUMERODECIMALI=" & NumeroDecimali & ","
            strSQL &= " VALORIPREDEFINITI='" & Utility.ValidateString(IIf(ValoriPredefiniti Is Nothing, "", ValoriPredefiniti),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " LABORATORIO='" & Utility.ValidateString(IIf(Laboratorio Is Nothing, "", Laboratorio),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " STRUMENTO='" & Utility.ValidateString(IIf(Strumento Is Nothing, "", Strumento),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " LIVELLOANALISI='" & Utility.ValidateString(IIf(LivelloAnalisi Is Nothing, "", LivelloAnalisi),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " NOTE='" & Utility.ValidateString(IIf(Note Is Nothing, "", Note),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            ' Decimal.ToString uses the current culture, so the comma is swapped for a dot to make
            ' a SQL numeric literal. For example, 12,3456789 under Italian culture becomes
            ' 12.345679 after rounding to 6 places.
            strSQL &= " VALOREBASE=" & Math.Round(ValoreBase, 6).ToString.Replace(",", ".") & ","
            strSQL &= " TOLLERANZANEGATIVA=" & Math.Round(TolleranzaNegativa, 6).ToString.Replace(",", ".") & ","
            strSQL &= " TOLLERANZAPOSITIVA=" & Math.Round(TolleranzaPositiva, 6).ToString.Replace(",", ".") & ","
            ' Boolean.ToString yields "True" or "False", so the column is stored as the text
            ' 'true' or 'false'.
            strSQL &= " QUOTECRITICHE='" & QuoteCritiche.ToString.ToLower & "',"
            ' Combined start-of-production frequencies use two-letter codes beginning with I.
            ' There is no Case Else, so an unlisted value leaves FREQUENZA unchanged.
            Select Case Frequenza
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProd
                    strSQL &= " FREQUENZA='I',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.PezziOra
                    strSQL &= " FREQUENZA='H',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CampioScatola
                    strSQL &= " FREQUENZA='C',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CicloProd
                    strSQL &= " FREQUENZA='P',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.FineProd
                    strSQL &= " FREQUENZA='F',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdPezziOra
                    strSQL &= " FREQUENZA='IH',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScatola
                    strSQL &= " FREQUENZA='IC',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScaPzH
                    strSQL &= " FREQUENZA='IZ',"
            End Select
            strSQL &= " DESCRIZIONEFREQUENZA='" & Utility.ValidateString(IIf(DescrizioneFrequenza Is Nothing, "", DescrizioneFrequenza),
                                        TelnoVan.TelnoVan.MatchType.NullType) & "',"
            strSQL &= " PEZZIPZH=" & Math.Round(PezziPzH, 6).ToString.Replace(",", ".") & ","
            ' This is the last SET clause, so it has no trailing comma. Any column added after it
            ' must put a comma on this line.
            strSQL &= " OREPZH=" & Math.Round(OrePzH, 6).ToString.Replace(",", ".")

            strSQL &= " WHERE CHIAVE=" & Chiave

            Cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            NumRec = Cmd.ExecuteNonQuery

            ' Requiring exactly one row catches both a key that no longer exists and a key that
            ' unexpectedly matches several rows.
            If NumRec <> 1 Then
                Throw New Exception("er_ModificaAnalisiCapitolatoControllo")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the single-row delete in its own connection and transaction and commits only when that
    ''' delete reports success. The Integer key is converted to the String parameter of the overload
    ''' implicitly, because Option Strict is Off.
    ''' </summary>
    Public Function EliminaAnalisiCapitolatoControllo(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaAnalisiCapitolatoControllo(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaAnalisiCapitolatoControllo")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so Rollback runs
            ' only when a transaction actually exists. Finally closes the connection whenever an
            ' exception skipped the Close above.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one row by CHIAVE within the caller's transaction. Non-numeric text makes Long.Parse
    ''' throw before any SQL runs, which is logged and returned as False.
    ''' </summary>
    Public Function EliminaAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal Chiave As String) As Boolean
        Try
            Dim parameters As New StringCollection

            Dim NumRec As Integer

            ' The parse-and-format round trip normalises the key, for example " +42 " becomes 42,
            ' so only a plain integer reaches the delete condition.
            parameters.Add("CHIAVE=" & Long.Parse(Chiave, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            NumRec = Utility.DeleteRecord(DBdata, DBdataTran, "dt_captco_anal", parameters, True)

            If NumRec <> 1 Then
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every analysis belonging to one specification (CHIAVECAPITOLATO). Unlike the single
    ''' delete, zero rows counts as success and only a negative count is treated as failure.
    ''' </summary>
    Public Function EliminaTutteAnalisiCapitolatoControllo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal Chiave As String) As Boolean
        Try
            Dim parameters As New StringCollection
            Dim NumRec As Integer

            parameters.Add("CHIAVECAPITOLATO=" & Long.Parse(Chiave, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
            NumRec = Utility.DeleteRecord(DBdata, DBdataTran, "dt_captco_anal", parameters, True)

            If NumRec < 0 Then
                Throw New Exception("er_DeleteRecords_dt_captco_anal_CHIAVECAPITOLATO_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends the inspection-plan choices with Italian labels when Login.Lingua is IT in any case,
    ''' and English labels otherwise. Item values are the numeric PianoIspezione values. Existing
    ''' items are not cleared, so calling it twice duplicates the entries.
    ''' </summary>
    Public Function RiempiDropPianoIspezione(ByRef dropPiano As DropDownList, ByVal itemVuoto As Boolean) As Boolean
        Try
            Dim voce As ListItem = Nothing

            If Login.Lingua.ToUpper = "IT" Then
                If itemVuoto Then
                    ' The integer values become the strings "-1" and "0". A plan of 0 is one of
                    ' the cases where CalcolaQtaLimiteAQL skips the limit lookup.
                    voce = New ListItem("", -1)
                    dropPiano.Items.Add(voce)
                    voce = New ListItem("NESSUNO", 0)
                    dropPiano.Items.Add(voce)
                End If
                voce = New ListItem("FREE PASS", FunzioniControlloQualita.PianoIspezione.FreePass)
                dropPiano.Items.Add(voce)
                voce = New ListItem("NORMALE", FunzioniControlloQualita.PianoIspezione.Normale)
                dropPiano.Items.Add(voce)
                voce = New ListItem("RIDOTTO", FunzioniControlloQualita.PianoIspezione.Ridotto)
                dropPiano.Items.Add(voce)
                voce = New ListItem("RINFORZATO", FunzioniControlloQualita.PianoIspezione.Rinforzato)
                dropPiano.Items.Add(voce)
                voce = New ListItem("DISCONTINUO", FunzioniControlloQualita.PianoIspezione.Discontinuo)
                dropPiano.Items.Add(voce)
            Else
                If itemVuoto Then
                    voce = New ListItem("", -1)
                    dropPiano.Items.Add(voce)
                    voce = New ListItem("NOTHING", 0)
                    dropPiano.Items.Add(voce)
                End If
                voce = New ListItem("FREE PASS", FunzioniControlloQualita.PianoIspezione.FreePass)
                dropPiano.Items.Add(voce)
                voce = New ListItem("NORMAL", FunzioniControlloQualita.PianoIspezione.Normale)
                dropPiano.Items.Add(voce)
                voce = New ListItem("REDUCED", FunzioniControlloQualita.PianoIspezione.Ridotto)
                dropPiano.Items.Add(voce)
                voce = New ListItem("TIGHTENED", FunzioniControlloQualita.PianoIspezione.Rinforzato)
                dropPiano.Items.Add(voce)
                voce = New ListItem("DISCONTINUOUS", FunzioniControlloQualita.PianoIspezione.Discontinuo)
                dropPiano.Items.Add(voce)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection for the duration of the fill, delegates to the overload that takes a
    ''' connection, and returns that overload's result through the function name.
    ''' </summary>
    Public Function RiempiDropLivelloIspezione(ByRef dropLIsp As DropDownList, ByVal itemVuoto As Boolean) As Boolean
        Dim dbData As New OdbcConnection
        Try

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            RiempiDropLivelloIspezione = RiempiDropLivelloIspezione(dbData, dropLIsp, itemVuoto)

            dbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists inspection levels from an_coq_aql_ilev: rows with no company or the current
    ''' Login.Azienda, and with no STATO value, in ORDINE order. The text comes from DESCRIZIONE and
    ''' the value from CODICE.
    ''' </summary>
    Public Function RiempiDropLivelloIspezione(ByRef dbData As OdbcConnection, ByRef dropLIsp As DropDownList,
                        ByVal itemVuoto As Boolean) As Boolean
        Try
            Dim voce As ListItem = Nothing
            Dim strSQL As String
            Dim cmd As OdbcCommand
            Dim dr As OdbcDataReader

            ' The blank entry has the value "", which CalcolaQtaLimiteAQL treats as no inspection
            ' level and so skips the calculation.
            If itemVuoto Then
                voce = New ListItem("", "")
                dropLIsp.Items.Add(voce)
            End If

            strSQL = "SELECT * FROM an_coq_aql_ilev"
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL &= " AND (STATO IS NULL OR STATO='')"

            strSQL &= " ORDER BY ORDINE"

            cmd = New OdbcCommand(strSQL, dbData)
            dr = cmd.ExecuteReader()
            Do While dr.Read
                voce = New ListItem(dr("DESCRIZIONE"), dr("CODICE"))
                dropLIsp.Items.Add(voce)
            Loop
            dr.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function RiempiDropAQLValue(ByRef dropAQL As DropDownList, ByVal itemVuoto As Boolean) As Boolean
        Dim dbData As New OdbcConnection
        Try

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            RiempiDropAQLValue = RiempiDropAQLValue(dbData, dropAQL, itemVuoto)

            dbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists AQL values from an_coq_aql_val, filtered by company and STATO the same way as the
    ''' inspection levels and ordered by ORDINE.
    ''' </summary>
    Public Function RiempiDropAQLValue(ByRef dbData As OdbcConnection, ByRef dropAQL As DropDownList,
                        ByVal itemVuoto As Boolean) As Boolean
        Try
            Dim voce As ListItem = Nothing
            Dim strSQL As String
            Dim cmd As OdbcCommand
            Dim dr As OdbcDataReader

            If itemVuoto Then
                voce = New ListItem("", "")
                dropAQL.Items.Add(voce)
            End If

            strSQL = "SELECT * FROM an_coq_aql_val"
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL &= " AND (STATO IS NULL OR STATO='')"

            strSQL &= " ORDER BY ORDINE"

            cmd = New OdbcCommand(strSQL, dbData)
            dr = cmd.ExecuteReader()
            Do While dr.Read
                ' The text is the value in the current culture with three decimals, and the item
                ' value uses a dot separator. For example, 1.5 is shown as 1,500 under Italian
                ' culture and submitted as 1.5.
                voce = New ListItem(Decimal.Parse(dr("VALORE")).ToString("N3"), Math.Round(dr("VALORE"), 6).ToString.Replace(",", "."))
                dropAQL.Items.Add(voce)
            Loop
            dr.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and runs the calculation without a transaction. Nothing is returned
    ''' both when the connection fails and when the inner calculation returns Nothing.
    ''' </summary>
    Public Function CalcolaQtaLimiteAQL(ByVal QuantitaLotto As Decimal, ByVal LivelloIspezione As String,
                ByVal pianoIspezione As FunzioniControlloQualita.PianoIspezione, ByVal AQL As Decimal) As AQLLimit
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            CalcolaQtaLimiteAQL = CalcolaQtaLimiteAQL(DBdata, Nothing, QuantitaLotto, LivelloIspezione, pianoIspezione, AQL)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for an already open connection; it passes Nothing as the transaction.
    ''' </summary>
    Public Function CalcolaQtaLimiteAQL(ByRef DBdata As OdbcConnection, ByVal QuantitaLotto As Decimal,
                        ByVal LivelloIspezione As String,
                ByVal pianoIspezione As FunzioniControlloQualita.PianoIspezione, ByVal AQL As Decimal) As AQLLimit
        Try

            CalcolaQtaLimiteAQL = CalcolaQtaLimiteAQL(DBdata, Nothing, QuantitaLotto, LivelloIspezione, pianoIspezione, AQL)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the inputs into a new AQLLimit and looks up the limits only when the lot is positive,
    ''' a level is given and the plan is neither 0 nor FreePass. In every other case it returns
    ''' result True with the sample and limits as newly constructed. Any lookup failure returns
    ''' Nothing, so callers must test for Nothing before reading result.
    ''' </summary>
    Public Function CalcolaQtaLimiteAQL(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal qtaLotto As Decimal, ByVal LivelloIspezione As String,
                        ByVal pianoIspezione As FunzioniControlloQualita.PianoIspezione,
                        ByVal AQL As Decimal) As AQLLimit
        Try
            Dim limiteAQL As New AQLLimit
            Dim strSQL As String
            Dim cmd As OdbcCommand

            limiteAQL = New AQLLimit
            limiteAQL.qtaLotto = qtaLotto
            limiteAQL.livelloIspezione = LivelloIspezione
            limiteAQL.pianoIspezione = pianoIspezione
            limiteAQL.AQL = AQL

            If limiteAQL.qtaLotto > 0 AndAlso If(limiteAQL.livelloIspezione, "").Trim <> "" _
                        AndAlso limiteAQL.pianoIspezione <> 0 AndAlso limiteAQL.pianoIspezione <> FunzioniControlloQualita.PianoIspezione.FreePass Then

                Dim lettera As String = ""

                ' Finds the code letter for the row whose LOTTODA..LOTTOA range contains the lot
                ' quantity, with both bounds inclusive. For example, a lot of 500 matches a
                ' 281–500 row. With no ORDER BY, ExecuteScalar takes whichever matching row comes
                ' first.
                strSQL = "SELECT LETTERA FROM an_coq_aql_let"
                strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                strSQL &= " AND (STATO IS NULL OR STATO='')"
                strSQL &= " AND LOTTOA>=" & limiteAQL.qtaLotto.ToString.Replace(",", ".")
                ' ODBC binds "?" by position, so this placeholder is filled by the single
                ' AddWithValue below; the parameter name plays no part.
                strSQL &= " AND LIVELLOISPEZIONE=?"
                strSQL &= " AND LOTTODA<=" & limiteAQL.qtaLotto.ToString.Replace(",", ".")
                strSQL &= " AND LOTTOA>=" & limiteAQL.qtaLotto.ToString.Replace(",", ".")

                If DBdataTran Is Nothing Then
                    cmd = New OdbcCommand(strSQL, DBdata)
                Else
                    cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If
                cmd.Parameters.AddWithValue("LIVELLOISPEZIONE", LivelloIspezione)
                Dim obj As Object = cmd.ExecuteScalar()
                ' No matching row (Nothing) or a NULL letter leaves lettera empty, which raises
                ' er_Lettera.
                If obj Is Nothing = False AndAlso obj Is DBNull.Value = False Then
                    lettera = obj.ToString.Trim.ToUpper
                End If
                If (lettera Is Nothing = False AndAlso lettera.Trim <> "") = False Then
                    Throw New Exception("er_Lettera")
                End If

                ' The sample size and both limits are written back through the ByRef arguments of
                ' the helper.
                If CalcolaQtaLimiteAQL_Limiti(DBdata, DBdataTran, limiteAQL.pianoIspezione, limiteAQL.AQL, lettera, limiteAQL.qtaCampione,
                                limiteAQL.limiteAccettato, limiteAQL.limiteRespinto) = False Then Throw New Exception("er_CalcolaQtaLimiteAQL_Limiti")

                ' The sample can never exceed the lot. For example, a lot of 8 with a table sample
                ' of 13 inspects all 8.
                If limiteAQL.qtaCampione > limiteAQL.qtaLotto Then limiteAQL.qtaCampione = limiteAQL.qtaLotto
            End If
            limiteAQL.result = True
            Return (limiteAQL)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the row for plan, letter and AQL and copies QTACAMPIONE, LIMITEACCETTATO and
    ''' LIMITERESPINTO into the ByRef outputs. If no row matches, the loop does not run, the outputs
    ''' stay unchanged and True is still returned. If several rows match, the last one read wins.
    ''' </summary>
    Private Function CalcolaQtaLimiteAQL_Limiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal pianoIspezione As FunzioniControlloQualita.PianoIspezione, ByVal AQL As Decimal,
                        ByVal Lettera As String, ByRef qtaCampione As Decimal, ByRef limiteAccettato As Decimal,
                        ByRef limiteRespinto As Decimal) As Boolean
        Try
            Dim strSQL As String
            Dim dt As New DataTable
            Dim cmd As OdbcCommand

            strSQL = "SELECT * FROM an_coq_aql_lim"
            strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL &= " AND (STATO IS NULL OR STATO='')"

            ' The enum is concatenated as its numeric value, which must match PIANOISPEZIONE in
            ' the table.
            strSQL &= " AND PIANOISPEZIONE=" & pianoIspezione
            strSQL &= " AND LETTERA='" & Lettera & "'"
            ' AQL goes to text in the current culture and is written with a dot, so 0,65 becomes
            ' 0.65. The row is found only when the stored AQL equals it exactly.
            strSQL &= " AND AQL=" & Decimal.Parse(AQL).ToString.Replace(",", ".")

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            da.Fill(dt)
            For Each r As DataRow In dt.Rows
                ' A LIMITEACCETTATO of -1 redirects to the smallest letter greater than the
                ' current one by string comparison, for example from F to G if G exists, and
                ' repeats the lookup. The search for the new letter is not filtered by AQL.
                If r("LIMITEACCETTATO") = -1 Then
                    Dim newLettera As String = ""

                    strSQL = "SELECT MIN(LETTERA) FROM an_coq_aql_lim"
                    strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                    strSQL &= " AND (STATO IS NULL OR STATO='')"
                    strSQL &= " AND PIANOISPEZIONE=" & pianoIspezione
                    strSQL &= " AND LETTERA>'" & Lettera & "'"

                    If DBdataTran Is Nothing Then
                        cmd = New OdbcCommand(strSQL, DBdata)
                    Else
                        cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    End If
                    Dim obj As Object = cmd.ExecuteScalar()
                    If obj Is Nothing = False AndAlso obj Is DBNull.Value = False Then
                        newLettera = obj.ToString.Trim.ToUpper
                    End If
                    If (newLettera Is Nothing = False AndAlso newLettera.Trim <> "") = False Then
                        Throw New Exception("er_newLettera")
                    End If

                    ' The recursive call fills the same ByRef outputs, so the redirected letter's
                    ' values become this call's result. It ends only when a non-sentinel row is
                    ' reached or no further letter exists.
                    If CalcolaQtaLimiteAQL_Limiti(DBdata, DBdataTran, pianoIspezione, AQL, newLettera, qtaCampione,
                                    limiteAccettato, limiteRespinto) = False Then Throw New Exception("er_CalcolaQtaLimiteAQL_Limiti")
                ElseIf r("LIMITEACCETTATO") = -2 Then
                    Dim newLettera As String = ""

                    strSQL = "SELECT MAX(LETTERA) FROM an_coq_aql_lim"
                    strSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                    strSQL &= " AND (STATO IS NULL OR STATO='')"
                    strSQL &= " AND PIANOISPEZIONE=" & pianoIspezione
                    strSQL &= " AND LETTERA<'" & Lettera & "'"

                    If DBdataTran Is Nothing Then
                        cmd = New OdbcCommand(strSQL, DBdata)
                    Else
                        cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    End If
                    Dim obj As Object = cmd.ExecuteScalar()
                    If obj Is Nothing = False AndAlso obj Is DBNull.Value = False Then
                        newLettera = obj.ToString.Trim.ToUpper
                    End If
                    ' Running out of letters in the chosen direction leaves newLettera empty and
                    ' raises er_newLettera, which the caller turns into a Nothing result.
                    If (newLettera Is Nothing = False AndAlso newLettera.Trim <> "") = False Then
                        Throw New Exception("er_newLettera")
                    End If

                    If CalcolaQtaLimiteAQL_Limiti(DBdata, DBdataTran, pianoIspezione, AQL, newLettera, qtaCampione,
                                    limiteAccettato, limiteRespinto) = False Then Throw New Exception("er_CalcolaQtaLimiteAQL_Limiti")
                Else
                    ' Option Strict Off lets these database values convert to Decimal at run time;
                    ' a NULL column throws here.
                    qtaCampione = r("QTACAMPIONE")
                    limiteAccettato = r("LIMITEACCETTATO")
                    limiteRespinto = r("LIMITERESPINTO")
                End If
            Next
            Return (True)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' In a Boolean function, Nothing converts to False, so the caller sees failure.
            Return Nothing
        End Try
    End Function

End Class
End Namespace
