' Updates, deletes and inserts lot quality-control analysis rows, and reads the samples that
' belong to a quality control, all through ODBC against the company database named by
' Login.DBAziendaString. Most operations come in pairs. A public overload opens its own connection
' and transaction, commits on success and rolls back on failure. An overload taking the caller's
' connection and transaction runs the actual SQL and reports failure as False or -1 after logging.
' Reads follow the same shape without a transaction, and every sample row is mapped through one
' shared row-to-object helper. Inserting an analysis into an in-production control can also
' back-fill forced-positive readings for samples already taken.
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing

Partial Public Class FunzioniControlloQualita

#Region "dati analisi lotti"
    ''' <summary>
    ''' Standalone entry point: opens a fresh connection, starts a transaction, delegates to the
    ''' overload below and commits. The inner overload swallows its own exceptions and only returns
    ''' False, so that False is turned into an exception here to reach the Catch block and roll
    ''' back. Returns False after logging on any failure, including a failed Open.
    ''' </summary>
    Public Function ModificaAnalisiControlloQualitaLotti(Chiave As Integer, Descrizione As String, TipoAnalisi As String, TipoRilevazione As TipoRilevazione, TipoConfronto As TipoConfronto, _
                                            UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, _
                                            Note As String, ValoreBase As Decimal, TolleranzaNegativa As Decimal, TolleranzaPositiva As Decimal, QuoteCritiche As Boolean, _
                                            Frequenza As FrequenzaAnalisi, DescrizioneFrequenza As String, PezziPzH As Decimal, OrePzH As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaAnalisiControlloQualitaLotti(DBData, DBDataTran, Chiave, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, _
                                UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note, ValoreBase, TolleranzaNegativa, _
                                TolleranzaPositiva, QuoteCritiche, Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH) Then
                Throw New Exception("er_ModificaAnalisiControlloQualitaLotti")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if the connection failed to open or BeginTransaction
            ' threw, so the rollback is guarded.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection was already closed before Return; this closes it on every
            ' other path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits or rolls back. It
    ''' builds one UPDATE for row CHIAVE and stamps the audit columns with the current timestamp,
    ''' user and tab application. If anything fails it logs and returns False, leaving the rollback
    ''' decision to the caller.
    ''' </summary>
    Public Function ModificaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Descrizione As String, TipoAnalisi As String, TipoRilevazione As TipoRilevazione, _
                        TipoConfronto As TipoConfronto, UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, _
                         Note As String, ValoreBase As Decimal, TolleranzaNegativa As Decimal, TolleranzaPositiva As Decimal, QuoteCritiche As Boolean, _
     Frequenza As FrequenzaAnalisi, DescrizioneFrequenza As String, PezziPzH As Decimal, OrePzH As Decimal) As Boolean
        Try
            Dim sSQL As String
            sSQL = "UPDATE dt_lotti_co_ana"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' Concatenating with an empty string turns a Nothing user into an empty one, and
            ' apostrophes are doubled so the value stays a well-formed quoted SQL literal.
            sSQL &= " PWUTENTE='" & (Login.Utente & "").Replace("'", "''") & "',"
            sSQL &= " PWPROGRAMMA='" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            sSQL &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione) & "',"
            sSQL &= " TIPOANALISI='" & Utility.ValidateString(TipoAnalisi) & "',"
            ' Each enum value maps to a one-letter code. There is no Case Else, so a value outside
            ' these five adds no assignment and TIPORILEVAZIONE keeps its stored value.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva
                    sSQL &= " TIPORILEVAZIONE='D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana
                    sSQL &= " TIPORILEVAZIONE='B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione
                    sSQL &= " TIPORILEVAZIONE='S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica
                    sSQL &= " TIPORILEVAZIONE='N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale
                    sSQL &= " TIPORILEVAZIONE='T',"
            End Select
            ' Comparison type is stored as the symbol '=', '>' or '<', or as 'C' for a range. As
            ' above, an unmatched value leaves the column unchanged.
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale
                    sSQL &= " TIPOCONFRONTO='=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore
                    sSQL &= " TIPOCONFRONTO='>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore
                    sSQL &= " TIPOCONFRONTO='<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra
                    sSQL &= " TIPOCONFRONTO='C',"
            End Select
            sSQL &= " UM='" & Utility.ValidateString(UM & "") & "',"
            sSQL &= " NUMERODECIMALI=" & NumeroDecimali & ","
            sSQL &= " VALORIPREDEFINITI='" & Utility.ValidateString(ValoriPredefiniti & "") & "',"
            sSQL &= " LABORATORIO='" & Utility.ValidateString(Laboratorio & "") & "',"
            sSQL &= " STRUMENTO='" & Utility.ValidateString(Strumento & "") & "',"
            sSQL &= " LIVELLOANALISI='" & Utility.ValidateString(LivelloAnalisi & "") & "',"
            sSQL &= " NOTE='" & Utility.ValidateString(Note & "") & "',"
            ' Decimals are rounded to 6 places and written as bare numeric literals. ToString
            ' follows the current culture, so a comma separator is swapped for a dot. For example,
            ' 12.3456789 under an Italian culture rounds to 12.345679, ToString gives "12,345679",
            ' and the SQL receives 12.345679.
            sSQL &= " VALOREBASE=" & Math.Round(ValoreBase, 6).ToString.Replace(",", ".") & ","
            sSQL &= " TOLLERANZANEGATIVA=" & Math.Round(TolleranzaNegativa, 6).ToString.Replace(",", ".") & ","
            sSQL &= " TOLLERANZAPOSITIVA=" & Math.Round(TolleranzaPositiva, 6).ToString.Replace(",", ".") & ","
            ' Boolean.ToString yields True or False, which is lowered and stored as the quoted
            ' text 'true' or 'false'.
            sSQL &= " QUOTECRITICHE='" & QuoteCritiche.ToString.ToLower & "',"
            Select Case Frequenza
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProd
                    sSQL &= " FREQUENZA='I',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.PezziOra
                    sSQL &= " FREQUENZA='H',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CampioScatola
                    sSQL &= " FREQUENZA='C',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.CicloProd
                    sSQL &= " FREQUENZA='P',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.FineProd
                    sSQL &= " FREQUENZA='F',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdPezziOra
                    sSQL &= " FREQUENZA='IH',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScatola
                    sSQL &= " FREQUENZA='IC',"
                Case FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScaPzH
                    sSQL &= " FREQUENZA='IZ',"
            End Select
            sSQL &= " DESCRIZIONEFREQUENZA='" & Utility.ValidateString(DescrizioneFrequenza & "") & "',"
            sSQL &= " PEZZIPZH=" & Math.Round(PezziPzH, 6).ToString.Replace(",", ".") & ","
            ' This is the last SET assignment and carries no trailing comma, so any column
            ' appended after it must add one here.
            sSQL &= " OREPZH=" & Math.Round(OrePzH, 6).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE=" & Chiave

            Dim CmdSql As New OdbcCommand(sSQL, DBdata, DBdataTran)

            ' Exactly one row must change. Zero means no row has this CHIAVE, and more than one
            ' means the key matched several rows; both are reported as failure through the Catch.
            Dim iRecordAggiornati As Integer = CmdSql.ExecuteNonQuery
            If iRecordAggiornati <> 1 Then Throw New Exception("er_ModificaAnalisiCapitolatoControllo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as the update: its own connection and transaction, with a rollback when
    ''' the inner delete reports False.
    ''' </summary>
    Public Function EliminaAnalisiControlloQualitaLotti(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaAnalisiControlloQualitaLotti(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaAnalisiControlloQualitaLotti")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the analysis row by key through Utility.DeleteRecord, passing the filter as a list
    ''' of conditions. The call must report exactly one deleted row, otherwise the method logs and
    ''' returns False without touching the transaction.
    ''' </summary>
    Public Function EliminaAnalisiControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim ChiaveSelection As New Specialized.StringCollection
            ChiaveSelection.Add("CHIAVE=" & Chiave)
            Dim iRecordCancellati As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_co_ana", ChiaveSelection, True)
            If iRecordCancellati <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that returns the new analysis key, or -1 on any failure. Any non-positive key from
    ''' the inner overload counts as failure, so the whole insert, including any back-filled
    ''' readings, is rolled back.
    ''' </summary>
    Public Function InserisciAnalisiControlloQualitaLottiInCorso(ChiaveControlloQualita As Integer, ChiaveAnalisiCapitolato As Integer, ChiaveCapitolato As Integer, Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As TipoRilevazione, TipoConfronto As TipoConfronto, _
                                          UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, _
                                          Note As String, ValoreBase As Decimal, TolleranzaNegativa As Decimal, TolleranzaPositiva As Decimal, QuoteCritiche As Boolean, _
                                          Frequenza As FrequenzaAnalisi, DescrizioneFrequenza As String, PezziPzH As Decimal, OrePzH As Decimal, settaOldRilevAsPositivo As Boolean) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim iChiaveRiga As Integer = InserisciAnalisiControlloQualitaLottiInCorso(DBData, DBDataTran, ChiaveControlloQualita, ChiaveAnalisiCapitolato, ChiaveCapitolato, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, _
                                                      UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, _
                                                      Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva, QuoteCritiche, _
                                                      Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH, settaOldRilevAsPositivo)
            If iChiaveRiga <= 0 Then Throw New Exception("er_InserisciAnalisiControlloQualitaLottiInCorso_" & ChiaveControlloQualita & "_" & ChiaveAnalisiCapitolato)
            DBDataTran.Commit()
            DBData.Close()
            Return iChiaveRiga
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new analysis for an existing quality control and, when requested, gives
    ''' already-taken samples a forced-positive reading for it. All steps share the caller's
    ''' transaction. A failure in the back-fill loop therefore returns -1, and the caller's rollback
    ''' also removes the inserted analysis.
    ''' </summary>
    Public Function InserisciAnalisiControlloQualitaLottiInCorso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveControlloQualita As Integer, ChiaveAnalisiCapitolato As Integer, ChiaveCapitolato As Integer, Codice As String, Descrizione As String, TipoAnalisi As String, TipoRilevazione As TipoRilevazione, TipoConfronto As TipoConfronto, _
                                   UM As String, NumeroDecimali As Integer, ValoriPredefiniti As String, Laboratorio As String, Strumento As String, LivelloAnalisi As String, _
                                   Note As String, ValoreBase As Decimal, TolleranzaNegativa As Decimal, TolleranzaPositiva As Decimal, QuoteCritiche As Boolean, _
                                   Frequenza As FrequenzaAnalisi, DescrizioneFrequenza As String, PezziPzH As Decimal, OrePzH As Decimal, settaOldRilevAsPositivo As Boolean) As Integer
        Try
            Dim oCC As ControlloQualitaLotti = RecuperaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita)
            ' The control must exist; a non-positive key from the lookup is treated as not found
            ' and aborts before anything is written.
            If oCC.Chiave <= 0 Then Throw New Exception("er_controlloQu_" & ChiaveControlloQualita)

            ' The new row's key becomes the return value and is also the analysis key of every
            ' back-filled reading.
            Dim iNewId As Integer = InserisciAnalisiControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita, ChiaveAnalisiCapitolato, ChiaveCapitolato, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, _
                               UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, _
                               Note, ValoreBase, TolleranzaNegativa, TolleranzaPositiva, QuoteCritiche, _
                               Frequenza, DescrizioneFrequenza, PezziPzH, OrePzH)
            If iNewId <= 0 Then Throw New Exception("er_InserisciAnalisiControlloQualitaLotti_" & ChiaveControlloQualita & "_" & ChiaveAnalisiCapitolato)

            ' Back-fill runs only when requested and only for in-production controls; otherwise
            ' the method returns right after the plain insert.
            If settaOldRilevAsPositivo AndAlso oCC.TipoControllo = TipoControllo.inProduzione Then
                Dim oTestataLotto As TestataLotto = RecuperaTestataLotto(DBdata, DBdataTran, oCC.ChiaveTestataLotto)
                If oTestataLotto.Chiave <= 0 Then Throw New Exception("er_lotto_" & oCC.ChiaveTestataLotto)
                ' Back-fill is further restricted to lots whose origin is internal production with
                ' a positive origin reference; other lots get none.
                If oTestataLotto.TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.ProduzioneInterna AndAlso oTestataLotto.ChiaveTestataRiferimentoOrigine > 0 Then
                    Dim dtNow As Date = Date.Now()
                    ' Analyses of this control are loaded once into a hashtable keyed by analysis
                    ' key, so each reading below finds its analysis definition without another
                    ' query.
                    Dim tabAnalisiControlloQualita As Hashtable = RecuperaHashAnalisiControlloQualitaLotti(DBdata, DBdataTran, oCC.Chiave)
                    ' Samples come back ordered by sample number, and each one is examined on its
                    ' own.
                    Dim elencoCampioniControlloQualita As ArrayList = RecuperaListaCampioniControlloQualitaLotti(DBdata, DBdataTran, oCC.Chiave)
                    For Each oCampioneCC As CampioneControlloQualitaLotti In elencoCampioniControlloQualita
                        Dim trovataRilevazioneCorrispondenze As Boolean = False
                        Dim chiaveTestataLottoOrigine As Integer = 0
                        Dim elencoRilevazioniCC As ArrayList = RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBdata, DBdataTran, oCampioneCC.Chiave)
                        For Each oRilevazioneCC As RilevazioneCampioneControlloQualitaLotti In elencoRilevazioniCC
                            ' If a reading's analysis key is missing from the table, Item returns
                            ' Nothing and the next member access throws, which ends the whole
                            ' method with -1.
                            Dim oAnalisi As AnalisiControlloQualitaLotti = tabAnalisiControlloQualita.Item(oRilevazioneCC.ChiaveAnalisi)
                            Dim useForControl As Boolean = False
                            ' Frequency match rule: PezziOra, InizioProdPezziOra and
                            ' InizioProdCambioScaPzH are interchangeable with each other, while
                            ' any other frequency must be identical. For example, an existing
                            ' PezziOra analysis matches a new InizioProdPezziOra one. An existing
                            ' InizioProd analysis does not match, because it is outside that group
                            ' and differs.
                            If oAnalisi.Frequenza = FrequenzaAnalisi.InizioProdCambioScaPzH OrElse oAnalisi.Frequenza = FrequenzaAnalisi.PezziOra OrElse oAnalisi.Frequenza = FrequenzaAnalisi.InizioProdPezziOra Then
                                If Frequenza = FrequenzaAnalisi.InizioProdCambioScaPzH OrElse Frequenza = FrequenzaAnalisi.PezziOra OrElse Frequenza = FrequenzaAnalisi.InizioProdPezziOra Then
                                    useForControl = True
                                End If
                            ElseIf oAnalisi.Frequenza = Frequenza Then
                                useForControl = True
                            End If
                            ' A reading qualifies only if its analysis also has the same level and
                            ' exactly the same PezziPzH and OrePzH values as the new analysis. The
                            ' first qualifying reading wins, and its origin lot key is kept for
                            ' the new reading. Exit For leaves only the inner loop, so the next
                            ' sample is still processed.
                            If oAnalisi.LivelloAnalisi = LivelloAnalisi AndAlso useForControl AndAlso oAnalisi.PezziPzH = PezziPzH And oAnalisi.OrePzH = OrePzH Then
                                trovataRilevazioneCorrispondenze = True
                                chiaveTestataLottoOrigine = oRilevazioneCC.ChiaveTestataLottoOrigine
                                Exit For
                            End If
                        Next
                        If trovataRilevazioneCorrispondenze Then ' ho trovato una Rilevazione Corrispondente
                            'inserisco rilevazione automatica con la sola Quantita compilata e vado avanti senza lavorare la quantita
                            Dim IdRilev As Integer = InserisciRilevazioneCampioneControlloQualitaLotti(DBdata, DBdataTran, oCampioneCC.Chiave, iNewId, ChiaveControlloQualita, 0, "", EsitoRilevazioneCampione.PositivoForzato, "automatic insert new analysis", oCampioneCC.DataOraCreazione, oCampioneCC.DipendenteCreazione, chiaveTestataLottoOrigine, oCampioneCC.Quantita)
                            If IdRilev <= 0 Then Throw New Exception("er_InserisciRilevazioneCampioneControlloQualitaLotti_" & oCampioneCC.Chiave)
                        End If
                    Next
                End If
            End If
            Return iNewId
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region
#Region "Campioni"
    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must have called MoveNext
    ''' first. On any exception it logs and rethrows, so the calling function fails as a whole.
    ''' </summary>
    Private Function RiempiStrutturaCampioneControlloQualitaLotti(ByVal RigheDati As IEnumerator) As CampioneControlloQualitaLotti
        Try
            Dim Campione As New CampioneControlloQualitaLotti
            Campione.Chiave = RigheDati.Current("CHIAVE")
            Campione.ChiaveControlloQualita = RigheDati.Current("CHIAVECONTROLLOQUALITA")
            Campione.NumeroCampione = RigheDati.Current("NUMEROCAMPIONE")
            ' ESITO codes P, N, PF and NF map to the four explicit outcomes; any other text,
            ' including an empty one, becomes Nessuno.
            Select Case RigheDati.Current("ESITO")
                Case "P"
                    Campione.Esito = EsitoRilevazioneCampione.Positivo
                Case "N"
                    Campione.Esito = EsitoRilevazioneCampione.Negativo
                Case "PF"
                    Campione.Esito = EsitoRilevazioneCampione.PositivoForzato
                Case "NF"
                    Campione.Esito = EsitoRilevazioneCampione.NegativoForzato
                Case Else
                    Campione.Esito = EsitoRilevazioneCampione.Nessuno
            End Select
            Campione.Nota = RigheDati.Current("NOTA")
            Campione.DataOraCreazione = RigheDati.Current("DATAORACREAZIONE")
            Campione.DipendenteCreazione = RigheDati.Current("DIPENDENTECREAZIONE")
            Campione.Quantita = RigheDati.Current("QUANTITA")
            Return Campione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection, reads without a transaction and closes in Finally. Nothing is
    ''' returned only when something fails; a key with no row gives back a freshly constructed,
    ''' unfilled object instead.
    ''' </summary>
    Public Function RecuperaCampioneControlloQualitaLotti(Chiave As Integer) As CampioneControlloQualitaLotti
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaCampioneControlloQualitaLotti(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function



    ''' <summary>
    ''' Convenience overload for a caller that already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaCampioneControlloQualitaLotti(ByRef DBdata As OdbcConnection, Chiave As Integer) As CampioneControlloQualitaLotti
        Try
            Return RecuperaCampioneControlloQualitaLotti(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCampioneControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As CampioneControlloQualitaLotti
        Try
            Dim Campione As New CampioneControlloQualitaLotti

            Dim sSQL As String = "SELECT * FROM dt_lotti_co_cam WHERE CHIAVE=" & Chiave
            Dim CmdSql As Odbc.OdbcCommand = Nothing
            ' In ADO.NET, a command on a connection with a pending local transaction must be bound
            ' to that transaction, so the constructor is chosen by whether one was passed.
            If DBdataTran Is Nothing Then
                CmdSql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                CmdSql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim DAdapt As New Odbc.OdbcDataAdapter(CmdSql)
            Dim MyDataTable As New DataTable

            DAdapt.Fill(MyDataTable)

            ' Each returned row overwrites the previous result, so if several rows shared the key,
            ' the last one read is returned. With no rows, the empty object created above is
            ' returned.
            Dim RigheDati As IEnumerator = MyDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Campione = RiempiStrutturaCampioneControlloQualitaLotti(RigheDati)
            End While
            Return Campione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns all samples of a control. Nothing signals an error,
    ''' while a control with no samples gives an empty list.
    ''' </summary>
    Public Function RecuperaListaCampioniControlloQualitaLotti(ChiaveControlloQualita As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaCampioniControlloQualitaLotti(DBData, Nothing, ChiaveControlloQualita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Overload for a caller with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaListaCampioniControlloQualitaLotti(ByRef DBdata As OdbcConnection, ChiaveControlloQualita As Integer) As ArrayList
        Try
            Return RecuperaListaCampioniControlloQualitaLotti(DBdata, Nothing, ChiaveControlloQualita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCampioniControlloQualitaLotti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveControlloQualita As Integer) As ArrayList
        Try
            Dim elenco As New ArrayList
            ' Ordering by NUMEROCAMPIONE fixes the list order, which is also the order in which
            ' the back-fill loop above visits samples.
            Dim sSQL As String = "SELECT * FROM dt_lotti_co_cam WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControlloQualita
            sSQL &= " ORDER BY NUMEROCAMPIONE"

            Dim CmdSql As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdSql = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                CmdSql = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim DAdapt As New Odbc.OdbcDataAdapter(CmdSql)
            Dim MyDataTable As New DataTable

            DAdapt.Fill(MyDataTable)

            Dim RigheDati As IEnumerator = MyDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                elenco.Add(RiempiStrutturaCampioneControlloQualitaLotti(RigheDati))
            End While
            Return elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

End Class
