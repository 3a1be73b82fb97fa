' Updates, deletes and changes the status of sampling requests in the dt_camp_rich table, and
' reads the highest revision number stored for a request number. The update, delete, status and
' outcome operations each come in pairs. One overload opens its own connection to
' Login.DBAziendaString, starts a transaction, calls the overload that takes a connection and
' transaction, and then commits or rolls back. The other overload works inside a transaction owned
' by its caller and never commits that transaction. Failures are logged through Utility.LogRecord
' and reported as False or -1 instead of being rethrown. Deleting a request first removes its
' linked expenses, attachments, comments and components, and attachments also use a second
' connection to the archive database.
Partial Public Class FunzioniCampionature

#Region "Modifiche"

    ''' <summary>
    ''' Permette di modificare una "dt_camp_rich".
    ''' </summary>
    Public Function ModificaRichiesta(ByVal Chiave As Integer, _
                                        ByVal Utente As String, _
                                        ByVal Responsabile As String, _
                                        ByVal UtenteCreazione As String, _
                                        ByVal DataCreazione As Integer, _
                                        ByVal NumRich As Integer, _
                                        ByVal DataRich As Integer, _
                                        ByVal StatoRich As StatoRich, _
                                        ByVal Revisione As Integer, _
                                        ByVal UnitaProd As String, _
                                        ByVal Ufficio As String, _
                                        ByVal Applicazione As String, _
                                        ByVal Prodotto As String, _
                                        ByVal ClienteRich As String, _
                                        ByVal ClienteFin As String, _
                                        ByVal ContattoRich As Integer, _
                                        ByVal ContattoFin As Integer, _
                                        ByVal ConsegnaPrevista As String, _
                                        ByVal NoteCliente As String, _
                                        ByVal TipoProdotto As String, _
                                        ByVal RifProdEsist As String, _
                                        ByVal RifOpportunita As String, _
                                        ByVal NoteProdotto As String, _
                                        ByVal QtaPrevPrimoOrd As Decimal, _
                                        ByVal QtaPrevAnnua As Decimal, _
                                        ByVal CadConsegne As String, _
                                        ByVal PrezzoTarget As Decimal, _
                                        ByVal AttConcorrenza As String, _
                                        ByVal MacchinariClie As MacchinariClie, _
                                        ByVal ComportamentoMercato As ComportamentoMercato, _
                                        ByVal NoteMercato As String, _
                                        ByVal DescProdTec As String, _
                                        ByVal DescProgetto As String, _
                                        ByVal CostoTotale As Decimal, _
                                        ByVal Pmv As Decimal, _
                                        ByVal Roi As Decimal, _
                                        ByVal Fattibilita As Boolean, _
                                        ByVal MotivoFatt As String, _
                                        ByVal ConsegnaPrevistaTec As String, _
                                        ByVal DataFinale As Integer, _
                                        ByVal DirTecnico As String, _
                                        ByVal NPezzi As Integer, _
                                        ByVal Resa As String, _
                                        ByVal PrezzoCamp As Decimal, _
                                        ByVal NotaCamp As String, _
                                        ByVal ChiaveOfferta As Integer, _
                                        ByVal NumOfferta As String, _
                                        ByVal DataOfferta As Integer, _
                                        ByVal NotaOfferta As String, _
                                        ByVal NotaRepCamp As String, _
                                        ByVal DataRepCamp As Integer, _
                                        ByVal FirmaRepCamp As String, _
                                        ByVal NotaLab As String, _
                                        ByVal DataLab As Integer, _
                                        ByVal FirmaLab As String, _
                                        ByVal DataIniPrev As Integer, _
                                        ByVal DataFinPrev As Integer, _
                                        ByVal DataIniEff As Integer, _
                                        ByVal DataFinEff As Integer, _
                                        ByVal Esito As StatoEsito, _
                                        ByVal DataEsito As Integer, _
                                        ByVal DataEvas As Integer _
                                        ) As Boolean

        ' The connection is created before the Try so that the Finally block can always test and
        ' close it. DBTran starts as Nothing so the Catch can tell whether a transaction was ever
        ' begun before rolling back.
        Dim ODBCCn As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try

            ODBCCn.ConnectionString = Login.DBAziendaString
            ODBCCn.Open()
            ' All writes made by the overload below share this single transaction, so a failure
            ' leaves dt_camp_rich unchanged after the rollback.
            DBTran = ODBCCn.BeginTransaction

            ' The inner overload logs its own error and returns False. Throwing here moves control
            ' to the Catch, which logs a second entry and rolls back the transaction.
            If ModificaRichiesta(ODBCCn, DBTran, Chiave, Utente, Responsabile, UtenteCreazione, DataCreazione, NumRich, DataRich, StatoRich, Revisione, UnitaProd, Ufficio, Applicazione, Prodotto, ClienteRich, ClienteFin, ContattoRich, ContattoFin, ConsegnaPrevista, NoteCliente, TipoProdotto, RifProdEsist, RifOpportunita, NoteProdotto, QtaPrevPrimoOrd, QtaPrevAnnua, CadConsegne, PrezzoTarget, AttConcorrenza, MacchinariClie, ComportamentoMercato, NoteMercato, DescProdTec, DescProgetto, CostoTotale, Pmv, Roi, Fattibilita, MotivoFatt, ConsegnaPrevistaTec, DataFinale, DirTecnico, NPezzi, Resa, PrezzoCamp, NotaCamp, ChiaveOfferta, NumOfferta, DataOfferta, NotaOfferta, NotaRepCamp, DataRepCamp, FirmaRepCamp, NotaLab, DataLab, FirmaLab, DataIniPrev, DataFinPrev, DataIniEff, DataFinEff, Esito, DataEsito, DataEvas) = False Then
                Throw New Exception("er_ModificaRichiesta_" & Chiave)
            End If

            ' Commit only after the inner update has confirmed that exactly one row changed.
            DBTran.Commit()
            ODBCCn.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' If Open or BeginTransaction failed, DBTran is still Nothing and there is nothing to
            ' roll back.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If

            Return False

        Finally

            ' This guard covers the failure paths, where the explicit Close in the Try was never
            ' reached.
            If ODBCCn.State <> ConnectionState.Closed Then ODBCCn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Permette di modificare una "dt_camp_rich".
    ''' </summary>
    Public Function ModificaRichiesta(ByRef DBdata As Odbc.OdbcConnection, _
                                        ByRef DBdataTran As Odbc.OdbcTransaction, _
                                        ByVal Chiave As Integer, _
                                        ByVal Utente As String, _
                                        ByVal Responsabile As String, _
                                        ByVal UtenteCreazione As String, _
                                        ByVal DataCreazione As Integer, _
                                        ByVal NumRich As Integer, _
                                        ByVal DataRich As Integer, _
                                        ByVal StatoRich As StatoRich, _
                                        ByVal Revisione As Integer, _
                                        ByVal UnitaProd As String, _
                                        ByVal Ufficio As String, _
                                        ByVal Applicazione As String, _
                                        ByVal Prodotto As String, _
                                        ByVal ClienteRich As String, _
                                        ByVal ClienteFin As String, _
                                        ByVal ContattoRich As Integer, _
                                        ByVal ContattoFin As Integer, _
                                        ByVal ConsegnaPrevista As String, _
                                        ByVal NoteCliente As String, _
                                        ByVal TipoProdotto As String, _
                                        ByVal RifProdEsist As String, _
                                        ByVal RifOpportunita As String, _
                                        ByVal NoteProdotto As String, _
                                        ByVal QtaPrevPrimoOrd As Decimal, _
                                        ByVal QtaPrevAnnua As Decimal, _
                                        ByVal CadConsegne As String, _
                                        ByVal PrezzoTarget As Decimal, _
                                        ByVal AttConcorrenza As String, _
                                        ByVal MacchinariClie As MacchinariClie, _
                                        ByVal ComportamentoMercato As ComportamentoMercato, _
                                        ByVal NoteMercato As String, _
                                        ByVal DescProdTec As String, _
                                        ByVal DescProgetto As String, _
                                        ByVal CostoTotale As Decimal, _
                                        ByVal Pmv As Decimal, _
                                        ByVal Roi As Decimal, _
                                        ByVal Fattibilita As Boolean, _
                                        ByVal MotivoFatt As String, _
                                        ByVal ConsegnaPrevistaTec As String, _
                                        ByVal DataFinale As Integer, _
                                        ByVal DirTecnico As String, _
                                        ByVal NPezzi As Integer, _
                                        ByVal Resa As String, _
                                        ByVal PrezzoCamp As Decimal, _
                                        ByVal NotaCamp As String, _
                                        ByVal ChiaveOfferta As Integer, _
                                        ByVal NumOfferta As String, _
                                        ByVal DataOfferta As Integer, _
                                        ByVal NotaOfferta As String, _
                                        ByVal NotaRepCamp As String, _
                                        ByVal DataRepCamp As Integer, _
                                        ByVal FirmaRepCamp As String, _
                                        ByVal NotaLab As String, _
                                        ByVal DataLab As Integer, _
                                        ByVal FirmaLab As String, _
                                        ByVal DataIniPrev As Integer, _
                                        ByVal DataFinPrev As Integer, _
                                        ByVal DataIniEff As Integer, _
                                        ByVal DataFinEff As Integer, _
                                        ByVal Esito As StatoEsito, _
                                        ByVal DataEsito As Integer, _
                                        ByVal DataEvas As Integer _
                                        ) As Boolean

        ' Runs inside the caller's transaction and never commits or rolls it back, so the caller
        ' decides whether the update is kept.
        Try
            ' The loaded record is used here only to confirm that the key exists. The caller is
            ' expected to pass a full set of values, because every column below is overwritten.
            Dim RichiestaSenzaModifiche As Richiesta = RecuperaRichiesta(DBdata, DBdataTran, Chiave)
            ' A key of zero or less is treated as "request not found", and the method fails before
            ' any SQL is sent.
            If RichiestaSenzaModifiche.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRichiesta_" & Chiave)
            End If

            ' The command is bound to the caller's transaction. ADO.NET rejects commands on a
            ' connection with a pending local transaction unless the command's Transaction is set.
            Dim DBCmd As New Odbc.OdbcCommand("", DBdata, DBdataTran)
            Dim StrSQL As String = "UPDATE dt_camp_rich SET"
            ' The audit timestamp comes from the database clock, while the audit user and program
            ' come from the current Login session, not from the parameters.
            StrSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds "?" placeholders by position, not by name, so each AddWithValue must stay
            ' on the same line and in the same order as its placeholder. Inserting or reordering a
            ' column without its parameter shifts every value that follows.
            StrSQL &= " PWUTENTE=?," : DBCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente)
            StrSQL &= " PWPROGRAMMA=?," : DBCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' For every text column, Nothing becomes an empty string and surrounding spaces are
            ' trimmed. For example, Nothing is stored as "" and " ABC " is stored as "ABC".
            StrSQL &= " UTENTE=?," : DBCmd.Parameters.AddWithValue("UTENTE", If(Utente, "").Trim)
            StrSQL &= " RESPONSABILE=?," : DBCmd.Parameters.AddWithValue("RESPONSABILE", If(Responsabile, "").Trim)
            StrSQL &= " UTENTECREAZIONE=?," : DBCmd.Parameters.AddWithValue("UTENTECREAZIONE", If(UtenteCreazione, "").Trim)
            StrSQL &= " DATACREAZIONE=?," : DBCmd.Parameters.AddWithValue("DATACREAZIONE", DataCreazione)
            StrSQL &= " NUMRICH=?," : DBCmd.Parameters.AddWithValue("NUMRICH", NumRich)
            StrSQL &= " DATARICH=?," : DBCmd.Parameters.AddWithValue("DATARICH", DataRich)
            ' Enumerations are stored as their integer values, so changing the numbering of
            ' StatoRich changes how existing rows are read.
            StrSQL &= " STATORICH=?," : DBCmd.Parameters.AddWithValue("STATORICH", CInt(StatoRich))
            StrSQL &= " REVISIONE=?," : DBCmd.Parameters.AddWithValue("REVISIONE", Revisione)
            StrSQL &= " UNITAPROD=?," : DBCmd.Parameters.AddWithValue("UNITAPROD", If(UnitaProd, "").Trim)
            StrSQL &= " UFFICIO=?," : DBCmd.Parameters.AddWithValue("UFFICIO", If(Ufficio, "").Trim)
            StrSQL &= " APPLICAZIONE=?," : DBCmd.Parameters.AddWithValue("APPLICAZIONE", If(Applicazione, "").Trim)
            StrSQL &= " PRODOTTO=?," : DBCmd.Parameters.AddWithValue("PRODOTTO", If(Prodotto, "").Trim)

            ' These planning, outcome and completion dates are plain integers written as given, so
            ' a zero is stored as zero and not as an empty date.
            StrSQL &= " DATAINIPREV=?," : DBCmd.Parameters.AddWithValue("DATAINIPREV", DataIniPrev)
            StrSQL &= " DATAFINPREV=?," : DBCmd.Parameters.AddWithValue("DATAFINPREV", DataFinPrev)
            StrSQL &= " DATAINIEFF=?," : DBCmd.Parameters.AddWithValue("DATAINIEFF", DataIniEff)
            StrSQL &= " DATAFINEFF=?," : DBCmd.Parameters.AddWithValue("DATAFINEFF", DataFinEff)
            StrSQL &= " ESITO=?," : DBCmd.Parameters.AddWithValue("ESITO", CInt(Esito))
            StrSQL &= " DATAESITO=?," : DBCmd.Parameters.AddWithValue("DATAESITO", DataEsito)
            StrSQL &= " DATAEVAS=?," : DBCmd.Parameters.AddWithValue("DATAEVAS", DataEvas)

            StrSQL &= " CLIENTERICH=?," : DBCmd.Parameters.AddWithValue("CLIENTERICH", If(ClienteRich, "").Trim)
            StrSQL &= " CLIENTEFIN=?," : DBCmd.Parameters.AddWithValue("CLIENTEFIN", If(ClienteFin, "").Trim)
            StrSQL &= " CONTATTORICH=?," : DBCmd.Parameters.AddWithValue("CONTATTORICH", ContattoRich)
            StrSQL &= " CONTATTOFIN=?," : DBCmd.Parameters.AddWithValue("CONTATTOFIN", ContattoFin)
            StrSQL &= " CONSEGNAPREVISTA=?," : DBCmd.Parameters.AddWithValue("CONSEGNAPREVISTA", If(ConsegnaPrevista, "").Trim)
            StrSQL &= " NOTECLIENTE=?," : DBCmd.Parameters.AddWithValue("NOTECLIENTE", If(NoteCliente, "").Trim)
            StrSQL &= " TIPOPRODOTTO=?," : DBCmd.Parameters.AddWithValue("TIPOPRODOTTO", If(TipoProdotto, "").Trim)
            StrSQL &= " RIFPRODESIST=?," : DBCmd.Parameters.AddWithValue("RIFPRODESIST", If(RifProdEsist, "").Trim)
            StrSQL &= " RIFOPPORTUNITA=?," : DBCmd.Parameters.AddWithValue("RIFOPPORTUNITA", If(RifOpportunita, "").Trim)
            StrSQL &= " NOTEPROD=?," : DBCmd.Parameters.AddWithValue("NOTEPROD", If(NoteProdotto, "").Trim)

            ' Quantities and amounts are rounded to six decimal places before binding. For
            ' example, 1.23456789 is stored as 1.234568.
            StrSQL &= " QTAPREVPRIMOORD=?," : DBCmd.Parameters.AddWithValue("QTAPREVPRIMOORD", Math.Round(QtaPrevPrimoOrd, 6))
            StrSQL &= " QTAPREVANNUA=?," : DBCmd.Parameters.AddWithValue("QTAPREVANNUA", Math.Round(QtaPrevAnnua, 6))

            StrSQL &= " CADCONSEGNE=?," : DBCmd.Parameters.AddWithValue("CADCONSEGNE", If(CadConsegne, "").Trim)
            StrSQL &= " PREZZOTARGET=?," : DBCmd.Parameters.AddWithValue("PREZZOTARGET", Math.Round(PrezzoTarget, 6))
            StrSQL &= " ATTCONCORRENZA=?," : DBCmd.Parameters.AddWithValue("ATTCONCORRENZA", If(AttConcorrenza, "").Trim)
            StrSQL &= " MACCHINARICLIE=?," : DBCmd.Parameters.AddWithValue("MACCHINARICLIE", CInt(MacchinariClie))

            StrSQL &= " COMPMERCATO=?," : DBCmd.Parameters.AddWithValue("COMPMERCATO", CInt(ComportamentoMercato))
            StrSQL &= " NOTEMERCATO=?," : DBCmd.Parameters.AddWithValue("NOTEMERCATO", If(NoteMercato, "").Trim)
            StrSQL &= " DESCPRODTEC=?," : DBCmd.Parameters.AddWithValue("DESCPRODTEC", If(DescProdTec, "").Trim)
            StrSQL &= " DESCPROGETTO=?," : DBCmd.Parameters.AddWithValue("DESCPROGETTO", If(DescProgetto, "").Trim)
            StrSQL &= " COSTOTOTALE=?," : DBCmd.Parameters.AddWithValue("COSTOTOTALE", Math.Round(CostoTotale, 6))
            StrSQL &= " PMV=?," : DBCmd.Parameters.AddWithValue("PMV", Math.Round(Pmv, 6))
            StrSQL &= " ROI=?," : DBCmd.Parameters.AddWithValue("ROI", Math.Round(Roi, 6))
            ' The Boolean is stored in a numeric column through Utility.Convert_BooleanToInt.
            StrSQL &= " FATTIBILITA=?," : DBCmd.Parameters.AddWithValue("FATTIBILITA", Utility.Convert_BooleanToInt(Fattibilita))
            StrSQL &= " MOTIVOFATT=?," : DBCmd.Parameters.AddWithValue("MOTIVOFATT", If(MotivoFatt, "").Trim)

            StrSQL &= " CONSPREVTEC=?," : DBCmd.Parameters.AddWithValue("CONSPREVTEC", If(ConsegnaPrevistaTec, "").Trim)
            StrSQL &= " DATAFINALE=?," : DBCmd.Parameters.AddWithValue("DATAFINALE", DataFinale)
            StrSQL &= " DIRTECNICO=?," : DBCmd.Parameters.AddWithValue("DIRTECNICO", If(DirTecnico, "").Trim)
            StrSQL &= " NPEZZI=?," : DBCmd.Parameters.AddWithValue("NPEZZI", NPezzi)
            StrSQL &= " RESA=?," : DBCmd.Parameters.AddWithValue("RESA", If(Resa, "").Trim)

            StrSQL &= " PREZZOCAMP=?," : DBCmd.Parameters.AddWithValue("PREZZOCAMP", Math.Round(PrezzoCamp, 6))
            StrSQL &= " NOTACAMP=?," : DBCmd.Parameters.AddWithValue("NOTACAMP", If(NotaCamp, "").Trim)

            StrSQL &= " CHIAVEOFFERTA=?," : DBCmd.Parameters.AddWithValue("CHIAVEOFFERTA", ChiaveOfferta)
            StrSQL &= " NUMOFFERTA=?," : DBCmd.Parameters.AddWithValue("NUMOFFERTA", If(NumOfferta, "").Trim)
            StrSQL &= " DATAOFFERTA=?," : DBCmd.Parameters.AddWithValue("DATAOFFERTA", DataOfferta)
            StrSQL &= " NOTAOFFERTA=?," : DBCmd.Parameters.AddWithValue("NOTAOFFERTA", If(NotaOfferta, "").Trim)

            StrSQL &= " NOTAREPCAMP=?," : DBCmd.Parameters.AddWithValue("NOTAREPCAMP", If(NotaRepCamp, "").Trim)
            StrSQL &= " DATAREPCAMP=?," : DBCmd.Parameters.AddWithValue("DATAREPCAMP", DataRepCamp)
            StrSQL &= " FIRMAREPCAMP=?," : DBCmd.Parameters.AddWithValue("FIRMAREPCAMP", If(FirmaRepCamp, "").Trim)

            StrSQL &= " NOTALAB=?," : DBCmd.Parameters.AddWithValue("NOTALAB", If(NotaLab, "").Trim)
            StrSQL &= " DATALAB=?," : DBCmd.Parameters.AddWithValue("DATALAB", DataLab)
            ' This is the last SET column, so it has no trailing comma before WHERE.
            StrSQL &= " FIRMALAB=?" : DBCmd.Parameters.AddWithValue("FIRMALAB", If(FirmaLab, "").Trim)

            ' The key parameter is added last because WHERE is the last placeholder in the
            ' statement.
            StrSQL &= " WHERE CHIAVE=?" : DBCmd.Parameters.AddWithValue("CHIAVE", Chiave)

            DBCmd.CommandText = StrSQL

            ' Exactly one row must change. Zero rows, for example because the row was deleted
            ' after the existence check, or more than one row both count as failure.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRichiesta_" & Chiave)
            End If

            Return True

        Catch ex As Exception

            ' Errors are only logged here. Rolling back the shared transaction is left to the
            ' caller, as the wrapper overload does.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

