' Creates, edits, renumbers, deletes and re-evaluates the samples of a lot quality control in
' table dt_lotti_co_cam, and reads their readings from dt_lotti_co_cam_ril, all through ODBC with
' SQL built as text. Most operations come in pairs. A public wrapper opens a connection from
' Login.DBAziendaString, begins a transaction, calls the overload that takes the connection and
' transaction, and commits only when that overload reports success. The overload does the SQL
' work, logs any exception through Utility.LogRecord and returns -1, False or Nothing instead of
' throwing, so it can also run inside a caller's larger transaction. Deleting a sample removes its
' readings first, and recomputing a sample outcome is followed by AggiornaControlloQualitaLotti on
' the owning control.
Imports TelnoVan.TelnoVan
Imports TelnoVan

Partial Public Class FunzioniControlloQualita

#Region "controllo qualita lotti: campioni"

    ''' <summary>
    ''' inserisce campioni su controlli qualita dei lotti gestita da casse, blister, imballo
    ''' </summary>
    Function InserisciCampioneControlloQualitaLotti(ByVal ChiaveControlloQualita As Integer, ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String, ByVal Quantita As Decimal) As Integer
        'inizio transazione
        Dim DBdata As New Odbc.OdbcConnection
        ' Declared outside the Try so the Catch can roll back whatever was started. It stays
        ' Nothing if Open or BeginTransaction fails, and in that case there is nothing to roll
        ' back.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The overload catches its own errors and returns -1 instead of throwing. Converting a
            ' result of zero or less into an exception is what sends control to the Catch and
            ' triggers the rollback.
            Dim Risultato As Integer = InserisciCampioneControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita, Nota, DataOraCreazione, DipendenteCreazione, Quantita)
            If Risultato <= 0 Then Throw New Exception("er_InserisciCampioneControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            ' Undoes both MAX reads and the insert together, so a failed call leaves no partial
            ' row behind.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Runs on every path, including the early return after Commit, so the connection is
            ' never left open even when Close was not reached.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Expects an open connection with an active transaction and never commits. The caller decides
    ''' the outcome from the return value, which is the new CHIAVE on success and -1 on any error.
    ''' </summary>
    Function InserisciCampioneControlloQualitaLotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveControlloQualita As Integer, ByVal Nota As String, ByVal DataOraCreazione As Date, ByVal DipendenteCreazione As String, ByVal Quantita As Decimal) As Integer

        Try
            'determino la chiave successiva
            Dim NewChiave As Integer = 1
            ' The key is computed as MAX(CHIAVE)+1 inside the caller's transaction rather than
            ' supplied by the database.
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_lotti_co_cam"
            Dim SelectOdbcCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" turns a DBNull result on an empty table into an empty string, so the
            ' key starts at 1. For example, MAX = 41 gives NewChiave = 42.
            Dim MaxChiave As String = CStr(SelectOdbcCmd.ExecuteScalar() & "")
            If MaxChiave <> "" Then
                NewChiave = Integer.Parse(MaxChiave) + 1
            End If

            'determino il numero cam
            Dim NewNumeroCam As Integer = 1
            ' The sample number is counted per quality control and not across the whole table. The
            ' first sample of a control gets 1, and one whose current maximum is 3 gets 4.
            SQLString = "SELECT MAX(NUMEROCAMPIONE) FROM dt_lotti_co_cam WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControlloQualita
            SelectOdbcCmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim MaxNumeroCam As String = CStr(SelectOdbcCmd.ExecuteScalar() & "")
            If MaxNumeroCam <> "" Then
                NewNumeroCam = Integer.Parse(MaxNumeroCam) + 1
            End If

            'eseguo inserimento
            SQLString = "INSERT INTO dt_lotti_co_cam (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,CHIAVECONTROLLOQUALITA,NUMEROCAMPIONE,ESITO,NOTA,DATAORACREAZIONE,DIPENDENTECREAZIONE,QUANTITA)"
            ' DITTA is taken from Login.Azienda and PWUTENTE from Login.Utente, so the row is
            ' stamped with the session and not with the DipendenteCreazione argument.
            SQLString &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "',''," & NewChiave & "," & ChiaveControlloQualita & "," & NewNumeroCam & ","
            ' A new sample has no outcome yet. AggiornaEsitoCampioneControlloQualitaLotti or
            ' ModificaCampioneControlloQualitaLotti fills it in later.
            SQLString &= "''," 'esito iniziale
            SQLString &= "'" & Utility.ValidateString(Nota & "", MatchType.FreeText) & "',"
            ' Invariant culture keeps the date text in a fixed yyyy-MM-dd HH:mm:ss form whatever
            ' the regional settings are.
            SQLString &= "'" & DataOraCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLString &= "'" & Utility.ValidateString(DipendenteCreazione & "", MatchType.FreeText) & "',"
            ' ToString uses the current culture, so a comma decimal separator is swapped for a dot
            ' to form a SQL numeric literal. For example, 1,2345678 becomes 1.234568 after
            ' rounding to six decimals.
            SQLString &= Math.Round(Quantita, 6).ToString().Replace(",", ".") & ")"

            SelectOdbcCmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim CountInsert As Integer = SelectOdbcCmd.ExecuteNonQuery()
            ' Anything other than exactly one inserted row is treated as failure, and the method
            ' returns -1.
            If CountInsert <> 1 Then Throw New Exception("er_InserisciCampioneControlloQualitaLotti")

            Return NewChiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the single-row update has been committed. On failure it rolls back
    ''' and returns False.
    ''' </summary>
    Function ModificaCampioneControlloQualitaLotti(ByVal Chiave As Integer, ByVal Esito As EsitoRilevazioneCampione, ByVal Nota As String, ByVal Quantita As Decimal, ByVal NumeroCampione As Integer) As Boolean
        'inizio transazione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The overload returns False rather than throwing, so this check is what routes a
            ' failed update into the rollback.
            Dim Risultato As Boolean = ModificaCampioneControlloQualitaLotti(DBdata, DBdataTran, Chiave, Esito, Nota, Quantita, NumeroCampione)
            If Not Risultato Then Throw New Exception("er_ModificaCampioneControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overwrites outcome, note, quantity and sample number of the row with key Chiave in the
    ''' caller's transaction. PWDATA, PWUTENTE and PWPROGRAMMA are restamped as well.
    ''' </summary>
    Function ModificaCampioneControlloQualitaLotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Esito As EsitoRilevazioneCampione, ByVal Nota As String, ByVal Quantita As Decimal, ByVal NumeroCampione As Integer) As Boolean
        Try
            'costruizione stringa SQL
            Dim SQLString As String = "UPDATE dt_lotti_co_cam"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Each outcome maps to the code stored in ESITO: P, N, PF or NF. A value outside these
            ' four adds no ESITO clause, so the stored outcome stays unchanged, and the SQL stays
            ' valid because every branch ends with its own comma.
            Select Case Esito
                Case EsitoRilevazioneCampione.Positivo
                    SQLString &= " ESITO='P',"
                Case EsitoRilevazioneCampione.Negativo
                    SQLString &= " ESITO='N',"
                Case EsitoRilevazioneCampione.PositivoForzato
                    SQLString &= " ESITO='PF',"
                Case EsitoRilevazioneCampione.NegativoForzato
                    SQLString &= " ESITO='NF',"
            End Select
            SQLString &= " NOTA='" & Utility.ValidateString(Nota & "", MatchType.FreeText) & "',"
            SQLString &= " QUANTITA=" & Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            ' Setting NUMEROCAMPIONE here does not renumber the other samples.
            ' RiordinaCampioniControlloQualitaLotti handles that separately.
            SQLString &= " NUMEROCAMPIONE=" & NumeroCampione
            SQLString &= " WHERE CHIAVE=" & Chiave

            Dim SelectOdbcCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim CountUpdate As Integer = SelectOdbcCmd.ExecuteNonQuery()

            ' The update must hit exactly one row. A missing key yields zero rows and therefore
            ' False.
            If CountUpdate <> 1 Then Throw New Exception("er_ModificaAnalisiCapitolatoControllo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' riordina i campioni numerandoli in modo consecutivo partendo da 1
    ''' </summary>
    Function RiordinaCampioniControlloQualitaLotti(ByVal ChiaveControlloQualita As Integer, ByVal ChiaveCampioneModificato As Integer, ByVal NumeroCampioneNew As Integer) As Boolean
        'inizio transazione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The whole renumbering is one transaction, so a failure on any single row leaves
            ' every number as it was.
            Dim Risultato As Boolean = RiordinaCampioniControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita, ChiaveCampioneModificato, NumeroCampioneNew)
            If Not Risultato Then Throw New Exception("er_RiordinaCampioniControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' riordina i campioni numerandoli in modo consecutivo partendo da 1
    ''' </summary>
    Function RiordinaCampioniControlloQualitaLotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveControlloQualita As Integer, ByVal ChiaveCampioneModificato As Integer, ByVal NumeroCampioneNew As Integer) As Boolean
        ' Expects the edited sample to already hold NumeroCampioneNew. Every other sample of the
        ' control gets the consecutive numbers left over, in the order
        ' RecuperaListaCampioniControlloQualitaLotti returns them.
        Try
            ' Reads inside the same transaction, so it sees any number change already made in it.
            Dim Campioni As ArrayList = RecuperaListaCampioniControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita)

            Dim NextNumeroCampione As Integer = 1

            ' Worked example: samples A, B, C, D are returned in that order, C is edited and
            ' NumeroCampioneNew = 2. A gets 1. For B the counter reaches 2, is bumped to 3, and B
            ' gets 3. C is skipped. D gets 4. The result is A1, C2, B3, D4.
            For Each Campione As CampioneControlloQualitaLotti In Campioni
                'salto il numero gia' assegnato a mano al campione modificato
                If NextNumeroCampione = NumeroCampioneNew Then NextNumeroCampione += 1

                'aggiorno tutti i campioni tranne quello modificato, che ha gia' il numero corretto
                If Campione.Chiave <> ChiaveCampioneModificato Then
                    Dim SQLString As String = "UPDATE dt_lotti_co_cam"
                    SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
                    SQLString &= " PWUTENTE='" & Login.Utente & "',"
                    SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                    SQLString &= " NUMEROCAMPIONE=" & NextNumeroCampione
                    ' Filtering on both the control and the sample key keeps the update inside the
                    ' control being renumbered.
                    SQLString &= " WHERE CHIAVECONTROLLOQUALITA=" & ChiaveControlloQualita & " AND CHIAVE=" & Campione.Chiave

                    Dim SelectOdbcCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                    Dim CountUpdate As Integer = SelectOdbcCmd.ExecuteNonQuery()

                    ' Here a count of one or more is accepted, whereas the other updates in this
                    ' code require exactly one.
                    If CountUpdate < 1 Then Throw New Exception("er_RiordinaCampioniControlloQualitaLotti")
                    ' The counter only advances for rows actually written, so the skipped edited
                    ' sample uses no number.
                    NextNumeroCampione += 1
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' elimina il campione e tutte le rilevazioni collegate
    ''' </summary>
    Function EliminaCampioneControlloQualitaLotti(ByVal Chiave As Integer) As Boolean
        'inizio transazione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The key is passed as text because that overload takes a string and builds its WHERE
            ' clause from it.
            Dim Risultato As Boolean = EliminaCampioneControlloQualitaLotti(DBdata, DBdataTran, CStr(Chiave))
            If Not Risultato Then Throw New Exception("er_EliminaCampioniControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' elimina il campione e tutte le rilevazioni collegate
    ''' </summary>
    Function EliminaCampioneControlloQualitaLotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        ' Deletes children before the parent: every reading of the sample first, then the sample
        ' row itself. All of it runs in the caller's transaction.
        Try
            'cancello le rilevazioni
            Dim Rilevazioni As ArrayList = RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBdata, DBdataTran, CInt(Chiave))
            For Each Rilevazione As RilevazioneCampioneControlloQualitaLotti In Rilevazioni
                Dim EliminazioneRilevazione As Boolean = EliminaRilevazioneCampioniControlloQualitaLotti(DBdata, DBdataTran, CStr(Rilevazione.Chiave))
                ' Stops at the first reading that fails to delete. The wrapper then rolls back the
                ' readings already removed.
                If Not EliminazioneRilevazione Then Throw New Exception("er_EliminaRilevazioneCampioniControlloQualitaLotti")
            Next

            Dim WC As Collections.Specialized.StringCollection

            'costruzione where condition
            WC = New Collections.Specialized.StringCollection

            'cancello il campione da dt_lotti_co_cam
            WC.Add("CHIAVE=" & Chiave)
            ' Exactly one sample row must be deleted. Zero rows, for example when the key does not
            ' exist, counts as failure even if no readings existed.
            Dim CountDeleted As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_co_cam", WC, True)
            If CountDeleted <> 1 Then Throw New Exception("er_DeleteRecord")

            'esito ok
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ridetermina l'esito del campione in base alle rilevazioni del campione ed aggiorna esito del controllo qulita del lotto in caso di variazione
    ''' </summary>
    Function AggiornaEsitoCampioneControlloQualitaLotti(ByVal ChiaveCampione As Integer, ByVal ChiaveControllo As Integer) As Boolean
        'inizio transazione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' Both the sample outcome and the follow-up update of the control commit together, or
            ' neither does.
            Dim Risultato As Boolean = AggiornaEsitoCampioneControlloQualitaLotti(DBdata, DBdataTran, ChiaveCampione, ChiaveControllo)
            If Not Risultato Then Throw New Exception("er_AggiornaEsitoCampioneControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' ridetermina l'esito del campione in base alle rilevazioni del campione ed aggiorna esito del controllo qulita del lotto in caso di variazione
    ''' </summary>
    Function AggiornaEsitoCampioneControlloQualitaLotti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCampione As Integer, ByVal ChiaveControllo As Integer) As Boolean
        ' The sample outcome is derived from its readings with a fixed priority: N, then NF, then
        ' PF, then P. Once the row is written, AggiornaControlloQualitaLotti is always called for
        ' ChiaveControllo.
        Try
            'conto i vari tipi di rilevazione
            Dim CountPositivi As Integer = 0
            Dim CountNegativi As Integer = 0
            Dim CountPositiviForzati As Integer = 0
            Dim CountNegativiForzati As Integer = 0

            'recupero le rilevazioni
            Dim Rilevazioni As ArrayList = RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBdata, DBdataTran, ChiaveCampione)
            'ciclo le rilevazioni e faccio la somma dei vari esiti
            For Each Rilevazione As RilevazioneCampioneControlloQualitaLotti In Rilevazioni
                ' A reading whose outcome is not one of the four values is counted nowhere. On its
                ' own it would leave every counter at zero.
                Select Case Rilevazione.Esito
                    Case EsitoRilevazioneCampione.Positivo : CountPositivi += 1
                    Case EsitoRilevazioneCampione.PositivoForzato : CountPositiviForzati += 1
                    Case EsitoRilevazioneCampione.Negativo : CountNegativi += 1
                    Case EsitoRilevazioneCampione.NegativoForzato : CountNegativiForzati += 1
                End Select
            Next

            'aggiorno il campione con il nuovo esito
            'costruizione stringa SQL
            Dim SQLString As String = "UPDATE dt_lotti_co_cam"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' One plain negative outweighs everything else. For example, 3 P, 1 PF and 1 NF give
            ' NF, while adding a single N gives N.
            If CountNegativi > 0 Then
                SQLString &= " ESITO='N'"
            ElseIf CountNegativiForzati <> 0 Then
                SQLString &= " ESITO='NF'"
            ElseIf CountPositiviForzati <> 0 Then
                SQLString &= " ESITO='PF'"
            ElseIf CountPositivi <> 0 Then
                SQLString &= " ESITO='P'"
            Else
                ' With no readings, or none with a recognised outcome, the sample is marked
                ' negative.
                SQLString &= " ESITO='N'"
            End If
            SQLString &= " WHERE CHIAVE=" & ChiaveCampione

            Dim SelectOdbcCmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim CountUpdate As Integer = SelectOdbcCmd.ExecuteNonQuery()

            If CountUpdate <> 1 Then Throw New Exception("er_ModificaAnalisiCapitolatoControllo")

            ' Runs after every successful sample update, not only when the outcome changed. A
            ' failure there makes the whole method return False.
            Dim Risultato As Boolean = AggiornaControlloQualitaLotti(DBdata, DBdataTran, ChiaveControllo)
            If Not Risultato Then Throw New Exception("er_AggiornaControlloQualitaLotti")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "controllo qualita lotti: rilevazioni"

    ''' <summary>
    ''' riempie struttura rilevazione campione controllo qualita lotti
    ''' </summary>
    Private Function RiempiStrutturaRilevazioneCampioneControlloQualitaLotti(ByVal RigheDati As IEnumerator) As RilevazioneCampioneControlloQualitaLotti
        ' Works on the current row of an enumerator the caller has already advanced with MoveNext.
        ' A DBNull in any converted column makes CInt, CDec, CStr or CDate throw, and the function
        ' then logs and returns Nothing.
        Try
            Dim ob As New RilevazioneCampioneControlloQualitaLotti
            ob.Chiave = CInt(RigheDati.Current("CHIAVE"))
            ob.ChiaveCampione = CInt(RigheDati.Current("CHIAVECAMPIONE"))
            ob.ChiaveAnalisi = CInt(RigheDati.Current("CHIAVEANALISI"))
            ob.ChiaveControlloQualita = CInt(RigheDati.Current("CHIAVECONTROLLOQUALITA"))
            ob.ValoreNumerico = CDec(RigheDati.Current("VALORENUMERICO"))
            ob.ValoreText = CStr(RigheDati.Current("VALORETEXT"))
            ' An ESITO outside P, N, PF and NF leaves Esito at its default value.
            Select Case RigheDati.Current("ESITO")
                Case "P" : ob.Esito = EsitoRilevazioneCampione.Positivo
                Case "N" : ob.Esito = EsitoRilevazioneCampione.Negativo
                Case "PF" : ob.Esito = EsitoRilevazioneCampione.PositivoForzato
                Case "NF" : ob.Esito = EsitoRilevazioneCampione.NegativoForzato
            End Select
            ob.Nota = CStr(RigheDati.Current("NOTA"))
            ob.DataOraCreazione = CDate(RigheDati.Current("DATAORACREAZIONE"))
            ob.DipendenteCreazione = CStr(RigheDati.Current("DIPENDENTECREAZIONE"))
            ob.ChiaveTestataLottoOrigine = CInt(RigheDati.Current("CHIAVETESTATALOTTOORIGINE"))
            ob.QuantitaCampione = CDec(RigheDati.Current("QUANTITACAMPIONE"))

            Return ob
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ricerca rilevazione campione controllo qualita lotti in base alla chiave
    ''' </summary>
    ''' <param name="Chiave">chiave</param>
    Public Function RecuperaRilevazioneCampioneControlloQualitaLotti(ByVal Chiave As Integer) As RilevazioneCampioneControlloQualitaLotti
        ' Read-only path: opens a connection but no transaction, and the Finally closes it once
        ' the result is computed.
        Dim DBData As New Odbc.OdbcConnection

        Try
            'apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passing a Nothing transaction makes the overload build its command without one.
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            Return RecuperaRilevazioneCampioneControlloQualitaLotti(DBData, DBDataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' ricerca rilevazione campione controllo qualita lotti in base alla chiave
    ''' </summary>
    ''' <param name="Chiave">chiave</param>
    Public Function RecuperaRilevazioneCampioneControlloQualitaLotti(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RilevazioneCampioneControlloQualitaLotti
        Try
            ' For callers that hold an open connection but no transaction. The connection is left
            ' open for the caller.
            Return RecuperaRilevazioneCampioneControlloQualitaLotti(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ricerca rilevazione campione controllo qualita lotti in base alla chiave
    ''' </summary>
    ''' <param name="Chiave">chiave</param>
    Public Function RecuperaRilevazioneCampioneControlloQualitaLotti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As RilevazioneCampioneControlloQualitaLotti
        ' Returns a filled structure for the row with key Chiave. When no row matches, it returns
        ' the empty structure created here, not Nothing, so callers cannot use Nothing to detect a
        ' missing row.
        Try
            Dim Output As New RilevazioneCampioneControlloQualitaLotti

            Dim SQLString As String
            ' CHIAVE is expected to be unique. If several rows matched, the loop below would keep
            ' only the last one.
            SQLString = "SELECT * FROM dt_lotti_co_cam_ril WHERE CHIAVE=" & Chiave

            'se non gli passo la tran, non ce l'ho
            Dim SelectOdbcCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SelectOdbcCmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SelectOdbcCmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            'eseguo ricerca e ciclo i record
            Dim SelectOdbcDA As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(SelectOdbcCmd)
            Dim SelectDT As DataTable = New DataTable
            ' The adapter loads the whole result into a DataTable, so the reader is closed before
            ' the rows are mapped.
            SelectOdbcDA.Fill(SelectDT)
            Dim DTEnum As IEnumerator = SelectDT.Rows.GetEnumerator()

            While DTEnum.MoveNext
                ' If mapping fails, Output becomes Nothing and the method returns Nothing for that
                ' key.
                Output = RiempiStrutturaRilevazioneCampioneControlloQualitaLotti(DTEnum)
            End While

            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction, delegates to the overload that takes
    ''' connection and transaction, and closes the connection in the Finally. It returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaListaRilevazioniCampioneControlloQualitaLotti(ByVal ChiaveCampione As Integer) As ArrayList
        Dim DBData As New Odbc.OdbcConnection

        Try
            'apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            Return RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBData, DBDataTran, ChiaveCampione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same listing for callers that already hold an open connection. A Nothing transaction is
    ''' passed, and the connection stays open.
    ''' </summary>
    Public Function RecuperaListaRilevazioniCampioneControlloQualitaLotti(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCampione As Integer) As ArrayList
        Try
            Return RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBdata, Nothing, ChiaveCampione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
