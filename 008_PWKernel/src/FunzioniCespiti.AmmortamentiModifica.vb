' Edits, closes, stamps and deletes rows of the an_prod_cesp_ammo table, then refreshes the
' figures that depend on them. Most operations come in pairs: a public wrapper opens its own
' connection from Login.DBAziendaString, usually begins a transaction, calls the overload that
' takes a connection and transaction, and commits or rolls back on its Boolean result. The inner
' overloads catch every exception, log it through Utility.LogRecord and return False, and callers
' in this file turn that False into a new exception, so a failure climbs to the outermost catch
' and the whole unit of work is rolled back. Deletion is the deepest path: EliminaAmmortamento
' checks the record, deletes it, then either recalculates the remaining rows of the same cespite
' or refreshes the cespite totals, and the bulk delete methods call it once per key. When UsaDitta
' is set, each statement is limited to rows whose DITTA is null, empty or equal to Login.Azienda.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCespiti


#Region "Ammortamenti"


    ''' <summary>
    ''' Rewrites every editable column of the row identified by Chiave with the values passed in,
    ''' and stamps PWDATA, PWUTENTE and PWPROGRAMMA. It refuses rows that cannot be loaded or whose
    ''' Chiusura is true, needs the UPDATE to hit exactly one row, and can refresh the cespite
    ''' afterwards. DBdataTran may be Nothing, in which case the statement runs on DBdata outside
    ''' any transaction.
    ''' </summary>
    Public Function ModificaAmmortamento(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            Chiave As Integer,
                                            ChiaveAmmoOrigine As Integer,
                                            ChiaveCostoFattura As Integer,
                                            Descrizione As String,
                                            Cespite As String,
                                            Componente As String,
                                            Anno As Integer,
                                            AnnoCosto As Integer,
                                            ValoreAcquisto As Decimal,
                                            ValoreAmmortamento As Decimal,
                                            ValoreFondo As Decimal,
                                            ValoreResiduo As Decimal,
                                            ValoreResiduoAnnoPrecedente As Decimal,
                                            PercentualeAmmortamento As Decimal,
                                            UsaDitta As Boolean,
                                            AggiornaDatiSuCespite As Boolean) As Boolean
        Try

            ' The current row is loaded only to validate it; none of its old values are reused in
            ' the UPDATE below.
            Dim mAmmortamento_Old As Ammortamento = RecuperaAmmortamento(DBdata, DBdataTran, Chiave, UsaDitta)
            ' A Chiave of zero or less on the loaded record counts as not found, so no update is
            ' attempted.
            If mAmmortamento_Old.Chiave <= 0 Then Throw New Exception("er_RecuperaAmmortamento_" & Chiave)
            ' Closed records cannot be edited here; ChiudiAmmortamento is the call that sets them
            ' closed.
            If mAmmortamento_Old.Chiusura Then Throw New Exception("Ammortamento_" & Chiave & " : CHIUSURA=true. non è possibile modificare l'ammortamento")

            Dim mSQLString As String = ""
            mSQLString = "UPDATE an_prod_cesp_ammo SET"
            mSQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            mSQLString &= " PWUTENTE='" & Login.Utente & "',"
            mSQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            mSQLString &= " CHIAVEAMMOORIGINE=" & ChiaveAmmoOrigine & ","
            mSQLString &= " CHIAVECOSTOFATTURA=" & ChiaveCostoFattura & ","
            mSQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.LIKE) & "',"
            mSQLString &= " CESPITE='" & Utility.ValidateString(Cespite, MatchType.LIKE) & "',"
            mSQLString &= " COMPONENTE='" & Utility.ValidateString(Componente, MatchType.LIKE) & "',"
            mSQLString &= " ANNO=" & Anno & ","
            mSQLString &= " ANNOCOSTO=" & AnnoCosto & ","
            ' Each decimal is rounded to six places and any comma becomes a dot, so the literal
            ' stays valid SQL whatever the thread culture: 12.3456789 rounds to 12.345679, an
            ' Italian culture prints it as "12,345679", and the Replace turns it back into
            ' 12.345679.
            mSQLString &= " VALOREACQUISTO=" & Math.Round(ValoreAcquisto, 6).ToString.Replace(",", ".") & ","
            mSQLString &= " VALOREAMMORTAMENTO=" & Math.Round(ValoreAmmortamento, 6).ToString.Replace(",", ".") & ","
            mSQLString &= " VALOREFONDO=" & Math.Round(ValoreFondo, 6).ToString.Replace(",", ".") & ","
            mSQLString &= " VALORERESIDUO=" & Math.Round(ValoreResiduo, 6).ToString.Replace(",", ".") & ","
            mSQLString &= " VALORERESIDUOANNOPRECEDENTE=" & Math.Round(ValoreResiduoAnnoPrecedente, 6).ToString.Replace(",", ".") & ","
            mSQLString &= " PERCENTUALEAMMORTAMENTO=" & Math.Round(PercentualeAmmortamento, 6).ToString.Replace(",", ".")
            ' With UsaDitta set, a row owned by another ditta does not match; the row-count check
            ' below then fails.
            mSQLString &= " WHERE CHIAVE=" & Chiave
            ' Rows whose DITTA is null or empty match whatever Login.Azienda is; this is the same
            ' ownership filter used throughout the file.
            If UsaDitta Then mSQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim mOdbcCommand As OdbcCommand = Nothing

            ' The transaction is attached only when the caller supplied one, and it must belong to
            ' the same connection the command is built on.
            If DBdataTran Is Nothing Then
                mOdbcCommand = New OdbcCommand(mSQLString, DBdata)
            Else
                mOdbcCommand = New OdbcCommand(mSQLString, DBdata, DBdataTran)
            End If

            ' Exactly one affected row is required; a count of zero, for example a missing key or
            ' a row filtered out by DITTA, throws so the caller gets False and can roll back.
            If mOdbcCommand.ExecuteNonQuery <> 1 Then Throw New Exception()

            ' The refresh uses the Cespite value just written, not the one the row held before the
            ' update.
            If AggiornaDatiSuCespite Then
                If Not AggiornaAmmortamentoCespite(DBdata, DBdataTran, Cespite, UsaDitta) Then Throw New Exception("er_AggiornaAmmortamentoCespite_" & Cespite)
            End If

            Return True

        Catch ex As Exception

            ' Because the failure is logged here and reported as False, a caller that rethrows
            ' logs the same failure a second time under its own message.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Changes only DESCRIZIONE, on a connection this method opens and closes itself; no
    ''' transaction is started, so the UPDATE takes effect as soon as it runs.
    ''' </summary>
    Public Function ModificaDescrizioneAmmortamento(Chiave As Integer,
                                                    ChiaveAmmoOrigine As Integer,
                                                    Descrizione As String,
                                                    UsaDitta As Boolean) As Boolean

        ' The connection is created outside Try so the Finally block can always reach it; if Open
        ' fails, the connection stays Closed and the Finally check skips Close.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed as the transaction, which selects the branch of the full overload
            ' that builds the command without one.
            If Not ModificaDescrizioneAmmortamento(DBData, Nothing, Chiave, ChiaveAmmoOrigine, Descrizione, UsaDitta) Then Throw New Exception("er_ModificaDescrizioneAmmortamento_" & Chiave)
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Finally runs on both paths and closes the connection only if an exception left it
            ' open; on success it is already closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works like the overload above but on a connection the caller owns and keeps open; still no
    ''' transaction is used.
    ''' </summary>
    Public Function ModificaDescrizioneAmmortamento(ByRef DBData As OdbcConnection,
                                                    Chiave As Integer,
                                                    ChiaveAmmoOrigine As Integer,
                                                    Descrizione As String,
                                                    UsaDitta As Boolean) As Boolean
        Try
            ' The error text names ChiaveAmmoOrigine because, when that key is positive, it rather
            ' than Chiave selects the rows.
            If Not ModificaDescrizioneAmmortamento(DBData, Nothing, Chiave, ChiaveAmmoOrigine, Descrizione, UsaDitta) Then Throw New Exception("er_ModificaDescrizioneAmmortamento_KAmmOri_" & ChiaveAmmoOrigine)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Updates DESCRIZIONE and the audit columns for either a single row or a whole group of rows,
    ''' and succeeds when at least one row changes. Unlike ModificaAmmortamento, it neither loads
    ''' the record nor looks at its Chiusura flag.
    ''' </summary>
    Public Function ModificaDescrizioneAmmortamento(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    Chiave As Integer,
                                                    ChiaveAmmoOrigine As Integer,
                                                    Descrizione As String,
                                                    UsaDitta As Boolean) As Boolean
        Try
            Dim mSQLString As String = ""
            mSQLString = "UPDATE an_prod_cesp_ammo SET"
            mSQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            mSQLString &= " PWUTENTE='" & Login.Utente & "',"
            mSQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            mSQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, MatchType.LIKE) & "'"

            ' A positive ChiaveAmmoOrigine replaces Chiave as the selector: with ChiaveAmmoOrigine
            ' = 57, every row whose CHIAVEAMMOORIGINE is 57 gets the new text and Chiave is
            ' ignored; with 0 or less, only the row whose CHIAVE equals Chiave is updated.
            If ChiaveAmmoOrigine > 0 Then
                mSQLString &= " WHERE CHIAVEAMMOORIGINE=" & ChiaveAmmoOrigine
            Else
                mSQLString &= " WHERE CHIAVE=" & Chiave
            End If

            If UsaDitta Then mSQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            Dim mOdbcCommand As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                mOdbcCommand = New OdbcCommand(mSQLString, DBdata)
            Else
                mOdbcCommand = New OdbcCommand(mSQLString, DBdata, DBdataTran)
            End If

            ' The check is at least one row rather than exactly one because the group form can
            ' match many rows; zero matches throws and returns False.
            If mOdbcCommand.ExecuteNonQuery < 1 Then Throw New Exception()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Sets the row's CHIUSURA flag inside a transaction of its own, committing only if the inner
    ''' overload succeeds.
    ''' </summary>
    Public Function ChiudiAmmortamento(Chiave As Integer, UsaDitta As Boolean) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction begins after Open, so if Open itself fails DBTran is still Nothing
            ' and the catch skips the rollback.
            DBTran = DBData.BeginTransaction
            If Not ChiudiAmmortamento(DBData, DBTran, Chiave, UsaDitta) Then Throw New Exception("er_ChiudiAmmortamento_" & Chiave)
            ' Commit comes before Close; if Commit throws, the catch below still rolls back
            ' through DBTran.
            DBTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Writes 1 into the CHIUSURA column of row Chiave through Utility.SetFlag, optionally
    ''' restricted by DITTA. After this, ModificaAmmortamento and EliminaAmmortamento throw for the
    ''' row, because both check Chiusura on the loaded record.
    ''' </summary>
    Public Function ChiudiAmmortamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, UsaDitta As Boolean) As Boolean
        Try

            ' Each condition is a separate entry: first the key, then, when UsaDitta is set, the
            ' DITTA restriction.
            Dim mListaCampi As New Specialized.StringCollection
            mListaCampi.Add("CHIAVE=" & Chiave)
            If UsaDitta Then mListaCampi.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            ' Success requires SetFlag to return exactly 1; any other result throws and yields
            ' False.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_ammo", 1, "CHIUSURA", mListaCampi) <> 1 Then Throw New Exception("er_SetFlag_ChiudiAmmortamento_" & Chiave)
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Stores KRegCont on one row inside a transaction opened and committed here, rolling back if
    ''' the inner overload fails.
    ''' </summary>
    Public Function AttribuisciKRegContAdAmmortamento(Chiave As Integer,
                                                        UsaDitta As Boolean,
                                                        KRegCont As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If Not AttribuisciKRegContAdAmmortamento(DBData, DBTran, Chiave, UsaDitta, KRegCont) Then Throw New Exception("er_AttribuisciKRegContAdAmmortamento_" & Chiave)
            DBTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes KRegCont into the KREGCONT column of row Chiave via Utility.SetFlag. Once a positive
    ''' value is stored, EliminaAmmortamento refuses to delete the row.
    ''' </summary>
    Public Function AttribuisciKRegContAdAmmortamento(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      Chiave As Integer,
                                                      UsaDitta As Boolean,
                                                      KRegCont As Integer) As Boolean
        Try

            Dim mListaCampi As New Specialized.StringCollection From {"CHIAVE=" & Chiave}
            If UsaDitta Then mListaCampi.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            ' Only a negative result from SetFlag counts as failure, so a result of 0 still
            ' returns True; ChiudiAmmortamento, by contrast, demands exactly 1.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_cesp_ammo", KRegCont, "KREGCONT", mListaCampi) < 0 Then Throw New Exception("er_er_AttribuisciKRegContAdAmmortamento__" & Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes one row, and optionally its ChiaveAmmortamentoOrigine group, inside a transaction
    ''' owned by this method, so a failure in the delete or in any later recalculation undoes
    ''' everything.
    ''' </summary>
    Public Function EliminaAmmortamento(Chiave As Integer,
                                            UsaDitta As Boolean,
                                            ListaParametriCespiti As Dictionary(Of String, String),
                                            RicalcolaListaAmmortamenti As Boolean,
                                            Optional ChiaveAmmortamentoOrigine As Integer = 0) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If Not EliminaAmmortamento(DBData, DBTran, Chiave, UsaDitta, ListaParametriCespiti, RicalcolaListaAmmortamenti, ChiaveAmmortamentoOrigine) Then Throw New Exception("Er_EliminaAmmortamento_" & Chiave)
            DBTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes row Chiave, plus every row of that CHIAVEAMMOORIGINE when ChiaveAmmortamentoOrigine
    ''' is not 0, then keeps the cespite consistent. With RicalcolaListaAmmortamenti set, it
    ''' rebuilds later rows from the nearest earlier-year row, or recalculates from the cespite's
    ''' coefficients when no earlier row is left; when the flag is off or no rows remain, it
    ''' refreshes the cespite totals instead.
    ''' </summary>
    Public Function EliminaAmmortamento(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            Chiave As Integer,
                                            UsaDitta As Boolean,
                                            ListaParametriCespiti As Dictionary(Of String, String),
                                            RicalcolaListaAmmortamenti As Boolean,
                                            Optional ChiaveAmmortamentoOrigine As Integer = 0) As Boolean
        Try

            ' The record is loaded before the delete because its Cespite, Anno,
            ' ChiaveCostoFattura, ChiaveAmmoOrigine, ChiaveRaggruppamento, AnnoCosto and
            ' ValoreAcquisto drive the recalculation after the row is gone.
            Dim mAmmortamento As Ammortamento = RecuperaAmmortamento(DBdata, DBdataTran, Chiave, UsaDitta)

            If mAmmortamento.Chiave <= 0 Then Throw New Exception("er_RecuperaAmmortamento_" & Chiave)
            ' These guards test only the row Chiave; the other rows matched through
            ' CHIAVEAMMOORIGINE below are not loaded here.
            If mAmmortamento.Chiusura Then Throw New Exception("Ammortamento_" & Chiave & " : CHIUSURA=true. non è possibile eliminare l'ammortamento")
            ' A positive KregCont, as set by AttribuisciKRegContAdAmmortamento, blocks deletion.
            If mAmmortamento.KregCont > 0 Then Throw New Exception("Ammortamento_" & Chiave & " : Registrato in contabilità. non è possibile eliminare l'ammortamento")

            Dim mStringa As String = "CHIAVE=" & Chiave
            ' The parentheses keep the OR together so the DITTA filter applies to both
            ' alternatives: Chiave 10 with origin 7 gives "(CHIAVE=10 OR CHIAVEAMMOORIGINE=7) AND
            ' (DITTA ...)"; without them AND would bind first, and rows of origin 7 belonging to
            ' any ditta would match.
            If ChiaveAmmortamentoOrigine <> 0 Then mStringa = "(" & mStringa & " OR CHIAVEAMMOORIGINE=" & ChiaveAmmortamentoOrigine & ")"
            If UsaDitta Then mStringa &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            Dim mListaRecord As New Specialized.StringCollection
            mListaRecord.Add(mStringa)

            ' At least one row must be deleted, otherwise the method fails before any
            ' recalculation.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_cesp_ammo", mListaRecord, True) < 1 Then Throw New Exception("Er_EliminaAmmortamento_" & Chiave)

            If RicalcolaListaAmmortamenti Then
                'devo ricalcolare i successivi

                Dim mListaAmmortamenti As ArrayList = RecuperaListaAmmortamenti(DBdata,
                                                                                DBdataTran,
                                                                                mAmmortamento.Cespite,
                                                                                UsaDitta,
                                                                                0,
                                                                                "",
                                                                                mAmmortamento.ChiaveCostoFattura,
                                                                                mAmmortamento.ChiaveAmmoOrigine,
                                                                                True)

                'per prima cosa recupero la prima chiave relativa all'anno precente a quello che devo eliminare
                Dim mChiaveAmmortamentoAnnoPrecedente As Integer = 0

                ' The list is read after the delete, so the removed row is no longer in it; a
                ' Nothing or empty list sends control to the cespite-totals refresh in the outer
                ' Else.
                If mListaAmmortamenti IsNot Nothing AndAlso mListaAmmortamenti.Count > 0 Then

                    ' Item returns Object, so .anno is resolved late-bound at run time; this is
                    ' the Anno of the first row in the list, later passed to the recalculation
                    ' routines.
                    Dim mAnnoPrecedente As Integer = mListaAmmortamenti.Item(0).anno
                    ' The loop keeps overwriting the key, so the result is the last row in list
                    ' order with an earlier Anno: for listed years 2019, 2020, 2022 and a deleted
                    ' 2021 row, it ends on the 2020 row's key.
                    For Each mAmmortamentoTemp As Ammortamento In mListaAmmortamenti
                        If mAmmortamentoTemp.Anno < mAmmortamento.Anno Then mChiaveAmmortamentoAnnoPrecedente = mAmmortamentoTemp.Chiave
                    Next

                    ' When an earlier-year row is found, recalculation restarts from that row and
                    ' carries forward; otherwise the rows are rebuilt from the cespite's
                    ' coefficients below.
                    If mChiaveAmmortamentoAnnoPrecedente > 0 Then
                        If Not RicalcolaAmmortamentiSucessivi(DBdata,
                                                              DBdataTran,
                                                              mChiaveAmmortamentoAnnoPrecedente,
                                                              UsaDitta,
                                                              ListaParametriCespiti) Then Throw New Exception("er_RicalcolaAmmortamentiSucessivi_" & mChiaveAmmortamentoAnnoPrecedente)
                    Else

                        'non lo ho trovato perchè era l'unico presente quindi devo ricalcolare gli ammortamenti con il metodo canonico
                        Dim mCespitePadre As String = ""
                        ' If RecuperaPadri returns any entries, the first parent supplies the
                        ' coefficients and this cespite is the child; with no parents, the cespite
                        ' plays both roles.
                        Dim mCespiteFiglio As String = ""

                        Dim mFunzioniDistintaBase As New FunzioniDistintaBase(Login)
                        Dim mListaPadri As ArrayList = mFunzioniDistintaBase.RecuperaPadri(DBdata, DBdataTran, mAmmortamento.Cespite, 0)
                        If mListaPadri.Count > 0 Then
                            mCespitePadre = mListaPadri.Item(0).Padre
                            mCespiteFiglio = mAmmortamento.Cespite
                        Else
                            mCespitePadre = mAmmortamento.Cespite
                            mCespiteFiglio = mAmmortamento.Cespite
                        End If

                        'utilizzo coefficienti di amm 
                        Dim mPercentualeAmmortamento As Decimal = 0
                        ' Both percentages start at 0 and are read back after
                        ' RecuperaPercentualeAmmortamentoDaCespite fills them.
                        Dim mPercentualeAmmortamentoPrimoAnno As Decimal = 0

                        ' The parent record supplies the coefficients; if its CodiceProdotto comes
                        ' back empty, no rebuild branch runs and the method still returns True.
                        Dim mCespitePadreStruct As Cespite = PrelevaCespite(DBdata,
                                                                            DBdataTran,
                                                                            mCespitePadre,
                                                                            UsaDitta,
                                                                            FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        If mCespitePadreStruct.CodiceProdotto <> "" Then

                            ' Three rebuild strategies follow, chosen by the deleted row: linked
                            ' to a ChiaveCostoFattura with no grouping, grouped under a positive
                            ' ChiaveRaggruppamento, or otherwise keyed by ChiaveAmmoOrigine.
                            If mAmmortamento.ChiaveCostoFattura > 0 AndAlso mAmmortamento.ChiaveRaggruppamento = 0 Then

                                'ricalcolo i dati di tutti gli ammortamenti sulla base dei costo fattura, uno ad uno
                                If Not EliminaAmmortamentiDaCostoFattura(DBdata,
                                                                         DBdataTran,
                                                                         mAmmortamento.ChiaveCostoFattura,
                                                                         UsaDitta,
                                                                         ListaParametriCespiti) Then Throw New Exception("er_EliminaAmmortamentiDaCostoFattura_" & mAmmortamento.ChiaveCostoFattura)

                                'recupero la percentuale di ammortamento
                                RecuperaPercentualeAmmortamentoDaCespite(DBdata,
                                                                         DBdataTran,
                                                                         mCespitePadreStruct,
                                                                         mCespitePadre,
                                                                         UsaDitta,
                                                                         mPercentualeAmmortamento,
                                                                         mPercentualeAmmortamentoPrimoAnno)
                                ' By this point every remaining row of the same ChiaveCostoFattura
                                ' has been deleted one by one without recalculation, and any of
                                ' those rows being closed or carrying KregCont has already made
                                ' the call fail. A negative percentage is treated as a failed
                                ' lookup.
                                If mPercentualeAmmortamento < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & mCespitePadre)
                                If mPercentualeAmmortamentoPrimoAnno < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoPrimoAnnoDaCespite_" & mCespitePadre)

                                ' The rebuild runs up to the current calendar year taken from
                                ' Date.Now, with mAnnoPrecedente, the year of the first listed
                                ' row, as the last argument.
                                If Not RicalcolaAmmortamentiCespite_DaCostoFattura(DBdata,
                                                                                   DBdataTran,
                                                                                   mCespitePadre,
                                                                                   mCespiteFiglio,
                                                                                   mPercentualeAmmortamento,
                                                                                   mPercentualeAmmortamentoPrimoAnno,
                                                                                   Date.Now.Year,
                                                                                   mAmmortamento.ChiaveCostoFattura,
                                                                                   UsaDitta,
                                                                                   ListaParametriCespiti,
                                                                                   mAnnoPrecedente) Then Throw New Exception("er_RicalcolaAMmortamentiCespite_DaCostoFattura_" & mAmmortamento.ChiaveCostoFattura)

                            ElseIf mAmmortamento.ChiaveRaggruppamento > 0 Then

                                ' Starting both at 0 means that if neither comes back positive,
                                ' the guard below skips the rebuild entirely.
                                mPercentualeAmmortamento = 0
                                mPercentualeAmmortamentoPrimoAnno = 0

                                RecuperaPercentualeAmmortamentoDaCespite(DBdata,
                                                                         DBdataTran,
                                                                         mCespitePadreStruct,
                                                                         mCespitePadre,
                                                                         UsaDitta,
                                                                         mPercentualeAmmortamento,
                                                                         mPercentualeAmmortamentoPrimoAnno)

                                ' One positive percentage is enough; this rebuild passes 0 for the
                                ' first two keys and identifies the rows by ChiaveRaggruppamento
                                ' instead.
                                If mPercentualeAmmortamento > 0 OrElse mPercentualeAmmortamentoPrimoAnno > 0 Then
                                    If Not RicalcolaAmmortamenti(DBdata,
                                                             DBdataTran,
                                                             0,
                                                             0,
                                                             mCespitePadre,
                                                             mCespiteFiglio,
                                                             mAmmortamento.AnnoCosto,
                                                             mAmmortamento.ValoreAcquisto,
                                                             mPercentualeAmmortamento,
                                                             mPercentualeAmmortamentoPrimoAnno,
                                                             mAnnoPrecedente,
                                                             Date.Now.Year,
                                                             mAmmortamento.ChiaveRaggruppamento,
                                                             UsaDitta,
                                                             ListaParametriCespiti) Then Throw New Exception("ER_RicalcolaAmmortamenti_" & mAmmortamento.ChiaveRaggruppamento)
                                End If

                            Else

                                ' Same lookup as the grouped branch; here the rebuild is keyed by
                                ' the deleted row's ChiaveAmmoOrigine, with 0 as the
                                ' ChiaveRaggruppamento.
                                mPercentualeAmmortamento = 0
                                mPercentualeAmmortamentoPrimoAnno = 0

                                RecuperaPercentualeAmmortamentoDaCespite(DBdata,
                                                                         DBdataTran,
                                                                         mCespitePadreStruct,
                                                                         mCespitePadre,
                                                                         UsaDitta,
                                                                         mPercentualeAmmortamento,
                                                                         mPercentualeAmmortamentoPrimoAnno)

                                ' When both percentages are 0, nothing is rebuilt and the method
                                ' returns True without refreshing the cespite totals.
                                If mPercentualeAmmortamento > 0 OrElse mPercentualeAmmortamentoPrimoAnno > 0 Then
                                    If Not RicalcolaAmmortamenti(DBdata,
                                                             DBdataTran,
                                                             0,
                                                             mAmmortamento.ChiaveAmmoOrigine,
                                                             mCespitePadre,
                                                             mCespiteFiglio,
                                                             mAmmortamento.AnnoCosto,
                                                             mAmmortamento.ValoreAcquisto,
                                                             mPercentualeAmmortamento,
                                                             mPercentualeAmmortamentoPrimoAnno,
                                                             mAnnoPrecedente,
                                                             Date.Now.Year,
                                                             0,
                                                             UsaDitta,
                                                             ListaParametriCespiti) Then Throw New Exception("ER_RicalcolaAmmortamenti_" & mAmmortamento.ChiaveAmmoOrigine)
                                End If

                            End If

                        End If


                    End If

                Else

                    'Qua aggiorno i dati finanziari sul cespite in quanto esistono solo registrazioni di accantonamenti per quel cespite
                    If Not AggiornaAmmortamentoCespite(DBdata,
                                                   DBdataTran,
                                                   mAmmortamento.Cespite,
                                                   UsaDitta) Then Throw New Exception("er_AggiornaAmmortamentoCespite_" & mAmmortamento.Cespite)

                End If

            Else

                'Qua aggiorno i dati finanziari sul cespite in quanto esistono solo registrazioni di accantonamenti per quel cespite
                If Not AggiornaAmmortamentoCespite(DBdata,
                                                   DBdataTran,
                                                   mAmmortamento.Cespite,
                                                   UsaDitta) Then Throw New Exception("er_AggiornaAmmortamentoCespite_" & mAmmortamento.Cespite)

            End If

            ' Committing is left to whichever caller owns the transaction.
            Return True

        Catch ex As Exception

            ' Any failure above ends here, including a False from a nested call that was turned
            ' into an exception; the partial delete is undone only if the caller rolls back its
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes all rows of one cespite, optionally narrowed by Anno and ChiaveCostoFattura, inside
    ''' a single transaction, so either every matching row goes or none does.
    ''' </summary>
    Public Function EliminaAmmortamentiCespite(Cespite As String,
                                           UsaDitta As Boolean,
                                        ListaParametriCespiti As Dictionary(Of String, String),
                                           Optional Anno As Integer = 0,
                                           Optional ChiaveCostoFattura As Integer = 0) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If Not EliminaAmmortamentiCespite(DBData, DBTran, Cespite, UsaDitta, ListaParametriCespiti, Anno, ChiaveCostoFattura) Then Throw New Exception("Er_EliminaAmmortamentiCespiteo_" & Cespite)
            DBTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Collects the keys of the matching rows and deletes each through EliminaAmmortamento without
    ''' recalculation, so each delete only refreshes the cespite totals. When no rows match, nothing
    ''' is deleted and the result is True.
    ''' </summary>
    Public Function EliminaAmmortamentiCespite(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           ByRef Cespite As String,
                                           UsaDitta As Boolean,
                                           ListaParametriCespiti As Dictionary(Of String, String),
                                           Optional Anno As Integer = 0,
                                           Optional ChiaveCostoFattura As Integer = 0) As Boolean

        Try

            ' CESPITE is bound as a parameter through the ? placeholder; the other filters are
            ' appended as literals.
            Dim mSQLString As String = "SELECT CHIAVE FROM an_prod_cesp_ammo WHERE CESPITE=?"
            If UsaDitta Then mSQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            ' An Anno or ChiaveCostoFattura of 0 or less adds no filter, which widens the delete
            ' to every year or every ChiaveCostoFattura.
            If Anno > 0 Then mSQLString &= " AND ANNO=" & Anno
            If ChiaveCostoFattura > 0 Then mSQLString &= " AND CHIAVECOSTOFATTURA=" & ChiaveCostoFattura

            Dim mODBCcommand As OdbcCommand = New OdbcCommand(mSQLString, DBdata, DBdataTran)
            ' A Nothing Cespite is bound as an empty string.
            mODBCcommand.Parameters.AddWithValue("@CESPITE", If(Cespite, ""))
            ' All keys are gathered and the reader is disposed before any delete runs, so no other
            ' command executes on the connection while the reader is open.
            Dim mListaChiavi As New List(Of Integer)
            Using mODBCReader As OdbcDataReader = mODBCcommand.ExecuteReader
                While mODBCReader.Read
                    mListaChiavi.Add(CInt(mODBCReader("CHIAVE")))
                End While
            End Using
            ' A closed or registered row anywhere in the list stops the loop and returns False;
            ' rows already deleted stay deleted until the caller rolls back.
            For Each mChiave As Integer In mListaChiavi
                If Not EliminaAmmortamento(DBdata,
                                            DBdataTran,
                                            mChiave,
                                            UsaDitta,
                                            ListaParametriCespiti,
                                            False) Then Throw New Exception("er_EliminaAmmortamento_" & mChiave)

            Next

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes every row linked to one ChiaveCostoFattura, optionally for a single Anno, inside a
    ''' transaction of its own.
    ''' </summary>
    Public Function EliminaAmmortamentiDaCostoFattura(ChiaveCostoFattura As Integer,
                                                           UsaDitta As Boolean,
                                         ListaParametriCespiti As Dictionary(Of String, String),
                                                           Optional Anno As Integer = 0) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If Not EliminaAmmortamentiDaCostoFattura(DBData, DBTran, ChiaveCostoFattura, UsaDitta, ListaParametriCespiti, Anno) Then Throw New Exception("Er_EliminaAmmortamentiDaCostoFattura_" & ChiaveCostoFattura)
            DBTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Performs the same per-key delete as EliminaAmmortamentiCespite, but selects rows by
    ''' CHIAVECOSTOFATTURA and issues each delete while the reader is still open on the result set.
    ''' </summary>
    Public Function EliminaAmmortamentiDaCostoFattura(ByRef DBdata As OdbcConnection,
                                                           ByRef DBdataTran As OdbcTransaction,
                                                                   ChiaveCostoFattura As Integer,
                                                                   UsaDitta As Boolean,
                                                                   ListaParametriCespiti As Dictionary(Of String, String),
                                                                   Optional Anno As Integer = 0) As Boolean

        Try

            ' A ChiaveCostoFattura of 0 gets no special handling here: it selects the rows whose
            ' CHIAVECOSTOFATTURA is 0.
            Dim mSQLString As String = "SELECT CHIAVE FROM an_prod_cesp_ammo WHERE CHIAVECOSTOFATTURA=" & ChiaveCostoFattura
            If UsaDitta Then mSQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            If Anno > 0 Then mSQLString &= " AND ANNO=" & Anno

            Dim mODBCcommand As OdbcCommand = New OdbcCommand(mSQLString, DBdata, DBdataTran)
            Using mODBCReader As OdbcDataReader = mODBCcommand.ExecuteReader
            While mODBCReader.Read
                ' CHIAVE comes back as Object and is converted implicitly to the Integer
                ' parameter; passing False skips recalculation, so each row only triggers the
                ' cespite refresh.
                If Not EliminaAmmortamento(DBdata,
                                            DBdataTran,
                                            mODBCReader("CHIAVE"),
                                            UsaDitta,
                                            ListaParametriCespiti,
                                            False) Then Throw New Exception("er_EliminaAmmortamento_" & mODBCReader("CHIAVE"))

            End While
            End Using

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Wraps the six-argument EliminaAmmortamentiDaRaggruppamento in a transaction of its own,
    ''' committing only when it returns True and rolling back otherwise.
    ''' </summary>
    Public Function EliminaAmmortamentiDaRaggruppamento(ChiaveRaggruppamento As Integer,
                                                           UsaDitta As Boolean,
                                         ListaParametriCespiti As Dictionary(Of String, String),
                                                           Optional Anno As Integer = 0) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If Not EliminaAmmortamentiDaRaggruppamento(DBData, DBTran, ChiaveRaggruppamento, UsaDitta, ListaParametriCespiti, Anno) Then
                Throw New Exception("Er_EliminaAmmortamentiDaRaggruppamento_" & ChiaveRaggruppamento)
            End If
            DBTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' As in the other wrappers, the connection is closed here on any path that left it
            ' open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region


End Class
