' Copies or checks carrier-tariff rows from one validity period into a new one, for a single
' tariff key or for every tariff header matching a set of filters. Each public entry point without
' connections opens the system and company databases and starts a transaction on the company one.
' It then delegates to the overload that takes connections and commits, or rolls back on any
' failure. The worker overloads select the rows whose period contains the given Validita and
' either check each for conflicts or insert a copy with a recalculated price. When ChiaveTask is
' positive, each processed row increments the caller's ByRef Count and reports progress through
' the system connection.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTariffeVettori

#Region "duplica validita"
    ''' <summary>
    ''' Runs on the caller's connections and transaction and never commits or rolls back itself. If
    ''' one header fails, the exception is caught and False is returned, but headers already
    ''' processed stay inside the caller's transaction until the caller decides.
    ''' </summary>
    Public Function SpostaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                        , ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, _
                                         ByVal codicefornitore As String, ByVal codiceprodotto As String, _
                                         ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                         ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, _
                                         ByVal NuovaValiditaA As Integer, _
                                            ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, _
                                        ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                                        ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                                        ByVal TipoContr As TipoControllo, _
                                         ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Try
            ' Used only to report job progress, and it does so through DBSys, a connection
            ' separate from the transaction held on DBData.
            Dim Plibero As New FunzioniPegasoWeb(Login)

            Dim Query As String = "SELECT CHIAVE FROM vl_tarifvett_head "
            ' Keeps headers shared by all companies (null or empty DITTA) plus those of the
            ' logged-in company, and only those whose STATO is null or empty.
            Query += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' Appending "" turns a Nothing argument into an empty string, so a filter that is
            ' Nothing or blank is simply not added to the query.
            If (descrizione & "").Trim <> "" Then
                Query += " AND DESCRIZIONE = '" & Utility.ValidateString(descrizione, MatchType.Exact) & "'"
            End If
            If (valuta & "").Trim <> "" Then
                Query += " AND VALUTA = '" & Utility.ValidateString(valuta, MatchType.Exact) & "'"
            End If
            If (magazzino & "").Trim <> "" Then
                Query += " AND MAGAZZINO  ='" & Utility.ValidateString(magazzino, MatchType.Exact) & "'"
            End If
            If (codicefornitore & "").Trim <> "" Then
                Query += " AND CODICEFORNITORE ='" & Utility.ValidateString(codicefornitore, MatchType.Exact) & "'"
            End If
            If (codiceprodotto & "").Trim <> "" Then
                Query += " AND CODICEPRODOTTO = '" & Utility.ValidateString(codiceprodotto, MatchType.Exact) & "'"
            End If

            ' Any other row type adds no filter, so headers of every row type are selected.
            ' Concatenating the enum writes its numeric value into the SQL.
            If tiporiga = TipoRigaCicloAttivo.Cliente OrElse tiporiga = TipoRigaCicloAttivo.Fornitore Then
                Query += " AND TIPORIGA =" & tiporiga
            End If


            Dim Comando As OdbcCommand
            ' A Nothing transaction is allowed here; the select then runs outside any transaction.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBData)
            Else
                Comando = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable()
            Adattatore.Fill(Tabella)
            Dim Iteratore As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator()
            Dim CHIAVE As Integer = 0
            While Iteratore.MoveNext
                ' Count is ByRef, so it keeps increasing across calls that share it. The reported
                ' total is twice the header count; with 5 headers the first report is "1-10".
                If ChiaveTask > 0 Then
                    Count += 1
                    If Not Plibero.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & Tabella.Rows.Count * 2, "") Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' A CHIAVE that is null or not an integer fails TryParse, and that header is
                ' skipped silently instead of raising an error.
                If Integer.TryParse(Iteratore.Current("CHIAVE") & "", CHIAVE) Then
                    ' Passes 0 for the last two arguments instead of ChiaveTask and Count, so this
                    ' loop does the only progress reporting for this task.
                    If Not SpostaValidita(DBSys, DBData, DBDataTran, CHIAVE, Validita, NuovaValiditaDa, NuovaValiditaA _
                                          , VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento _
                                          , TipoDest, CodDest, TipoContr, 0, 0) Then
                        Throw New Exception("er_spostavalidita_" & CHIAVE)
                    End If
                End If
            End While
            ' Also reached when no header matches, in which case nothing is processed and the
            ' result is True.
            SpostaValiditaMassa = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SpostaValiditaMassa = False
        End Try

    End Function

    '********************************************************************************
    '*  
    '*  Funzione di controllo della validità spostamento
    '*  verifica la validità di una tariffa (Chiava), per controllare se la si 
    '*  può spostare o meno
    '*  
    '* 
    '********************************************************************************
    Public Function ControllaDuplicaValidita(ByVal ChiaveTariffa As Integer, _
                                          ByVal Validita As Integer, _
                                          ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                          ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                                          ByVal TipoContr As TipoControllo, _
                                           ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        ' Both connections are created before the Try so that the Finally block can inspect and
        ' close them whatever step fails.
        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload catches its own exceptions and returns a code, so the Catch below
            ' only sees failures in opening, beginning or committing. The transaction is committed
            ' even when the result is an error or warning code.
            Dim risultato As String = ControllaDuplicaValidita(DBSys, DBData, DBDataTran, ChiaveTariffa, Validita, NuovaValiditaDa, NuovaValiditaA _
                                                               , TipoDest, CodDest, TipoContr, ChiaveTask, Count)
            DBDataTran.Commit()
            DBData.Close()
            DBSys.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return "er_ControllaDuplicaValidita"
        Finally
            ' Close is reached here only when an exception skipped the explicit Close calls; the
            ' state check avoids closing a connection twice.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    '********************************************************************************
    '*  
    '*  Funzione di controllo della validità spostamento
    '*  verifica la validità di una tariffa (Chiava), per controllare se la si 
    '*  può spostare o meno
    '*  
    '* 
    '********************************************************************************
    Public Function ControllaDuplicaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTariffa As Integer, _
                                          ByVal Validita As Integer, _
                                          ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                         ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                                         ByVal TipoContr As TipoControllo, _
                                          ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Try
            ' Rejects an inverted range before any query runs; for example Da=10 and A=5 returns
            ' this warning code at once.
            If NuovaValiditaDa > NuovaValiditaA Then
                Return "at_validitaspostavaliditainversa"
            End If
            Dim Plibero As New FunzioniPegasoWeb(Login)
            Dim Query As String = "SELECT * FROM vl_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVETARIFFA=" & ChiaveTariffa
            ' Together with the next line, this selects the rows whose period contains Validita.
            ' With Validita 15, a row from 10 to 20 matches and a row from 16 to 30 does not.
            Query += " AND VALIDITADA<=" & Validita
            Query += " AND VALIDITAA>=" & Validita
            ' The Nessuno value means "no filter", so the rows of every destination type are
            ' checked.
            If Not TipoDest = TipoDestinazione.Nessuno Then
                Query += " AND TIPODESTINAZIONE=" & TipoDest
            End If
            If (CodDest & "").Trim <> "" Then
                Query += " AND CODDESTINAZIONE='" & Utility.ValidateString((CodDest & "").Trim, MatchType.Exact) & "'"
            End If
            If Not TipoContr = TipoControllo.Nessuno Then
                Query += " AND TIPOCONTROLLO=" & TipoContr
            End If
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Query, DBdata)
            Else
                Comando = New OdbcCommand(Query, DBdata, DBDataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable()
            Adattatore.Fill(Tabella)
            Dim Iteratore As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator()
            While Iteratore.MoveNext
                If ChiaveTask > 0 Then
                    Count += 1
                    If Not Plibero.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & Tabella.Rows.Count, "") Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' Each matching row is checked against the new period with its own destination
                ' type, code, control type and key. The first non-empty answer ends the loop with
                ' a warning.
                If ControllaUnivocoRigaTariffa(DBdata, DBDataTran, ChiaveTariffa, Iteratore.Current("TIPODESTINAZIONE"), Iteratore.Current("CODDESTINAZIONE"), _
                                               NuovaValiditaDa, NuovaValiditaA, Iteratore.Current("TIPOCONTROLLO"), Iteratore.Current("CHIAVE"), True) <> "" Then
                    Return "at_validitaspostavalidita"
                End If
            End While
            ' Also returned when no row matches, so an empty selection counts as movable.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDuplicaValidita"
        End Try
    End Function
    Public Function DuplicaValidita(ByVal Chiave As Integer, ByVal Validita As Integer, _
                                 ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, _
                             ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                             ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                             ByVal TipoContr As TipoControllo, _
                              ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload returns False rather than throwing, possibly after inserting some
            ' rows. Turning False into an exception makes the Catch roll back those partial
            ' inserts.
            If Not DuplicaValidita(DBSys, DBData, DBDataTran, Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, _
                                   TipoDest, CodDest, TipoContr, ChiaveTask, Count) Then
                Throw New Exception("er_DuplicaValidita_" & Chiave)
            End If
            ' Commit happens only after every row of the period has been copied, so the copy is
            ' all or nothing.
            DBDataTran.Commit()
            DBData.Close()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold open connections. This overload begins its own transaction on
    ''' DBdata and commits or rolls it back here, so other work the caller does on DBdata is not
    ''' part of it.
    ''' </summary>
    Public Function DuplicaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, _
                                    ByVal ChiaveTariffa As Integer, ByVal Validita As Integer, _
                                 ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, _
                             ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                             ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                             ByVal TipoContr As TipoControllo, _
                              ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBdata.BeginTransaction()
            If Not DuplicaValidita(DBSys, DBdata, DBDataTran, ChiaveTariffa, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, _
                                   TipoDest, CodDest, TipoContr, ChiaveTask, Count) Then
                ' Same conversion as in the other wrapper: a False result becomes an exception so
                ' the rollback below undoes rows already inserted.
                Throw New Exception("er_DuplicaValidita_" & ChiaveTariffa)
            End If
            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function DuplicaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Validita As Integer, _
                                ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                               ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, _
                            ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                            ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                            ByVal TipoContr As TipoControllo, _
                             ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' The core worker. It neither commits nor rolls back, and on failure returns False,
        ' leaving rows inserted so far in DBdataTran for the caller to roll back.
        Try
            Dim Plibero As New FunzioniPegasoWeb(Login)
            Dim Risultato As Decimal = 0
            Dim Query As String = "SELECT * FROM vl_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVETARIFFA=" & Chiave
            Query += " AND VALIDITADA<=" & Validita
            Query += " AND VALIDITAA>=" & Validita
            If Not TipoDest = TipoDestinazione.Nessuno Then
                Query += " AND TIPODESTINAZIONE=" & TipoDest
            End If
            If (CodDest & "").Trim <> "" Then
                Query += " AND CODDESTINAZIONE='" & Utility.ValidateString((CodDest & "").Trim, MatchType.Exact) & "'"
            End If
            If Not TipoContr = TipoControllo.Nessuno Then
                Query += " AND TIPOCONTROLLO=" & TipoContr
            End If
            ' Unlike the other overloads, DBdataTran is passed straight to the command without a
            ' Nothing check.
            Dim Comando As New OdbcCommand(Query, DBdata, DBdataTran)
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable()
            Adattatore.Fill(Tabella)
            Dim Iteratore As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator()
            While Iteratore.MoveNext
                If ChiaveTask > 0 Then
                    Count += 1
                    If Not Plibero.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & Tabella.Rows.Count, "") Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' Starts from the current price, so a TipoVariazione or Arrotondamento value not
                ' handled below copies the price unchanged.
                Risultato = Iteratore.Current("VALORE")
                ' Percentage mode adds VALORE/100 times VariazionePrezzo, and a negative variation
                ' lowers the price; for example VALORE 50 with -10 gives 45.
                If TipoVariazione = FunzioniListini.TipoVariazionePrezzo.Percentuale Then
                    If Arrotondamento = Arrotondamento.Classico Then
                        ' Uses banker's rounding at PosizioneDecimaleArrotondamento decimals. For
                        ' example VALORE 20 with 12.5 percent and 0 decimals gives 22.5, which
                        ' rounds to 22.
                        Risultato = Math.Round(Iteratore.Current("VALORE") + ((Iteratore.Current("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        ' PerDifetto rounds midpoints toward zero, so 13.65 also becomes 13.6 here,
                        ' while 13.75 becomes 13.7 where ToEven gives 13.8. For values that are not
                        ' on a midpoint, both branches give the same result.
                        Risultato = FunzioniListini.ArrotondaMetaVersoZero(Iteratore.Current("VALORE") + ((Iteratore.Current("VALORE") / 100) * VariazionePrezzo), PosizioneDecimaleArrotondamento)
                    End If
                ElseIf TipoVariazione = FunzioniListini.TipoVariazionePrezzo.Valore Then
                    ' Value mode adds VariazionePrezzo as an absolute amount. For example, VALORE
                    ' 7.25 plus 0.5 with 1 decimal gives 7.75, which ToEven rounds to 7.8.
                    If Arrotondamento = Arrotondamento.Classico Then
                        Risultato = Math.Round(Iteratore.Current("VALORE") + (VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = Arrotondamento.PerDifetto Then
                        ' Same midpoint-toward-zero rounding as the percentage branch. With the
                        ' same numbers, 7.75 becomes 7.7 here instead of 7.8.
                        Risultato = FunzioniListini.ArrotondaMetaVersoZero(Iteratore.Current("VALORE") + (VariazionePrezzo), PosizioneDecimaleArrotondamento)
                    End If
                End If
                ' The new row copies the original's tariff key, destination, control type,
                ' bracket, starting quantity, value type and preferred flag. Only the period and
                ' the recalculated value change. The original row is left as it is.
                If Not CreaRigaTariffaVettore(DBdata, DBdataTran, Iteratore.Current("CHIAVETARIFFA"), Iteratore.Current("TIPODESTINAZIONE"), Iteratore.Current("CODDESTINAZIONE"), _
                                                NuovaValiditaDa, NuovaValiditaA, Iteratore.Current("TIPOCONTROLLO"), Iteratore.Current("NUMEROSCAGLIONE"), _
                                              Iteratore.Current("QTADA"), Risultato, Iteratore.Current("TIPOVALORE"), Iteratore.Current("PREFERITO")) Then
                    Throw New Exception("er_InserisciRiga_Dati")
                End If
            End While
            ' Also returned when no row matches, in which case nothing is inserted.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The batch counterpart of the single-tariff check. It runs the connection-taking overload
    ''' inside one transaction and returns its code, or "er_ControllaDuplicaValidita" if opening or
    ''' committing fails.
    ''' </summary>
    Public Function ControllaDuplicaValiditaMassa(ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, _
                                        ByVal codicefornitore As String, ByVal codiceprodotto As String, _
                                         ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                          ByVal Validita As Integer, _
                                          ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                         ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, _
                                         ByVal TipoContr As TipoControllo, _
                                           ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim risultato As String = ControllaDuplicaValiditaMassa(DBSys, DBData, DBDataTran, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, _
                                                   tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, TipoDest, _
                                                   CodDest, TipoContr, ChiaveTask, Count)

            ' Committed whatever code the check returned. Only an exception leads to the rollback
            ' below.
            DBDataTran.Commit()
            DBSys.Close()
            DBData.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return "er_ControllaDuplicaValidita"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

#End Region
End Class
