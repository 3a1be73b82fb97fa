' Reads, inserts, updates and deletes quality-control sample readings in table
' dt_lotti_co_cam_ril, decides whether a running production step needs a new analysis sample, and
' files a quality-control PDF in the document archive. Most operations come in pairs: a public
' wrapper opens its own ODBC connection and transaction from Login, calls the overload of the same
' name that takes a caller's connection and transaction, then commits or rolls back depending on
' the result. Every change to a reading (insert, update, delete) ends by calling
' AggiornaEsitoCampioneControlloQualitaLotti inside the same transaction, so the stored outcome of
' the whole sample is recomputed and rolled back together with the reading. Errors are logged
' through Utility.LogRecord and turned into sentinel return values instead of being rethrown.
Imports Siberix.Report
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Linq
Imports TelnoVan
Partial Public Class FunzioniControlloQualita

#Region "RilevazioneCampioneControlloQualitaLotti"

    ''' <summary>
    ''' Loads every reading of one sample and maps each row through
    ''' RiempiStrutturaRilevazioneCampioneControlloQualitaLotti. With a transaction the query runs
    ''' inside it, so readings that the same transaction has written but not yet committed are
    ''' visible. A sample with no readings gives an empty list, while an error gives Nothing, so
    ''' callers can tell the two cases apart.
    ''' </summary>
    Public Function RecuperaListaRilevazioniCampioneControlloQualitaLotti(ByRef DBdata As OdbcConnection,
                                                                          ByRef DBdataTran As OdbcTransaction,
                                                                          ChiaveCampione As Integer) As ArrayList
        Try
            Dim listaRilevazioni As New ArrayList
            ' The key is an Integer, so concatenating it can only produce a numeric literal.
            Dim SQLQuery As String = "SELECT * FROM dt_lotti_co_cam_ril WHERE CHIAVECAMPIONE=" & ChiaveCampione
            Dim DBCommand As OdbcCommand = Nothing
            ' The transaction is optional here, unlike in the write methods: passing Nothing runs
            ' the read directly on the connection.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim ds As New DataTable
            DBAdapter.Fill(ds)
            For Each row As DataRow In ds.Rows
                listaRilevazioni.Add(RiempiStrutturaRilevazioneCampioneControlloQualitaLotti(row))
            Next
            Return listaRilevazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <returns>-1 errore, 0 errore di validazione, >0 inserimento ok</returns>
    Public Function InserisciRilevazioneCampioneControlloQualitaLotti(ChiaveCampione As Integer,
                                                                      ChiaveAnalisi As Integer,
                                                                      ChiaveControlloQualita As Integer,
                                                                      ValoreNumerico As Decimal,
                                                                      ValoreText As String,
                                                                      Esito As EsitoRilevazioneCampione,
                                                                      Nota As String,
                                                                      DataOraCreazione As Date,
                                                                      DipendenteCreazione As String,
                                                                      ChiaveTestataLottoOrigine As Integer,
                                                                      QuantitaCampione As Decimal) As Integer
        ' Wrapper that owns the connection and transaction. The overload below does the work, and
        ' this method only decides between commit and rollback.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ris As Integer = InserisciRilevazioneCampioneControlloQualitaLotti(DBdata, DBdataTran, ChiaveCampione, ChiaveAnalisi, ChiaveControlloQualita, ValoreNumerico, ValoreText, Esito, Nota, DataOraCreazione, DipendenteCreazione, ChiaveTestataLottoOrigine, QuantitaCampione)
            ' A result of 0 (inserted key not found) or -1 (error) is turned into an exception, so
            ' both paths end in the rollback branch.
            If ris <= 0 Then Throw New Exception("er_InserisciRilevazioneCampioneControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()

            ' On success this returns the sample key that was passed in, not the new reading key
            ' returned by the inner overload. On failure it returns -1.
            Return ChiaveCampione
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' A State value of 0 means Closed. The Finally block closes a connection that was left
            ' open by an exception before the explicit Close.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <returns>-1 errore, 0 errore di validazione, >0 inserimento ok</returns>
    Public Function InserisciRilevazioneCampioneControlloQualitaLotti(ByRef DBdata As OdbcConnection,
                                                                      ByRef DBdataTran As OdbcTransaction,
                                                                      ChiaveCampione As Integer,
                                                                      ChiaveAnalisi As Integer,
                                                                      ChiaveControlloQualita As Integer,
                                                                      ValoreNumerico As Decimal,
                                                                      ValoreText As String,
                                                                      Esito As EsitoRilevazioneCampione,
                                                                      Nota As String,
                                                                      DataOraCreazione As Date,
                                                                      DipendenteCreazione As String,
                                                                      ChiaveTestataLottoOrigine As Integer,
                                                                      QuantitaCampione As Decimal) As Integer
        ' Builds a single INSERT, reads back the new key and recomputes the sample outcome.
        ' Everything runs in the caller's transaction, so the caller must commit or roll back.
        ' Returns the new key, 0 if it could not be read back, or -1 on any exception.
        Try

            Dim SQLQuery As String = "INSERT INTO dt_lotti_co_cam_ril (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLQuery &= "CHIAVE,CHIAVECAMPIONE,CHIAVEANALISI,CHIAVECONTROLLOQUALITA,VALORENUMERICO,VALORETEXT,ESITO,NOTA,DATAORACREAZIONE,DIPENDENTECREAZIONE,CHIAVETESTATALOTTOORIGINE,QUANTITACAMPIONE)"
            ' The lock and audit columns are filled from the session: INUSE=0, USERINUSE holds the
            ' session id, and PWUTENTE and DITTA hold the user and company. The key lookup below
            ' depends on USERINUSE holding the session id.
            SQLQuery &= " VALUES(0,'" & Login.SessionID & "','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            ' The new key is computed inside the statement as the current maximum plus one, or 1
            ' when the table is empty.
            SQLQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_co_cam_ril AS NEWK),"
            SQLQuery &= ChiaveCampione & ","
            SQLQuery &= ChiaveAnalisi & ","
            SQLQuery &= ChiaveControlloQualita & ","
            ' Rounds to 6 decimals and swaps a decimal comma for a dot, so the literal stays valid
            ' SQL under a comma culture. For example, 1,2345678 becomes 1.234568.
            SQLQuery &= Math.Round(ValoreNumerico, 6).ToString.Replace(",", ".") & ","
            ' Appending "" turns a Nothing argument into an empty string before validation, so the
            ' column gets '' instead of an exception.
            SQLQuery &= "'" & Utility.ValidateString(ValoreText & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            ' Maps the outcome enum to the stored codes: P, N, PF for forced positive, and NF for
            ' forced negative.
            Select Case Esito
                Case EsitoRilevazioneCampione.Positivo
                    SQLQuery &= "'P',"
                Case EsitoRilevazioneCampione.Negativo
                    SQLQuery &= "'N',"
                Case EsitoRilevazioneCampione.PositivoForzato
                    SQLQuery &= "'PF',"
                Case EsitoRilevazioneCampione.NegativoForzato
                    SQLQuery &= "'NF',"
            End Select
            SQLQuery &= "'" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            ' Uses a fixed yyyy-MM-dd HH:mm:ss format with invariant culture, so the literal does
            ' not depend on the machine's regional settings.
            SQLQuery &= "'" & DataOraCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLQuery &= "'" & Utility.ValidateString(DipendenteCreazione & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            SQLQuery &= ChiaveTestataLottoOrigine & ","
            SQLQuery &= Math.Round(QuantitaCampione, 6).ToString.Replace(",", ".") & ")"

            Dim objCommand As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Dim res As Integer = objCommand.ExecuteNonQuery()
            ' Any row count other than exactly one is treated as a failure and ends in the catch,
            ' which returns -1.
            If res <> 1 Then Throw New Exception("er_InserisciCampioneControlloQualitaLotti")

            Dim ris As Integer = 0
            'Recuperca chiave inserita'
            SQLQuery = "SELECT MAX(CHIAVE) FROM dt_lotti_co_cam_ril WHERE USERINUSE='" & Login.SessionID & "'"
            objCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Appending "" turns a Nothing or DBNull scalar into an empty string, so ris stays 0
            ' instead of failing in Integer.Parse.
            Dim objReader As String = objCommand.ExecuteScalar() & ""
            If objReader <> "" Then
                ris = Integer.Parse(objReader)
            End If

            ' Recomputes the sample's overall outcome now that it has a new reading. If this
            ' fails, the method returns -1 even though the INSERT succeeded, and the wrapper's
            ' rollback undoes both.
            Dim EsitoCampione As Boolean = AggiornaEsitoCampioneControlloQualitaLotti(DBdata, DBdataTran, ChiaveCampione, ChiaveControlloQualita)
            If Not EsitoCampione Then Throw New Exception("er_AggiornaEsitoCampioneControlloQualitaLotti")

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with the same commit and rollback pattern as the insert. It returns True only if the
    ''' inner update and the outcome recalculation both succeed.
    ''' </summary>
    Public Function ModificaRilevazioneCampioneControlloQualitaLotti(Chiave As Integer,
                                                                     ValoreNumerico As Decimal,
                                                                     ValoreText As String,
                                                                     Esito As EsitoRilevazioneCampione,
                                                                     Nota As String,
                                                                     DataOraCreazione As Date,
                                                                     DipendenteCreazione As String,
                                                                     ChiaveTestataLottoOrigine As Integer,
                                                                     QuantitaCampione As Decimal) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ris As Boolean = ModificaRilevazioneCampioneControlloQualitaLotti(DBdata, DBdataTran, Chiave, ValoreNumerico, ValoreText, Esito, Nota, DataOraCreazione, DipendenteCreazione, ChiaveTestataLottoOrigine, QuantitaCampione)
            If Not ris Then Throw New Exception("er_ModificaRilevazioneCampioneControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the values of one existing reading, identified by Chiave, in the caller's
    ''' transaction. The sample and control keys are not changed.
    ''' </summary>
    Public Function ModificaRilevazioneCampioneControlloQualitaLotti(ByRef DBdata As OdbcConnection,
                                                                     ByRef DBdataTran As OdbcTransaction,
                                                                     Chiave As Integer,
                                                                     ValoreNumerico As Decimal,
                                                                     ValoreText As String,
                                                                     Esito As EsitoRilevazioneCampione,
                                                                     Nota As String,
                                                                     DataOraCreazione As Date,
                                                                     DipendenteCreazione As String,
                                                                     ChiaveTestataLottoOrigine As Integer,
                                                                     QuantitaCampione As Decimal) As Boolean
        Try
            ' The existing row is read first for two reasons: to fail early when the key does not
            ' exist (Chiave <= 0), and to get the sample and control keys needed for the outcome
            ' recalculation, because the UPDATE does not carry them.
            Dim RilevazioneDaModificare As RilevazioneCampioneControlloQualitaLotti = RecuperaRilevazioneCampioneControlloQualitaLotti(DBdata, DBdataTran, Chiave)
            If RilevazioneDaModificare.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneCampioneControlloQualitaLotti")

            Dim SQLQuery As String = "UPDATE dt_lotti_co_cam_ril"
            ' PWDATA takes the database server's timestamp, not the client clock, while the user
            ' and program columns come from Login.
            SQLQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= " VALORENUMERICO=" & Math.Round(ValoreNumerico, 6).ToString.Replace(",", ".") & ","
            SQLQuery &= " VALORETEXT='" & Utility.ValidateString(ValoreText & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            ' Uses the same outcome codes as the insert, written here as ESITO assignments.
            Select Case Esito
                Case EsitoRilevazioneCampione.Positivo
                    SQLQuery &= " ESITO='P',"
                Case EsitoRilevazioneCampione.Negativo
                    SQLQuery &= " ESITO='N',"
                Case EsitoRilevazioneCampione.PositivoForzato
                    SQLQuery &= " ESITO='PF',"
                Case EsitoRilevazioneCampione.NegativoForzato
                    SQLQuery &= " ESITO='NF',"
            End Select
            SQLQuery &= " NOTA='" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            SQLQuery &= " DATAORACREAZIONE='" & DataOraCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLQuery &= " DIPENDENTECREAZIONE='" & Utility.ValidateString(DipendenteCreazione & "", TelnoVan.TelnoVan.MatchType.Generico) & "',"
            SQLQuery &= " CHIAVETESTATALOTTOORIGINE=" & ChiaveTestataLottoOrigine & ","
            SQLQuery &= " QUANTITACAMPIONE=" & Math.Round(QuantitaCampione, 6).ToString.Replace(",", ".")

            ' Only the row with this key is updated. The check below requires exactly one affected
            ' row.
            SQLQuery &= " WHERE CHIAVE=" & Chiave

            Dim objCommand As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Dim ris As Integer = objCommand.ExecuteNonQuery()
            If ris <> 1 Then Throw New Exception("er_ModificaAnalisiCapitolatoControllo")

            ' Uses the keys read before the update, so the recalculation targets the sample this
            ' reading belongs to.
            Dim EsitoCampione As Boolean = AggiornaEsitoCampioneControlloQualitaLotti(DBdata, DBdataTran, RilevazioneDaModificare.ChiaveCampione, RilevazioneDaModificare.ChiaveControlloQualita)
            If Not EsitoCampione Then Throw New Exception("er_AggiornaEsitoCampioneControlloQualitaLotti")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper taking an Integer key. It converts the key with CStr for the overload below, which
    ''' converts it back with CInt.
    ''' </summary>
    Public Function EliminaRilevazioneCampioniControlloQualitaLotti(Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ris As Boolean = EliminaRilevazioneCampioniControlloQualitaLotti(DBdata, DBdataTran, CStr(Chiave))
            If Not ris Then Throw New Exception("er_EliminaRilevazioneCampioniControlloQualitaLotti")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one reading and recomputes the sample outcome in the caller's transaction. A
    ''' non-numeric Chiave makes CInt throw, and that is caught and returned as False.
    ''' </summary>
    Public Function EliminaRilevazioneCampioniControlloQualitaLotti(ByRef DBdata As Odbc.OdbcConnection,
                                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                                    Chiave As String) As Boolean
        Try
            ' The row must be read before deletion, because once the row is deleted its sample and
            ' control keys can no longer be retrieved for the outcome recalculation.
            Dim RilevazioneDaEliminare As RilevazioneCampioneControlloQualitaLotti = RecuperaRilevazioneCampioneControlloQualitaLotti(DBdata, DBdataTran, CInt(Chiave))
            If RilevazioneDaEliminare.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneCampioneControlloQualitaLotti")

            Dim listacondizioni As New Specialized.StringCollection
            listacondizioni.Add("CHIAVE=" & Chiave)
            ' Deletion goes through Utility.DeleteRecord with a single CHIAVE condition, and the
            ' result must be exactly one deleted row.
            Dim ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_co_cam_ril", listacondizioni, True)
            If ris <> 1 Then Throw New Exception("er_DeleteRecord")

            Dim AggiornaEsito As Boolean = AggiornaEsitoCampioneControlloQualitaLotti(DBdata, DBdataTran, RilevazioneDaEliminare.ChiaveCampione, RilevazioneDaEliminare.ChiaveControlloQualita)
            If Not AggiornaEsito Then Throw New Exception("er_AggiornaEsitoCampioneControlloQualitaLotti")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any authorised analysis of the control needs a new sample for the
    ''' current production step, and False when none does or on any error. It runs on DBdata without
    ''' a transaction, and that includes the reader queries below.
    ''' </summary>
    Public Function IfControlloQualitaNecessitaAnalisi(ByRef DBdata As OdbcConnection, Controllo As ControlloQualitaLotti, UtilmaRilevazioneProd As FunzioniOrdiniProduzione.RilevazioneOre, LivelliAnalisiAutorizzati As String) As Boolean
        Try
            'Recupera programma produzione per ottenere i tempi ciclo'
            Dim FunOrd As New FunzioniOrdiniProduzione(Login)
            ' The production phase supplies the planned total hours. A missing phase (Chiave <= 0)
            ' ends in the catch, so the method returns False.
            Dim ProgrammaProdDati As FunzioniOrdiniProduzione.FasediProduzione = FunOrd.RecuperaFasediProduzione(DBdata, UtilmaRilevazioneProd.ChiaveFase)
            If ProgrammaProdDati.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            Dim TotOreProgProd As Decimal = ProgrammaProdDati.TotaleOre

            ' A Year of 1 or less means the end time is still the default Date, so the step is
            ' still open. The hours since it started are then added. For example, 4 planned hours
            ' plus a start 1.5 hours ago gives 5.5.
            If UtilmaRilevazioneProd.DataOraFine.Year <= 1 Then
                'Aggiunge ore dello scollego 
                TotOreProgProd = TotOreProgProd + Date.Now.Subtract(UtilmaRilevazioneProd.DataOraInizio).TotalHours
            End If

            'Recupera tutte le analisi associate al controllo'
            Dim AnalisiISO As ArrayList = RecuperaListaAnalisiControlloQualitaLotti(DBdata, Controllo.Chiave)
            For Each Analisi As AnalisiControlloQualitaLotti In AnalisiISO
                ' An analysis is considered only when its level appears anywhere inside the
                ' authorised levels string, which is a substring match. For example, level B
                ' matches "ABC".
                If (LivelliAnalisiAutorizzati & "").Trim.IndexOf(Analisi.LivelloAnalisi) <> -1 Then
                    Dim TotCampioneEff As Decimal = 0
                    Dim DataCampione As Date
                    Dim NumeroCampioni As Integer = 0
                    ' One aggregate row per analysis: total sampled quantity, time of the latest
                    ' reading, and number of readings, all for this control and this analysis.
                    Dim SQLQuery As String = "SELECT SUM(QUANTITACAMPIONE),MAX(DATAORACREAZIONE),COUNT(*) AS NUMCO FROM dt_lotti_co_cam_ril"
                    SQLQuery &= " WHERE CHIAVECONTROLLOQUALITA=" & Controllo.Chiave
                    SQLQuery &= " AND CHIAVEANALISI=" & Analisi.Chiave
                    Dim DBCommand As New OdbcCommand(SQLQuery, DBdata)
                    Dim objReader As OdbcDataReader = DBCommand.ExecuteReader()
                    While objReader.Read()
                        ' Columns are read by their expression text, which relies on the ODBC
                        ' driver naming unaliased aggregates that way. With no readings, SUM is
                        ' NULL, so TotCampioneEff stays 0 and DataCampione stays the default Date.
                        If Not objReader("SUM(QUANTITACAMPIONE)") Is Nothing AndAlso objReader("SUM(QUANTITACAMPIONE)") IsNot DBNull.Value Then
                            TotCampioneEff = objReader("SUM(QUANTITACAMPIONE)")
                            DataCampione = objReader("MAX(DATAORACREAZIONE)")
                        End If
                        If objReader("NUMCO") IsNot DBNull.Value Then
                            NumeroCampioni = objReader("NUMCO")
                        End If
                    End While
                    objReader.Close()

                    ' FineProd and CampioScatola have no check here, so those analyses never make
                    ' this method return True.
                    Select Case Analisi.Frequenza
                        Case FrequenzaAnalisi.InizioProd
                            If TotCampioneEff <= 0 Then Return True
                        Case FrequenzaAnalisi.FineProd
                            'Per i controlli di fine produzione si attende lo stato di scollego del barcode della scatola per attivare il controllo.'
                        Case FrequenzaAnalisi.CampioScatola

                        Case FrequenzaAnalisi.CicloProd
                            ' Checks only when the produced quantity is an exact multiple of the
                            ' per-sample piece count. For example, quantity 100 with PezziPzH 25
                            ' requires 4 samples, so 3 existing readings return True.
                            If (UtilmaRilevazioneProd.Quantita Mod Analisi.PezziPzH) = 0 Then
                                If Math.Abs(UtilmaRilevazioneProd.Quantita / Analisi.PezziPzH) > NumeroCampioni Then Return True
                            End If
                        Case FrequenzaAnalisi.InizioProdPezziOra
                            ' The first sample is required before any hourly rule applies.
                            If TotCampioneEff <= 0 Then Return True

                            Dim TotalePezziRichiesti As Integer = 0
                            ' Counts the whole intervals of OrePzH that fit into the hours. For
                            ' example, 5.5 hours with OrePzH 2 gives 2 intervals. With PezziPzH 3
                            ' the required quantity is 6, so a sampled total of 4 returns True.
                            If Analisi.OrePzH > 0 Then TotalePezziRichiesti = Math.Truncate(TotOreProgProd / Analisi.OrePzH)
                            If TotalePezziRichiesti > 0 Then
                                If (Analisi.PezziPzH * TotalePezziRichiesti) > TotCampioneEff Then Return True
                            End If

                            ' Time is measured from the latest reading if it is after the start of
                            ' the step, otherwise from the start. Without readings DataCampione is
                            ' the default Date, so the start of the step is used.
                            If DataCampione > UtilmaRilevazioneProd.DataOraInizio Then
                                If Date.Now.Subtract(DataCampione).TotalHours > Analisi.OrePzH Then Return True
                            Else
                                If Date.Now.Subtract(UtilmaRilevazioneProd.DataOraInizio).TotalHours > Analisi.OrePzH Then Return True
                            End If
                        Case FrequenzaAnalisi.InizioProdCambioScatola
                            ' Only the first-sample rule applies here. Any other trigger for this
                            ' frequency is not handled in this method.
                            If TotCampioneEff <= 0 Then Return True

                        Case FrequenzaAnalisi.InizioProdCambioScaPzH
                            ' Same rules as InizioProdPezziOra: first sample, then required
                            ' quantity per interval, then elapsed hours since the last sample.
                            If TotCampioneEff <= 0 Then Return True

                            Dim TotalePezziRichiesti As Integer = 0
                            If Analisi.OrePzH > 0 Then TotalePezziRichiesti = Math.Truncate(TotOreProgProd / Analisi.OrePzH)
                            If TotalePezziRichiesti > 0 Then
                                If (Analisi.PezziPzH * TotalePezziRichiesti) > TotCampioneEff Then Return True
                            End If

                            If DataCampione > UtilmaRilevazioneProd.DataOraInizio Then
                                If Date.Now.Subtract(DataCampione).TotalHours > Analisi.OrePzH Then Return True
                            Else
                                If Date.Now.Subtract(UtilmaRilevazioneProd.DataOraInizio).TotalHours > Analisi.OrePzH Then Return True
                            End If
                        Case FrequenzaAnalisi.PezziOra
                            ' Same quantity and elapsed-time rules as above, but without requiring
                            ' an initial sample first.
                            Dim TotalePezziRichiesti As Integer = 0
                            If Analisi.OrePzH > 0 Then TotalePezziRichiesti = Math.Truncate(TotOreProgProd / Analisi.OrePzH)
                            If TotalePezziRichiesti > 0 Then
                                If (Analisi.PezziPzH * TotalePezziRichiesti) > TotCampioneEff Then Return True
                            End If

                            If DataCampione > UtilmaRilevazioneProd.DataOraInizio Then
                                If Date.Now.Subtract(DataCampione).TotalHours > Analisi.OrePzH Then Return True
                            Else
                                If Date.Now.Subtract(UtilmaRilevazioneProd.DataOraInizio).TotalHours > Analisi.OrePzH Then Return True
                            End If
                    End Select
                End If
            Next

            ' Reached only when no authorised analysis met its condition.
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
   