#End Region

#Region "Cancellazione"

    ''' <summary>
    ''' Permette di eliminare una richiesta passando la chiave richiesta
    ''' </summary>
    Public Function EliminaRichiesta(ByVal Chiave As Integer) As Boolean

        ' Same connection and transaction pattern as the update wrapper: the whole cascade below
        ' is committed or rolled back together on the company database.
        Dim ODBCCn As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try

            ODBCCn.ConnectionString = Login.DBAziendaString
            ODBCCn.Open()
            DBTran = ODBCCn.BeginTransaction

            ' The inner overload has already logged the cause of any failure. This throw only
            ' routes control to the rollback.
            If EliminaRichiesta(ODBCCn, DBTran, Chiave) = False Then
                Throw New Exception("er_EliminaRichiesta_" & Chiave)
            End If

            DBTran.Commit()
            ODBCCn.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Rolling back here also undoes any child rows the inner overload deleted before it
            ' failed.
            If DBTran IsNot Nothing Then DBTran.Rollback()

            Return False

        Finally

            If ODBCCn.State <> ConnectionState.Closed Then ODBCCn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Permette di eliminare una richiesta passando la chiave richiesta
    ''' </summary>
    Public Function EliminaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ChiaveRichiesta As Integer) As Boolean

        ' A second connection and transaction to Login.DBArchivioString are owned entirely by this
        ' method. They are passed only to the attachment deletion, alongside the caller's
        ' company-database transaction.
        Dim ODBCCna As New Odbc.OdbcConnection
        Dim DBTrana As Odbc.OdbcTransaction = Nothing
        Try

            ' This connection string is the archive database, unlike the company connection that
            ' DBdata refers to.
            ODBCCna.ConnectionString = Login.DBArchivioString
            ODBCCna.Open()
            DBTrana = ODBCCna.BeginTransaction

            ' Reused by every deletion loop. Any False stops the cascade at the first failing
            ' child.
            Dim RespDel As Boolean

            'Elimino le spese collegate alla richiesta
            Dim SpeseCollegate As List(Of SpesaRichiesta) = RecuperaSpesaRichiesta_DaChiaveRichiesta(DBdata, DBdataTran, ChiaveRichiesta)
            ' Dependent rows are removed before the request row itself: expenses, attachments,
            ' comments, then components. If a list is empty, its loop simply does nothing.
            For Each SpesaCollegata As SpesaRichiesta In SpeseCollegate
                RespDel = EliminaSpesaRichiesta(DBdata, DBdataTran, SpesaCollegata.Chiave)
                If RespDel = False Then
                    Throw New Exception("er_EliminaSpesaRichiesta_" & SpesaCollegata.Chiave)
                End If
            Next

            'Elimino gli allegati associati alla richiesta
            Dim AllegatiCollegati As List(Of AllegatoRichiesta) = RecuperaAllegatiRichiesta(DBdata, DBdataTran, ChiaveRichiesta, Nothing)
            ' Each attachment deletion receives both transactions, so work on the company and
            ' archive databases stays tied to this cascade until the commits.
            For Each AllegatoCollegato As AllegatoRichiesta In AllegatiCollegati
                RespDel = EliminaAllegatoRichiesta(DBdata, DBdataTran, ODBCCna, DBTrana, AllegatoCollegato.Chiave)
                If RespDel = False Then
                    Throw New Exception("er_EliminaAllegatoRichiesta_" & AllegatoCollegato.Chiave)
                End If
            Next

            'Elimino gli eventuali commenti associati alla richiesta
            Dim CommentiCollegati As ArrayList = RecuperaCommentiRichiesta(DBdata, DBdataTran, ChiaveRichiesta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            ' The comments come back in an untyped ArrayList, and For Each converts each element
            ' to FunzioniCommenti.Nota. An element of another type would throw and be handled as a
            ' failure.
            For Each CommentoCollegato As FunzioniCommenti.Nota In CommentiCollegati
                RespDel = EliminaCommentoRichiesta(DBdata, DBdataTran, CommentoCollegato.Chiave)
                If RespDel = False Then
                    Throw New Exception("er_EliminaCommentoRichiesta_" & CommentoCollegato.Chiave)
                End If
            Next

            'Cancello le componenti associate alla richiesta
            Dim ComponentiCollegati As List(Of ComponenteRichiesta) = RecuperaComponenti_DaChiaveRichiesta(DBdata, DBdataTran, ChiaveRichiesta)
            ' Components are the last group of children removed before the request row.
            For Each ComponenteCollegato As ComponenteRichiesta In ComponentiCollegati
                RespDel = EliminaComponenteRichiesta(DBdata, DBdataTran, ComponenteCollegato.Chiave)
                If RespDel = False Then
                    Throw New Exception("er_EliminaComponenteRichiesta_" & ComponenteCollegato.Chiave)
                End If
            Next

            'Se sono arrivato fin qui, posso eliminare la richiesta ed il gioco è fatto.
            Dim resp As Integer
            ' The filter text is built from an Integer key, so it contains only digits and an
            ' optional minus sign.
            Dim filtroAnd As New Collections.Specialized.StringCollection
            filtroAnd.Add("CHIAVE=" & ChiaveRichiesta)
            ' The request row is deleted in the caller's company-database transaction, after all
            ' its children.
            resp = Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_rich", filtroAnd, True)

            ' Anything other than exactly one deleted row, including zero when the key does not
            ' exist, aborts the operation and rolls back the archive transaction.
            If resp <> 1 Then
                Throw New Exception("er_EliminaRichiesta")
            End If

            ' The archive transaction is committed here, separately from DBdataTran, which the
            ' caller still has to commit.
            DBTrana.Commit()
            ODBCCna.Close()
            Return True

        Catch ex As Exception
            ' Only the archive transaction is rolled back here. The company-database changes stay
            ' pending in DBdataTran for the caller to roll back.
            If DBTrana IsNot Nothing Then DBTrana.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If ODBCCna.State <> ConnectionState.Closed Then ODBCCna.Close()

        End Try

    End Function

#End Region

#Region "Stato"

    ''' <summary>
    ''' Permette di determinare il max ID della revisione.
    ''' </summary>
    Public Function RecuperaMaxRevisioneRichiesta(ByVal NumeroRichiesta As Integer) As Integer

        ' Read-only operation, so a plain connection is opened with no transaction.
        Dim ODBCCn As New Odbc.OdbcConnection
        Try

            ODBCCn.ConnectionString = Login.DBAziendaString
            ODBCCn.Open()

            ' The Integer request number is implicitly converted to the String parameter of the
            ' overload called here, and Nothing is passed as the transaction.
            Dim MaxRevisione As Integer = RecuperaMaxRevisioneRichiesta(ODBCCn, Nothing, NumeroRichiesta)

            ODBCCn.Close()

            Return MaxRevisione

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' -1 means an error, which callers can tell apart from 0, the value returned when no
            ' revision is found.
            Return -1

        Finally

            If ODBCCn.State <> ConnectionState.Closed Then ODBCCn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Permette di determinare il max ID della revisione.
    ''' </summary>
    Public Function RecuperaMaxRevisioneRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal NumeroRichiesta As String) As Integer

        Try

            ' Forwards with no transaction, which is correct only if DBdata has no pending local
            ' transaction.
            Return RecuperaMaxRevisioneRichiesta(DBdata, Nothing, NumeroRichiesta)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Permette di determinare il max ID della revisione.
    ''' </summary>
    Public Function RecuperaMaxRevisioneRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroRichiesta As String) As Integer

        Try

            ' This value is kept when no row matches, so a request number with no rows yields 0,
            ' the same as a request whose highest revision is 0.
            Dim max As Integer = 0
            ' Rows whose DITTA is empty are treated as shared and are counted for every company,
            ' together with rows of the current Login.Azienda. For example, revisions 0 and 2 for
            ' the company plus 3 for an empty DITTA give 3.
            Dim StrSQL As String = "SELECT MAX(REVISIONE) FROM dt_camp_rich WHERE (DITTA='' OR DITTA=?) AND NUMRICH=?"

            Dim DBCmd As Odbc.OdbcCommand = Nothing

            ' The command is attached to the transaction only when one is supplied, because a
            ' command on a connection with an open transaction must carry that transaction.
            If DBdataTran Is Nothing Then
                DBCmd = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                DBCmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda)
            DBCmd.Parameters.AddWithValue("NUMRICH", NumeroRichiesta)

            ' With no matching rows, MAX returns SQL NULL, which arrives here as DBNull.Value.
            Dim DBRead As Object = DBCmd.ExecuteScalar

            If DBRead IsNot Nothing AndAlso DBRead IsNot DBNull.Value Then
                ' Concatenating with "" converts the value to text so that it can be trimmed. A
                ' blank result keeps 0, and any other text is parsed as an Integer, with a parse
                ' failure handled by the Catch.
                If (DBRead & "").trim <> "" Then max = Integer.Parse(CStr(DBRead))
            End If

            Return max

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Same -1 error sentinel as the other overloads.
            Return -1

        End Try

    End Function

#Region "Gestione dello STATO della richiesta di campionatura"

    ''' <summary>
    ''' Funzione per gestire il cambio dello stato di una richiesta.
    ''' </summary>
    Public Function CambiaStatoRichiesta(ByVal Chiave As Integer, ByVal StatoRichiesta As StatoRich) As Boolean

        ' Same transactional wrapper pattern, used here for the single-column status change.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBTranAzienda As Odbc.OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTranAzienda = DBAzienda.BeginTransaction

            If CambiaStatoRichiesta(DBAzienda, DBTranAzienda, Chiave, StatoRichiesta) = False Then
                ' The message carries the key and the numeric status. For example, key 15 with a
                ' status value of 3 gives "er_CambiaStatoRichiesta_15_3".
                Throw New Exception("er_CambiaStatoRichiesta_" & Chiave & "_" & CInt(StatoRichiesta))
            End If

            ' Commit happens only after the inner overload has reported exactly one row updated.
            DBTranAzienda.Commit()

            DBAzienda.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Logging happens before the rollback, so the original exception is recorded even if
            ' the rollback itself throws.
            If DBTranAzienda IsNot Nothing Then DBTranAzienda.Rollback()
            Return False

        Finally

            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()

        End Try

    End Function

    ''' <summary>
    ''' Funzione per gestire il cambio dello stato di una richiesta.
    ''' </summary>
    Public Function CambiaStatoRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal StatoRichiesta As StatoRich) As Boolean

        Try

            ' The request is loaded first so that a missing key fails with a recovery error before
            ' any update is attempted.
            Dim Ric As Richiesta = RecuperaRichiesta(DBdata, DBdataTran, Chiave)
            If Ric.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRichiesta_" & Chiave)
            End If

            Dim ris As Integer = 0
            ' The filter uses the key of the loaded record, which matches the requested key when
            ' the load succeeds.
            Dim filtroAnd As New Collections.Specialized.StringCollection
            filtroAnd.Add("CHIAVE=" & Ric.Chiave)

            ' Utility.SetFlag writes the status into the STATORICH column of the rows matching the
            ' filter and returns a count that must equal 1.
            ris = Utility.SetFlag(DBdata, DBdataTran, "dt_camp_rich", StatoRichiesta, "STATORICH", filtroAnd)

            ' A count other than 1, such as 0 rows matched, is reported as a failed status change.
            If ris <> 1 Then
                Throw New Exception("er_CambiaStatoRichiesta_" & Ric.Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Funzione per gestire il cambio dello stato di una richiesta.
    ''' </summary>
    Public Function CambiaEsito(ByVal Chiave As Integer, ByVal StatoEsito As StatoEsito) As Boolean

        ' Same wrapper pattern as CambiaStatoRichiesta, but it targets the outcome.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBTranAzienda As Odbc.OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTranAzienda = DBAzienda.BeginTransaction

            If CambiaEsito(DBAzienda, DBTranAzienda, Chiave, StatoEsito) = False Then
                ' Unlike the status wrapper, this message carries only the key, not the outcome
                ' value.
                Throw New Exception("er_CambiaEsito_" & Chiave)
            End If

            DBTranAzienda.Commit()

            DBAzienda.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBTranAzienda IsNot Nothing Then DBTranAzienda.Rollback()
            Return False

        Finally

            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()

        End Try

    End Function

    ''' <summary>
    ''' Funzione per gestire il cambio dello stato di una richiesta.
    ''' </summary>
    Public Function CambiaEsito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal StatoEsito As StatoEsito) As Boolean

        Try

            ' The same existence check as the status change protects the outcome update.
            Dim Ric As Richiesta = RecuperaRichiesta(DBdata, DBdataTran, Chiave)
            If Ric.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRichiesta_" & Chiave)
            End If

            Dim ris As Integer = 0
            Dim filtroAnd As New Collections.Specialized.StringCollection
            filtroAnd.Add("CHIAVE=" & Ric.Chiave)

            ' The same SetFlag call as the status change, but it writes the ESITO column instead
            ' of STATORICH.
            ris = Utility.SetFlag(DBdata, DBdataTran, "dt_camp_rich", StatoEsito, "ESITO", filtroAnd)

            If ris <> 1 Then
                ' This failure message reuses the er_CambiaStatoRichiesta_ prefix, so log searches
                ' for outcome failures have to look for that text.
                Throw New Exception("er_CambiaStatoRichiesta_" & Ric.Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Copies the current row of an open reader into a new AllegatoRichiesta. The reader must
    ''' already be positioned on a row, so it runs only after a successful Read by the caller.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoRichiesta(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoRichiesta

        Try

            ' Each column value is assigned through an implicit conversion to the type of the
            ' matching field.
            Dim AllegatoTmp As New AllegatoRichiesta()
            AllegatoTmp.Chiave = DBRead("CHIAVE")
            AllegatoTmp.ChiaveRichiesta = DBRead("CHIAVERICHIESTA")
            AllegatoTmp.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            AllegatoTmp.Descrizione = DBRead("DESCRIZIONE")
            AllegatoTmp.TipoDocumento = DBRead("TIPODOCUMENTO")
            Return AllegatoTmp

        Catch ex As Exception
            ' Any error while mapping, such as a missing column name, is logged and Nothing is
            ' returned, so callers must check for Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
