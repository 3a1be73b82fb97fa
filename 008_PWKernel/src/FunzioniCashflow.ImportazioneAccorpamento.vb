' Writes, queries and summarises cash-flow rows in dt_cashflow for the company held in
' Login.Azienda. Rows are inserted one at a time inside a caller's transaction. Other methods
' count rows matching a chain of grouping values, merge in-memory records that agree on chosen
' fields, build a grouped-totals SELECT, and list the distinct calculation dates. Every query is
' limited to rows whose DITTA is empty or the current company and, when reading, whose STATO is
' empty. Column names taken from the underscore-separated OrdineVis string all go through
' NomeColonnaCashflow. Failures are logged through Utility.LogRecord and reported as False,
' Nothing or an empty string rather than thrown.
Imports TelnoVan.TelnoVan.MatchType

Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniCashflow

#Region "Dichiarazioni"

#End Region

#Region "Metodi"

    ''' <summary>
    ''' Inserts one record using the caller's connection and transaction, and neither commits nor
    ''' rolls back. Returns True only when the INSERT reports at least one affected row; a missing
    ''' licence, an exclusion-check error or a zero-row insert is logged and gives False.
    ''' </summary>
    Private Function ImportaCashflow_InserisciRiga(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjRecord As RecordCashflow) As Boolean

        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim Esclusione As Boolean = False

            ' The exclusion check is evaluated against today's date as an integer; a result other
            ' than yes leaves the row not excluded, while error aborts the insert.
            Select Case ControllaEsclusioneRecord(DBData, DBDataTran, ObjRecord, DateTime.Today.ToInt())

                Case TelnoVan.TelnoVan.stResult.error
                    Throw New Exception("er_ControllaEsclusioneRecord")
                Case TelnoVan.TelnoVan.stResult.no
                    Esclusione = False
                Case TelnoVan.TelnoVan.stResult.yes
                    Esclusione = True

            End Select

            ' Text values are trimmed, passed through Utility.ValidateString with the SQL match
            ' type and placed in quotes, while numeric fields are concatenated as they are.
            Dim stm As String = "INSERT INTO dt_cashflow (" _
                & "INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ENTUSC,CODGRUPPO,CONTO,TIPOCONTO,"
            stm &= "DATA,SETTIMANA,ANNO,MESE,TRIMESTRE,VALUTA,CAMBIO,RESIDUO,RESIDUOVA,KDOC,NUMDOC,DATADOC,NOTA,RATE,BANCAAPP,TIPOCALCOLO,DATACALC,CENTRODICOSTO,VOCEDICOSTO,CANCELLABILE,ESCLUSO) VALUES "
            ' CHIAVE is computed by a subquery as the current maximum plus one, or 1 when the
            ' table is empty; INUSE is 0 and STATO empty, so the new row counts as active for the
            ' read queries below.
            stm &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," _
                & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_cashflow AS NEWK )," & ObjRecord.EntUsc & "," _
                & "'" & Utility.ValidateString((ObjRecord.CodGruppo & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & "'" & Utility.ValidateString((ObjRecord.Conto & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & "'" & Utility.ValidateString((ObjRecord.TipoConto & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & ObjRecord.Data & "," _
                & ObjRecord.Settimana & "," _
                & ObjRecord.Anno & "," _
                & ObjRecord.Mese & "," _
                & ObjRecord.Trimestre & "," _
                & "'" & Utility.ValidateString((ObjRecord.Valuta & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & Math.Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," _
                & Math.Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," _
                & Math.Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," _
                & ObjRecord.KDoc & "," _
                & "'" & Utility.ValidateString((ObjRecord.NumDoc & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & ObjRecord.DataDoc & "," _
                & "'" & Utility.ValidateString((ObjRecord.Nota & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & "'" & Utility.ValidateString((ObjRecord.Rate & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & "'" & Utility.ValidateString((ObjRecord.BancaApp & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & ObjRecord.TipoCalcolo & "," _
                & DateTime.Today.ToString("yyyyMMdd") & "," _
                & "'" & Utility.ValidateString((ObjRecord.CentroDiCosto & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "'," _
                & "'" & Utility.ValidateString((ObjRecord.VoceDiCosto & "").Trim(), TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' CANCELLABILE is always written as 0 by this import; ESCLUSO carries the outcome of
            ' the exclusion check.
            stm &= "0,"
            stm &= Esclusione.ToSqlInt() & ");"

            Dim cmd As New Odbc.OdbcCommand(stm, DBData, DBDataTran)

            If cmd.ExecuteNonQuery > 0 Then

                ImportaCashflow_InserisciRiga = True

            Else

                Throw New Exception("er_InserisciRecordCashflow")

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ImportaCashflow_InserisciRiga = False

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString, delegates to the transaction overload
    ''' with no transaction, and closes the connection in Finally even when the inner call fails.
    ''' </summary>
    Public Function ControllaPresenzaRecord(ByVal Livello As Integer, ByVal OrdineVis As String, ByVal ListaDati As String, ByVal DataCalc As Integer) As Boolean

        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection()

        Try

            ' Apro la connessione al Database dei dati
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim result As Boolean = ControllaPresenzaRecord(DBData, Livello, OrdineVis, ListaDati, DataCalc)

            ' Chiudo la connessione al Database
            DBData.Close()

            ControllaPresenzaRecord = result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ControllaPresenzaRecord = False

        Finally

            If Not DBData.State = ConnectionState.Closed Then

                DBData.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function ControllaPresenzaRecord(ByRef DBData As Odbc.OdbcConnection, ByVal Livello As Integer, ByVal OrdineVis As String, ByVal ListaDati As String, ByVal DataCalc As Integer) As Boolean

        Try

            ControllaPresenzaRecord = ControllaPresenzaRecord(DBData, Nothing, Livello, OrdineVis, ListaDati, DataCalc)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ControllaPresenzaRecord = False

        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one active row matches DataCalc and the first Livello+1
    ''' column/value pairs. OrdineVis names the columns and ListaDati holds the values, both split
    ''' on underscores, so each needs at least Livello+1 segments; a shorter string raises an index
    ''' error that is logged and returns False.
    ''' </summary>
    Public Function ControllaPresenzaRecord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Livello As Integer, ByVal OrdineVis As String, ByVal ListaDati As String, ByVal DataCalc As Integer) As Boolean

        ' A second connection on Login.DBString is opened only to read the company's bank list;
        ' the count itself runs on DBData.
        Dim DBLocal As Odbc.OdbcConnection = New Odbc.OdbcConnection()

        ' Apro la connessione al Database dei dati
        Try

            DBLocal.ConnectionString = Login.DBString
            DBLocal.Open()

            Dim strModelParam = "SELECT COUNT(*) FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            strModelParam = strModelParam & " AND DATACALC = " & DataCalc
            ' Example: OrdineVis "CONTO_BANCAAPP", ListaDati "C1_B01(void)", Livello 1 and active
            ' banks B01 and B02 give AND CONTO = 'C1' AND (BANCAAPP = 'B01' OR BANCAAPP IN
            ' ('B01','B02')).
            For i = 0 To Livello
                ' Leggo il nome del campo in base all'ordine visualizzazione
                Dim kCampo = NomeColonnaCashflow((OrdineVis & "").Trim.Split("_")(i))
                ' Leggo il valore del campo in base all'ordine visualizzazione
                Dim kValore = (ListaDati & "").Trim.Split("_")(i).Trim

                ' A value marked with "(void)" in the BANCAAPP position widens the filter so that
                ' any of the company's active banks also matches.
                If (kCampo & "").Trim = "BANCAAPP" AndAlso Not kValore.IndexOf("(void)") = -1 Then

                    ' Splitto i dati
                    Dim Banche As String = ""
                    ' Banks whose STATO is not empty are the ones collected here; their codes are
                    ' joined with commas and later turned into a quoted IN list.
                    Dim strModel As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA='" & Login.Azienda & "' AND NOT (STATO IS NULL OR STATO='')"

                    Dim rowEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBLocal, strModel, Nothing)
                    If rowEnum Is Nothing Then Throw New Exception("er_GetIEnumerator " & strModel)

                    While rowEnum.MoveNext

                        Banche &= rowEnum.Current("CODICEBANCA") & ","

                    End While

                    ' Without trimming, the trailing comma would end the IN list with an empty
                    ' quoted code.
                    Banche = Banche.TrimEnd(",")

                    ' When the company has no qualifying banks, the filter falls back to a plain
                    ' equality on the value with the marker removed.
                    If (Banche & "").Trim <> "" Then
                        strModelParam &= " AND (" & kCampo & " = '" & Utility.ValidateString(kValore.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.SQL) & "'"
                        strModelParam &= " OR " & kCampo & " IN ('" & Banche.Replace(",", "','") & "'))"
                    Else
                        strModelParam &= " AND " & kCampo & " = '" & Utility.ValidateString(kValore.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.SQL) & "'"
                    End If

                Else

                    strModelParam &= " AND " & kCampo & " = '" & Utility.ValidateString(kValore.Replace("(void)", ""), TelnoVan.TelnoVan.MatchType.SQL) & "'"

                End If
            Next

            ' The local connection is no longer needed once the WHERE clause is complete.
            DBLocal.Close()

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The command joins the caller's transaction when one is given, so uncommitted rows
            ' written through it are visible to the count.
            If DBDataTran Is Nothing Then _
                cmd = New Odbc.OdbcCommand(strModelParam, DBData)
            If Not DBDataTran Is Nothing Then _
                cmd = New Odbc.OdbcCommand(strModelParam, DBData, DBDataTran)

            Dim result = cmd.ExecuteScalar
            ' COUNT(*) normally returns a number; Nothing or DBNull are treated like zero, meaning
            ' no matching row.
            If result Is Nothing OrElse result Is DBNull.Value OrElse result = 0 Then
                ControllaPresenzaRecord = False
            Else
                ControllaPresenzaRecord = True
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ControllaPresenzaRecord = False

        Finally

            If Not DBLocal.State = ConnectionState.Closed Then

                DBLocal.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Merges records that agree on every field named in ListaCampiAccorpa, summing Residuo and
    ''' ResiduoVA into the first record of each group. Example: matching on CONTO, records with keys
    ''' 1 and 2 on the same account and residuals 100 and 50 plus key 3 on another account give two
    ''' records, one with 150 and one with key 3 unchanged. Returns Nothing if an error occurs.
    ''' </summary>
    Public Function AccorpaRecord(ByVal ListaRecord As ArrayList, ByVal ListaCampiAccorpa As ArrayList) As ArrayList

        Try

            ' Holds the Chiave of every record already absorbed into an earlier group, so each
            ' record is summed at most once and is never listed again as a group head.
            Dim ListaChiaviProcessate As Hashtable = New Hashtable
            Dim ListaRecordAccorpati As ArrayList = New ArrayList

            For Each ObjRecordCheck As RecordCashflow In ListaRecord

                ' Outflow (Uscite) amounts are negated so that, once summed, exits reduce the
                ' merged totals.
                If ObjRecordCheck.EntUsc = InpOut.Uscite Then

                    ObjRecordCheck.Residuo *= -1
                    ObjRecordCheck.ResiduoVA *= -1

                End If

                If Not ListaChiaviProcessate.ContainsKey(ObjRecordCheck.Chiave) Then

                    ' Eseguo il confronto con tutti gli altri record
                    For Each ObjRecordConfronto As RecordCashflow In ListaRecord

                        If ObjRecordConfronto.EntUsc = InpOut.Uscite Then

                            ObjRecordConfronto.Residuo *= -1
                            ObjRecordConfronto.ResiduoVA *= -1

                        End If

                        ' Records sharing the head record's Chiave are skipped by the inequality
                        ' test, so a record is never added to itself.
                        If Not ListaChiaviProcessate.ContainsKey(ObjRecordConfronto.Chiave) AndAlso ObjRecordCheck.Chiave <> ObjRecordConfronto.Chiave Then

                            If ControllaCampiAccorpa(ObjRecordCheck, ObjRecordConfronto, ListaCampiAccorpa) Then

                                ' Aggiorno il residuo
                                ObjRecordCheck.Residuo += ObjRecordConfronto.Residuo
                                ObjRecordCheck.ResiduoVA += ObjRecordConfronto.ResiduoVA
                                ' Inserisco la chiave nella lista dei record processati
                                ListaChiaviProcessate.Add(ObjRecordConfronto.Chiave, 0)

                            End If

                        End If

                    Next

                    ' Inserisco il record nella lista degli accorpamenti
                    ListaRecordAccorpati.Add(ObjRecordCheck)

                End If

            Next

            AccorpaRecord = ListaRecordAccorpati

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            AccorpaRecord = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Accepts only the upper-cased, trimmed names of dt_cashflow columns and throws
    ''' ArgumentException for anything else; callers embed the returned name directly in SQL, and
    ''' their Catch blocks turn the exception into False or an empty string.
    ''' </summary>
    Private Function NomeColonnaCashflow(ByVal Campo As String) As String

        Dim nome As String = (Campo & "").Trim.ToUpper

        Select Case nome
            Case "INUSE", "USERINUSE", "PRGINUSE", "PWDATA", "PWUTENTE", "PWPROGRAMMA", "DITTA", "STATO", "CHIAVE", _
                 "ENTUSC", "CODGRUPPO", "CONTO", "TIPOCONTO", "DATA", "SETTIMANA", "ANNO", "MESE", "TRIMESTRE", _
                 "VALUTA", "CAMBIO", "RESIDUO", "RESIDUOVA", "KDOC", "NUMDOC", "DATADOC", "NOTA", "RATE", "BANCAAPP", _
                 "TIPOCALCOLO", "DATACALC", "CENTRODICOSTO", "VOCEDICOSTO", "CANCELLABILE", "ESCLUSO"
                Return nome
        End Select

        Throw New ArgumentException("er_ColonnaCashflow " & nome)

    End Function

    ''' <summary>
    ''' Fields are compared only when named in Campi; unknown names such as TRIMESTRE fall through
    ''' the Select without effect, so an empty list makes every pair match.
    ''' </summary>
    Private Function ControllaCampiAccorpa(ByVal RecordOld As RecordCashflow, ByVal RecordNew As RecordCashflow, ByVal Campi As ArrayList) As Boolean

        Try

            For Each Campo As String In Campi

                Select Case (Campo & "").Trim.ToUpper

                    Case "ENTUSC"

                        If Not RecordOld.EntUsc = RecordNew.EntUsc Then Return False

                    Case "CODGRUPPO"

                        If Not RecordOld.CodGruppo = RecordNew.CodGruppo Then Return False

                    Case "CONTO"

                        If Not RecordOld.Conto = RecordNew.Conto Then Return False

                    Case "TIPOCONTO"

                        If Not RecordOld.TipoConto = RecordNew.TipoConto Then Return False

                    Case "DATA"

                        If Not RecordOld.Data = RecordNew.Data Then Return False

                    Case "SETTIMANA"

                        If Not RecordOld.Settimana = RecordNew.Settimana Then Return False

                    Case "MESE"

                        If Not RecordOld.Mese = RecordNew.Mese Then Return False

                    Case "ANNO"

                        If Not RecordOld.Anno = RecordNew.Anno Then Return False

                    Case "VALUTA"

                        If Not RecordOld.Valuta = RecordNew.Valuta Then Return False

                    Case "CAMBIO"

                        If Not RecordOld.Cambio = RecordNew.Cambio Then Return False

                    Case "KDOC"

                        If Not RecordOld.KDoc = RecordNew.KDoc Then Return False

                    Case "NUMDOC"

                        If Not RecordOld.NumDoc = RecordNew.NumDoc Then Return False

                    Case "DATADOC"

                        If Not RecordOld.DataDoc = RecordNew.DataDoc Then Return False

                    Case "BANCAAPP"

                        If Not RecordOld.BancaApp = RecordNew.BancaApp Then Return False

                    Case "CENTRODICOSTO"

                        If Not RecordOld.CentroDiCosto = RecordNew.CentroDiCosto Then Return False

                    Case "VOCEDICOSTO"

                        If Not RecordOld.VoceDiCosto = RecordNew.VoceDiCosto Then Return False

                End Select

            Next

            ' Reached only when no listed field differed.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds, but does not execute, a SELECT that sums RESIDUOVA per grouping column and time
    ''' bucket, returning "" on failure. Example: OrdineVis "CODGRUPPO_CONTO", Livello 1 and
    ''' TipoRaggr.Mese give SELECT CODGRUPPO,CONTO, ANNO, MESE, SUM(RESIDUOVA) AS VATOT ... GROUP BY
    ''' CODGRUPPO,CONTO, ANNO, MESE.
    ''' </summary>
    Public Function GeneraSQLTabellaDati(ByVal TipoTotale As TipoTotale, _
                                         ByVal TipoRaggr As TipoRaggr, _
                                         ByVal CodGruppo As String, _
                                         ByVal Livello As Integer, _
                                         ByVal OrdineVis As String, _
                                         ByVal ListaBanche As String, _
                                         ByVal DataCalc As Integer) As String

        ' The connection is opened only to read the company's bank list when ListaBanche carries
        ' the "(void)" marker.
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection()

        Try

            ' Apro la connessione al Database dei dati
            DBData.ConnectionString = Login.DBString
            DBData.Open()

            ' Aggiungo le colonne per i campi raggruppamento
            Dim kColonne As String = ""

            For i = 0 To Livello

                kColonne &= NomeColonnaCashflow((OrdineVis & "").Trim.Split("_")(i)) & ","

            Next

            ' Removes the comma left by the last iteration so the time-bucket columns can be
            ' appended with their own leading comma.
            If (kColonne & "").Trim.EndsWith(",") Then _
                kColonne = (kColonne & "").Trim.TrimEnd(",")

            ' A TipoRaggr value outside these four adds no time column, so totals are grouped by
            ' the chosen columns only.
            Select Case TipoRaggr

                Case FunzioniCashflow.TipoRaggr.Giorno

                    kColonne &= ", DATA"

                Case FunzioniCashflow.TipoRaggr.Mese

                    kColonne &= ", ANNO, MESE"

                Case FunzioniCashflow.TipoRaggr.Settimana

                    kColonne &= ", ANNO, SETTIMANA"

                Case FunzioniCashflow.TipoRaggr.Trimestre

                    kColonne &= ", ANNO, TRIMESTRE"

            End Select

            Dim stm As String = "SELECT " & kColonne & ", SUM(RESIDUOVA) AS VATOT "
            stm &= " FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND DATACALC = " & DataCalc

            ' Any total type other than the consolidated forecast restricts rows to the groups in
            ' an_liquid_gruppi defined for that TIPOTOTALE.
            If Not TipoTotale = FunzioniCashflow.TipoTotale.Consolidato_Previsionale Then _
                stm &= " AND CODGRUPPO IN ( SELECT CODICE FROM an_liquid_gruppi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND TIPOTOTALE = " & TipoTotale & ")"

            If Not (CodGruppo & "").Trim = "" Then _
                stm &= " AND CODGRUPPO = '" & Utility.ValidateString((CodGruppo & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            ' ListaBanche is a comma-separated list of bank codes turned into a quoted IN list; an
            ' empty list selects only rows without a bank.
            If Not (ListaBanche & "").Trim = "" Then

                ' As in ControllaPresenzaRecord, the "(void)" marker also admits every active bank
                ' of the company.
                If Not (ListaBanche & "").Trim.IndexOf("(void)") = -1 Then

                    ' Splitto i dati
                    Dim Banche As String = ""
                    Dim strModel As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA='" & Login.Azienda & "' AND NOT (STATO IS NULL OR STATO='')"

                    Dim rowEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, strModel, Nothing)
                    If rowEnum Is Nothing Then Throw New Exception("er_GetIEnumerator " & strModel)

                    While rowEnum.MoveNext

                        Banche &= rowEnum.Current("CODICEBANCA") & ","

                    End While

                    Banche = Banche.TrimEnd(",")

                    If (Banche & "").Trim <> "" Then
                        stm &= " AND (BANCAAPP IN ('" & Utility.ValidateString((ListaBanche & "").Trim, TelnoVan.TelnoVan.MatchType.SQL).Replace("(void)", "").Replace(",", "','") & "')"
                        stm &= " OR BANCAAPP IN ('" & Banche.Replace(",", "','") & "'))"
                    Else
                        stm &= " AND BANCAAPP IN ('" & Utility.ValidateString((ListaBanche & "").Trim, TelnoVan.TelnoVan.MatchType.SQL).Replace("(void)", "").Replace(",", "','") & "')"
                    End If

                Else

                    stm &= " AND BANCAAPP IN ('" & Utility.ValidateString((ListaBanche & "").Trim, TelnoVan.TelnoVan.MatchType.SQL).Replace("(void)", "").Replace(",", "','") & "')"

                End If

            Else

                stm &= " AND BANCAAPP IS NULL"

            End If

            ' Grouping uses the same column list as the SELECT so that every non-aggregated column
            ' is covered.
            stm &= " GROUP BY " & kColonne

            DBData.Close()

            GeneraSQLTabellaDati = stm

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            GeneraSQLTabellaDati = ""

        Finally

            If Not DBData.State = ConnectionState.Closed Then

                DBData.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Opens a connection on Login.DBAziendaString, delegates to the transaction overload and
    ''' closes the connection in Finally even when the query fails.
    ''' </summary>
    Public Function RecuperaListaDateCalcolo() As ArrayList

        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection()

        Try

            ' Apro la connessione al Database dei dati
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaDateCalcolo = RecuperaListaDateCalcolo(DBData, Nothing)

            ' Chiudo la connessione al Database
            DBData.Close()

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDateCalcolo = Nothing

        Finally

            If Not DBData.State = ConnectionState.Closed Then

                DBData.Close()

            End If

        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers holding an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaDateCalcolo(ByRef DBData As Odbc.OdbcConnection) As ArrayList

        Try

            RecuperaListaDateCalcolo = RecuperaListaDateCalcolo(DBData, Nothing)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDateCalcolo = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct DATACALC values of active rows for the current company in ascending
    ''' order. An empty table gives an empty list, while a failure gives Nothing, so callers can
    ''' tell the two apart.
    ''' </summary>
    Public Function RecuperaListaDateCalcolo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As ArrayList

        Try

            Dim strModel As String = "SELECT DISTINCT DATACALC FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strModel &= " ORDER BY DATACALC ASC"

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' Passing the transaction lets the query see rows inserted but not yet committed in
            ' it.
            If DBDataTran Is Nothing Then _
                cmd = New Odbc.OdbcCommand(strModel, DBData)
            If Not DBDataTran Is Nothing Then _
                cmd = New Odbc.OdbcCommand(strModel, DBData, DBDataTran)

            Dim adp As New Odbc.OdbcDataAdapter(cmd)
            Dim tbl As New DataTable
            adp.Fill(tbl)

            Dim rowEnum As IEnumerator = tbl.Rows.GetEnumerator
            Dim result As ArrayList = New ArrayList

            While rowEnum.MoveNext
                ' Values are added as read from the column, without conversion.
                result.Add(rowEnum.Current!DATACALC)
            End While

            RecuperaListaDateCalcolo = result

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDateCalcolo = Nothing

        End Try

    End Function

#End Region

End Class