#Region "Documentale"

    ''' <summary>
    ''' Wrapper that opens two connections, the company database and the document archive, each with
    ''' its own transaction. It returns the attachment code from the overload below, or 0 on
    ''' failure.
    ''' </summary>
    Public Function ArchiviaDocControlloQualita(ChiaveControllo As String, IndirizzoFileTemporaneo As String, TipoDocumento As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim ris As Integer = ArchiviaDocControlloQualita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveControllo, IndirizzoFileTemporaneo, TipoDocumento)
            If ris <= 0 Then Throw New Exception("er_ArchiviaDocControlloQualita")

            ' DBdataTran is cleared right after its commit, so that if the archive commit then
            ' fails, the catch does not try to roll back a transaction that is already committed.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return ris
        Catch ex As Exception
            ' Rolls back whichever transactions are still pending. After a partial commit only the
            ' archive transaction is rolled back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Each connection is closed independently, because either one may still be open after
            ' an exception.
            If DBdata.State <> 0 Then DBdata.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Files a PDF for one quality-control record. It overwrites the attachment already linked to
    ''' the record for this document type, or saves a new one and registers its search filters. Both
    ''' connections and transactions belong to the caller.
    ''' </summary>
    Public Function ArchiviaDocControlloQualita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ChiaveControllo As String, IndirizzoFileTemporaneo As String, TipoDocumento As String) As Integer
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim ControlloDati As ControlloQualitaLotti = RecuperaControlloQualitaLotti(DBdata, DBdataTran, CInt(ChiaveControllo))
            If ControlloDati.Chiave <= 0 Then Throw New Exception("er_RecuperaControllo")

            Dim TitoloDocumento As String = ""
            ' Default index prefix CQ_. An unrecognised TipoDocumento keeps this prefix and leaves
            ' the title empty.
            Dim Idx As String = "CQ_" & ControlloDati.NumeroControllo
            ' Each known document type sets its own title and index prefix. For control number 12
            ' of type HTPMODCONTRFINALE, the file name is CQF_12.pdf.
            Select Case TipoDocumento
                Case "HTPMODCONTRENTRATA"
                    TitoloDocumento = "PIANO DI CONTROLLO MATERIALE IN ENTRATA " & ControlloDati.NumeroControllo
                    Idx = "CQE_" & ControlloDati.NumeroControllo
                Case "HTPMODCONTRFINALE"
                    TitoloDocumento = "PIANO DI CONTROLLO FINALE " & ControlloDati.NumeroControllo
                    Idx = "CQF_" & ControlloDati.NumeroControllo
                Case "HTPMODRESPCONTROL"
                    TitoloDocumento = "Modulo di registrazione responsabile controllo " & ControlloDati.NumeroControllo
                    Idx = "CQC_" & ControlloDati.NumeroControllo
                Case "HTPMODCONTROPERA"
                    TitoloDocumento = "Modulo di registrazione controllo operatore " & ControlloDati.NumeroControllo
                    Idx = "CQO_" & ControlloDati.NumeroControllo
            End Select
            Dim Filename As String = Idx & ".pdf"

            'Inserimento documento'
            Dim risAllegato As Integer = 0
            ' Looks up an existing attachment by the control key and document type. A Codice
            ' greater than 0 means one is already linked.
            Dim AllegatoDati As FunzioniDocumentale.DocumentProperty = Documentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, ControlloDati.Chiave, TipoDocumento)
            If AllegatoDati.Codice > 0 Then
                'Esite già allegato lo sovrascrive'
                risAllegato = CInt(Documentale.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CLng(AllegatoDati.Codice), IndirizzoFileTemporaneo, Nothing, Nothing, Nothing, Filename, FunzioniDocumentale.TipoPercorso.PWArchivio))
                If risAllegato <= 0 Then Throw New Exception("er_SovraScriviFile")
            Else
                ' A new archive file is created, linked to the control key, with the control date
                ' as the document date. The returned code identifies the new attachment.
                risAllegato = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Filename, IndirizzoFileTemporaneo, ControlloDati.Chiave, TitoloDocumento, TipoDocumento, Idx, "", "", Login.Utente, 0, "pdf", ControlloDati.DataControllo, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
                If risAllegato <= 0 Then Throw New Exception("er_SalvaFile")

                'Inserimento filtri'
                Dim AggiornaFiltri As Boolean = Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, risAllegato, "", "", ControlloDati.ChiaveTestataLotto, "", "", "", "", "", "", "", "", "", "", 0, "", Decimal.Zero, Nothing)
                If Not AggiornaFiltri Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' Returns the attachment code, either the overwritten or the new one, and 0 on any
            ' error.
            Return risAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Wrapper around the receipt-check insert for the given movement list. A result of 0 counts as
    ''' success, and only a negative result rolls back.
    ''' </summary>
    Public Function InserisciControlloRiceMerce(listaKMov As String, ByRef infoErrore As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ris As Integer = InserisciControlloRiceMerce(DBdata, DBdataTran, listaKMov, infoErrore)
            If ris < 0 Then Throw New Exception("er_InserisciControlloRiceMerce")

            DBdataTran.Commit()
            DBdata.Close()
            Return ris
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' On any failure infoErrore is reset to an empty string, so the caller gets -1 with no
            ' message, even if the inner call had set one.
            infoErrore = ""
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

End Class
